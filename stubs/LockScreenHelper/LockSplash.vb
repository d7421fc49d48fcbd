' Stand-in for the maker's LockScreenHelper library (not available): the splash that covers the
' program while the host holds it locked.
Public Class LockSplash
    Inherits Form

    Public Sub New(owner As Form, size As Size)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.Size = size
        Me.Location = New Point(owner.Left - (size.Width - owner.Width) \ 2, owner.Top - (size.Height - owner.Height) \ 2)
        Me.Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                        .Text = owner.Text & " is locked."})
    End Sub
End Class
