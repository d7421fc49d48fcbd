' Stand-in for the maker's LockScreenHelper library (not available): gathers the program's open
' forms onto one form while the host locks the program, and puts them back on unlock.
Public Class FormIterate
    Private ReadOnly _formName As String
    Private ReadOnly _positions As New Dictionary(Of Form, Point)

    Public Sub New(formName As String)
        _formName = formName
    End Sub

    ''' <summary>
    ''' Remembers where each open form stands (once until the next restore), moves them onto
    ''' the named form and returns the size of the largest.
    ''' </summary>
    Public Function RepositionOpenForms() As Size
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            If TypeOf f IsNot LockSplash Then forms.Add(f)
        Next
        Dim target As Form = forms.Find(Function(f) f.Name = _formName)
        Dim largest As New Size
        For Each f As Form In forms
            If Not _positions.ContainsKey(f) Then _positions(f) = f.Location
            If target IsNot Nothing Then f.Location = target.Location
            largest.Width = Math.Max(largest.Width, f.Width)
            largest.Height = Math.Max(largest.Height, f.Height)
        Next
        Return largest
    End Function

    Public Sub RestoreOpenFormPositions()
        For Each kvp As KeyValuePair(Of Form, Point) In _positions
            If Not kvp.Key.IsDisposed Then kvp.Key.Location = kvp.Value
        Next
        _positions.Clear()
    End Sub
End Class
