' Stand-in for the maker's POSMySQL library: only the CDBUtil members this library calls,
' doing the real work on the connection it is given.
Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' The rows of a query.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal conn As OdbcConnection) As DataTable
            Dim dtTable As New DataTable
            Using adapter As New OdbcDataAdapter(sql, conn)
                adapter.Fill(dtTable)
            End Using
            Return dtTable
        End Function

        ''' <summary>
        ''' Runs a statement; the connection must be open.
        ''' </summary>
        Public Sub sqlExecute(ByVal sql As String, ByVal conn As OdbcConnection)
            Using command As New OdbcCommand(sql, conn)
                command.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
