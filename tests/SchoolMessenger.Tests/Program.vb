' Starts the program the way its host does, through the test driver (tests/Driver), with a home
' folder of its own so that saved settings stay with one test, and reads the Zalnevel database
' through the SQL Server stand-in.
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Program
    Public ReadOnly Connection As String = If(Environment.GetEnvironmentVariable("SM_CONNECTION"),
        "Data Source=127.0.0.1,14330;Initial Catalog=zalnevel;User ID=zalnevel;Password=zalnevel")

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "sm-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs the program with the given parameters and driver steps; returns what the driver saw.</summary>
    Public Function Run(home As String, steps As String, Optional parameters As String() = Nothing, Optional pathFirst As String = Nothing) As String
        Dim info As New ProcessStartInfo("mono") With {.UseShellExecute = False, .RedirectStandardOutput = True,
            .Arguments = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Driver.exe") & """ " &
                         String.Join(" ", If(parameters, {Connection, "1", "1"}).Select(Function(p) """" & p & """"))}
        info.EnvironmentVariables("HOME") = home
        info.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(home, "data")
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("SM_STEPS") = steps.Replace(";", vbLf)
        If pathFirst IsNot Nothing Then info.EnvironmentVariables("PATH") = pathFirst & ":" & Environment.GetEnvironmentVariable("PATH")
        Using p As Process = Process.Start(info)
            Dim output As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            Dim ended As Boolean = p.WaitForExit(90000)
            If Not ended Then p.Kill()
            Assert.True(ended AndAlso p.ExitCode = 0, "the program did not end well: " & output.Result)
            Return output.Result
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray nameValues() As Object) As Object
        Using conn As New SqlConnection(Connection), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module
