''' <summary>
''' Holds one staff member's contact record as plain settable string properties, each starting as an
''' empty string so that a field never assigned reads as empty rather than Nothing.
''' </summary>
Public Class StaffContactItem
    Public Property StaffId As String = ""
    Public Property LastName As String = ""
    Public Property FirstName As String = ""
    Public Property PhoneNumber As String = ""
    Public Property School As String = ""
    Public Property Language As String = ""
    Public Property PositionTitleCode As String = ""
    Public Property AlternativePhoneNumber As String = ""
    Public Property Email As String = ""
    Public Property AlternativeEmail As String = ""
End Class
