' Stand-in for the maker's POSMySQL library, which can't be had: CDBUtil runs SQL on the
' caller's MySqlConnection (and transaction, when one is given) through MySql.Data.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, Optional ByVal trans As MySqlTransaction = Nothing) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, cnn, trans), adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            For Each col As DataColumn In dt.Columns
                col.ReadOnly = False
            Next
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, Optional ByVal trans As MySqlTransaction = Nothing) As Integer
            Using cmd As New MySqlCommand(sql, cnn, trans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
