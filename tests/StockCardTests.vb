''' <summary>
''' Runs CreateStockCardForBackOffice and StockcardViewDetail over the worked case, one change at a
''' time. Each test reads cells through TestDatabase.Row and Cells, which join values with spaces,
''' so an empty cell shows as a doubled space or a trailing one. The tests cover the amount and cost
''' columns, the placement of group columns, the opening rules, the monthly and daily counts, unit
''' settings, totals rows, material filters and bad input.
''' </summary>
Public Class StockCardTests

    ''' <summary>
    ''' Compared as one string, these give M1's whole amount row in column order.
    ''' </summary>
    Private Shared ReadOnly AMOUNTS As String() = {"UnitName", "Init_Amount", "StockColumn1", "Ending_Amount", "Actual_Amount", _
        "Standard_Amount", "Variance_Amount", "VariancePercent", "StockColumn3", "Summary_Amount"}

    <Fact>
    Public Sub StockcardViewDetailGivesTheWorkedCase()
        Using db = TestDatabase.WorkedCase()
            Dim dtColumn = StockCardModule.StockCardViewColumn(db.Util, db.Conn)
            Dim dtData = StockCardModule.StockcardViewDetail(db.Util, db.Conn, dtColumn, False, False, "1", New Date(2026, 11, 1), _
                New Date(2026, 11, 30), False, -1, -1, 0, 0, 0, 0, 1, False)
            ' The expected row reads 3.6 = 10 + 2 - 8.4 and 0.6 = 3.6 - 3. The 20 is 0.6 over 3 as
            ' a percent.
            Assert.Equal("kg 10 2 8.4 3.6 3 0.6 20 -0.1 -0.1", TestDatabase.Cells(TestDatabase.Row(dtData, "M1"), AMOUNTS))
        End Using
    End Sub

    <Fact>
    Public Sub CreateStockCardForBackOfficeGivesCosts()
        Using db = TestDatabase.WorkedCase()
            ' 50 is 0.05 per g times 1000 g per kg. Init_Cost is 10 × 50 and Ending_Cost is 8.4 ×
            ' 50.
            Assert.Equal("50 10 500 420", TestDatabase.Cells(TestDatabase.Row(db.Card(), "M1"), "PricePerUnit", "Init_Amount", "Init_Cost", "Ending_Cost"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutCostEachAmountStandsUnderItsOwnHeading()
        Using db = TestDatabase.WorkedCase()
            Dim dtData = db.Card(cost:=False)
            Assert.DoesNotContain(dtData.Columns.Cast(Of DataColumn), Function(c) c.ColumnName.Contains("Cost") OrElse c.ColumnName = "PricePerUnit")
            Assert.Equal("kg 10 2 8.4 3.6 3 0.6 20 -0.1 -0.1", TestDatabase.Cells(TestDatabase.Row(dtData, "M1"), AMOUNTS))
            ' Group 0 shares group 1's Ordering, and its column comes first.
            db.Insert("DocumentTypeGroup", 0, "Transfer", "Transfers", 1, 1)
            db.Insert("DocumentType", 11, 1, 1, 0, 1)
            db.Insert("DocumentTypeGroupValue", 0, 11)
            db.Doc(7, 11, 5, 0, 1, 7000)
            ' The 7000 g transfer on 5 Nov reads 7 kg under StockColumn0, left of the receipts' 2
            ' kg.
            Assert.Equal("7 2", TestDatabase.Cells(TestDatabase.Row(db.Card(cost:=False), "M1"), "StockColumn0", "StockColumn1"))
        End Using
    End Sub

    <Fact>
    Public Sub OpeningIsType10OnTheFirstElseTheSignedSumFromTheFirst()
        Using db = TestDatabase.WorkedCase()
            db.Doc(7, 1, 1, 0, 1, 700)
            ' The 700 g receipt on day 1 lands in receipts (2.7), not in the opening, which stays
            ' the type 10 amount.
            Assert.Equal("10 2.7", TestDatabase.Cells(TestDatabase.Row(db.Card(), "M1"), "Init_Amount", "StockColumn1"))
            ' From 11 Nov: 10000 + 700 + 2000 - 3000 before it, no sale after it, so no percent.
            Assert.Equal("kg 9.7  9.1 0.6 0 0.6 - -0.1 -0.1", TestDatabase.Cells(TestDatabase.Row(db.Card(dayFrom:=11), "M1"), AMOUNTS))
        End Using
    End Sub

    <Fact>
    Public Sub EndingComesFromTheMonthlyOrTheDailyCount()
        Using db = TestDatabase.WorkedCase()
            db.Insert("Materials", 2, 1, "M2", "Sugar", 1, 0, 0)
            db.Insert("Materials", 3, 1, "M3", "Salt", 1, 0, 0)
            db.Insert("DocDetail", 5, 1, 2, 400)
            ' Document 7 is a type 24 count with no lines. Its history row and the -200 adjustment
            ' that refers to it feed the daily ending.
            db.Doc(7, 24, 30, 0)
            db.Insert("StockDetailHistory", 7, 1, 1)
            db.Doc(8, 8, 30, 7, 1, -200)
            Dim dtData = db.Card()
            ' M2 is counted with no adjustment, M3 is not counted.
            Assert.Equal("8.4 0 0 - ", String.Join(" ", TestDatabase.Cells(TestDatabase.Row(dtData, "M1"), "Ending_Amount"), _
                TestDatabase.Cells(TestDatabase.Row(dtData, "M2"), "Ending_Amount", "Variance_Amount", "VariancePercent"), _
                TestDatabase.Cells(TestDatabase.Row(dtData, "M3"), "Ending_Amount")))
            dtData = db.Card(daily:=True)
            ' With the daily count, M1's 8.7 matches 10 + 2 - 3 - 0.1 kg less the 0.2 kg
            ' adjustment, and M2 is blank.
            Assert.Equal("8.7 ", String.Join(" ", TestDatabase.Cells(TestDatabase.Row(dtData, "M1"), "Ending_Amount"), TestDatabase.Cells(TestDatabase.Row(dtData, "M2"), "Ending_Amount")))
        End Using
    End Sub

    <Fact>
    Public Sub UnitsComeFromTheSettingGroupWhenEnabled()
        Using db = TestDatabase.WorkedCase()
            db.Insert("UnitLarge", 2, "box")
            db.Insert("UnitRatio", 1, 2, 2000, 1, 0)
            db.Insert("MaterialDocumentTypeUnitSettingShop", 1, 2)
            db.Insert("MaterialDocumentTypeUnitSetting", 1, 2, 7, 1, 2, 1)
            ' The unit setting rows change nothing until EnableDocGroupSetting is set.
            Assert.Equal("kg 10", TestDatabase.Cells(TestDatabase.Row(db.Card(), "M1"), "UnitName", "Init_Amount"))
            db.Util.sqlExecute("Update Property Set EnableDocGroupSetting = 1", db.Conn)
            ' Through the 2000 g box ratio, 10000 g reads as 5 boxes and the price is 0.05 × 2000
            ' = 100.
            Assert.Equal("box 5 100", TestDatabase.Cells(TestDatabase.Row(db.Card(), "M1"), "UnitName", "Init_Amount", "PricePerUnit"))
            ' M2's unit has no ratio, so it shows in its small unit, and M3 after it keeps its receipt.
            db.Insert("UnitSmall", 2, "pc")
            db.Insert("Materials", 2, 1, "M2", "Eggs", 2, 0, 0)
            db.Insert("Materials", 3, 1, "M3", "Salt", 1, 0, 0)
            db.Doc(7, 1, 5, 0, 2, 6, 3, 1000)
            Dim dtData = db.Card()
            Assert.Equal("pc 6 kg 1", TestDatabase.Cells(TestDatabase.Row(dtData, "M2"), "UnitName", "StockColumn1") & " " & _
                TestDatabase.Cells(TestDatabase.Row(dtData, "M3"), "UnitName", "StockColumn1"))
        End Using
    End Sub

    ''' <summary>
    ''' Adds M2 in a second department of group 1 and M3 in group 2, each with a type 10 opening.
    ''' </summary>
    Private Shared Sub AddGroupsAndDepartments(ByVal db As TestDatabase)
        db.Insert("MaterialGroup", 2, "G2", "Drinks", 0)
        db.Insert("MaterialDept", 2, 1, "D2", "Sweet", 0)
        db.Insert("MaterialDept", 3, 2, "D3", "Juice", 0)
        db.Insert("Materials", 2, 2, "M2", "Sugar", 1, 0, 0)
        db.Insert("Materials", 3, 3, "M3", "Juice", 1, 0, 0)
        db.Insert("Materials", 4, 3, "M4", "Water", 1, 0, 0)
        ' Type 10 openings on 1 Nov: 5000 g of M2 and 1000 g of M3. M4 has no document, so it has
        ' no movement.
        db.Doc(7, 10, 1, 0, 2, 5000, 3, 1000)
        db.Insert("MaterialStdPrice", 1, 11, 2026, 2, 0.01D)
        db.Insert("MaterialStdPrice", 1, 11, 2026, 3, 0.1D)
    End Sub

    <Fact>
    Public Sub TotalsAddCostsByDepartmentGroupAndAll()
        Using db = TestDatabase.WorkedCase()
            AddGroupsAndDepartments(db)
            Dim dtData = db.Card(totals:=True)
            ' Each total row has MaterialID -1 and follows its rows: department totals keep the
            ' department, group totals use department -1, and the grand total uses -1 for both.
            ' The worked numbers are 500 (M1), 5 kg × 10 = 50 (M2), 550 for group 1, 1 kg × 100 =
            ' 100 (M3), an empty cost for M4, and 650 overall.
            Assert.Equal({"M1 1 1 500", "-1 1 1 500", "M2 1 2 50", "-1 1 2 50", "-1 1 -1 550", "M3 2 3 100", "M4 2 3 ", _
                          "-1 2 3 100", "-1 2 -1 100", "-1 -1 -1 650"}, _
                         dtData.Rows.Cast(Of DataRow).Select(Function(r) If(CStr(r("MaterialID")) = "-1", "-1", r("MaterialCode")) & " " & _
                            TestDatabase.Cells(r, "MaterialGroupID", "MaterialDeptID", "Init_Cost")))
        End Using
    End Sub

    <Fact>
    Public Sub MaterialsAreChosenByMovementFiltersAndMonthlyStockSetting()
        Using db = TestDatabase.WorkedCase()
            AddGroupsAndDepartments(db)
            Assert.Equal("M1,M2,M3,M4", TestDatabase.Codes(db.Card()))
            ' The movement filter drops M4, which has no document.
            Assert.Equal("M1,M2,M3", TestDatabase.Codes(db.Card(viewOnlyHasMovement:=True)))
            Assert.Equal("M1,M2", TestDatabase.Codes(db.Card(groupID:=1)))
            ' Department 2 lies in group 1, yet pairing it with group 2 still gives M2.
            Assert.Equal("M2", TestDatabase.Codes(db.Card(groupID:=2, deptID:=2)))
            db.Util.sqlExecute("Update ProductLevel Set ListMaterialSetByMonthlyStock = 1", db.Conn)
            db.Insert("MonthlyStockMaterial", 1, 4)
            db.Insert("MonthlyStockMaterial", 1, 2)
            ' Once the inventory lists its materials by monthly stock, only the
            ' MonthlyStockMaterial rows count, shown in code order even though they were inserted
            ' as 4 then 2.
            Assert.Equal("M2,M4", TestDatabase.Codes(db.Card()))
        End Using
    End Sub

    <Fact>
    Public Sub BadDateGivesFalseWithTheTextAndBadInventoryListThrows()
        Using db = TestDatabase.WorkedCase()
            Dim dtColumn As DataTable = Nothing
            Dim dtData As DataTable = Nothing
            Dim resultText As String = ""
            ' 31 November cannot be built, so the call returns False and resultText carries the
            ' exception name.
            Assert.False(StockCardModule.CreateStockCardForBackOffice(db.Util, db.Conn, False, "1", 1, 11, 2026, 31, 11, 2026, _
                False, -1, -1, 0, 0, 0, 0, 1, True, 2, False, dtColumn, dtData, resultText))
            Assert.Contains("ArgumentOutOfRangeException", resultText)
            ' An empty item in the inventory list throws ArgumentException rather than returning
            ' False.
            Assert.Throws(Of ArgumentException)(Function() StockCardModule.CreateStockCardForBackOffice(db.Util, db.Conn, False, "1,,2", _
                1, 11, 2026, 30, 11, 2026, False, -1, -1, 0, 0, 0, 0, 1, True, 2, False, dtColumn, dtData, resultText))
        End Using
    End Sub

End Class
