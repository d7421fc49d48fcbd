''' <summary>
''' Holds one student's contact record, including grade and gender, as plain settable string
''' properties; each starts as an empty string, so an unassigned field reads as empty, not Nothing.
''' </summary>
Public Class StudentContactItem
    Public Property StudentId As String = ""
    Public Property FirstName As String = ""
    Public Property LastName As String = ""
    Public Property PhoneNumber As String = ""
    Public Property School As String = ""
    Public Property Language As String = ""
    Public Property AlternativePhoneNumber As String = ""
    Public Property Email As String = ""
    Public Property AlternativeEmail As String = ""
    Public Property Grade As String = ""
    Public Property Gender As String = ""
End Class
