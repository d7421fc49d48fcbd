' Test helper: starts the program the way its host does, in this process (whose command line holds
' the three parameters), and plays the steps of the environment variable SM_STEPS, one a line, on
' its forms from a second thread, writing what it sees to standard output:
'   text <control> <value> | check <control> | click <control> | answer <DialogResult> |
'   state | help | post <message, hex> | forms | extra
Imports System.Reflection
Imports System.Threading
Imports SchoolMessenger

Module Driver
    Private _shown As Boolean

    <STAThread>
    Sub Main(args As String())
        Dim player As New Thread(AddressOf Play) With {.IsBackground = True}
        player.Start()
        GetType(FrmSchoolMessenger).Assembly.EntryPoint.Invoke(Nothing, New Object() {args})
        Console.WriteLine("window shown: " & _shown)
    End Sub

    Private Sub Play()
        Dim steps As String() = If(Environment.GetEnvironmentVariable("SM_STEPS"), "").Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        Dim main As FrmSchoolMessenger = Nothing
        Dim control = Function(name As String) main.Controls.Find(name, True)(0)
        For Each line As String In steps
            Dim parts As String() = line.Split(New Char() {" "c}, 3)
            If main Is Nothing AndAlso parts(0) <> "answer" Then
                ' Mono shows the window before its Load handler has run: steps wait for Shown.
                Dim shown As FieldInfo = GetType(Form).GetField("shown_raised", BindingFlags.NonPublic Or BindingFlags.Instance)
                main = Find(Of FrmSchoolMessenger)(Function(f) CBool(shown.GetValue(f)))
                _shown = main IsNot Nothing
            End If
            Select Case parts(0)
                Case "answer"
                    Dim box As Form = Find(Of Form)(Function(f) f.GetType().Name = "MessageBoxForm")
                    Dim text As Object = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                    Console.WriteLine("message [{0}] {1}", box.Text, text)
                    box.Invoke(Sub() box.DialogResult = CType([Enum].Parse(GetType(DialogResult), parts(1)), DialogResult))
                    ' ShowDialog destroys the box's handle once its own message loop has ended.
                    While box.IsHandleCreated
                        Thread.Sleep(50)
                    End While
                Case "text" : main.Invoke(Sub() control(parts(1)).Text = If(parts.Length > 2, parts(2), ""))
                Case "check" : main.Invoke(Sub() CType(control(parts(1)), CheckBox).Checked = True)
                Case "click" : main.BeginInvoke(Sub() CType(control(parts(1)), Button).PerformClick())
                Case "help"
                    main.BeginInvoke(Sub() GetType(Form).GetMethod("OnHelpButtonClicked", BindingFlags.NonPublic Or BindingFlags.Instance) _
                                               .Invoke(main, New Object() {New ComponentModel.CancelEventArgs}))
                Case "post"
                    ' Mono's own message queue hands the message to the form's WndProc.
                    Dim xplat As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUI")
                    Dim msg As Object = [Enum].ToObject(GetType(Form).Assembly.GetType("System.Windows.Forms.Msg"), Convert.ToInt32(parts(1), 16))
                    main.Invoke(Sub() xplat.GetMethod("PostMessage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, New Type() {GetType(IntPtr), msg.GetType(), GetType(IntPtr), GetType(IntPtr)}, Nothing) _
                                    .Invoke(Nothing, New Object() {main.Handle, msg, IntPtr.Zero, IntPtr.Zero}))
                    Thread.Sleep(1000)
                Case "extra"
                    main.Invoke(Sub() Call New Form With {.Name = "Extra", .Text = "Extra", .StartPosition = FormStartPosition.Manual,
                                                          .Bounds = New Drawing.Rectangle(10, 10, 300, 200)}.Show())
                Case "forms"
                    main.Invoke(Sub()
                                    For Each f As Form In Application.OpenForms
                                        Console.WriteLine("form {0} {1} {2}", f.GetType().Name, f.Visible, f.Bounds)
                                    Next
                                End Sub)
                Case "state"
                    main.Invoke(Sub() Console.WriteLine("state size={0} export={1} child={2} employee={3} childFiles={4} employeeFiles={5}",
                        main.Size, control("BtnExport").Enabled, control("TBoxChildPath").Text, control("TBoxEmployeePath").Text,
                        CType(control("CkbChildren"), CheckBox).Checked, CType(control("CkbEmployee"), CheckBox).Checked))
            End Select
        Next
    End Sub

    Private Function Find(Of T As Form)(match As Func(Of T, Boolean)) As T
        For tries As Integer = 1 To 300
            Try
                Dim found As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso match(f))
                If found IsNot Nothing Then Return found
            Catch ex As InvalidOperationException
            End Try
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function
End Module
