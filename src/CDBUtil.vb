Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl
    ''' <summary>
    ''' Database access of the point-of-sale system: runs SQL on the caller's connection and, where given, its transaction.
    ''' </summary>
    Public Class CDBUtil
        Public Function List(ByVal sqlString As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(New MySqlCommand(sqlString, objCnn, objTrans))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns the number of rows affected.
        ''' </summary>
        Public Function sqlExecute(ByVal sqlString As String, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer
            Using cmd As New MySqlCommand(sqlString, objCnn, objTrans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
