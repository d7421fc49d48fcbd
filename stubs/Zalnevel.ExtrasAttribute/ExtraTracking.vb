' Stand-in for the maker's Zalnevel.ExtrasAttribute library (not available). The lookups and the
' activity log read and write the Zalnevel database; the maker's usage-tracking service is not
' rebuilt: PostExtraTrackingRecord only writes its record to standard output.
Public Enum ActivityCode
    Misc_Utility
End Enum

Public Class ExtraTracking
    Public Shared Function GetMinVersionOfExtra(extraId As Integer, connectionString As String) As String
        Return CStr(Execute("SELECT min_version FROM extras WHERE extra_id = @ExtraID", connectionString, "@ExtraID", extraId))
    End Function

    Public Shared Function GetZalnevelUserName(userId As Integer, connectionString As String) As String
        Return CStr(Execute("SELECT user_name FROM users WHERE user_id = @UserID", connectionString, "@UserID", userId))
    End Function

    Public Shared Function GetBAMId(schoolId As Integer, connectionString As String) As Integer
        Return CInt(Execute("SELECT bam_id FROM schools WHERE school_id = @SchoolID", connectionString, "@SchoolID", schoolId))
    End Function

    Public Shared Function PostExtraTrackingRecord(bamId As Integer, extraId As Integer, schoolId As Integer, userName As String,
                                                   note1 As String, note2 As String, version As String) As Boolean
        Console.WriteLine("ExtraTracking: BAM {0}, extra {1}, school {2}, user {3}, version {4}", bamId, extraId, schoolId, userName, version)
        Return True
    End Function

    Public Shared Sub LogToZalnevel(code As ActivityCode, number1 As Integer, number2 As Integer, userId As Integer, schoolId As Integer,
                                    message As String, connectionString As String)
        Execute("INSERT INTO activity_log (activity_code, number1, number2, user_id, school_id, message) " &
                "VALUES (@Code, @Number1, @Number2, @UserID, @SchoolID, @Message)", connectionString,
                "@Code", CInt(code), "@Number1", number1, "@Number2", number2, "@UserID", userId, "@SchoolID", schoolId, "@Message", message)
    End Sub

    ''' <summary>Runs the text with the given name/value pairs as parameters; returns the first value read, if any.</summary>
    Private Shared Function Execute(sql As String, connectionString As String, ParamArray nameValues() As Object) As Object
        Using conn As New SqlConnection(connectionString), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
