''' <summary>
''' Checks the minimum-stock list and the missing-unit list against the worked case. The first test
''' expects only a material below its minimum, shown in its large unit. The second expects one row
''' per unit fault, each with its own reason text, in material code order.
''' </summary>
Public Class MaterialListTests

    <Fact>
    Public Sub MinimumStockListsMaterialsBelowTheirMinimumInTheLargeUnit()
        Using db = TestDatabase.WorkedCase()
            db.Insert("Materials", 2, 1, "M2", "Sugar", 1, 100, 0)
            ' M2 holds 5000 g against a minimum of 100 g, so it stays off the list.
            db.Doc(7, 10, 1, 0, 2, 5000)
            Dim dtData = StockCardModule.MinimumStockViewDetail(db.Util, db.Conn, 1, New Date(2026, 11, 1), False, 0, 0, 0, 0, 1, False)
            ' Single fails unless M1 is the only row. Its minimum of 20000 g reads as 20 kg.
            Dim row = dtData.Rows.Cast(Of DataRow).Single()
            ' 10000 + 2000 - 3000 - 100 + 8400 (the count, type 7) - 500 g since 1 Nov.
            Assert.Equal("M1 kg 20 16.8", TestDatabase.Cells(row, "MaterialCode", "UnitName", "MinimumAmount", "CurrentAmount"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingUnitGivesTheReasonOfEachType()
        Using db = TestDatabase.WorkedCase()
            db.Insert("UnitSmall", 2, "ml")
            db.Insert("UnitSmall", 3, "pc")
            db.Insert("UnitRatio", 3, 9, 12, 1, 0)
            db.Insert("Materials", 2, 1, "M2", "Milk", 2, 0, 0)
            db.Insert("Materials", 3, 1, "M3", "Eggs", 3, 0, 0)
            db.Insert("Materials", 4, 1, "M4", "Salt", 99, 0, 0)
            ' M5 differs from M4 only in its last field, and the expected list leaves it out.
            db.Insert("Materials", 5, 1, "M5", "Gone", 99, 0, 1)
            Dim dtData = StockCardModule.ListMissingUnitMaterialDetail(db.Util, db.Conn, 0, 0, 0, 0, 1)
            Assert.Equal({"M2 มีการกำหนดหน่วยเล็กแต่ไม่มีการกำหนดอัตราส่วนระหว่างหน่วย", _
                          "M3 ไม่พบหน่วยใหญ่จากอัตราส่วนระหว่างหน่วยเล็กกับหน่วยใหญ่", _
                          "M4 ไม่ได้กำหนดหน่วยหรือหน่วยถูกลบไปแล้ว"}, _
                         dtData.Rows.Cast(Of DataRow).Select(Function(r) r("MaterialCode") & " " & r("MissingReason")))
        End Using
    End Sub

End Class
