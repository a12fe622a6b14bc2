Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSDBSQLFront
    Public Class POSUtilSQL
        ''' <summary>
        ''' The database server's current date and time.
        ''' </summary>
        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DateTime
            ' Takes the time from the database server's NOW(), not the local clock, and reads the
            ' single row's CurrentDateTime column.
            Return dbUtil.List("Select NOW() AS CurrentDateTime", objCnn, Nothing).Rows(0)("CurrentDateTime")
        End Function
    End Class
End Namespace
