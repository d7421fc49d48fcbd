' Stand-in for the maker's LockScreenHelper library (not available): gathers the program's open
' forms onto one form while the host locks the program, and puts them back on unlock.
Imports System.Reflection

Public Class FormIterate
    Private ReadOnly _formName As String
    Private ReadOnly _positions As New Dictionary(Of Form, Point)

    Public Sub New(formName As String)
        _formName = formName
    End Sub

    ''' <summary>
    ''' Remembers where each open form stands (once until the next restore), moves them onto the
    ''' named form and returns the size of the largest.
    ''' </summary>
    Public Function RepositionOpenForms() As Size
        Dim forms As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f IsNot LockSplash).ToList()
        Dim target As Form = forms.Find(Function(f) f.Name = _formName)
        Dim largest As New Size
        For Each f As Form In forms
            If Not _positions.ContainsKey(f) Then _positions(f) = f.Location
            If target IsNot Nothing Then MoveTo(f, target.Location)
            largest = New Size(Math.Max(largest.Width, f.Width), Math.Max(largest.Height, f.Height))
        Next
        Return largest
    End Function

    Public Sub RestoreOpenFormPositions()
        For Each kvp As KeyValuePair(Of Form, Point) In _positions
            If Not kvp.Key.IsDisposed Then MoveTo(kvp.Key, kvp.Value)
        Next
        _positions.Clear()
    End Sub

    Private Shared Sub MoveTo(f As Form, location As Point)
        f.Location = location
        ' Mono's X11 driver can leave a shown form's bounds at the old place after a move; reading
        ' them back from the window keeps Location true.
        GetType(Control).GetMethod("UpdateBounds", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, Type.EmptyTypes, Nothing).Invoke(f, Nothing)
    End Sub
End Class
