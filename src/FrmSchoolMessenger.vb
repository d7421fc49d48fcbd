' Exports child and employee contact rows from a SQL Server database into quoted, comma-separated
' text files, and can also split each export into one file per campus prefix. The constructor
' reads the connection string, user ID and school ID from exactly three command-line arguments. It
' refuses to start when the database is below a minimum version. Load restores the saved paths and
' fetches the tracking values. BtnExport_Click drives a run: ConfirmExportRequest sets the
' progress step, then ProcessChildExport and ProcessEmployeeExport each call a stored procedure,
' write their files and advance the shared _progressValue through UpdateProgress. WndProc shows or
' closes a modal lock splash when two custom window messages arrive.
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports LockScreenHelper
Imports Zalnevel.ExtrasAttribute

Public Class FrmSchoolMessenger
    ''' <summary>
    ''' Lowest accepted database version. GetDatabaseVersion pads a three-part value to four parts
    ''' so that an equal version is not ranked below this one.
    ''' </summary>
    Private _minDbVersion As New Version("10.2.4721.0")
    Private _schoolId As Integer
    Private _userId As Integer
    Private _childFileName As String
    Private _employeeFileName As String
    Private _dbConnectionString As String
    ''' <summary>
    ''' Progress points given to each export, set by ConfirmExportRequest before any export runs: 50
    ''' when one file is exported, 25 when both are.
    ''' </summary>
    Private _progressBaseSize As Integer
    ''' <summary>
    ''' Running progress percentage. The export steps add to it, and UpdateProgress caps it at 100
    ''' before showing it.
    ''' </summary>
    Private _progressValue As Integer
    Private _extraVersion As String
    Private _minimumVersion As String
    Private _zalnevelUserName As String
    Private _bamId As Integer
    Private Const _extraID As Integer = 40
    Private Const BASE_HELP_SEARCH_URI_FORMAT As String = "https://help.example/desktop/en/search?query={0}"

