''' <summary>
''' Drives the program's form through the test driver with steps separated by semicolons. It then
''' checks the files written, the dialog texts echoed in the output, the activity_log table, and the
''' settings that a later run with the same home folder reads back. Tests that change rows of the
''' shared database put them back in Finally, so the expected lines below hold for every test.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' Expected export lines, every field quoted. Amy and Cal are on campus 12-North and Ben on
    ''' 14-South; among the employees, Gina is on 12-North and Hank on 14-South.
    ''' </summary>
    Private Const Amy As String = """S1001"",""Amy"",""Adams"",""5551234567"",""12-North"","""",""5559876543"",""amy.parent@example.org"",""amy.alt@example.org"","""",""F"""
    Private Const Ben As String = """S1002"",""Ben"",""Brown"",""5551234567"",""14-South"","""","""",""ben.parent@example.org"","""","""",""U"""
    Private Const Cal As String = """S1003"",""Cal"",""Clark"",""5552223333"",""12-North"","""","""",""cal.parent@example.org"","""","""",""M"""
    Private Const Gina As String = """E100"",""Green"",""Gina"",""5556667777"",""12-North"","""","""","""",""gina.green@example.org"","""""
    Private Const Hank As String = """E101"",""Hill"",""Hank"",""5558889999"",""14-South"","""","""",""5550001111"",""hank.hill@example.org"",""hank@example.net"""

    ''' <summary>
    ''' Splitting on line feeds with empty entries removed drops the final newline, so a file yields
    ''' exactly its rows; a carriage return before each line feed would stay at the end of its line.
    ''' </summary>
    Private Shared Function Lines(file As String) As String()
        Return IO.File.ReadAllText(file).Split(New Char() {ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub ChildrenAreExportedToOneFileOrOnePerSchool()
        Dim folder As String = NewFolder()
        Dim kids As String = Path.Combine(folder, "kids.txt")
        ' Answering No to the first confirmation writes nothing; the second click, answered Yes
        ' and then OK on the completion box, writes kids.txt alone.
        Dim output As String = Run(NewFolder(), $"text TBoxChildPath {kids};click BtnExport;answer No;click BtnExport;answer Yes;answer OK;click BtnClose")
        Assert.Contains("message [Begin Export] Process and export only Child information to kids.txt?", output)
        Assert.Equal({Amy, Ben, Cal}, Lines(kids))
        Assert.Single(Directory.GetFiles(folder))

        output = Run(NewFolder(), $"text TBoxChildPath {kids};check CkbChildren;click BtnExport;answer Yes;answer OK;click BtnClose")
        Assert.Contains("A child files will also be created for each school.", output)
        ' With per-school files checked, the combined file comes out grouped by school, Amy and
        ' Cal of 12-North before Ben, while the unchecked run kept Amy, Ben, Cal.
        Assert.Equal({Amy, Cal, Ben}, Lines(kids))
        ' A school file takes the main name plus "_" and the campus code's text before the hyphen:
        ' "12-North" gives kids_12.txt.
        Assert.Equal({Amy, Cal}, Lines(Path.Combine(folder, "kids_12.txt")))
        Assert.Equal({Ben}, Lines(Path.Combine(folder, "kids_14.txt")))
        ' kids.txt is rewritten in place, so the folder holds it and the two school files and
        ' nothing more.
        Assert.Equal(3, Directory.GetFiles(folder).Length)

        ' A campus code with no hyphen names its file in full.
        Scalar("UPDATE schools SET campus_code = '14' WHERE school_id = 2")
        Try
            folder = NewFolder()
            Run(NewFolder(), $"text TBoxChildPath {folder}/kids.txt;check CkbChildren;click BtnExport;answer Yes;answer OK;click BtnClose")
            Assert.Equal({Ben.Replace("14-South", "14")}, Lines(Path.Combine(folder, "kids_14.txt")))
        Finally
            ' Restoring the code keeps the constants above true for the other tests.
            Scalar("UPDATE schools SET campus_code = '14-South' WHERE school_id = 2")
        End Try
    End Sub

    <Fact>
    Public Sub EmployeesAreExportedToOneFileOrOnePerSchool()
        Dim folder As String = NewFolder()
        Dim staff As String = Path.Combine(folder, "staff.csv")
        Run(NewFolder(), $"text TBoxEmployeePath {staff};click BtnExport;answer Yes;answer OK;click BtnClose")
        Assert.Equal({Gina, Hank}, Lines(staff))

        Dim output As String = Run(NewFolder(), $"text TBoxEmployeePath {staff};check CkbEmployee;click BtnExport;answer Yes;answer OK;click BtnClose")
        Assert.Contains("A employee files will also be created for each school.", output)
        Assert.Equal({Gina}, Lines(Path.Combine(folder, "staff_12.csv")))
        Assert.Equal({Hank}, Lines(Path.Combine(folder, "staff_14.csv")))
        ' The combined staff file keeps Gina then Hank whether or not school files are made.
        Assert.Equal({Gina, Hank}, Lines(staff))

        ' Campuses whose codes share the text before the hyphen share one file.
        Scalar("UPDATE schools SET campus_code = '12-South' WHERE school_id = 2")
        Try
            folder = NewFolder()
            Run(NewFolder(), $"text TBoxEmployeePath {folder}/staff.csv;check CkbEmployee;click BtnExport;answer Yes;answer OK;click BtnClose")
            ' Hank's line carries the changed code, and he joins Gina in staff_12.csv because
            ' "12-South" and "12-North" both start with "12".
            Assert.Equal({Gina, Hank.Replace("14-South", "12-South")}, Lines(Path.Combine(folder, "staff_12.csv")))
        Finally
            Scalar("UPDATE schools SET campus_code = '14-South' WHERE school_id = 2")
        End Try
    End Sub

    <Fact>
    Public Sub AnExportIsLoggedTrackedAndItsSettingsSaved()
        Dim home As String = NewFolder()
        Dim folder As String = NewFolder()
        Dim before As Integer = CInt(Scalar("SELECT count(*) FROM activity_log"))
        ' Both paths are set but only the employee per-school box is checked, so the confirmation
        ' names both files and mentions only employee school files.
        Dim output As String = Run(home, $"text TBoxChildPath {folder}/kids.txt;text TBoxEmployeePath {folder}/staff.txt;check CkbEmployee;click BtnExport;answer Yes;answer OK;click BtnClose")

        Assert.Contains("message [Begin Export] Process and export Child information to kids.txt and Employee information to staff.txt?", output)
        Assert.Contains("An employee file will also be created for each school.", output)
        Assert.Contains("ExtraTracking: BAM 5012, extra 40, school 1, user Ann Admin, version 1.0.0.0", output)
        Assert.Contains("message [Export] Export has been successfully completed", output)
        ' One export adds exactly one activity_log row; the next check reads the newest row for
        ' user 1, school 1 and the combined message.
        Assert.Equal(before + 1, CInt(Scalar("SELECT count(*) FROM activity_log")))
        Assert.Equal(1, CInt(Scalar("SELECT count(*) FROM activity_log WHERE log_id = (SELECT max(log_id) FROM activity_log) AND user_id = @User AND school_id = @School AND message = @Message",
                                    "@User", 1, "@School", 1, "@Message", "Exported Child/Employee information[Ann Admin]")))
        ' A second run in the same home folder shows the saved paths and check states, with child
        ' files off because only the employee box was checked.
        Assert.Contains($"child={folder}/kids.txt employee={folder}/staff.txt childFiles=False employeeFiles=True", Run(home, "state;click BtnClose"))
    End Sub

    <Fact>
    Public Sub AFailedExportReportsItsPartSkipsTheRestAndSavesNothing()
        Dim home As String = NewFolder()
        Dim folder As String = NewFolder()
        ' The child path's folder "missing" does not exist, so the child part fails; the employee
        ' file is then never written even though its path is valid.
        Dim output As String = Run(home, $"text TBoxChildPath {folder}/missing/kids.txt;text TBoxEmployeePath {folder}/staff.txt;click BtnExport;answer Yes;answer OK;click BtnClose")

        Assert.Contains("message [Exporting File] Child Export Error: ", output)
        Assert.Empty(Directory.GetFiles(folder))
        ' Nothing was saved: a later run in the same home folder starts with both paths empty.
        Assert.Contains("child= employee= childFiles=False", Run(home, "state;click BtnClose"))
    End Sub

    <Fact>
    Public Sub ADatabaseOlderThanTheMinimumRefusesTheStart()
        ' The database version is set one below the minimum, and the message shows both versions
        ' with four parts, 10.2.4720.0 against 10.2.4721.0.
        Scalar("UPDATE extended_properties SET value = '10.2.4720' WHERE name = 'VER'")
        Try
            Dim output As String = Run(NewFolder(), "answer OK")
            Assert.Contains("Your current database version is 10.2.4720.0.  The application requires a minimum database version of 10.2.4721.0", output)
            ' The only step answers the error box; "window shown: False" means the main form never
            ' reached Shown.
            Assert.Contains("window shown: False", output)
        Finally
            ' Resetting the version lets the other tests start the program.
            Scalar("UPDATE extended_properties SET value = '10.2.4721' WHERE name = 'VER'")
        End Try
    End Sub
End Class
