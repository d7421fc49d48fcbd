''' <summary>
''' Starts the program through the driver with scripted steps and checks the lines the driver
''' prints: restored settings, refused starts, the export button's state, the help link and closing.
''' Most runs get a new home folder, but the first test runs twice in one home so that settings
''' saved by the first run are read by the second.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartOpensTheWindowWithTheSavedPathsRestored()
        Dim home As String = NewFolder()
        Dim kids As String = Path.Combine(home, "kids.txt")
        ' The two answers clear the prompts raised by the export click, so the run reaches the
        ' close click and ends.
        Run(home, $"text TBoxChildPath {kids};check CkbChildren;click BtnExport;answer Yes;answer OK;click BtnClose")

        Dim output As String = Run(home, "state;click BtnClose")

        ' The doubled braces are literal braces in the interpolated string, and the employee path
        ' is expected to stay empty.
        Assert.Contains($"state size={{Width=530, Height=335}} export=True child={kids} employee= childFiles=True employeeFiles=False", output)
        Assert.Contains("window shown: True", output)
    End Sub

    <Fact>
    Public Sub StartIsRefusedWithTheReasonAndNoWindow()
        ' Each key is text the refusal message must contain; changing the port to 1 makes the
        ' connection, and so the start, fail.
        Dim cases As New Dictionary(Of String, String()) From {
            {"Execution Command Parameters missing.", {Connection, "1"}},
            {"Execution Command has to many Parameters.", {Connection, "1", "1", "1"}},
            {"Parameter Zalnevel UserID is missing.", {Connection, "one", "1"}},
            {"Parameter Zalnevel School ID is missing.", {Connection, "1", "one"}},
            {"Unable to start", {Connection.Replace("14330", "1"), "1", "1"}}}
        For Each refusal In cases
            ' Only an OK answer is scripted, for the refusal message, since no window should
            ' appear.
            Dim output As String = Run(NewFolder(), "answer OK", refusal.Value)
            Assert.Contains("message [Startup Aborted] Unable to start Zalnevel School Messenger Exporter: ", output)
            Assert.Contains(refusal.Key, output)
            Assert.Contains("window shown: False", output)
        Next
    End Sub

    <Fact>
    Public Sub ExportIsEnabledOnlyWhileAPathIsSet()
        ' The third state line follows setting the child path to blank text, which must read as no
        ' path.
        Dim output As String = Run(NewFolder(), "state;text TBoxChildPath /tmp/kids.txt;state;text TBoxChildPath  ;state;text TBoxEmployeePath /tmp/staff.txt;state;click BtnClose")

        Dim enabled As String() = output.Split(New Char() {ChrW(10)}).Where(Function(l) l.StartsWith("state")).
            Select(Function(l) l.Split(" "c)(3)).ToArray()
        Assert.Equal({"export=False", "export=True", "export=False", "export=True"}, enabled)
    End Sub

    <Fact>
    Public Sub HelpOpensTheSearchPageForTheFormOrWarns()
        ' Mono 6.8 runs a URL as a program found on PATH (its xdg-open fallback never runs), so the
        ' recording opener stands on PATH under the URL's own name.
        Dim bin As String = NewFolder()
        ' The slashes in the URL make nested folders under bin, so the script sits at the URL read
        ' as a relative path.
        Dim opener As String = bin & "/https:/help.example/desktop/en/search?query=FrmSchoolMessenger"
        Directory.CreateDirectory(Path.GetDirectoryName(opener))
        File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo opened > """ & bin & "/opened""" & vbLf)
        Process.Start("chmod", "+x """ & opener & """").WaitForExit()

        ' Only this run has the opener first on PATH; the next run lacks it and must show the
        ' warning instead.
        Run(NewFolder(), "help;click BtnClose", pathFirst:=bin)
        Dim warned As String = Run(NewFolder(), "help;answer OK;click BtnClose")

        Assert.True(File.Exists(bin & "/opened"))
        Assert.Contains("message [Help] An unexpected error was encountered while launching the help link.", warned)
    End Sub

    <Fact>
    Public Sub CloseEndsTheProgram()
        ' Run fails the test unless the program has ended by itself, well, after the click.
        Assert.Contains("window shown: True", Run(NewFolder(), "click BtnClose"))
    End Sub
End Class
