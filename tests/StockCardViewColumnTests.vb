''' <summary>
''' Checks the order of the column list that StockCardViewColumn builds from the worked case's
''' document groups, with and without cost, and after group orderings change.
''' </summary>
Public Class StockCardViewColumnTests

    Private Shared Function Names(ByVal dtColumn As DataTable) As String
        Return String.Join(",", dtColumn.Rows.Cast(Of DataRow).Select(Function(r) r("ColumnName")))
    End Function

    <Fact>
    Public Sub CostColumnsFollowTheirAmountColumns()
        Using db = TestDatabase.WorkedCase()
            ' The receipts group (Ordering 1) follows Init_Amount, and the waste group (Ordering
            ' 1001) comes between VariancePercent and Summary_Amount. The sales group (Ordering
            ' -1) gets no column.
            Assert.Equal("Init_Amount,StockColumn1,Ending_Amount,Actual_Amount,Standard_Amount,Variance_Amount," + _
                         "VariancePercent,StockColumn3,Summary_Amount", Names(StockCardModule.StockCardViewColumn(db.Util, db.Conn)))
            ' With cost on, PricePerUnit leads and each amount column except VariancePercent is
            ' followed by its _Cost column.
            Assert.Equal("PricePerUnit,Init_Amount,Init_Cost,StockColumn1,StockColumn1_Cost,Ending_Amount,Ending_Cost," + _
                         "Actual_Amount,Actual_Cost,Standard_Amount,Standard_Cost,Variance_Amount,Variance_Cost," + _
                         "VariancePercent,StockColumn3,StockColumn3_Cost,Summary_Amount,Summary_Cost", _
                         Names(StockCardModule.StockCardViewColumn(db.Util, db.Conn, True)))
        End Using
    End Sub

    <Fact>
    Public Sub SummaryOnlyWhenAGroupIsAbove1000()
        Using db = TestDatabase.WorkedCase()
            db.Util.sqlExecute("Update DocumentTypeGroup Set Ordering = 1000 Where DocumentTypeGroupID = 3", db.Conn)
            db.Insert("DocumentTypeGroup", 4, "Hidden", "Not on the card", 2000, 0)
            ' At Ordering 1000 the waste group moves before Ending_Amount and Summary_Amount
            ' disappears. Group 4, at 2000 with its last field 0, adds no column.
            Assert.Equal("Init_Amount,StockColumn1,StockColumn3,Ending_Amount,Actual_Amount,Standard_Amount,Variance_Amount," + _
                         "VariancePercent", Names(StockCardModule.StockCardViewColumn(db.Util, db.Conn)))
        End Using
    End Sub

End Class
