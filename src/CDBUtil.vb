Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    ' Runs SQL on the caller's open connection.
    Public Class CDBUtil

        ''' <summary>
        ''' The caller passes an open connection; if it were closed, DbDataAdapter.Fill would open
        ''' it and close it again after reading.
        ''' </summary>
        Public Function List(ByVal SqlStr As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim resultDT As New DataTable
            Dim objAdapter As New MySqlDataAdapter(SqlStr, objCnn)
            objAdapter.Fill(resultDT)
            Return resultDT
        End Function

        ''' <summary>
        ''' The statement runs with no parameters, and its affected row count is discarded.
        ''' </summary>
        Public Sub sqlExecute(ByVal SqlStr As String, ByVal objCnn As MySqlConnection)
            Dim objCmd As New MySqlCommand(SqlStr, objCnn)
            objCmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