#Region "Locking Extra Logic"
    Private isLocked As Boolean
    Private maxSize As Size = New Size
    Private lockScreen As LockScreenHelper.LockSplash = Nothing
    ''' <summary>
    ''' Created lazily on the first lock message and reused to restore form positions on unlock.
    ''' </summary>
    Private _formLoop As FormIterate

#End Region

#Region "New"

    Public Sub New()
        InitializeComponent()

        Try
            ' Element 0 is the program path, so four elements means exactly three caller
            ' arguments: connection string, user ID and school ID.
            Dim args() As String = System.Environment.GetCommandLineArgs
            If args.Length < 4 Then Throw New Exception("Execution Command Parameters missing.")
            If args.Length > 4 Then Throw New Exception("Execution Command has to many Parameters. ")
            _dbConnectionString = args(1)

            ' The version check runs before the IDs are parsed, so a bad connection string or an
            ' old database aborts startup first.
            Dim currentDbVersion As Version = Me.GetDatabaseVersion
            ' A database that reports no version comes back as 0.0, which is lower than the
            ' minimum, so startup is refused.
            If currentDbVersion.CompareTo(_minDbVersion) = -1 Then
                Throw New Exception(
                    String.Format("Your current database version is {0}.  The application requires a minimum database version of {1}{2}Please update to the newest version of Zalnevel.", currentDbVersion, _minDbVersion, Environment.NewLine))
            End If

            If Not Int32.TryParse(args(2), _userId) Then Throw New ArgumentException("Parameter Zalnevel UserID is missing.")
            If Not Int32.TryParse(args(3), _schoolId) Then Throw New ArgumentException("Parameter Zalnevel School ID is missing.")
            ' The window is resized only when every startup check passes.
            Me.Size = New Size(530, 335)

        Catch ex As Exception
            ' Any failure in argument parsing, the database connection or the version check ends
            ' up here, and the form is closed right after the message.
            MessageBox.Show("Unable to start Zalnevel School Messenger Exporter: " & Environment.NewLine & ex.Message, "Startup Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub
#End Region

#Region "Loading"
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Restores the last saved paths and checkbox states, then fetches the values that the
        ' run-tracking calls need.
        Try
            If (Not String.IsNullOrEmpty(My.Settings.ChildFilePath)) Then
                _childFileName = My.Settings.ChildFilePath
                Me.TBoxChildPath.Text = _childFileName
            End If
            Me.CkbChildren.Checked = My.Settings.ChildFiles
            If (Not String.IsNullOrEmpty(My.Settings.EmployeeFilePath)) Then
                _employeeFileName = My.Settings.EmployeeFilePath
                Me.TBoxEmployeePath.Text = _employeeFileName
            End If
            Me.CkbEmployee.Checked = My.Settings.EmployeeFiles
            _extraVersion = My.Application.Info.Version.ToString
            _minimumVersion = ExtraTracking.GetMinVersionOfExtra(_extraID, _dbConnectionString)
            _zalnevelUserName = ExtraTracking.GetZalnevelUserName(_userId, _dbConnectionString)
            _bamId = ExtraTracking.GetBAMId(_schoolId, _dbConnectionString)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FrmSchoolMessenger_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Me.TBoxChildPath.Focus()
    End Sub

    Private Sub FrmMain_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        ' Cancelling stops the default help-cursor behaviour; the search page opens instead, with
        ' this form's Name as the query.
        e.Cancel = True
        Try
            System.Diagnostics.Process.Start(String.Format(BASE_HELP_SEARCH_URI_FORMAT, Me.Name))
        Catch ex As Exception
            MessageBox.Show("An unexpected error was encountered while launching the help link.", "Help", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

    Private Sub BtnGetChildFile_Click(sender As Object, e As EventArgs) Handles BtnGetChildFile.Click
        Try
            Using openFile As New OpenFileDialog
                openFile.Title = "Select Child Export File"
                ' With CheckFileExists off, a file that does not exist yet can be chosen, which
                ' lets the dialog name a new output file.
                openFile.CheckFileExists = False
                openFile.Filter = "Text Files (*.txt)|*.txt| All Files(*.*)|*.*"
                ' Opens in My Documents the first time; after that it opens in the folder of the
                ' last chosen file, with that name preselected.
                If String.IsNullOrEmpty(_childFileName) Then
                    openFile.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Else
                    openFile.InitialDirectory = IO.Path.GetDirectoryName(_childFileName)
                    openFile.FileName = IO.Path.GetFileName(_childFileName)
                End If
                If (openFile.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    _childFileName = openFile.FileName
                    Me.TBoxChildPath.Text = _childFileName
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Child Export File Name")
        End Try
    End Sub

    Private Sub BtnGetEmployeeFile_Click(sender As Object, e As EventArgs) Handles BtnGetEmployeeFile.Click
        Try
            Using openFile As New OpenFileDialog
                openFile.Title = "Select Employee Export File"
                openFile.CheckFileExists = False
                openFile.Filter = "Text Files (*.txt)|*.txt| All Files(*.*)|*.*"
                If String.IsNullOrEmpty(_employeeFileName) Then
                    openFile.InitialDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                Else
                    openFile.InitialDirectory = IO.Path.GetDirectoryName(_employeeFileName)
                    openFile.FileName = IO.Path.GetFileName(_employeeFileName)
                End If
                ' Pumps pending UI messages before the modal dialog opens; it has no effect on the
                ' chosen path.
                Application.DoEvents()
                If (openFile.ShowDialog = Windows.Forms.DialogResult.OK) Then
                    _employeeFileName = openFile.FileName
                    Me.TBoxEmployeePath.Text = _employeeFileName
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message, "Employee Export File Name")
        End Try
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.Close()
    End Sub

    Private Sub BtnExport_Click(sender As Object, e As EventArgs) Handles BtnExport.Click
        Try
            ' Both buttons are disabled first, so no second run or close can start while the
            ' DoEvents calls below pump messages. The Finally block re-enables them on every exit,
            ' including a declined confirmation.
            Me.BtnExport.Enabled = False
            Me.BtnClose.Enabled = False
            ' ConfirmExportRequest must run before either export, because it sets
            ' _progressBaseSize, which every progress step uses.
            If Not ConfirmExportRequest() Then Exit Sub
            'Track that the Extra was run
            Try
                ' Tracking has its own Try, so a tracking failure never stops the export.
                ExtraTracking.PostExtraTrackingRecord(_bamId, _extraID, _schoolId, _zalnevelUserName, "", "", _extraVersion)
            Catch ex As Exception
                'If this function blocks the process flow do not inhibit the extra from working
            End Try

            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()

            ' The textbox text, trimmed, is what gets exported, even if it was typed rather than
            ' picked in a dialog.
            _childFileName = Me.TBoxChildPath.Text.Trim
            _employeeFileName = Me.TBoxEmployeePath.Text.Trim
            Me.LblProgressText.Text = ""
            Me.LblProgressText.Visible = True
            Me.ProgressBar1.Visible = True
            Me.ProgressBar1.Value = 0
            _progressValue = 0
            Application.DoEvents()

            ' The child export runs first. Its error is rethrown with a prefix, and that skips the
            ' employee export, the logging and saving the settings.
            If _childFileName.Trim.Length > 0 Then
                Try
                    ProcessChildExport()
                Catch ex As Exception
                    Throw New Exception("Child Export Error: " & ex.Message)
                End Try
            End If

            If _employeeFileName.Trim.Length > 0 Then
                Try
                    ProcessEmployeeExport()
                Catch ex As Exception
                    Throw New Exception("Employee Export Error: " & ex.Message)
                End Try
            End If

            'log the occurence of an export in Zalnevel for RegLogging purposes.
            ExtraTracking.LogToZalnevel(ActivityCode.Misc_Utility, 0, 27, _userId, _schoolId, "Exported Child/Employee information[" & _zalnevelUserName & "]", _dbConnectionString)

            ' The paths and checkbox states are saved only after a fully successful run, so a
            ' failed run leaves the previous settings in place.
            My.Settings.ChildFilePath = _childFileName
            My.Settings.EmployeeFilePath = _employeeFileName
            My.Settings.ChildFiles = CkbChildren.Checked
            My.Settings.EmployeeFiles = CkbEmployee.Checked
            My.Settings.Save()

            ' Progress is forced to 100 here, whatever the export steps added up to (for example
            ' 99 when both files are exported).
            _progressValue = 100
            UpdateProgress("ExportComplete")
            Me.Cursor = Cursors.Default
            MessageBox.Show("Export has been successfully completed", "Export", MessageBoxButtons.OK)
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.Message, "Exporting File")
        Finally
            ' Runs on success, failure and early exit alike, and resets the progress UI and
            ' buttons to their idle state.
            _progressValue = 100
            Me.Cursor = Cursors.Default
            Me.ProgressBar1.Visible = False
            Me.ProgressBar1.Value = 0
            Me.LblProgressText.Text = ""
            Me.LblProgressText.Visible = False
            Me.BtnExport.Enabled = True
            Me.BtnClose.Enabled = True
        End Try
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles TBoxChildPath.TextChanged, TBoxEmployeePath.TextChanged
        ' Export stays enabled while at least one path is non-blank; whitespace-only text counts
        ' as blank.
        If Me.TBoxChildPath.Text.Trim.Length <= 0 AndAlso Me.TBoxEmployeePath.Text.Trim.Length <= 0 Then
            Me.BtnExport.Enabled = False
        Else
            Me.BtnExport.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the confirmation text for the paths that are filled in, and sets _progressBaseSize as
    ''' a side effect.
    ''' </summary>
    Private Function ConfirmExportRequest() As Boolean
        Dim msg As String
        If Me.TBoxChildPath.Text.Trim.Length > 0 AndAlso Me.TBoxEmployeePath.Text.Trim.Length = 0 Then
            msg = String.Format("Process and export only Child information to {0}?", Path.GetFileName(Me.TBoxChildPath.Text.Trim))
            If Me.CkbChildren.Checked Then
                msg &= Environment.NewLine & Environment.NewLine & "A child files will also be created for each school. "
            End If
            ' One export gets the full 50-point share, so one run can reach about 100 on its own.
            _progressBaseSize = 50
        ElseIf Me.TBoxChildPath.Text.Trim.Length = 0 AndAlso Me.TBoxEmployeePath.Text.Trim.Length > 0 Then
            msg = String.Format("Process and export only Employee information to {0}?", Path.GetFileName(Me.TBoxEmployeePath.Text.Trim))
            If Me.CkbEmployee.Checked Then
                msg &= Environment.NewLine & Environment.NewLine & "A employee files will also be created for each school."
            End If
            _progressBaseSize = 50
        Else
            ' This branch also covers the case where both paths are blank, but the export button
            ' is disabled then.
            msg = String.Format("Process and export Child information to {0} and Employee information to {1}?",
                                Path.GetFileName(Me.TBoxChildPath.Text.Trim),
                                Path.GetFileName(Me.TBoxEmployeePath.Text.Trim))
            If Me.CkbChildren.Checked And Me.CkbEmployee.Checked Then
                msg &= Environment.NewLine & Environment.NewLine & "An employee file and a child file will also be created for each school."
            ElseIf Me.CkbChildren.Checked Then
                msg &= Environment.NewLine & Environment.NewLine & "A child file will also be created for each school."
            ElseIf Me.CkbEmployee.Checked Then
                msg &= Environment.NewLine & Environment.NewLine & "An employee file will also be created for each school."
            End If
            ' Two exports split the range: 25 points each as a starting step, plus their follow-up
            ' steps.
            _progressBaseSize = 25
        End If
        ' The default button is No, so pressing Enter dismisses the prompt without exporting.
        Return MessageBox.Show(msg, "Begin Export", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes
    End Function

    ''' <summary>
    ''' Shows the current progress and message. The 200 ms pause and DoEvents let the bar and label
    ''' repaint during the long, synchronous export, so every call adds 200 ms to the run.
    ''' </summary>
    Private Sub UpdateProgress(message As String)
        If _progressValue > 100 Then _progressValue = 100
        Me.ProgressBar1.Value = _progressValue
        Me.ProgressBar1.Refresh()
        Me.LblProgressText.Text = message
        System.Threading.Thread.Sleep(200)
        Application.DoEvents()
    End Sub

    Private Sub SaveDataToFile(filename As String, data As String)
        Try
            ' StreamWriter with a path creates the file or overwrites it, writing UTF-8 by
            ' default.
            Using fileStream As New StreamWriter(filename)
                fileStream.Write(data)
            End Using
        Catch ex As ApplicationException
            Throw
        End Try
    End Sub

#Region "Child Data"
    ''' <summary>
    ''' Adds the base step, loads the rows, adds half a base step, then either writes per-campus
    ''' files or one file. With base 25 and one combined file: 25, then +CInt(12.5)=12, then +6 and
    ''' +6, ending at 49.
    ''' </summary>
    Private Sub ProcessChildExport()
        Dim allChildData As StringBuilder
        Dim childData As DataSet
        Try
            ' A blank path skips this export without touching the progress.
            If _childFileName.Trim.Length = 0 Then Exit Sub
            _progressValue += _progressBaseSize
            UpdateProgress("Obtaining Children Data")
            childData = GetChildDataSet()
            _progressValue += CInt(_progressBaseSize * 0.5)
            ' Only the Checked state selects per-campus output; any other state writes only the
            ' single combined file.
            If Me.CkbChildren.CheckState = CheckState.Checked Then
                ProcessChildDataByFile(childData)
            Else
                UpdateProgress("Processing Children Data")
                allChildData = ProcessChildData(childData)
                _progressValue += CInt(_progressBaseSize * 0.25)
                UpdateProgress("Writing child data to file")
                SaveDataToFile(_childFileName, allChildData.ToString)
                _progressValue += CInt(_progressBaseSize * 0.25)
            End If
            UpdateProgress("Child Data Export Complete")
        Catch
            Me.LblProgressText.Text = ""
            Me.ProgressBar1.Value = 0
            Me.ProgressBar1.Visible = False
            Me.LblProgressText.Visible = False
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Groups the rows by their full CampusCode into one buffer per campus, then writes each campus
    ''' buffer to a file named after the code prefix. It also writes all buffers joined together to
    ''' the main child file, so rows in that file are grouped by campus rather than kept in query
    ''' order.
    ''' </summary>
    Private Sub ProcessChildDataByFile(ds As DataSet)
        Dim schoolLevelFiles As New Dictionary(Of String, StringBuilder)

        UpdateProgress("Processing Children Data")

        ' One item is reused for every row, and all of its assigned fields are overwritten before
        ' the row is formatted.
        Dim childContactItem As New StudentContactItem
        Dim incrementMultiplier As Decimal

        For Each row As DataRow In ds.Tables(0).Rows
            childContactItem.StudentId = row("StudentID").ToString().Trim()
            childContactItem.FirstName = row("FirstName").ToString().Trim()
            childContactItem.LastName = row("LastName").ToString().Trim()
            childContactItem.Gender = row("Gender").ToString().Trim()
            ' A blank gender is exported as "U".
            If (childContactItem.Gender.Trim().Length = 0) Then
                childContactItem.Gender = "U"
            End If

            childContactItem.School = row("CampusCode").ToString().Trim()
            childContactItem.PhoneNumber = row("PhoneNum").ToString().Trim()
            ' Phone numbers longer than 10 characters keep only their first 10: "555-123-4567"
            ' becomes "555-123-45".
            If (childContactItem.PhoneNumber.Length > 10) Then
                childContactItem.PhoneNumber = childContactItem.PhoneNumber.Trim().Substring(0, 10)
            End If

            childContactItem.AlternativePhoneNumber = row("AltPhoneNum").ToString().Trim()
            If (childContactItem.AlternativePhoneNumber.Length > 10) Then
                childContactItem.AlternativePhoneNumber = childContactItem.AlternativePhoneNumber.Trim().Substring(0, 10)
            End If

            childContactItem.Email = row("EmailAdd").ToString().Trim()
            childContactItem.AlternativeEmail = row("AltEmailAdd").ToString().Trim()
            ' The first row of a campus creates its buffer; later rows of the same campus append
            ' to it.
            If schoolLevelFiles.ContainsKey(childContactItem.School) Then
                AddStudent(childContactItem, schoolLevelFiles(childContactItem.School))
            Else
                schoolLevelFiles.Add(childContactItem.School, New StringBuilder(10000))
                AddStudent(childContactItem, schoolLevelFiles(childContactItem.School))
            End If
        Next

        Dim fi As New FileInfo(_childFileName)
        Dim parentDir = fi.DirectoryName
        ' Only the trailing extension is removed: "kids.txt" gives "kids_" and per-school files
        ' such as "kids_12.txt"; a name with no extension keeps its whole name.
        Dim fileNameBase As String = Path.GetFileNameWithoutExtension(fi.Name).Trim() & "_"
        ' The per-school steps share 45% of the base between campuses. With base 25 and 3
        ' campuses, each file adds CInt(3.75) = 4. With no rows there is no per-school step.
        If schoolLevelFiles.Count > 0 Then incrementMultiplier = CDec(0.45 / schoolLevelFiles.Count)
        ' Collects every campus buffer so the main file holds the same rows as the per-campus
        ' files.
        Dim stb As New StringBuilder(1000000)
        ' Records which per-campus file names have already been created during this run.
        Dim writtenCodes As New HashSet(Of String)

        For Each kvp As KeyValuePair(Of String, StringBuilder) In schoolLevelFiles
            ' The file suffix is the CampusCode text before its first hyphen, so "12-North" gives
            ' "12"; a code with no hyphen is used whole. Codes sharing a prefix share one file.
            Dim schoolCode As String = kvp.Key.Split("-"c)(0).Trim()
            ' fi.Extension keeps the leading dot, so "kids.txt" with code "12" gives
            ' "kids_12.txt".
            Dim filename = fileNameBase & schoolCode & fi.Extension
            ' Each campus adds its share of the base. With base 50 and 2 campuses, 50 × 0.225 =
            ' 11.25, so CInt adds 11 per file.
            _progressValue += CInt(_progressBaseSize * incrementMultiplier)
            UpdateProgress("Writing " & filename & " to disk")
            Application.DoEvents()

            ' The first campus with a given prefix overwrites any file left from an earlier run;
            ' later campuses with the same prefix append to it.
            If writtenCodes.Add(schoolCode) Then
                SaveDataToFile(parentDir.Trim() & "\" & filename, kvp.Value.ToString)
            Else
                File.AppendAllText(parentDir.Trim() & "\" & filename, kvp.Value.ToString)
            End If
            stb.Append(kvp.Value.ToString())
        Next

        'This will write the entire export file for all children
        SaveDataToFile(_childFileName, stb.ToString())

        UpdateProgress("Writing child data to file www")
    End Sub

    ''' <summary>
    ''' Writes one child line with 11 fields, each in double quotes: ID, first name, last name,
    ''' phone, campus, language, alternate phone, email, alternate email, grade and gender. The line
    ''' ends with Environment.NewLine.
    ''' </summary>
    Private Sub AddStudent(ByRef student As StudentContactItem, ByRef outputStr As StringBuilder)
        outputStr.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}"",""{9}"",""{10}""{11}",
                                                                student.StudentId,
                                                                student.FirstName,
                                                                student.LastName,
                                                                student.PhoneNumber,
                                                                student.School,
                                                                student.Language,
                                                                student.AlternativePhoneNumber,
                                                                student.Email,
                                                                student.AlternativeEmail,
                                                                student.Grade,
                                                                student.Gender,
                                                                Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Runs the child stored procedure for the current user. Callers read only the first table of
    ''' the returned DataSet.
    ''' </summary>
    Private Function GetChildDataSet() As DataSet
        Try
            Using sqlcmd As New SqlClient.SqlCommand
                Dim sqlResult As DataSet = New DataSet
                Using conn As New SqlClient.SqlConnection(_dbConnectionString)
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.CommandType = CommandType.StoredProcedure
                    sqlcmd.CommandText = "SchoolMessenger_ChildInformation"
                    ' The user ID passed at startup is the only parameter, so the procedure
                    ' decides which rows this user can export.
                    sqlcmd.Parameters.AddWithValue("@ZalnevelUserID", _userId)

                    Using sda As New SqlClient.SqlDataAdapter(sqlcmd)
                        sda.Fill(sqlResult)
                    End Using
                    conn.Close()
                End Using
                Return sqlResult
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same field mapping, gender default and phone truncation as ProcessChildDataByFile,
    ''' but appends into a single buffer in query row order.
    ''' </summary>
    Private Function ProcessChildData(dataSet As DataSet) As StringBuilder
        Try
            Dim stb As New StringBuilder(2007000)
            Dim childContactItem As New StudentContactItem

            For Each row As DataRow In dataSet.Tables(0).Rows
                childContactItem.StudentId = row("StudentID").ToString().Trim()
                childContactItem.FirstName = row("FirstName").ToString().Trim()
                childContactItem.LastName = row("LastName").ToString().Trim()
                childContactItem.Gender = row("Gender").ToString().Trim()
                If (childContactItem.Gender.Trim().Length = 0) Then
                    childContactItem.Gender = "U"
                End If
                childContactItem.School = row("CampusCode").ToString().Trim()
                childContactItem.PhoneNumber = row("PhoneNum").ToString().Trim()
                If (childContactItem.PhoneNumber.Length > 10) Then
                    childContactItem.PhoneNumber = childContactItem.PhoneNumber.Trim().Substring(0, 10)
                End If

                childContactItem.AlternativePhoneNumber = row("AltPhoneNum").ToString().Trim()
                If (childContactItem.AlternativePhoneNumber.Length > 10) Then
                    childContactItem.AlternativePhoneNumber = childContactItem.AlternativePhoneNumber.Trim().Substring(0, 10)
                End If

                childContactItem.Email = row("EmailAdd").ToString().Trim()
                childContactItem.AlternativeEmail = row("AltEmailAdd").ToString().Trim()

                stb.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}"",""{9}"",""{10}""{11}",
                                                                childContactItem.StudentId,
                                                                childContactItem.FirstName,
                                                                childContactItem.LastName,
                                                                childContactItem.PhoneNumber,
                                                                childContactItem.School,
                                                                childContactItem.Language,
                                                                childContactItem.AlternativePhoneNumber,
                                                                childContactItem.Email,
                                                                childContactItem.AlternativeEmail,
                                                                childContactItem.Grade,
                                                                childContactItem.Gender,
                                                                Environment.NewLine)
            Next
            Return stb
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Employee Data"

    ''' <summary>
    ''' Follows the same steps as ProcessChildExport, but its Catch only rethrows and leaves the
    ''' progress UI for the caller's Finally to reset.
    ''' </summary>
    Private Sub ProcessEmployeeExport()
        Dim allEmployeeData As StringBuilder
        Dim employeeData As DataSet
        Try
            If _employeeFileName.Trim.Length = 0 Then Exit Sub
            _progressValue += _progressBaseSize
            UpdateProgress("Obtaining employee data")
            employeeData = GetEmployeeDataSet()
            _progressValue += CInt(_progressBaseSize * 0.5)
            If Me.CkbEmployee.CheckState = CheckState.Checked Then
                ProcessEmployeeDataByFile(employeeData)
            Else
                UpdateProgress("Processing employee data")
                allEmployeeData = ProcessEmployeeData(employeeData)
                _progressValue += CInt(_progressBaseSize * 0.25)
                UpdateProgress("Writing employee data to file")
                ' With both exports at base 25, the child export ends at 49; this export then adds
                ' 25, 12, 6, 6 and CInt(6.25) - 5 = 1, reaching 99 before the caller sets 100.
                _progressValue += CInt(_progressBaseSize * 0.25)
                SaveDataToFile(_employeeFileName, allEmployeeData.ToString)
                _progressValue += (CInt(_progressBaseSize * 0.25) - 5)
            End If
            UpdateProgress("Employee Data Export Complete")
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Groups the staff rows by full CampusCode, then writes per-prefix files and the combined main
    ''' file, using the same naming, overwrite-then-append rule and progress split as
    ''' ProcessChildDataByFile.
    ''' </summary>
    Private Sub ProcessEmployeeDataByFile(ds As DataSet)
        Dim schoolLevelFiles As New Dictionary(Of String, StringBuilder)

        UpdateProgress("Processing Staff Data")

        ' One item is reused for every row, and all of its assigned fields are overwritten before
        ' the row is formatted.
        Dim employeeContactItem As New StaffContactItem
        Dim incrementMultiplier As Decimal

        For Each row As DataRow In ds.Tables(0).Rows
            employeeContactItem.StaffId = row("EmployeeID").ToString().Trim()
            employeeContactItem.FirstName = row("FirstName").ToString().Trim()
            employeeContactItem.LastName = row("LastName").ToString().Trim()
            employeeContactItem.School = row("CampusCode").ToString().Trim()
            employeeContactItem.PhoneNumber = row("PhoneNum").ToString().Trim()
            ' Phone numbers longer than 10 characters keep only their first 10 characters.
            If (employeeContactItem.PhoneNumber.Length > 10) Then
                employeeContactItem.PhoneNumber = employeeContactItem.PhoneNumber.Trim().Substring(0, 10)
            End If

            employeeContactItem.AlternativePhoneNumber = row("AltPhoneNum").ToString().Trim()
            If (employeeContactItem.AlternativePhoneNumber.Length > 10) Then
                employeeContactItem.AlternativePhoneNumber = employeeContactItem.AlternativePhoneNumber.Trim().Substring(0, 10)
            End If

            employeeContactItem.Email = row("EmailAdd").ToString().Trim()
            employeeContactItem.AlternativeEmail = row("AltEmailAdd").ToString().Trim()

            If schoolLevelFiles.ContainsKey(employeeContactItem.School) Then
                AddStaff(employeeContactItem, schoolLevelFiles(employeeContactItem.School))
            Else
                schoolLevelFiles.Add(employeeContactItem.School, New StringBuilder(10000))
                AddStaff(employeeContactItem, schoolLevelFiles(employeeContactItem.School))
            End If
        Next

        Dim fi As New FileInfo(_employeeFileName)
        Dim parentDir = fi.DirectoryName
        Dim fileNameBase As String = Path.GetFileNameWithoutExtension(fi.Name).Trim() & "_"
        ' Same split and file names as the child export: 45% of the base shared between campuses.
        If schoolLevelFiles.Count > 0 Then incrementMultiplier = CDec(0.45 / schoolLevelFiles.Count)
        Dim stb As New StringBuilder(1000000)
        Dim writtenCodes As New HashSet(Of String)

        For Each kvp As KeyValuePair(Of String, StringBuilder) In schoolLevelFiles
            ' The text before the first hyphen names the file, so campuses sharing that prefix
            ' share one file.
            Dim schoolCode As String = kvp.Key.Split("-"c)(0).Trim()
            Dim filename = fileNameBase & schoolCode & fi.Extension

            _progressValue += CInt(_progressBaseSize * incrementMultiplier)
            UpdateProgress("Writing " & filename & " to disk")
            Application.DoEvents()

            ' The first campus with a prefix creates or overwrites its file; later campuses with
            ' the same prefix append to it.
            If writtenCodes.Add(schoolCode) Then
                SaveDataToFile(parentDir.Trim() & "\" & filename, kvp.Value.ToString)
            Else
                File.AppendAllText(parentDir.Trim() & "\" & filename, kvp.Value.ToString)
            End If

            stb.Append(kvp.Value.ToString())
        Next

        SaveDataToFile(_employeeFileName, stb.ToString())

    End Sub

    ''' <summary>
    ''' Writes one staff line with 10 quoted fields. The last name comes before the first name,
    ''' unlike the child format, and position title comes between language and alternate phone.
    ''' There is no gender field.
    ''' </summary>
    Private Sub AddStaff(ByRef staff As StaffContactItem, ByRef outputStr As StringBuilder)
        outputStr.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}"",""{9}""{10}",
                                                                staff.StaffId,
                                                                staff.LastName,
                                                                staff.FirstName,
                                                                staff.PhoneNumber,
                                                                staff.School,
                                                                staff.Language,
                                                                staff.PositionTitleCode,
                                                                staff.AlternativePhoneNumber,
                                                                staff.Email,
                                                                staff.AlternativeEmail,
                                                                Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Runs the employee stored procedure for the current user. Callers read only the first table
    ''' of the returned DataSet.
    ''' </summary>
    Private Function GetEmployeeDataSet() As DataSet
        Try
            Using sqlcmd As New SqlClient.SqlCommand
                Dim sqlResult As DataSet = New DataSet
                Using conn As New SqlClient.SqlConnection(_dbConnectionString)
                    conn.Open()
                    sqlcmd.Connection = conn
                    sqlcmd.CommandType = CommandType.StoredProcedure
                    sqlcmd.CommandText = "SchoolMessenger_EmployeeInformation"
                    sqlcmd.Parameters.AddWithValue("@ZalnevelUserID", _userId)

                    Using sda As New SqlClient.SqlDataAdapter(sqlcmd)
                        sda.Fill(sqlResult)
                    End Using
                    conn.Close()
                End Using
                Return sqlResult
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same mapping and 10-character phone limit as ProcessEmployeeDataByFile, but writes
    ''' every row into one buffer in query order.
    ''' </summary>
    Private Function ProcessEmployeeData(dataSet As DataSet) As StringBuilder
        Try
            Dim stb As New StringBuilder(100000)
            Dim staffContactItem As New StaffContactItem

            For Each row As DataRow In dataSet.Tables(0).Rows
                staffContactItem.StaffId = row("EmployeeID").ToString().Trim()
                staffContactItem.FirstName = row("FirstName").ToString().Trim()
                staffContactItem.LastName = row("LastName").ToString().Trim()
                staffContactItem.School = row("CampusCode").ToString().Trim()

                staffContactItem.PhoneNumber = row("PhoneNum").ToString().Trim()
                If (staffContactItem.PhoneNumber.Length > 10) Then
                    staffContactItem.PhoneNumber = staffContactItem.PhoneNumber.Trim().Substring(0, 10)
                End If

                staffContactItem.AlternativePhoneNumber = row("AltPhoneNum").ToString().Trim()
                If (staffContactItem.AlternativePhoneNumber.Length > 10) Then
                    staffContactItem.AlternativePhoneNumber = staffContactItem.AlternativePhoneNumber.Trim().Substring(0, 10)
                End If

                staffContactItem.Email = row("EmailAdd").ToString().Trim()
                staffContactItem.AlternativeEmail = row("AltEmailAdd").ToString().Trim()

                stb.AppendFormat("""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}"",""{8}"",""{9}""{10}",
                                                                staffContactItem.StaffId,
                                                                staffContactItem.LastName,
                                                                staffContactItem.FirstName,
                                                                staffContactItem.PhoneNumber,
                                                                staffContactItem.School,
                                                                staffContactItem.Language,
                                                                staffContactItem.PositionTitleCode,
                                                                staffContactItem.AlternativePhoneNumber,
                                                                staffContactItem.Email,
                                                                staffContactItem.AlternativeEmail,
                                                                Environment.NewLine)
            Next
            Return stb
        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Reads the database-level extended property named VER and returns it as a Version. If the
    ''' property is absent, it returns 0.0.
    ''' </summary>
    Private Function GetDatabaseVersion() As Version
        Try
            Dim returnValue = New Version
            Using setupConnection As New SqlClient.SqlConnection(_dbConnectionString),
                  getVersion As New SqlClient.SqlCommand("SELECT value FROM fn_listextendedproperty('VER', default, default, default, default, default, default )", setupConnection)
                setupConnection.Open()

                getVersion.CommandType = CommandType.Text
                Dim sqlResult = getVersion.ExecuteScalar()
                If sqlResult IsNot Nothing Then
                    Dim versionString = sqlResult.ToString
                    ' A Version parsed from three parts has revision -1 and would rank below
                    ' "10.2.4721.0", so "10.2.4721" is padded to "10.2.4721.0" to compare as
                    ' equal.
                    If versionString.Split("."c).Length = 3 Then versionString &= ".0"
                    returnValue = New Version(versionString)
                End If
                setupConnection.Close()
            End Using

            Return returnValue
        Catch
            Throw
        End Try
    End Function

#Region "Overrides"
    ''' <summary>
    ''' The two lock message codes are handled here and are not passed to the base class; every
    ''' other message gets default handling.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = &H8250& Then
            ' Created once with this form's Name and kept, so the unlock branch can restore the
            ' same forms later.
            If _formLoop Is Nothing Then _formLoop = New LockScreenHelper.FormIterate(Me.Name)
            ' The size this returns sets the splash size in LockExtra.
            maxSize = _formLoop.RepositionOpenForms()
            ' LockExtra runs through Invoke, which is synchronous on the UI thread.
            Me.Invoke(New MethodInvoker(AddressOf LockExtra))
        ElseIf m.Msg = &H8750& Then
            ' Closing and releasing the splash returns control from its ShowDialog call in
            ' LockExtra, and clearing isLocked allows a later lock.
            If lockScreen IsNot Nothing Then
                lockScreen.Close()
                lockScreen.Dispose()
                lockScreen = Nothing
                isLocked = False
            End If
            ' Puts the other open forms back where RepositionOpenForms found them.
            _formLoop.RestoreOpenFormPositions()
        Else
            MyBase.WndProc(m)
        End If

    End Sub

    Private Sub LockExtra()
        ' The flag stops a repeated lock message from opening a second splash while one is already
        ' showing.
        If Not isLocked Then
            isLocked = True
            ' The splash is made 150 pixels wider and 40 pixels taller than the size returned by
            ' RepositionOpenForms.
            maxSize.Width += 150
            maxSize.Height += 40
            lockScreen = New LockScreenHelper.LockSplash(Me, maxSize)
            ' ShowDialog blocks here until the unlock branch of WndProc closes the splash, keeping
            ' the form unusable while locked.
            lockScreen.ShowDialog(Me)
        End If
    End Sub

#End Region
End Class
