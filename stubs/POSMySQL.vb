' Stand-in for the maker's POSMySQL library, which can't be had here: only the members that StReports uses.
Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim ResultData As New DataTable
            Using Adapter As New MySqlDataAdapter(strSQL, objCnn)
                Adapter.Fill(ResultData)
            End Using
            Return ResultData
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Using Command As New MySqlCommand(strSQL, objCnn)
                Command.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace

Namespace POSMySQL.GlobalFunctions
    Public Class MyDateTime
    End Class

    Public Class FormatText
    End Class
End Namespace
