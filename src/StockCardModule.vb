' Builds the stock card report as two DataTables. The first is a column-description table that
' lists each display column in order with its type code and cost flag. The second holds one
' formatted text row per material, plus optional department, group and grand-total cost rows.
' StockCardViewColumn builds the layout from the document type groups,
' SetColumnPositionInStockCardColumnDataTable finds where each kind of value sits in it, and
' StockcardViewDetail writes values into those positions by index while it walks the per-material
' query results. Because values are placed by position, the layout passed to StockcardViewDetail
' must come from StockCardViewColumn with the same cost flag. CreateStockCardForBackOffice runs
' both steps in one call, and two further methods list materials for minimum stock and for
' incomplete unit setup.
Imports System.Data.Odbc

Imports POSMySQL.POSControl

Public Class StockCardModule

    ''' <summary>
    ''' Codes stored in the ColumnType field of each description row.
    ''' SetColumnPositionInStockCardColumnDataTable searches only for codes 1 to 6. Codes 7, 8 and 9
    ''' label the percent, after-sale summary and price-per-unit columns and are never searched for.
    ''' </summary>
    Public Const COLUMNTYPE_STOCKAMOUNT = 1
    Public Const COLUMNTYPE_INITAMOUNT = 2
    Public Const COLUMNTYPE_ENDINGAMOUNT = 3
    Public Const COLUMNTYPE_ACTUALAMOUNT = 4
    Public Const COLUMNTYPE_STANDARDAMOUNT = 5
    Public Const COLUMNTYPE_VARIANCE = 6
    Public Const COLUMNTYPE_PERCENTVARIANCE = 7
    Public Const COLUMNTYPE_SUMMARYAFTERSALE = 8
    Public Const COLUMNTYPE_PRICEPERUNIT = 9

    ''' <summary>
    ''' Schema of the column-description table, one row per display column in display order.
    ''' ColumnName becomes a column name in the material data table. An amount column and its cost
    ''' column share the same ColumnGroupName, while the cost row's GroupHeader gets " (Cost)"
    ''' appended. IsPriceColumn is 1 for cost columns and 0 for amount columns.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardColumn() As DataTable
        Dim dtTable As New DataTable

        dtTable.Columns.Add("DocumentTypeGroupID", Type.GetType("System.Int32"))
        dtTable.Columns.Add("GroupHeader", Type.GetType("System.String"))
        dtTable.Columns.Add("GroupName", Type.GetType("System.String"))
        dtTable.Columns.Add("ColumnGroupName", Type.GetType("System.String"))
        dtTable.Columns.Add("ColumnName", Type.GetType("System.String"))
        dtTable.Columns.Add("Ordering", Type.GetType("System.Int32"))
        dtTable.Columns.Add("ColumnType", Type.GetType("System.Int32"))
        dtTable.Columns.Add("IsPriceColumn", Type.GetType("System.Int32"))

        Return dtTable
    End Function

    ''' <summary>
    ''' Appends one description row. The order of these calls is the display order, and later code
    ''' relies on that order when it finds columns by index rather than by name.
    ''' </summary>
    Private Shared Sub InsertDataIntoStockCardColumn(ByVal dtInsert As DataTable, _
                                                ByVal docTypeGroup As Integer, _
                                                ByVal groupHeader As String, _
                                                ByVal groupName As String, _
                                                ByVal columnGroupName As String, _
                                                ByVal columnName As String, _
                                                ByVal ordering As Integer, _
                                                ByVal columnType As Integer, _
                                                ByVal isDisplayPriceColumn As Integer)
        Dim rData As DataRow
        rData = dtInsert.NewRow
        rData("DocumentTypeGroupID") = docTypeGroup
        rData("GroupHeader") = groupHeader
        rData("GroupName") = groupName
        rData("ColumnGroupName") = columnGroupName
        rData("ColumnName") = columnName
        rData("Ordering") = ordering
        rData("ColumnType") = columnType
        rData("IsPriceColumn") = isDisplayPriceColumn
        dtInsert.Rows.Add(rData)
    End Sub

    ''' <summary>
    ''' Layout without any cost columns. The cost flag defaults to False.
    ''' </summary>
    Public Shared Function StockCardViewColumn(ByVal dbUtil As CDBUtil, _
                                          ByVal docConn As OdbcConnection) As DataTable
        Return StockCardViewColumn(dbUtil, docConn, False)
    End Function

    ''' <summary>
    ''' Fixed order: optional PricePerUnit, then Init, the groups with Ordering up to 1000, Ending,
    ''' Actual, Standard, Variance and %, then the groups above 1000 and, only if there are any,
    ''' Summary. With costs on, every amount column except % is directly followed by its cost
    ''' column. Example without costs, for group IDs 3 (Ordering 10), 5 (20) and 7 (1001):
    ''' Init_Amount, StockColumn3, StockColumn5, Ending_Amount, Actual_Amount, Standard_Amount,
    ''' Variance_Amount, VariancePercent, StockColumn7, Summary_Amount.
    ''' </summary>
    Public Shared Function StockCardViewColumn(ByVal dbUtil As CDBUtil, _
                                          ByVal docConn As OdbcConnection, _
                                          ByVal isDisplayPriceColumn As Boolean) As DataTable
        Dim posColumn As Integer
        Dim dtTable As DataTable
        Dim iRow As Integer
        Dim strHeader, strName, columnText As String
        Dim dtGroup As DataTable
        Dim hasUserDefinedGroup As Boolean

        dtTable = CreateDataTableForStockCardColumn()

        ' Placed first, so it takes index 0 and shifts every later column by one.
        ' StockcardViewDetail writes this column by name, so the shift does not affect it.
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "PricePerUnit", "Material Price Per Unit", "PricePerUnit", "PricePerUnit", 0, COLUMNTYPE_PRICEPERUNIT, 1)
        End If

        InsertDataIntoStockCardColumn(dtTable, 0, "Init", "Initial Stock", "Init", "Init_Amount", 0, COLUMNTYPE_INITAMOUNT, 0)
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Init (Cost)", "Initial Stock", "Init", "Init_Cost", 0, COLUMNTYPE_INITAMOUNT, 1)
        End If

        ' The split below assumes the groups arrive sorted by Ordering. The first loop stops at
        ' the first row above 1000, and every row from there on goes after the variance columns,
        ' whatever its own Ordering. posColumn starts at the row count, so when no row exceeds
        ' 1000 the second loop runs zero times.
        dtGroup = StockcardSQL.ListDocumentTypeGroupForStockCard(dbUtil, docConn, False)
        posColumn = dtGroup.Rows.Count

        For iRow = 0 To dtGroup.Rows.Count - 1
            If (dtGroup.Rows(iRow).Item("Ordering") > 1000) Then
                posColumn = iRow
                Exit For
            End If

            ' A null header or name becomes an empty string, so the description row never holds
            ' DBNull in these fields.
            If Not IsDBNull(dtGroup.Rows(iRow).Item("GroupHeader")) Then
                strHeader = CType(dtGroup.Rows(iRow).Item("GroupHeader"), String)
            Else
                strHeader = ""
            End If

            If Not IsDBNull(dtGroup.Rows(iRow).Item("GroupName")) Then
                strName = CType(dtGroup.Rows(iRow).Item("GroupName"), String)
            Else
                strName = ""
            End If
            ' Names come from the group ID: ID 5 gives StockColumn5 and, with costs,
            ' StockColumn5_Cost. Two groups with the same ID would produce duplicate names, which
            ' the material data table schema cannot accept as columns.
            columnText = "StockColumn" & dtGroup.Rows(iRow).Item("DocumentTypeGroupID")
            InsertDataIntoStockCardColumn(dtTable, CType(dtGroup.Rows(iRow).Item("DocumentTypeGroupID"), Integer), strHeader, strName, strHeader, columnText, CType(dtGroup.Rows(iRow).Item("Ordering"), Integer), COLUMNTYPE_STOCKAMOUNT, 0)
            If (isDisplayPriceColumn) Then
                InsertDataIntoStockCardColumn(dtTable, CType(dtGroup.Rows(iRow).Item("DocumentTypeGroupID"), Integer), strHeader & " (Cost)", strName, strHeader, columnText + "_Cost", CType(dtGroup.Rows(iRow).Item("Ordering"), Integer), COLUMNTYPE_STOCKAMOUNT, 1)
            End If
        Next

        ' StockcardViewDetail reaches each cost column as its amount index plus one, and reaches %
        ' as Variance plus one, or plus two with costs. So each cost row must stay directly after
        ' its amount row, and % directly after the variance pair.
        InsertDataIntoStockCardColumn(dtTable, 0, "Ending", "Ending Amount", "Ending", "Ending_Amount", 0, COLUMNTYPE_ENDINGAMOUNT, 0)
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Ending (Cost)", "Ending Amount", "Ending", "Ending_Cost", 0, COLUMNTYPE_ENDINGAMOUNT, 1)
        End If

        InsertDataIntoStockCardColumn(dtTable, 0, "Actual", "Actual Usage", "Actual", "Actual_Amount", 0, COLUMNTYPE_ACTUALAMOUNT, 0)
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Actual (Cost)", "Actual Usage", "Actual", "Actual_Cost", 0, COLUMNTYPE_ACTUALAMOUNT, 1)
        End If

        InsertDataIntoStockCardColumn(dtTable, 0, "Standard", "Standard Usage", "Standard", "Standard_Amount", 0, COLUMNTYPE_STANDARDAMOUNT, 0)
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Standard (Cost)", "Standard Usage", "Standard", "Standard_Cost", 0, COLUMNTYPE_STANDARDAMOUNT, 1)
        End If

        InsertDataIntoStockCardColumn(dtTable, 0, "Variance", "Variance", "Variance", "Variance_Amount", 0, COLUMNTYPE_VARIANCE, 0)
        If (isDisplayPriceColumn) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Variance (Cost)", "Variance", "Variance", "Variance_Cost", 0, COLUMNTYPE_VARIANCE, 1)
        End If
        InsertDataIntoStockCardColumn(dtTable, 0, "%", "Variance Percent", "%", "VariancePercent", 0, COLUMNTYPE_PERCENTVARIANCE, 0)

        ' Groups from posColumn on form the after-sale section. hasUserDefinedGroup records that
        ' at least one of them was added.
        hasUserDefinedGroup = False
        For iRow = posColumn To dtGroup.Rows.Count - 1
            hasUserDefinedGroup = True
            If Not IsDBNull(dtGroup.Rows(iRow).Item("GroupHeader")) Then
                strHeader = CType(dtGroup.Rows(iRow).Item("GroupHeader"), String)
            Else
                strHeader = ""
            End If

            If Not IsDBNull(dtGroup.Rows(iRow).Item("GroupName")) Then
                strName = CType(dtGroup.Rows(iRow).Item("GroupName"), String)
            Else
                strName = ""
            End If
            columnText = "StockColumn" & dtGroup.Rows(iRow).Item("DocumentTypeGroupID")
            InsertDataIntoStockCardColumn(dtTable, CType(dtGroup.Rows(iRow).Item("DocumentTypeGroupID"), Integer), strHeader, strName, strHeader, columnText, CType(dtGroup.Rows(iRow).Item("Ordering"), Integer), COLUMNTYPE_STOCKAMOUNT, 0)

            If (isDisplayPriceColumn) Then
                InsertDataIntoStockCardColumn(dtTable, CType(dtGroup.Rows(iRow).Item("DocumentTypeGroupID"), Integer), strHeader & " (Cost)", strName, strHeader, columnText & "_Cost", CType(dtGroup.Rows(iRow).Item("Ordering"), Integer), COLUMNTYPE_STOCKAMOUNT, 1)
            End If

        Next

        ' Summary sits directly after the last after-sale group. StockcardViewDetail writes the
        ' after-sale total here by moving its index past those groups.
        If (hasUserDefinedGroup) Then
            InsertDataIntoStockCardColumn(dtTable, 0, "Summary", "Summary Amount After Sale", "Summary", "Summary_Amount", 0, COLUMNTYPE_SUMMARYAFTERSALE, 0)
            If (isDisplayPriceColumn) Then
                InsertDataIntoStockCardColumn(dtTable, 0, "Summary_Cost", "Summary Amount After Sale", "Summary", "Summary_Cost", 0, COLUMNTYPE_SUMMARYAFTERSALE, 1)
            End If
        End If

        Return dtTable
    End Function

    ''' <summary>
    ''' Ten fixed material columns, then one String column per description row, named by its
    ''' ColumnName. Every amount and cost is therefore stored as already formatted text.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardMaterialAmount(ByVal dtStockCardColumn As DataTable) As DataTable
        Dim dtTable As New DataTable
        Dim i As Integer

        dtTable.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtTable.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtTable.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtTable.Columns.Add("UnitName", Type.GetType("System.String"))

        For i = 0 To dtStockCardColumn.Rows.Count - 1
            dtTable.Columns.Add(CType(dtStockCardColumn.Rows(i).Item("ColumnName"), String), Type.GetType("System.String"))
        Next

        Return dtTable
    End Function

    ''' <summary>
    ''' Holds only running cost totals. It has the six group and department columns plus one Decimal
    ''' column per description row with IsPriceColumn 1, so += on those fields adds decimals rather
    ''' than joining text.
    ''' </summary>
    Private Shared Function CreateDataTableForStockCardMaterialSummaryPrice(ByVal dtStockCardColumn As DataTable) As DataTable
        Dim dtTable As New DataTable
        Dim i As Integer

        dtTable.Columns.Add("MaterialGroupID", System.Type.GetType("System.Int32"))
        dtTable.Columns.Add("MaterialGroupCode", System.Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtTable.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtTable.Columns.Add("MaterialDeptName", Type.GetType("System.String"))

        For i = 0 To dtStockCardColumn.Rows.Count - 1
            If (dtStockCardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                dtTable.Columns.Add(CType(dtStockCardColumn.Rows(i).Item("ColumnName"), String), Type.GetType("System.Decimal"))
            End If
        Next

        Return dtTable
    End Function

    ''' <summary>
    ''' Reads two settings, turns the day, month and year parts into dates, then builds the layout
    ''' (with cost columns when isDisplayCost is set) and the detail rows. On success it returns
    ''' True with both ByRef tables set. If anything inside the Try throws, for example an
    ''' impossible date such as day 31 of month 2, it returns False with the exception text in
    ''' resultText.
    ''' </summary>
    Public Shared Function CreateStockCardForBackOffice(ByVal dbUtil As CDBUtil, _
                                                        ByVal docConn As OdbcConnection, _
                                                        ByVal viewOnlyMaterialHasMovement As Boolean, _
                                                        ByVal groupOfInvID As String, _
                                                        ByVal dayFrom As Integer, _
                                                        ByVal monthFrom As Integer, _
                                                        ByVal yearFrom As Integer, _
                                                        ByVal dayTo As Integer, _
                                                        ByVal monthTo As Integer, _
                                                        ByVal yearTo As Integer, _
                                                        ByVal endingFromDailyStock As Boolean, _
                                                        ByVal materialGroupID As Integer, _
                                                        ByVal materialDeptID As Integer, _
                                                        ByVal orderingType As Integer, _
                                                        ByVal orderGroup As Integer, _
                                                        ByVal orderDept As Integer, _
                                                        ByVal orderMaterial As Integer, _
                                                        ByVal staffID As Integer, _
                                                        ByVal isDisplayCost As Boolean, _
                                                        ByVal numberDecimalInFormat As Integer, _
                                                        ByVal displaySummaryData As Boolean, _
                                                        ByRef dtStockcardColumn As DataTable, _
                                                        ByRef dtStockcardData As DataTable, _
                                                        ByRef resultText As String) As Boolean

        Dim isListMaterialFromMonthlyStock As Boolean
        Dim enableDocumentGroupSetting As Boolean
        Dim dateFrom, dateTo As Date

        ' These two reads sit outside the Try, so a failure in them reaches the caller as an
        ' exception, not as a False result.
        isListMaterialFromMonthlyStock = StockcardSQL.IsListMaterialFromMonthlyStockMaterial(dbUtil, docConn, groupOfInvID)

        enableDocumentGroupSetting = StockcardSQL.IsEnableDocumentGroupSetting(dbUtil, docConn)

        Try
            dateFrom = New Date(yearFrom, monthFrom, dayFrom)
            dateTo = New Date(yearTo, monthTo, dayTo)

            ' The same isDisplayCost value goes into both calls, which keeps the layout and the
            ' index offsets used to fill it in step.
            dtStockcardColumn = StockCardViewColumn(dbUtil, docConn, isDisplayCost)

            dtStockcardData = StockcardViewDetail(dbUtil, _
                                                  docConn, _
                                                  dtStockcardColumn, _
                                                  isListMaterialFromMonthlyStock, _
                                                  viewOnlyMaterialHasMovement, _
                                                  groupOfInvID, _
                                                  dateFrom, _
                                                  dateTo, _
                                                  endingFromDailyStock, _
                                                  materialGroupID, _
                                                  materialDeptID, _
                                                  orderingType, _
                                                  orderGroup, _
                                                  orderDept, _
                                                  orderMaterial, _
                                                  staffID, _
                                                  enableDocumentGroupSetting, _
                                                  isDisplayCost, _
                                                  numberDecimalInFormat, _
                                                  displaySummaryData)

        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Scans the layout once and returns, through the ByRef arguments, the index of each amount
    ''' column the detail code writes; -1 means the column is absent. Cost rows are skipped because
    ''' the caller reaches them as the amount index plus one. The before-sale start is the column
    ''' after Init, or after Init_Cost when costs are shown. The after-sale start is the first
    ''' stock-amount row after the Variance amount row, so it stays -1 when no group follows the
    ''' variance columns.
    ''' </summary>
    Private Shared Sub SetColumnPositionInStockCardColumnDataTable(ByVal dtColumn As DataTable, _
                                                ByRef colInitAmount As Integer, _
                                                ByRef colStartAmountBeforeSale As Integer, _
                                                ByRef colEndingAmount As Integer, _
                                                ByRef colActualAmount As Integer, _
                                                ByRef colStandardAmount As Integer, _
                                                ByRef colVariance As Integer, _
                                                ByRef colStartAmountAfterSale As Integer, _
                                                ByVal isDisplayPriceColumn As Boolean)
        Dim i As Integer
        Dim colType As Object
        Dim addPercentVariance As Boolean

        colInitAmount = -1
        colEndingAmount = -1
        colStartAmountBeforeSale = -1
        colStartAmountAfterSale = -1
        colActualAmount = -1
        colStandardAmount = -1
        colVariance = -1
        addPercentVariance = False

        For i = 0 To dtColumn.Rows.Count - 1
            ' Rows with codes 7, 8 and 9 match none of the branches below and are ignored.
            colType = dtColumn.Rows(i).Item("ColumnType")
            If (colType = COLUMNTYPE_STOCKAMOUNT) Then
                ' Only the first stock-amount row after Variance is taken. Clearing the flag keeps
                ' later after-sale groups from moving the start. With costs, Variance_Cost and %
                ' come between, and neither is a stock-amount row.
                If addPercentVariance Then
                    colStartAmountAfterSale = i
                    addPercentVariance = False
                End If
            ElseIf (colType = COLUMNTYPE_INITAMOUNT) Then
                If (dtColumn.Rows(i).Item("IsPriceColumn") = 0) Then
                    colInitAmount = i
                    ' Example: Init_Amount at index 1 with costs gives a before-sale start of 3,
                    ' skipping Init_Cost at 2. Without costs, Init_Amount at 0 gives 1.
                    If (isDisplayPriceColumn) Then
                        colStartAmountBeforeSale = i + 2
                    Else
                        colStartAmountBeforeSale = i + 1
                    End If
                End If
            ElseIf (colType = COLUMNTYPE_ENDINGAMOUNT) Then
                If (dtColumn.Rows(i).Item("IsPriceColumn") = 0) Then
                    colEndingAmount = i
                End If
            ElseIf (colType = COLUMNTYPE_ACTUALAMOUNT) Then
                If (dtColumn.Rows(i).Item("IsPriceColumn") = 0) Then
                    colActualAmount = i
                End If
            ElseIf (colType = COLUMNTYPE_STANDARDAMOUNT) Then
                If (dtColumn.Rows(i).Item("IsPriceColumn") = 0) Then
                    colStandardAmount = i
                End If
            ElseIf (colType = COLUMNTYPE_VARIANCE) Then
                If (dtColumn.Rows(i).Item("IsPriceColumn") = 0) Then
                    colVariance = i
                    addPercentVariance = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' With the cost flag fixed at False, dtStockcardColumn must be a layout built without cost
    ''' columns; otherwise the index offsets point at the wrong columns.
    ''' </summary>
    Public Shared Function StockcardViewDetail(ByVal dbUtil As CDBUtil, _
                                          ByVal docConn As OdbcConnection, _
                                          ByVal dtStockcardColumn As DataTable, _
                                          ByVal isListMaterialFromMonthlyStock As Boolean, _
                                          ByVal viewOnlyMaterialHasMovement As Boolean, _
                                          ByVal groupOfInvID As String, _
                                          ByVal dateFrom As Date, _
                                          ByVal dateTo As Date, _
                                          ByVal endingFromDailyStock As Boolean, _
                                          ByVal materialGroupID As Integer, _
                                          ByVal materialDeptID As Integer, _
                                          ByVal orderingType As Integer, _
                                          ByVal orderGroup As Integer, _
                                          ByVal orderDept As Integer, _
                                          ByVal orderMaterial As Integer, _
                                          ByVal staffID As Integer, _
                                          ByVal enableDocumentGroupSetting As Boolean) As DataTable
        ' Defaults are no cost columns, two decimals and no totals.
        Return StockcardViewDetail(dbUtil, _
                                   docConn, _
                                   dtStockcardColumn, _
                                   isListMaterialFromMonthlyStock, _
                                   viewOnlyMaterialHasMovement, _
                                   groupOfInvID, _
                                   dateFrom, _
                                   dateTo, _
                                   endingFromDailyStock, _
                                   materialGroupID, _
                                   materialDeptID, _
                                   orderingType, _
                                   orderGroup, _
                                   orderDept, _
                                   orderMaterial, _
                                   staffID, _
                                   enableDocumentGroupSetting, _
                                   False, _
                                   2, _
                                   False)
    End Function

    ''' <summary>
    ''' Calls the StockcardSQL setup steps, reads the init, adjust, movement, sale, unit and
    ''' optional price tables, then calls the drop step. Next it finds the column positions and
    ''' walks the init table once per material, moving forward-only cursors through the other tables
    ''' in step. Each per-material table must be sorted in the init table's material order and hold
    ''' only materials that appear in it. With totals on, each department's and each group's rows
    ''' must also be contiguous, or they split into several summary rows.
    ''' </summary>
    Public Shared Function StockcardViewDetail(ByVal dbUtil As CDBUtil, _
                                            ByVal docConn As OdbcConnection, _
                                            ByVal dtStockcardColumn As DataTable, _
                                            ByVal isListMaterialFromMonthlyStock As Boolean, _
                                            ByVal viewOnlyMaterialHasMovement As Boolean, _
                                            ByVal groupOfInvID As String, _
                                            ByVal dateFrom As Date, _
                                            ByVal dateTo As Date, _
                                            ByVal endingFromDailyStock As Boolean, _
                                            ByVal materialGroupID As Integer, _
                                            ByVal materialDeptID As Integer, _
                                            ByVal orderingType As Integer, _
                                            ByVal orderGroup As Integer, _
                                            ByVal orderDept As Integer, _
                                            ByVal orderMaterial As Integer, _
                                            ByVal staffID As Integer, _
                                            ByVal enableDocumentGroupSetting As Boolean, _
                                            ByVal isDisplayPriceColumn As Boolean, _
                                            ByVal numberDecimalInFormat As Integer, _
                                            ByVal isCalculateSummaryData As Boolean) As DataTable
        Dim dtInitAmount As DataTable
        Dim dtEndingAmount As DataTable
        Dim dtSaleAmount As DataTable
        Dim dtMovementBeforeSale As DataTable
        Dim dtMovementAfterSale As DataTable
        Dim dtMaterialUnit As DataTable
        Dim dtMaterialPrice As DataTable
        Dim dtStockcardData As DataTable
        Dim dtSummaryPrice As DataTable
        Dim strResult As String
        Dim colInitAmount, colStartAmountBeforeSale, colEndingAmount, colActualAmount, colStandardAmount, colVariance, colStartAmountAfterSale As Integer
        Dim iMvRow As Integer
        Dim iSMvRow As Integer
        Dim iAjRow As Integer
        Dim iSaleRow As Integer
        Dim i As Integer
        Dim iUnit As Integer
        Dim dataIndex As Integer
        Dim fInit, fMovement, fMovementBeforeSale, fSale, fEnding, fActual, fAdjust, fUnitRatio, fVariance As Decimal
        Dim hasAdjust As Boolean
        Dim rowData As DataRow
        Dim inventoryIDStr As String
        Dim strFormatDecimal As String
        Dim iRow As Integer

        ' Builds the display format with numberDecimalInFormat optional decimal places. For 2 it
        ' is #,##0.##, so 1234.5 shows as 1,234.5 and 3 shows as 3. Zero or a negative count adds
        ' no # at all.
        strFormatDecimal = "#,##0."
        For iRow = 0 To numberDecimalInFormat - 1
            strFormatDecimal &= "#"
        Next

        ' Hold the material, department and group of the row handled last. Integer locals start at
        ' 0, so these begin at 0.
        Dim currentMaterialID, currentMaterialDeptID, currentMaterialGroupID As Integer

        Dim fMovementAfterSale, fPricePerUnit, fPrice As Decimal

        Dim rowSummaryByGroup As DataRow
        Dim rowSummaryByDept As DataRow
        Dim rowSummaryByGrandTotal As DataRow


        ' Every read below runs after these two setup calls and before the drop call, each with
        ' the same staffID.
        StockcardSQL.CreateStockcardSummaryTempTable(dbUtil, _
                                                     docConn, _
                                                     isListMaterialFromMonthlyStock, _
                                                     groupOfInvID, _
                                                     dateFrom, _
                                                     dateTo, _
                                                     materialGroupID, _
                                                     materialDeptID, _
                                                     1, _
                                                     staffID, _
                                                     viewOnlyMaterialHasMovement, _
                                                     orderingType, _
                                                     orderGroup, _
                                                     orderDept, _
                                                     orderMaterial, _
                                                     enableDocumentGroupSetting)

        StockcardSQL.CreateStockcardAdjustEndingTempTable(dbUtil, _
                                                          docConn, _
                                                          groupOfInvID, _
                                                          dateTo, _
                                                          staffID, _
                                                          endingFromDailyStock)

        dtInitAmount = StockcardSQL.StockcardInitAmount(dbUtil, _
                                                        docConn, _
                                                        staffID, _
                                                        viewOnlyMaterialHasMovement)

        dtEndingAmount = StockcardSQL.StockcardAdjustEndingAmount(dbUtil, _
                                                                  docConn, _
                                                                  staffID, _
                                                                  viewOnlyMaterialHasMovement)

        ' The call is made twice, with True and then False, to get the movement rows for the
        ' before-sale and the after-sale group sections of the layout.
        dtMovementBeforeSale = StockcardSQL.StockcardMovementAmountDetail(dbUtil, docConn, staffID, viewOnlyMaterialHasMovement, True)
        dtMovementAfterSale = StockcardSQL.StockcardMovementAmountDetail(dbUtil, docConn, staffID, viewOnlyMaterialHasMovement, False)

        ' Sale rows are summed per material into the Standard figure and into the ending formula.
        dtSaleAmount = StockcardSQL.StockcardSaleAmountDetail(dbUtil, docConn, staffID, viewOnlyMaterialHasMovement)

        ' The walk takes the first unit row whose MaterialID matches and uses its UnitSmallRatio
        ' and UnitLargeName.
        dtMaterialUnit = StockcardSQL.StockcardMaterialUnit(dbUtil, docConn, staffID)

        ' The price lookup uses the month and year of dateFrom and only the first inventory ID of
        ' a comma-separated list. A non-numeric first part makes the Integer conversion throw.
        ' Without costs an empty table is used, so the price lookup loop has nothing to scan.
        If (isDisplayPriceColumn) Then
            ' InStr is 1-based, so for "4,7,9" the comma is at 2 and Mid takes the 1 character
            ' before it, giving "4".
            If InStr(groupOfInvID, ",") <> 0 Then
                inventoryIDStr = Mid(groupOfInvID, 1, InStr(groupOfInvID, ",") - 1)
            Else
                inventoryIDStr = groupOfInvID
            End If
            dtMaterialPrice = StockcardSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, dateFrom.Month, dateFrom.Year, CType(inventoryIDStr, Integer), staffID)
        Else
            dtMaterialPrice = New DataTable
        End If

        StockcardSQL.DropStockcardSummaryTempTable(dbUtil, docConn, staffID)

        ' Both tables take their column names from the same layout, so a ColumnName read from
        ' dtStockcardColumn can index either one. Only cost columns exist in dtSummaryPrice.
        dtStockcardData = CreateDataTableForStockCardMaterialAmount(dtStockcardColumn)

        dtSummaryPrice = CreateDataTableForStockCardMaterialSummaryPrice(dtStockcardColumn)

        ' Forward-only cursors into the before-sale movement, after-sale movement, adjust and sale
        ' tables. Each keeps its position from one material to the next, which is why those tables
        ' must share the init table's order.
        iMvRow = 0
        iSMvRow = 0
        iAjRow = 0
        iSaleRow = 0
        fPricePerUnit = Decimal.Zero

        ' The cost flag must match the one the layout was built with; if it differs, every offset
        ' used below points at the wrong column.
        SetColumnPositionInStockCardColumnDataTable(dtStockcardColumn, colInitAmount, colStartAmountBeforeSale, colEndingAmount, colActualAmount, colStandardAmount, colVariance, colStartAmountAfterSale, isDisplayPriceColumn)

        ' Grand-total holder. Having -1 in both ID fields sets it apart from department holders
        ' (real IDs) and group holders (department -1). Holder rows are created from
        ' dtSummaryPrice but never added to it; they only carry Decimal totals.
        rowSummaryByGrandTotal = dtSummaryPrice.NewRow
        rowSummaryByGrandTotal("MaterialGroupID") = -1
        rowSummaryByGrandTotal("MaterialGroupCode") = ""
        rowSummaryByGrandTotal("MaterialGroupName") = ""
        rowSummaryByGrandTotal("MaterialDeptID") = -1
        rowSummaryByGrandTotal("MaterialDeptCode") = ""
        rowSummaryByGrandTotal("MaterialDeptName") = ""

        For i = 0 To dtStockcardColumn.Rows.Count - 1
            If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                rowSummaryByGrandTotal(dtStockcardColumn.Rows(i).Item("ColumnName")) = 0
            End If
        Next

        ' A row with the same MaterialID as the previous one is skipped, so only the first init
        ' row of each material counts and duplicates must be adjacent. The skip works by moving
        ' iRow inside the For. If skipping reaches the last row, Exit For leaves the outer For,
        ' not just the While.
        For iRow = 0 To dtInitAmount.Rows.Count - 1
            While (currentMaterialID = dtInitAmount.Rows(iRow).Item("MaterialID"))
                iRow = iRow + 1
                If (iRow >= dtInitAmount.Rows.Count) Then Exit For
            End While
            currentMaterialID = CType(dtInitAmount.Rows(iRow).Item("MaterialID"), Integer)

            ' The department check runs before the group check. When both change, the finished
            ' department's row is written first, and its totals reach the group holder before the
            ' group's own row is written.
            If (isCalculateSummaryData) Then
                If (currentMaterialDeptID <> dtInitAmount.Rows(iRow).Item("MaterialDeptID")) Then
                    ' iRow is 0 only for the first material, when there is no finished department
                    ' to write.
                    If (iRow <> 0) Then
                        ' The summary row is appended after the rows of the department it totals,
                        ' and its cost totals are then rolled up into the current group holder.
                        InsertStockSummaryDataIntoStockcardDataTable(rowSummaryByDept, _
                                                                 dtStockcardColumn, _
                                                                 strFormatDecimal, _
                                                                 dtStockcardData)

                        For i = 0 To dtStockcardColumn.Rows.Count - 1
                            If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                                rowSummaryByGroup(dtStockcardColumn.Rows(i).Item("ColumnName")) += _
                                        rowSummaryByDept(dtStockcardColumn.Rows(i).Item("ColumnName"))
                            End If
                        Next
                    End If

                    rowSummaryByDept = dtSummaryPrice.NewRow
                    rowSummaryByDept("MaterialGroupID") = dtInitAmount.Rows(iRow).Item("MaterialGroupID")
                    rowSummaryByDept("MaterialGroupCode") = dtInitAmount.Rows(iRow).Item("MaterialGroupCode")
                    rowSummaryByDept("MaterialGroupName") = dtInitAmount.Rows(iRow).Item("MaterialGroupName")
                    rowSummaryByDept("MaterialDeptID") = dtInitAmount.Rows(iRow).Item("MaterialDeptID")
                    rowSummaryByDept("MaterialDeptCode") = dtInitAmount.Rows(iRow).Item("MaterialDeptCode")
                    rowSummaryByDept("MaterialDeptName") = dtInitAmount.Rows(iRow).Item("MaterialDeptName")

                    ' Cost fields start at 0 so the += below adds to a number rather than to
                    ' DBNull.
                    For i = 0 To dtStockcardColumn.Rows.Count - 1
                        If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(i).Item("ColumnName")) = 0
                        End If
                    Next

                    currentMaterialDeptID = CType(dtInitAmount.Rows(iRow).Item("MaterialDeptID"), Integer)
                End If

                If (currentMaterialGroupID <> dtInitAmount.Rows(iRow).Item("MaterialGroupID")) Then
                    If (iRow <> 0) Then
                        ' Likewise the finished group's row follows its last department row, and
                        ' its totals roll up into the grand total.
                        InsertStockSummaryDataIntoStockcardDataTable(rowSummaryByGroup, _
                                                                 dtStockcardColumn, _
                                                                 strFormatDecimal, _
                                                                 dtStockcardData)

                        For i = 0 To dtStockcardColumn.Rows.Count - 1
                            If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                                rowSummaryByGrandTotal(dtStockcardColumn.Rows(i).Item("ColumnName")) += _
                                        rowSummaryByGroup(dtStockcardColumn.Rows(i).Item("ColumnName"))
                            End If
                        Next
                    End If

                    ' A group holder keeps the real group fields but sets department ID -1 and
                    ' blank department texts.
                    rowSummaryByGroup = dtSummaryPrice.NewRow
                    rowSummaryByGroup("MaterialGroupID") = dtInitAmount.Rows(iRow).Item("MaterialGroupID")
                    rowSummaryByGroup("MaterialGroupCode") = dtInitAmount.Rows(iRow).Item("MaterialGroupCode")
                    rowSummaryByGroup("MaterialGroupName") = dtInitAmount.Rows(iRow).Item("MaterialGroupName")
                    rowSummaryByGroup("MaterialDeptID") = -1
                    rowSummaryByGroup("MaterialDeptCode") = ""
                    rowSummaryByGroup("MaterialDeptName") = ""

                    For i = 0 To dtStockcardColumn.Rows.Count - 1
                        If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                            rowSummaryByGroup(dtStockcardColumn.Rows(i).Item("ColumnName")) = 0
                        End If
                    Next

                    currentMaterialGroupID = CType(dtInitAmount.Rows(iRow).Item("MaterialGroupID"), Integer)
                End If
            End If

            rowData = dtStockcardData.NewRow

            rowData("MaterialGroupID") = dtInitAmount.Rows(iRow).Item("MaterialGroupID")
            rowData("MaterialGroupCode") = dtInitAmount.Rows(iRow).Item("MaterialGroupCode")
            rowData("MaterialGroupName") = dtInitAmount.Rows(iRow).Item("MaterialGroupName")

            rowData("MaterialDeptID") = dtInitAmount.Rows(iRow).Item("MaterialDeptID")
            rowData("MaterialDeptCode") = dtInitAmount.Rows(iRow).Item("MaterialDeptCode")
            rowData("MaterialDeptName") = dtInitAmount.Rows(iRow).Item("MaterialDeptName")

            rowData("MaterialID") = dtInitAmount.Rows(iRow).Item("MaterialID")
            rowData("MaterialCode") = dtInitAmount.Rows(iRow).Item("MaterialCode")
            rowData("MaterialName") = dtInitAmount.Rows(iRow).Item("MaterialName")

            ' Without a unit row the ratio stays 1 and raw figures are shown as they are. With a
            ' unit row, each shown amount is divided by UnitSmallRatio, so 2500 with ratio 1000
            ' shows as 2.5. A zero ratio would make those divisions throw.
            iUnit = -1
            fUnitRatio = Decimal.One

            For i = 0 To dtMaterialUnit.Rows.Count - 1
                If (currentMaterialID = dtMaterialUnit.Rows(i).Item("MaterialID")) Then
                    iUnit = i
                    fUnitRatio = CType(dtMaterialUnit.Rows(i).Item("UnitSmallRatio"), Decimal)
                    Exit For
                End If
            Next

            ' fPricePerUnit is per raw unit, so the shown price is multiplied by the ratio: 0.05
            ' with ratio 1000 shows 50. Each cost below is the raw quantity times fPricePerUnit,
            ' not divided by the ratio. A material with no price row gets 0, so all its costs show
            ' as blank.
            If (isDisplayPriceColumn) Then
                fPricePerUnit = Decimal.Zero
                For i = 0 To dtMaterialPrice.Rows.Count - 1
                    If (currentMaterialID = dtMaterialPrice.Rows(i).Item("MaterialID")) Then
                        fPricePerUnit = CType(dtMaterialPrice.Rows(i).Item("PricePerUnit"), Decimal)
                        Exit For
                    End If
                Next
                rowData("PricePerUnit") = Format(fPricePerUnit * fUnitRatio, strFormatDecimal)
            End If

            ' A null init amount shows as a blank cell but counts as 0 in the ending and actual
            ' formulas.
            If (Not IsDBNull(dtInitAmount.Rows(iRow).Item("InitAmount"))) Then
                fInit = CType(dtInitAmount.Rows(iRow).Item("InitAmount"), Decimal)
                strResult = Format(fInit / fUnitRatio, strFormatDecimal)
            Else
                fInit = Decimal.Zero
                strResult = ""
            End If
            ' The cost sits right after the amount. A zero cost is left blank rather than shown as
            ' 0, and it is added to the department holder only when totals are on.
            If (colInitAmount <> -1) Then
                rowData(dtStockcardColumn.Rows(colInitAmount).Item("ColumnName")) = strResult
                If (isDisplayPriceColumn) Then
                    fPrice = fInit * fPricePerUnit
                    If (fPrice <> Decimal.Zero) Then
                        strResult = Format(fPrice, strFormatDecimal)
                    Else
                        strResult = ""
                    End If
                    rowData(dtStockcardColumn.Rows(colInitAmount + 1).Item("ColumnName")) = strResult
                    If (isCalculateSummaryData) Then
                        rowSummaryByDept(dtStockcardColumn.Rows(colInitAmount + 1).Item("ColumnName")) += fPrice
                    End If
                End If

            End If

            ' The n-th detail row of a material fills the n-th before-sale group column. The query
            ' must therefore return one row per group, in column order and with no gaps; a missing
            ' row shifts every later value one group to the left.
            fMovementBeforeSale = Decimal.Zero
            ' dataIndex counts display columns from the before-sale start. It steps by 2 with
            ' costs, so each amount lands on a group's amount column and its cost on the next
            ' column. The loop also sums the raw before-sale movements for the ending and actual
            ' formulas.
            dataIndex = 0
            ' Reading starts at the saved cursor and stops at the first row of another material,
            ' saving that row as the next start. If the table ends inside this material the cursor
            ' keeps its old value, and later materials stop at once on that row because its
            ' MaterialID differs.
            For i = iMvRow To dtMovementBeforeSale.Rows.Count - 1
                If (dtMovementBeforeSale.Rows(i).Item("MaterialID") <> dtInitAmount.Rows(iRow).Item("MaterialID")) Then
                    iMvRow = i
                    Exit For
                End If

                If (Not IsDBNull(dtMovementBeforeSale.Rows(i).Item("MovementAmount"))) Then
                    fMovement = CType(dtMovementBeforeSale.Rows(i).Item("MovementAmount"), Decimal)
                    strResult = Format(fMovement / fUnitRatio, strFormatDecimal)
                Else
                    fMovement = Decimal.Zero
                    strResult = ""
                End If

                If (colStartAmountBeforeSale <> -1) Then
                    rowData(dtStockcardColumn.Rows(colStartAmountBeforeSale + dataIndex).Item("ColumnName")) = strResult
                    If (isDisplayPriceColumn) Then
                        fPrice = fMovement * fPricePerUnit
                        If (fPrice <> Decimal.Zero) Then
                            strResult = Format(fPrice, strFormatDecimal)
                        Else
                            strResult = ""
                        End If
                        rowData(dtStockcardColumn.Rows(colStartAmountBeforeSale + dataIndex + 1).Item("ColumnName")) = strResult
                        If (isCalculateSummaryData) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(colStartAmountBeforeSale + dataIndex + 1).Item("ColumnName")) += fPrice
                        End If
                    End If
                End If

                If (isDisplayPriceColumn) Then
                    dataIndex = dataIndex + 2
                Else
                    dataIndex = dataIndex + 1
                End If

                fMovementBeforeSale = fMovementBeforeSale + fMovement
            Next

            ' Each sale movement adds its absolute value, so entries of -3 and 3 both add 3 to the
            ' total.
            fSale = Decimal.Zero
            For i = iSaleRow To dtSaleAmount.Rows.Count - 1
                If (dtSaleAmount.Rows(i).Item("MaterialID") <> dtInitAmount.Rows(iRow).Item("MaterialID")) Then
                    iSaleRow = i
                    Exit For
                End If

                If (Not IsDBNull(dtSaleAmount.Rows(i).Item("MovementAmount"))) Then
                    fMovement = CType(dtSaleAmount.Rows(i).Item("MovementAmount"), Decimal)
                Else
                    fMovement = Decimal.Zero
                End If
                fSale = Decimal.Add(fSale, Math.Abs(fMovement))
            Next

            ' Standard usage is this sale total, and it is shown even when it is 0.
            If (colStandardAmount <> -1) Then
                rowData(dtStockcardColumn.Rows(colStandardAmount).Item("ColumnName")) = _
                    Format(fSale / fUnitRatio, strFormatDecimal)

                If (isDisplayPriceColumn) Then
                    fPrice = fSale * fPricePerUnit
                    If (fPrice <> Decimal.Zero) Then
                        strResult = Format(fPrice, strFormatDecimal)
                    Else
                        strResult = ""
                    End If
                    rowData(dtStockcardColumn.Rows(colStandardAmount + 1).Item("ColumnName")) = strResult
                    If (isCalculateSummaryData) Then
                        rowSummaryByDept(dtStockcardColumn.Rows(colStandardAmount + 1).Item("ColumnName")) += fPrice
                    End If
                End If
            End If

            ' After-sale movements fill the groups that follow the variance columns in the same
            ' way. Here dataIndex advances only when that section exists in the layout.
            If (dtMovementAfterSale.Rows.Count > 0) Then
                fMovementAfterSale = Decimal.Zero
                dataIndex = 0
                For i = iSMvRow To dtMovementAfterSale.Rows.Count - 1
                    If (dtMovementAfterSale.Rows(i).Item("MaterialID") <> dtInitAmount.Rows(iRow).Item("MaterialID")) Then
                        iSMvRow = i
                        Exit For
                    End If

                    If (Not IsDBNull(dtMovementAfterSale.Rows(i).Item("MovementAmount"))) Then
                        fMovement = CType(dtMovementAfterSale.Rows(i).Item("MovementAmount"), Decimal)
                        strResult = Format(fMovement / fUnitRatio, strFormatDecimal)
                    Else
                        fMovement = Decimal.Zero
                        strResult = ""
                    End If

                    If (colStartAmountAfterSale <> -1) Then
                        rowData(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex).Item("ColumnName")) = strResult
                        If (isDisplayPriceColumn) Then
                            fPrice = fMovement * fPricePerUnit
                            If (fPrice <> Decimal.Zero) Then
                                strResult = Format(fPrice, strFormatDecimal)
                            Else
                                strResult = ""
                            End If
                            rowData(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex + 1).Item("ColumnName")) = strResult
                            If (isCalculateSummaryData) Then
                                rowSummaryByDept(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex + 1).Item("ColumnName")) += fPrice
                            End If
                        End If
                        If (isDisplayPriceColumn) Then
                            dataIndex = dataIndex + 2
                        Else
                            dataIndex = dataIndex + 1
                        End If
                    End If

                    fMovementAfterSale = Decimal.Add(fMovementAfterSale, fMovement)
                Next

                ' After the loop, dataIndex points just past the last after-sale group, which is
                ' the Summary column. Without costs, one group at 8 gives 8 + 1 = 9,
                ' Summary_Amount; with costs, 16 + 2 = 18 and its cost at 19.
                If (colStartAmountAfterSale <> -1) Then
                    rowData(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex).Item("ColumnName")) = _
                        Format(fMovementAfterSale / fUnitRatio, strFormatDecimal)

                    If (isDisplayPriceColumn) Then
                        fPrice = fMovementAfterSale * fPricePerUnit
                        If (fPrice <> Decimal.Zero) Then
                            strResult = Format(fPrice, strFormatDecimal)
                        Else
                            strResult = ""
                        End If
                        rowData(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex + 1).Item("ColumnName")) = strResult
                        If (isCalculateSummaryData) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(colStartAmountAfterSale + dataIndex + 1).Item("ColumnName")) += fPrice
                        End If
                    End If
                End If
            End If

            ' With a unit row the large unit name is shown, matching the ratio-divided amounts;
            ' otherwise the small unit name comes from the init row.
            If (iUnit = -1) Then
                rowData("UnitName") = dtInitAmount.Rows(iRow).Item("UnitSmallName")
            Else
                rowData("UnitName") = dtMaterialUnit.Rows(iUnit).Item("UnitLargeName")
            End If

            ' Ending, Actual, Variance and % start blank and get numbers only when the material
            ' has a non-null adjust amount. With costs, % is two places after Variance; otherwise
            ' it is one place after.
            If (colEndingAmount <> -1) Then
                rowData(dtStockcardColumn.Rows(colEndingAmount).Item("ColumnName")) = ""
                If (isDisplayPriceColumn) Then
                    rowData(dtStockcardColumn.Rows(colEndingAmount + 1).Item("ColumnName")) = ""
                End If
            End If

            If (colActualAmount <> -1) Then
                rowData(dtStockcardColumn.Rows(colActualAmount).Item("ColumnName")) = ""
                If (isDisplayPriceColumn) Then
                    rowData(dtStockcardColumn.Rows(colActualAmount + 1).Item("ColumnName")) = ""
                End If
            End If

            If (colVariance <> -1) Then
                rowData(dtStockcardColumn.Rows(colVariance).Item("ColumnName")) = ""
                If (isDisplayPriceColumn) Then
                    rowData(dtStockcardColumn.Rows(colVariance + 1).Item("ColumnName")) = ""
                    rowData(dtStockcardColumn.Rows(colVariance + 2).Item("ColumnName")) = ""
                Else
                    rowData(dtStockcardColumn.Rows(colVariance + 1).Item("ColumnName")) = ""
                End If
            End If

            fEnding = Decimal.Zero
            hasAdjust = False

            ' Each adjust row of the material recomputes fEnding from scratch with that row's
            ' amount, so with several rows the last one decides the value. A null amount counts as
            ' 0 and does not set hasAdjust.
            For i = iAjRow To dtEndingAmount.Rows.Count - 1
                If (dtEndingAmount.Rows(i).Item("MaterialID") <> dtInitAmount.Rows(iRow).Item("MaterialID")) Then
                    iAjRow = i
                    Exit For
                End If

                If (Not IsDBNull(dtEndingAmount.Rows(i).Item("AdjustAmount"))) Then
                    fAdjust = CType(dtEndingAmount.Rows(i).Item("AdjustAmount"), Decimal)
                    hasAdjust = True
                Else
                    fAdjust = Decimal.Zero
                End If
                fEnding = fInit + fMovementBeforeSale + fMovementAfterSale + fAdjust - fSale
            Next

            ' Worked example with ratio 1: init 10, before-sale 5, after-sale 2, adjust -3 and
            ' sale 8 give ending 10 + 5 + 2 - 3 - 8 = 6. Actual is then 10 + 5 - 6 = 9, variance 9
            ' - 8 = 1, and percent 1 / 8 * 100 = 12.5.
            If (hasAdjust) Then
                If (colEndingAmount <> -1) Then
                    rowData(dtStockcardColumn.Rows(colEndingAmount).Item("ColumnName")) = _
                        Format(fEnding / fUnitRatio, strFormatDecimal)

                    If (isDisplayPriceColumn) Then
                        fPrice = fEnding * fPricePerUnit
                        If (fPrice <> Decimal.Zero) Then
                            strResult = Format(fPrice, strFormatDecimal)
                        Else
                            strResult = ""
                        End If
                        rowData(dtStockcardColumn.Rows(colEndingAmount + 1).Item("ColumnName")) = strResult
                        If (isCalculateSummaryData) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(colEndingAmount + 1).Item("ColumnName")) += fPrice
                        End If
                    End If
                End If

                ' Actual usage leaves out after-sale movement and adjust; those reach it only
                ' through fEnding.
                fActual = fInit + fMovementBeforeSale - fEnding
                If (colActualAmount <> -1) Then
                    rowData(dtStockcardColumn.Rows(colActualAmount).Item("ColumnName")) = _
                        Format(fActual / fUnitRatio, strFormatDecimal)

                    If (isDisplayPriceColumn) Then
                        fPrice = fActual * fPricePerUnit
                        If (fPrice <> Decimal.Zero) Then
                            strResult = Format(fPrice, strFormatDecimal)
                        Else
                            strResult = ""
                        End If
                        rowData(dtStockcardColumn.Rows(colActualAmount + 1).Item("ColumnName")) = strResult
                        If (isCalculateSummaryData) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(colActualAmount + 1).Item("ColumnName")) += fPrice
                        End If
                    End If
                End If

                fVariance = fActual - fSale
                If (colVariance <> -1) Then
                    rowData(dtStockcardColumn.Rows(colVariance).Item("ColumnName")) = _
                        Format(fVariance / fUnitRatio, strFormatDecimal)

                    If (isDisplayPriceColumn) Then
                        fPrice = fVariance * fPricePerUnit
                        If (fPrice <> Decimal.Zero) Then
                            strResult = Format(fPrice, strFormatDecimal)
                        Else
                            strResult = ""
                        End If
                        rowData(dtStockcardColumn.Rows(colVariance + 1).Item("ColumnName")) = strResult
                        If (isCalculateSummaryData) Then
                            rowSummaryByDept(dtStockcardColumn.Rows(colVariance + 1).Item("ColumnName")) += fPrice
                        End If
                    End If

                    ' Percent is taken from raw quantities, so the unit ratio cancels out. With no
                    ' sale it shows a dash instead of dividing by zero.
                    If (fSale <> Decimal.Zero) Then
                        fPrice = fVariance / fSale * 100
                        strResult = Format(fPrice, strFormatDecimal)
                    Else
                        strResult = "-"
                    End If
                    If (isDisplayPriceColumn) Then
                        rowData(dtStockcardColumn.Rows(colVariance + 2).Item("ColumnName")) = strResult
                    Else
                        rowData(dtStockcardColumn.Rows(colVariance + 1).Item("ColumnName")) = strResult
                    End If
                End If
            End If
            ' Added only after all its cells are set. Any summary rows written for this material's
            ' department or group change were appended before it.
            dtStockcardData.Rows.Add(rowData)
        Next

        ' The last department and group are still open when the walk ends, so they are written
        ' here, followed by the grand total. With no material rows nothing is written, and the
        ' holders, which were never created, are not touched.
        If (dtStockcardData.Rows.Count <> 0) Then
            If (isCalculateSummaryData) Then
                '************* Insert data row at end of Data Table *************************
                InsertStockSummaryDataIntoStockcardDataTable(rowSummaryByDept, _
                                                                 dtStockcardColumn, _
                                                                 strFormatDecimal, _
                                                                 dtStockcardData)

                For i = 0 To dtStockcardColumn.Rows.Count - 1
                    If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                        rowSummaryByGroup(dtStockcardColumn.Rows(i).Item("ColumnName")) += _
                                rowSummaryByDept(dtStockcardColumn.Rows(i).Item("ColumnName"))
                    End If
                Next

                InsertStockSummaryDataIntoStockcardDataTable(rowSummaryByGroup, _
                                                                 dtStockcardColumn, _
                                                                 strFormatDecimal, _
                                                                 dtStockcardData)

                For i = 0 To dtStockcardColumn.Rows.Count - 1
                    If (dtStockcardColumn.Rows(i).Item("IsPriceColumn") = 1) Then
                        rowSummaryByGrandTotal(dtStockcardColumn.Rows(i).Item("ColumnName")) += _
                                rowSummaryByGroup(dtStockcardColumn.Rows(i).Item("ColumnName"))
                    End If
                Next
                InsertStockSummaryDataIntoStockcardDataTable(rowSummaryByGrandTotal, _
                                                                 dtStockcardColumn, _
                                                                 strFormatDecimal, _
                                                                 dtStockcardData)
            End If
        End If

        Return dtStockcardData
    End Function

    ''' <summary>
    ''' Turns a holder into a display row. Group and department fields are copied, MaterialID is -1
    ''' and the other material fields are blank. Amount columns are always blank, so summary rows
    ''' carry only costs, and without cost columns they carry no numbers at all.
    ''' </summary>
    Private Shared Sub InsertStockSummaryDataIntoStockcardDataTable(ByVal rSummaryData As DataRow, _
                                                                    ByVal dtStockcardColumn As DataTable, _
                                                                    ByVal strFormatDecimal As String, _
                                                                    ByRef dtStockData As DataTable)
        Dim iColumn As Integer
        '************* Insert data row at end of Data Table *************************
        Dim rDataSummary As DataRow

        rDataSummary = dtStockData.NewRow

        rDataSummary("MaterialGroupID") = rSummaryData("MaterialGroupID")
        rDataSummary("MaterialGroupCode") = rSummaryData("MaterialGroupCode")
        rDataSummary("MaterialGroupName") = rSummaryData("MaterialGroupName")

        rDataSummary("MaterialDeptID") = rSummaryData("MaterialDeptID")
        rDataSummary("MaterialDeptCode") = rSummaryData("MaterialDeptCode")
        rDataSummary("MaterialDeptName") = rSummaryData("MaterialDeptName")

        rDataSummary("MaterialID") = -1
        rDataSummary("MaterialCode") = ""
        rDataSummary("MaterialName") = ""
        rDataSummary("UnitName") = ""

        For iColumn = 0 To dtStockcardColumn.Rows.Count - 1
            If (dtStockcardColumn.Rows(iColumn).Item("IsPriceColumn") = 1) Then
                ' A zero total shows as blank. The PricePerUnit column is a cost column that never
                ' receives totals, so its summary cell always stays blank.
                If (rSummaryData(dtStockcardColumn.Rows(iColumn).Item("ColumnName")) <> 0) Then
                    rDataSummary(dtStockcardColumn.Rows(iColumn).Item("ColumnName")) = _
                        Format(rSummaryData(dtStockcardColumn.Rows(iColumn).Item("ColumnName")), strFormatDecimal)
                Else
                    rDataSummary(dtStockcardColumn.Rows(iColumn).Item("ColumnName")) = ""
                End If
            Else
                rDataSummary(dtStockcardColumn.Rows(iColumn).Item("ColumnName")) = ""
            End If
        Next

        dtStockData.Rows.Add(rDataSummary)
    End Sub

    ''' <summary>
    ''' Lists each material returned for the minimum-stock check with its minimum and current
    ''' amounts. Both are divided by the material's UnitSmallRatio and formatted with up to two
    ''' decimals, so 2500 with ratio 1000 shows 2.5. The unit name is the large unit, or blank when
    ''' the material has no unit row. Unlike the stock card walk, rows with a repeated MaterialID
    ''' are not skipped.
    ''' </summary>
    Public Shared Function MinimumStockViewDetail(ByVal dbUtil As CDBUtil, _
                                             ByVal docConn As OdbcConnection, _
                                             ByVal inventoryID As Integer, _
                                             ByVal startViewDate As Date, _
                                             ByVal isListMaterialFromMonthlyStock As Boolean, _
                                             ByVal orderingType As Integer, _
                                             ByVal orderGroup As Integer, _
                                             ByVal orderDept As Integer, _
                                             ByVal orderMaterial As Integer, _
                                             ByVal staffID As Integer, _
                                             ByVal enableDocumentGroupSetting As Boolean) As DataTable
        Dim dtMinimumStock As DataTable
        Dim dtData As DataTable
        Dim dtMaterialUnit As DataTable
        Dim fUnitRatio As Decimal
        Dim i, j As Integer
        Dim iUnit As Integer
        Dim rowData As DataRow

        dtData = New DataTable

        dtData.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtData.Columns.Add("UnitName", Type.GetType("System.String"))
        dtData.Columns.Add("MinimumAmount", Type.GetType("System.String"))
        dtData.Columns.Add("CurrentAmount", Type.GetType("System.String"))

        ' The start date is turned into MySQL date text for the query. dtMaterialUnit is passed as
        ' the last argument and is read in the loop below for each material's ratio and large unit
        ' name.
        dtMinimumStock = StockcardSQL.ListMinimumStockMaterial(dbUtil, _
                                                             docConn, _
                                                             isListMaterialFromMonthlyStock, _
                                                             inventoryID, _
                                                             1, _
                                                             staffID, _
                                                             orderingType, _
                                                             orderGroup, _
                                                             orderDept, _
                                                             orderMaterial, _
                                                             pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startViewDate), _
                                                             enableDocumentGroupSetting, _
                                                             dtMaterialUnit)

        For i = 0 To dtMinimumStock.Rows.Count - 1
            iUnit = -1
            fUnitRatio = Decimal.One

            ' A linear scan where the first unit row with a matching MaterialID wins; with no
            ' match, the ratio stays 1.
            For j = 0 To dtMaterialUnit.Rows.Count - 1
                If (dtMaterialUnit.Rows(j).Item("MaterialID") = dtMinimumStock.Rows(i).Item("MaterialID")) Then
                    iUnit = j
                    fUnitRatio = CType(dtMaterialUnit.Rows(j).Item("UnitSmallRatio"), Decimal)
                    Exit For
                End If
            Next
            rowData = dtData.NewRow

            rowData("MaterialGroupID") = dtMinimumStock.Rows(i).Item("MaterialGroupID")
            rowData("MaterialGroupCode") = dtMinimumStock.Rows(i).Item("MaterialGroupCode")
            rowData("MaterialGroupName") = dtMinimumStock.Rows(i).Item("MaterialGroupName")

            rowData("MaterialDeptID") = dtMinimumStock.Rows(i).Item("MaterialDeptID")
            rowData("MaterialDeptCode") = dtMinimumStock.Rows(i).Item("MaterialDeptCode")
            rowData("MaterialDeptName") = dtMinimumStock.Rows(i).Item("MaterialDeptName")

            rowData("MaterialID") = dtMinimumStock.Rows(i).Item("MaterialID")
            rowData("MaterialCode") = dtMinimumStock.Rows(i).Item("MaterialCode")
            rowData("MaterialName") = dtMinimumStock.Rows(i).Item("MaterialName")

            ' Both values are divided by the same ratio, so the minimum and the current amount are
            ' shown in the same unit.
            rowData("MinimumAmount") = Format(dtMinimumStock.Rows(i).Item("MinimumStock") / fUnitRatio, "#,##0.##")
            rowData("CurrentAmount") = Format(dtMinimumStock.Rows(i).Item("CurrentAmount") / fUnitRatio, "#,##0.##")
            If (iUnit = -1) Then
                rowData("UnitName") = ""
            Else
                rowData("UnitName") = dtMaterialUnit.Rows(iUnit).Item("UnitLargeName")
            End If

            dtData.Rows.Add(rowData)
        Next

        Return dtData
    End Function

    ''' <summary>
    ''' Lists materials whose unit setup is incomplete, one row per material, with a reason text
    ''' chosen from the MissingType code of that material's first row.
    ''' </summary>
    Public Shared Function ListMissingUnitMaterialDetail(ByVal dbUtil As CDBUtil, _
                                                         ByVal docConn As OdbcConnection, _
                                                         ByVal orderingType As Integer, _
                                                         ByVal orderGroup As Integer, _
                                                         ByVal orderDept As Integer, _
                                                         ByVal orderMaterial As Integer, _
                                                         ByVal staffID As Integer) As DataTable
        Dim iMaterial As Integer
        Dim iReason As Object
        Dim dtList As DataTable
        Dim dtData As DataTable
        Dim i As Integer
        Dim rowData As DataRow
        Dim reason As String

        dtData = New DataTable

        dtData.Columns.Add("MaterialGroupID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialGroupCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialGroupName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptID", Type.GetType("System.Int32"))
        dtData.Columns.Add("MaterialDeptCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialDeptName", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialID", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialCode", Type.GetType("System.String"))
        dtData.Columns.Add("MaterialName", Type.GetType("System.String"))
        dtData.Columns.Add("MissingReason", Type.GetType("System.String"))

        dtList = StockcardSQL.ListMaterialMissingUnit(dbUtil, docConn, 1, staffID, _
                                                    orderingType, _
                                                    orderGroup, _
                                                    orderDept, _
                                                    orderMaterial)
        ' Rows with the same MaterialID as the previous one are skipped as in the stock card walk,
        ' so rows of one material must be adjacent. Exit For leaves the outer loop when skipping
        ' reaches the end.
        For i = 0 To dtList.Rows.Count - 1
            While (iMaterial = dtList.Rows(i).Item("MaterialID"))
                i = i + 1
                If (i >= dtList.Rows.Count) Then Exit For
            End While
            iMaterial = CType(dtList.Rows(i).Item("MaterialID"), Integer)

            rowData = dtData.NewRow

            rowData("MaterialGroupID") = dtList.Rows(i).Item("MaterialGroupID")
            rowData("MaterialGroupCode") = dtList.Rows(i).Item("MaterialGroupCode")
            rowData("MaterialGroupName") = dtList.Rows(i).Item("MaterialGroupName")

            rowData("MaterialDeptID") = dtList.Rows(i).Item("MaterialDeptID")
            rowData("MaterialDeptCode") = dtList.Rows(i).Item("MaterialDeptCode")
            rowData("MaterialDeptName") = dtList.Rows(i).Item("MaterialDeptName")

            rowData("MaterialID") = dtList.Rows(i).Item("MaterialID")
            rowData("MaterialCode") = dtList.Rows(i).Item("MaterialCode")
            rowData("MaterialName") = dtList.Rows(i).Item("MaterialName")

            ' Codes 1, 2 and 3 each map to a fixed reason text in Thai, and any other code gets
            ' the catch-all text.
            iReason = dtList.Rows(i).Item("MissingType")
            If (iReason = 1) Then
                reason = "มีการกำหนดหน่วยเล็กแต่ไม่มีการกำหนดอัตราส่วนระหว่างหน่วย"
            ElseIf (iReason = 2) Then
                reason = "ไม่พบหน่วยใหญ่จากอัตราส่วนระหว่างหน่วยเล็กกับหน่วยใหญ่"
            ElseIf (iReason = 3) Then
                reason = "ไม่ได้กำหนดหน่วยหรือหน่วยถูกลบไปแล้ว"
            Else
                reason = "อื่นๆ"
            End If
            rowData("MissingReason") = reason

            dtData.Rows.Add(rowData)
        Next
        Return dtData
    End Function
End Class
