''' <summary>
''' Drives one run that dumps the open forms before locking, twice while locked and once after
''' unlocking, then compares each form's bounds across those four dumps.
''' </summary>
Public Class LockTests
    Private Shared Function Bounds(view As String, form As String) As String
        Dim at As Integer = view.IndexOf("form " & form & " True {")
        ' Returns the text from just after the opening brace through the closing one, so "form
        ' Form True {X=10,Y=10,Width=300,Height=200}" gives "X=10,Y=10,Width=300,Height=200}"; a
        ' form not listed with True gives Nothing.
        Return If(at < 0, Nothing, view.Substring(at, view.IndexOf("}"c, at) - at + 1).Split("{"c)(1))
    End Function

    <Fact>
    Public Sub LockCoversTheWindowOnceAndUnlockPutsTheFormsBack()
        Dim views As String() = Run(NewFolder(), "extra;forms;post 8250;forms;post 8250;forms;post 8750;forms;click BtnClose").
            Split(New String() {"form FrmSchoolMessenger"}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) "form FrmSchoolMessenger" & v).ToArray()

        Assert.Equal("X=10,Y=10,Width=300,Height=200}", Bounds(views(0), "Form"))
        For Each locked As String In {views(1), views(2)}
            Dim main As String = Bounds(locked, "FrmSchoolMessenger")
            ' While locked, the extra form takes the main form's X and Y but keeps its own 300 by
            ' 200 size.
            Assert.Equal(main.Substring(0, main.IndexOf(",W")) & ",Width=300,Height=200}", Bounds(locked, "Form"))
            Assert.EndsWith(",Width=680,Height=375}", Bounds(locked, "LockSplash"))
            ' Splitting on the name and subtracting one counts the splashes, so the repeated lock
            ' step must add none.
            Assert.Equal(1, locked.Split(New String() {"LockSplash"}, StringSplitOptions.None).Length - 1)
        Next
        Assert.Null(Bounds(views(3), "LockSplash"))
        Assert.Equal("X=10,Y=10,Width=300,Height=200}", Bounds(views(3), "Form"))
    End Sub
End Class
