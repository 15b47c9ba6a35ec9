' Stand-in for the maker's POSMySQL library: only the members that this library calls.
Imports System.Data
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        ''' <summary>Fills a table from the query.</summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(strSQL, objCnn)
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>Runs the statements and returns the rows affected.</summary>
        Public Function sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As Integer
            Using cmd As New MySqlCommand(strSQL, objCnn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class
End Namespace
