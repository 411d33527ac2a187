' Stand-in for the maker's costing engine, which is not rebuilt here. MaterialStdCost only copies
' the standard prices kept in the stand-in's own table MaterialStdPrice (stubs/MaterialStdPrice.sql)
' into the table it is asked to create.
Namespace CostingClass.pRoMiSeCosting

    Public Class CostClass

        ''' <summary>
        ''' Creates tableName (MaterialID, PricePerUnit per small unit) and fills it with the
        ''' standard prices of inventory invID for the given month and year.
        ''' </summary>
        Public Sub MaterialStdCost(ByVal tableName As String, ByVal month As Integer, ByVal year As Integer, ByVal invID As Integer, ByVal conn As OdbcConnection)
            Execute("Drop Table If Exists " & tableName, conn)
            Execute("Create Table " & tableName & " (MaterialID int NOT NULL, PricePerUnit decimal(18,6))", conn)
            Execute("Insert INTO " & tableName & " (MaterialID, PricePerUnit) " + _
                    "Select MaterialID, PricePerUnit From MaterialStdPrice " + _
                    "Where ProductLevelID = ? AND StockMonth = ? AND StockYear = ?", conn, invID, month, year)
        End Sub

        Private Shared Sub Execute(ByVal sql As String, ByVal conn As OdbcConnection, ByVal ParamArray values() As Integer)
            Using command As New OdbcCommand(sql, conn)
                For Each value As Integer In values
                    command.Parameters.AddWithValue("?", value)
                Next
                command.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
