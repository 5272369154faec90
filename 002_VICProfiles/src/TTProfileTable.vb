Namespace Global.vicCmdProcessor
    ''' <summary>
    ''' The running profile table of a SAPROFILE command: one row per parameter, split into
    ''' ProfileType, FieldName and FieldValue.
    ''' </summary>
    Public Class TTProfileTable
        Private ProfileTable As DataTable

        ''' <summary>
        ''' Makes the table empty, with its columns defined.
        ''' </summary>
        Public Sub BuildTTProfileTable()
            ProfileTable = New DataTable("TTProfile")
            ProfileTable.Columns.Add("ProfileType", GetType(String))
            ProfileTable.Columns.Add("FieldName", GetType(String))
            ProfileTable.Columns.Add("FieldValue", GetType(String))
        End Sub

        Public Function GetTTProfileTable() As DataTable
            Return ProfileTable
        End Function
    End Class
End Namespace
