Namespace My
    ' The Windows Forms application model: the compiler's Main runs this class, and the program
    ' ends when the main form closes.
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SchoolMessenger.FrmSchoolMessenger
        End Sub

        ' A form that refused to start has closed itself in its constructor: no window opens.
        Protected Overrides Sub OnRun()
            Me.OnCreateMainForm()
            If Not Me.MainForm.IsDisposed Then MyBase.OnRun()
        End Sub
    End Class
End Namespace
