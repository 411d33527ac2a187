' Builds the per-staff MySQL work tables behind a stock card report, then reads report rows back
' from them. It also produces a minimum-stock list and a missing-unit list.
' CreateStockcardSummaryTempTable fills StockcardSelectMaterial, StockSelectMaterialUnit,
' StockcardInitAmount and StockcardView. CreateStockcardAdjustEndingTempTable joins
' StockcardSelectMaterial, so it must run after the summary step. The Stockcard* query functions
' then read these tables, and DropStockcardSummaryTempTable removes them. Each work table name
' ends in the staffID, so two staff members on the same database fill separate tables. Every
' group-of-inventory ID list passes through ToIDList before it is pasted into an IN clause.
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Globalization
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil

''' <summary>
''' Holds only Shared members and keeps no state of its own. Every call works through the CDBUtil
''' and connection it is given, and the tables left on that connection are what link one call to the
''' next.
''' </summary>
Friend Class StockcardSQL

    ''' <summary>
    ''' Returns the document-type groups that become stock card columns, ordered the same way
    ''' StockcardMovementAmountDetail orders its rows. isIncludeSaleColumn decides whether groups
    ''' with Ordering -1 are included. For example, with groups at Ordering -1, 0 and 5, True
    ''' returns all three and False returns only 0 and 5.
    ''' </summary>
    Public Shared Function ListDocumentTypeGroupForStockCard(ByVal DBUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal isIncludeSaleColumn As Boolean) As DataTable
        Dim strSQL, strCondition As String
        If isIncludeSaleColumn Then
            strCondition = " AND Ordering >= -1 "
        Else
            strCondition = " AND Ordering >= 0 "
        End If
        strSQL = "Select DocumentTypeGroupID, GroupHeader, GroupName, Ordering " + _
                                "From DocumentTypeGroup " + _
                                "Where ShowInStockcard = 1 " + strCondition + "Order by Ordering, DocumentTypeGroupID "
        Return DBUtil.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Returns only the Ordering -1 groups, which is the same set StockcardSaleAmountDetail joins
    ''' against.
    ''' </summary>
    Public Shared Function ListSaleDocumentTypeGroupForStockCard(ByVal DBUtil As CDBUtil, ByVal objCnn As OdbcConnection) As DataTable
        Dim strSQL As String
        strSQL = "Select DocumentTypeGroupID, GroupHeader, GroupName " + _
                                "From DocumentTypeGroup " + _
                                "Where Ordering = -1 AND ShowInStockcard = 1 "
        Return DBUtil.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Returns the monthly-stock unit choices for one material. The default setting row comes
    ''' first, then rows by ascending UnitSmallRatio. If the material has no setting row, it falls
    ''' back to every non-deleted ratio of its small unit.
    ''' </summary>
    Public Shared Function GetMaterialUnitForMonthlyStock(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal materialID As Integer, ByVal groupOfInvID As String, ByVal EnableDocGroupSetting As Boolean) As DataTable
        Dim strSQL As String
        Dim dtbData As DataTable


        Dim settingGroupID As Integer

        ' With group settings on, the setting group comes from the shop table and can be 0 when no
        ' shop row matches, so only SettingGroupID 0 rows are searched. With group settings off,
        ' group 1 is used.
        If EnableDocGroupSetting = True Then
            settingGroupID = GetMaterialUnitSettingGroup(dbUtil, objCnn, groupOfInvID)
        Else
            settingGroupID = 1
        End If

        '[20101208]- [Lay don vi theo setting group dua theo nhom hang]
        strSQL = "Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                        "ur.UnitSmallRatio, ur.UnitLargeRatio,  " + _
                        "md.IsDefault " + _
                        "From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                        "Where md.MaterialID = " & materialID & " AND " + _
                        "md.SettingGroupID = " & settingGroupID & " AND " + _
                        " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND " + _
                        "ul.UnitLargeID = md.SelectUnitLargeID AND " + _
                        " us.UnitSmallID = md.UnitSmallID AND " + _
                        "ur.Deleted = 0 AND " + _
                        "ur.UnitSmallID = us.UnitSmallID AND " + _
                        " ur.UnitLargeID = ul.UnitLargeID " + _
                        "Order by MaterialID, IsDefault DESC, UnitSmallRatio "

        dtbData = dbUtil.List(strSQL, objCnn)
        ' No setting rows for this material and setting group, so the fallback reads the
        ' material's own small unit and all of its non-deleted ratios instead.
        If dtbData.Rows.Count = 0 Then
            ' Fixed IsDefault 0 gives the fallback the same columns as the first query, so callers
            ' read one shape either way, and the ORDER BY on IsDefault stays valid.
            strSQL = " Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                            "ur.UnitSmallRatio, ur.UnitLargeRatio,  " + _
                            "0 as IsDefault " + _
                            "From Materials m, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                            "Where m.MaterialID = " & materialID & " AND " + _
                            " m.UnitSmallID = us.UnitSmallID AND " + _
                            " ur.Deleted = 0 AND " + _
                            "ur.UnitSmallID = us.UnitSmallID AND " + _
                            "ur.UnitLargeID = ul.UnitLargeID " + _
                            "Order by MaterialID, IsDefault DESC, UnitSmallRatio "
            dtbData = dbUtil.List(strSQL, objCnn)
        End If
        Return dtbData

    End Function

    ''' <summary>
    ''' Maps a group-of-inventory list to a unit setting group. The result is the SettingGroupID of
    ''' the first matching shop row, or 0 when none match. No ORDER BY is given, so when several
    ''' levels match, which row comes first is left to the database.
    ''' </summary>
    Public Shared Function GetMaterialUnitSettingGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal groupOfInvID As String) As Integer
        Dim dtbData As DataTable
        Dim strSql As String

        ' ToIDList throws ArgumentException on any part that is not an integer. An empty string
        ' splits into one empty part, so it throws rather than producing an empty IN list.
        groupOfInvID = ToIDList(groupOfInvID)
        strSql = " Select *  From MaterialDocumentTypeUnitSettingShop  Where ProductLevelID IN (" & groupOfInvID & " )"
        dtbData = dbUtil.List(strSql, objCnn)
        If dtbData.Rows.Count = 0 Then
            Return 0
        End If

        Return (CInt(dtbData.Rows(0)("SettingGroupID")))
    End Function

    ''' <summary>
    ''' Builds three ranking tables, one each for groups, departments and materials. The
    ''' AUTO_INCREMENT column is numbered in the order the INSERT ... SELECT returns rows, so it
    ''' becomes each row's position under the chosen sort. For example, sorting groups by name with
    ''' Bakery (ID 7) and Drinks (ID 3) gives 7 rank 1 and 3 rank 2.
    ''' </summary>
    Private Shared Sub CreateAndInsertDataInMaterialOrderingTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer)
        Dim strSQL, strOrderingCol As String

        ' 0 sorts by ID, 1 by code and 2 by name; codes and names are followed by the ID, so equal
        ' codes or names still get a fixed rank.
        Select Case orderGroup
            Case 0
                strOrderingCol = " MaterialGroupID "
            Case 1
                strOrderingCol = " MaterialGroupCode, MaterialGroupID "
            Case 2
                strOrderingCol = " MaterialGroupName, MaterialGroupID "
        End Select

        'Insert Material Group
        strSQL = "Drop Table If Exists StockMaterialGroupOrdering" & staffID & ";"
        ' Dropping first clears any rows left from an earlier run for this staffID. It also lets
        ' the ADD INDEX below run on a fresh table, since MySQL refuses a second index with the
        ' same name.
        dbUtil.sqlExecute(strSQL, objCnn)

        ' MaterialGroupOrdering is the rank; MaterialGroupID is the key the material selection
        ' joins on.
        strSQL = "Create Table If Not Exists StockMaterialGroupOrdering" & staffID & " (MaterialGroupOrdering int NOT NULL Primary Key AUTO_INCREMENT," + _
            " MaterialGroupID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' The index on MaterialGroupID serves the join from the group table in
        ' CreateStockcardSummaryTempTable.
        strSQL = "ALTER TABLE StockMaterialGroupOrdering" & staffID & " ADD INDEX " + _
                        " StockMaterialGroupOrdering" & staffID & "Index (MaterialGroupID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Only non-deleted groups get a rank, so materials in a deleted group drop out of the
        ' later join.
        strSQL = "Insert INTO StockMaterialGroupOrdering" & staffID & "(MaterialGroupID) " + _
                          "Select MaterialGroupID From MaterialGroup " + _
                          "Where Deleted = 0 " + _
                          "Order by " & strOrderingCol
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Departments are ranked with the same 0/1/2 choice, written into the shared
        ' strOrderingCol.
        Select Case orderDept
            Case 0
                strOrderingCol = " MaterialDeptID "
            Case 1
                strOrderingCol = " MaterialDeptCode, MaterialDeptID "
            Case 2
                strOrderingCol = " MaterialDeptName, MaterialDeptID "
        End Select

        'Insert Material Dept
        strSQL = "Drop Table If Exists StockMaterialDeptOrdering" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists StockMaterialDeptOrdering" & staffID & " (MaterialDeptOrdering int NOT NULL Primary Key AUTO_INCREMENT," + _
            " MaterialDeptID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockMaterialDeptOrdering" & staffID & " ADD INDEX " + _
                        " StockMaterialDeptOrdering" & staffID & "Index (MaterialDeptID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' As with groups, only non-deleted departments are ranked.
        strSQL = "Insert INTO StockMaterialDeptOrdering" & staffID & "(MaterialDeptID) " + _
                          "Select MaterialDeptID From MaterialDept " + _
                          "Where Deleted = 0 " + _
                          "Order by " & strOrderingCol
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Materials are ranked the same way; the group or department filter is not applied here
        ' but in the later selection.
        Select Case orderMaterial
            Case 0
                strOrderingCol = " MaterialID "
            Case 1
                strOrderingCol = " MaterialCode, MaterialID "
            Case 2
                strOrderingCol = " MaterialName, MaterialID "
        End Select

        'Insert Material
        strSQL = "Drop Table If Exists StockMaterialOrdering" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists StockMaterialOrdering" & staffID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT," + _
            " MaterialID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockMaterialOrdering" & staffID & " ADD INDEX " + _
                        " StockMaterialOrdering" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Every non-deleted material gets a rank, whatever filter the report uses.
        strSQL = "Insert INTO StockMaterialOrdering" & staffID & "(MaterialID) " + _
                          "Select MaterialID From Materials " + _
                          "Where Deleted = 0 " + _
                          "Order by " & strOrderingCol
        dbUtil.sqlExecute(strSQL, objCnn)

    End Sub

    'Drop MaterialOrderingTempTable
    Private Shared Sub DropMaterialOrderingTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer)

        Dim strSQL As String
        strSQL = "Drop Table If Exists StockMaterialGroupOrdering" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockMaterialDeptOrdering" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockMaterialOrdering" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
    End Sub

    ''' <summary>
    ''' Removes this staff member's summary tables; "If Exists" makes it harmless to call before the
    ''' tables were made or to call it twice.
    ''' </summary>
    Public Shared Sub DropStockcardSummaryTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer)

        Dim strSQL As String
        strSQL = "Drop Table If Exists StockcardSelectMaterial" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockcardInitAmount" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockcardView" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockcardHasMovement" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists StockcardEndingAmount" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

    End Sub


    ''' <summary>
    ''' Fills the summary tables for one report run in a fixed order. First the material list with
    ''' its report position, then each material's units, then the opening amount before dateFrom,
    ''' then per-group movement from dateFrom to dateTo, and last the HasMovement flag. Each step
    ''' reads what the one before wrote, so the order cannot change.
    ''' </summary>
    Public Shared Sub CreateStockcardSummaryTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal isListMaterialFromMonthlyStock As Boolean, ByVal groupOfInvID As String, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal groupID As Integer, ByVal deptID As Integer, ByVal langID As Integer, ByVal staffID As Integer, ByVal viewOnlyHasMovement As Boolean, ByVal orderType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMaterial As Integer, ByVal EnableDocGroupSetting As Boolean)

        Dim strSQL, strOrdering, strDateFrom, strDateTo As String
        Dim i As Integer
        Dim strMaterialID As String

        ' Reassigning the ByVal parameter changes only the local copy; the normalized list is
        ' reused by every IN clause below.
        groupOfInvID = ToIDList(groupOfInvID)

        'Select Condition
        Dim strDeptGroup As String
        ' -1 means no filter, and a department filter takes precedence over a group filter. For
        ' example, groupID 4 with deptID -1 filters on group 4, while groupID 4 with deptID 9
        ' keeps only department 9.
        If groupID <> -1 And deptID = -1 Then
            strDeptGroup = " AND mg.MaterialGroupID = " + CStr(groupID)
        ElseIf deptID <> -1 Then
            strDeptGroup = " AND md.MaterialDeptID = " & deptID
        Else
            strDeptGroup = " "
        End If

        'Insert Material Group, Dept and Material Ordering
        CreateAndInsertDataInMaterialOrderingTempTable(dbUtil, objCnn, staffID, orderGroup, orderDept, orderMaterial)

        'Insert Material

        Select Case orderType
            ' orderType 0 sorts by group rank, then department rank, then material rank; 1 sorts
            ' by material rank alone.
            Case 0
                strOrdering = " Order by smg.MaterialGroupOrdering, smd.MaterialDeptOrdering, sm.MaterialOrdering "
            Case 1
                strOrdering = " Order by sm.MaterialOrdering "
        End Select

        ' Dropped and recreated so MaterialOrdering restarts at 1 for this run.
        strSQL = "Drop Table If Exists StockcardSelectMaterial" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' MaterialOrdering is numbered in insert order and becomes the report position that every
        ' later query sorts by. HasMovement is filled in at the end of this method.
        strSQL = "Create Table If Not Exists StockcardSelectMaterial" & staffID & " (MaterialOrdering int NOT NULL Primary Key AUTO_INCREMENT," + _
        " MaterialGroupID int NOT NULL, " + _
        " MaterialGroupCode varchar(50) NULL, " + _
        " MaterialGroupName varchar(200) NULL, " + _
        " MaterialDeptID int NOT NULL, " + _
        " MaterialDeptCode varchar(50) NULL, " + _
        " MaterialDeptName varchar(200) NULL, " + _
        " MaterialID int NOT NULL, " + _
        " MaterialCode varchar(50) NULL, " + _
        " MaterialName varchar(200) NULL, " + _
        " Deleted tinyint NOT NULL, " + _
        " HasMovement tinyint NOT NULL, " + _
        " UnitSmallID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Indexed on MaterialID because every later step joins on it.
        strSQL = "ALTER TABLE StockcardSelectMaterial" & staffID & " ADD INDEX " + _
                        " StockcardSelectMaterial" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)


        'Select material by density or list material by monthly stock
        If isListMaterialFromMonthlyStock = False Then
            'List material by density
            strSQL = "Insert INTO StockcardSelectMaterial" & staffID & "(MaterialGroupID, MaterialGroupCode, " + _
                            " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " + _
                            " MaterialName, Deleted, HasMovement, UnitSmallID) " + _
                            "Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " + _
                            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " + _
                            " m.Deleted, 0, m.UnitSmallID " + _
                            "From MaterialGroup mg, MaterialDept md, Materials m, StockMaterialGroupOrdering" & staffID & " smg, " + _
                            " StockMaterialDeptOrdering" & staffID & " smd, StockMaterialOrdering" & staffID & " sm " + _
                            "Where mg.MaterialGroupID = md.MaterialGroupID AND " + _
                            " md.MaterialDeptID = m.MaterialDeptID AND " + _
                            " m.Deleted = 0 AND " + _
                            " smg.MaterialGroupID = mg.MaterialGroupID AND " + _
                            " smd.MaterialDeptID = md.MaterialDeptID AND " + _
                            " sm.MaterialID = m.MaterialID " & strDeptGroup & strOrdering

        Else
            'List material by setting monthly stock
            strSQL = "Insert INTO StockcardSelectMaterial" & staffID & "(MaterialGroupID, MaterialGroupCode, " + _
                            " MaterialGroupName, MaterialDeptID, MaterialDeptCode, MaterialDeptName, MaterialID, MaterialCode, " + _
                            " MaterialName, Deleted, HasMovement, UnitSmallID) " + _
                            "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " + _
                            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, MaterialCode, MaterialName, " + _
                            " m.Deleted, 0, UnitSmallID " + _
                            "From MaterialGroup mg, MaterialDept md, Materials m, MonthlyStockMaterial msm, " + _
                            " StockMaterialGroupOrdering" & staffID & " smg, " + _
                            " StockMaterialDeptOrdering" & staffID & " smd, StockMaterialOrdering" & staffID & " sm " + _
                            "Where mg.MaterialGroupID = md.MaterialGroupID AND " + _
                            " md.MaterialDeptID = m.MaterialDeptID AND " + _
                            " m.Deleted = 0 AND " + _
                            " m.MaterialID = msm.MaterialID AND " + _
                            " smg.MaterialGroupID = mg.MaterialGroupID AND " + _
                            " smd.MaterialDeptID = md.MaterialDeptID AND " + _
                            " sm.MaterialID = m.MaterialID AND " + _
                            " msm.ProductLevelID In (" & groupOfInvID & ") " + strDeptGroup & strOrdering

        End If
        ' Both inserts keep only materials with m.Deleted = 0 that sit in a ranked group and
        ' department, so the Deleted column written here is 0 on every row. The monthly-stock
        ' branch uses Distinct because MonthlyStockMaterial can list one material under several of
        ' the given levels, which would otherwise insert it twice.
        dbUtil.sqlExecute(strSQL, objCnn)

        'Drop Material Group and Material Ordering
        DropMaterialOrderingTempTable(dbUtil, objCnn, staffID)

        'Get max unit of material
        strSQL = "Drop Table If Exists StockSelectMaterialUnit" & staffID & ";"
        ' Unit rows are rebuilt on each run. The table has no key, so one material may hold
        ' several unit rows, and StockcardMaterialUnit keeps the first of them later.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists StockSelectMaterialUnit" & staffID & " (" + _
        " MaterialID int NOT NULL, " + _
        " UnitSmallName varchar(50), " + _
        " UnitLargeName varchar(50), " + _
        " UnitSmallRatio int, " + _
        " UnitLargeRatio int, " + _
        " IsDefault tinyint default '0'); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strMaterialID = ""

        Dim dtbData As DataTable
        Dim settingGroupId As Integer

        ' The list is already normalized; passing it through ToIDList again gives the same text.
        If EnableDocGroupSetting = True Then
            settingGroupId = GetMaterialUnitSettingGroup(dbUtil, objCnn, groupOfInvID)
        Else
            settingGroupId = 1
        End If


        ' Finds the selected materials that have a monthly-stock unit setting in this setting
        ' group; these take their units from the setting rather than from the fallback.
        strSQL = "Select Distinct m.MaterialID From StockcardSelectMaterial" & staffID & " m, MaterialDocumentTypeUnitSetting md Where m.MaterialID = md.MaterialID AND md.SettingGroupID = " & settingGroupId & " AND " + _
                           " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK

        dtbData = dbUtil.List(strSQL, objCnn)
        strMaterialID = ""
        ' Builds a comma list of IDs. For example, rows 5 and 8 give "5, 8, ", and the Mid call
        ' below cuts the last two characters to leave "5, 8".
        For i = 0 To dtbData.Rows.Count - 1
            strMaterialID = strMaterialID & dtbData.Rows(i).Item("MaterialID") & ", "
        Next i

        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)

            '[20101208]- [Lay don vi theo group set]
            strSQL = "Insert INTO StockSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " + _
                            " UnitSmallRatio, UnitLargeRatio, IsDefault) " + _
                            " Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                            "ur.UnitSmallRatio, ur.UnitLargeRatio,  " + _
                            "md.IsDefault " + _
                            "From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                            "Where md.MaterialID IN (" & strMaterialID & ") AND " + _
                            "md.SettingGroupID = " & settingGroupId & " AND " + _
                            " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND " + _
                            "ul.UnitLargeID = md.SelectUnitLargeID AND " + _
                            " us.UnitSmallID = md.UnitSmallID AND " + _
                            "ur.Deleted = 0 AND " + _
                            "ur.UnitSmallID = us.UnitSmallID AND " + _
                            " ur.UnitLargeID = ul.UnitLargeID "
            ' Materials with a setting get their setting rows, and IsDefault keeps its stored
            ' value.
            dbUtil.sqlExecute(strSQL, objCnn)
        Else
            ' -1 stands in for the list so the NOT IN below still has content, since an empty NOT
            ' IN () is a syntax error.
            strMaterialID = "-1"
        End If

        ' Every other selected material gets all non-deleted ratios of its own small unit with
        ' IsDefault 0. A material with neither a setting nor a ratio gets no unit row.
        strSQL = "Insert INTO StockSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " + _
                        " UnitSmallRatio, UnitLargeRatio, IsDefault) " + _
                        " Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                        "ur.UnitSmallRatio, ur.UnitLargeRatio, 0 " + _
                        "From StockcardSelectMaterial" & staffID & " m, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                        "Where m.MaterialID NOT IN (" & strMaterialID & ") AND " + _
                        " m.UnitSmallID = us.UnitSmallID AND " + _
                        " ur.Deleted = 0 AND " + _
                        " ur.UnitSmallID = us.UnitSmallID AND " + _
                        "ur.UnitLargeID = ul.UnitLargeID "
        dbUtil.sqlExecute(strSQL, objCnn)

        'Select init amount
        strSQL = "Drop Table If Exists StockcardInitAmount" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' One row per material from the grouped insert; materials with no documents in the range
        ' get no row at all, not a zero row.
        strSQL = "Create Table If Not Exists StockcardInitAmount" & staffID & " (MaterialID int NOT NULL, " + _
                         "InitAmount decimal(18,4)); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockcardInitAmount" & staffID & " ADD INDEX " + _
                        " StockcardInitAmount" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Mid-month start: the opening amount is the signed sum of movements from the first of
        ' that month up to, but not including, dateFrom. For example, dateFrom on the 15th gives
        ' AddDays(1 - 15) = AddDays(-14), so the range is the 1st to before the 15th.
        If dateFrom.Day <> 1 Then
            strDateFrom = FormatDateForMySQL(dateFrom.AddDays(1 - dateFrom.Day))
            strDateTo = FormatDateForMySQL(dateFrom)

            ' MovementInStock comes from the document's type row and gives each line its sign. The
            ' language and ComputerID filters narrow which type rows join, and only documents with
            ' status 2 count.
            strSQL = "Insert INTO StockcardInitAmount" & staffID & " " + _
                          "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) " + _
                          "From Document d, DocDetail dd, DocumentType dt, StockcardSelectMaterial" & staffID & " sv " + _
                          "Where d.DocumentID = dd.DocumentID AND " + _
                          "d.ShopID = dd.ShopID AND " + _
                          "dd.ProductID = sv.MaterialID AND " + _
                          " d.ProductLevelID IN (" & groupOfInvID & ") AND " + _
                          "d.DocumentTypeID = dt.DocumentTypeID AND " + _
                          "d.ShopID = dt.ShopID AND " + _
                          " dt.LangID = " & langID & " AND " + _
                          "dt.ComputerID = 0 AND " + _
                          "d.DocumentDate >= " & strDateFrom + " AND " + _
                          " d.DocumentDate < " & strDateTo + " AND " + _
                          "d.DocumentStatus = 2 " + _
                          "Group by dd.ProductID "
            dbUtil.sqlExecute(strSQL, objCnn)

        Else
            ' Month start: the opening amount is read from document type 10 dated exactly
            ' dateFrom, summed without any movement sign.
            strDateFrom = FormatDateForMySQL(dateFrom)

            ' No DocumentType join here, so UnitSmallAmount is summed as stored.
            strSQL = "Insert INTO StockcardInitAmount" & staffID & " " + _
                          "Select dd.ProductID, Sum(UnitSmallAmount) " + _
                          "From Document d, DocDetail dd, StockcardSelectMaterial" & staffID & " sv " + _
                          "Where d.DocumentID = dd.DocumentID AND " + _
                          "d.ShopID = dd.ShopID AND " + _
                          "dd.ProductID = sv.MaterialID AND " + _
                          " d.ProductLevelID IN (" & groupOfInvID & ") AND " + _
                          "d.DocumentTypeID = " & 10 & " AND " + _
                          "d.DocumentDate = " & strDateFrom + " AND " + _
                          "d.DocumentStatus = 2 " + _
                          "Group by dd.ProductID "
            dbUtil.sqlExecute(strSQL, objCnn)

        End If

        'Get Stockcard View
        strDateFrom = FormatDateForMySQL(dateFrom)
        ' Adding a day and using a strict < makes dateTo inclusive. For example, dateFrom the 3rd
        ' and dateTo the 10th select dates from the 3rd up to before the 11th, so any time on the
        ' 10th counts.
        strDateTo = FormatDateForMySQL(dateTo.AddDays(1))

        strSQL = "Drop Table If Exists StockcardView" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' One row per material and document-type group, holding the signed movement in small
        ' units.
        strSQL = "Create Table If Not Exists StockcardView" & staffID & " (MaterialID int NOT NULL, " + _
                            "MovementAmount decimal(18,4), DocumentTypeGroupID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockcardView" & staffID & " ADD INDEX " + _
                            "StockcardView" & staffID & "Index (MaterialID, DocumentTypeGroupID);"
        dbUtil.sqlExecute(strSQL, objCnn)


        ' DocumentTypeGroupValue maps each document type to its groups. A type listed in two
        ' groups adds its movement to both, and grouping by product and group keeps the two sums
        ' apart.
        strSQL = "Insert INTO StockcardView" & staffID & " " + _
                                 "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount), dtg.DocumentTypeGroupID " + _
                                 "From Document d, DocDetail dd, DocumentType dt, StockcardSelectMaterial" & staffID & " sv, " + _
                                 "   DocumentTypeGroupValue dtg " + _
                                 "Where d.DocumentID = dd.DocumentID AND " + _
                                 "d.ShopID = dd.ShopID AND " + _
                                 "dd.ProductID = sv.MaterialID AND " + _
                                 " d.ProductLevelID IN (" & groupOfInvID & ") AND " + _
                                 "d.DocumentTypeID = dt.DocumentTypeID AND " + _
                                 "d.ShopID = dt.ShopID AND " + _
                                 " dt.LangID = " & langID & " AND " + _
                                 "dt.ComputerID = 0 AND " + _
                                 "d.DocumentDate >= " & strDateFrom + " AND " + _
                                 " d.DocumentDate < " & strDateTo + " AND " + _
                                 "d.DocumentStatus = 2 AND " + _
                                 " dtg.DocumentTypeID = d.DocumentTypeID " + _
                                 "Group by dd.ProductID, dtg.DocumentTypeGroupID "
        dbUtil.sqlExecute(strSQL, objCnn)

        'Update HasMovement
        'Get Material has movement
        strSQL = "Select Distinct MaterialID From StockcardView" & staffID & " UNION Select Distinct MaterialID From StockcardInitAmount" & staffID & " Where InitAmount <> 0 "
        ' A material counts as moved if it has any StockcardView row, even one summing to zero, or
        ' a nonzero opening amount; UNION removes duplicates across the two parts.
        dtbData = dbUtil.List(strSQL, objCnn)

        strMaterialID = ""
        ' Same comma-list build and trim as used for the unit lookup above.
        For i = 0 To dtbData.Rows.Count - 1
            strMaterialID = strMaterialID & dtbData.Rows(i).Item("MaterialID") & ", "
        Next i

        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)

            'Update HasMovement
            strSQL = "Update StockcardSelectMaterial" & staffID & " Set HasMovement = 1 " + _
                            "Where MaterialID IN (" & strMaterialID & ") "
            ' When no material moved, the list stays empty, no update runs, and every HasMovement
            ' stays 0.
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

    End Sub


    'CreateStockcardAdjustTempTable
    Public Shared Sub CreateStockcardAdjustEndingTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal groupOfInvID As String, ByVal documentDate As Date, ByVal staffID As Integer, ByVal isDailyStock As Boolean)

        ' Computes, for each material, the signed total of documents that refer back to a stock
        ' count on documentDate. The counts are monthly, or daily and weekly when isDailyStock is
        ' set. Materials that were counted but have no referring lines get an AdjustAmount of 0.
        ' The amount query joins StockcardSelectMaterial, so this must run after
        ' CreateStockcardSummaryTempTable for the same staffID.
        Dim strSQL, strInvStDateForMySQL As String
        Dim i As Integer
        Dim dtbData As DataTable
        Dim strMaterialID As String

        ' Formatted once and reused in every date test below.
        strInvStDateForMySQL = FormatDateForMySQL(documentDate)
        groupOfInvID = ToIDList(groupOfInvID)

        'Insert document temp table
        strSQL = "Drop Table If Exists StockcardAdjustStockCountTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Holds each referring document with its type's MovementInStock, so the later sum needs no
        ' DocumentType join.
        strSQL = "Create Table If Not Exists StockcardAdjustStockCountTemp" & staffID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " + _
                         " MovementInStock int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        Dim strDeclareDoc As String
        ' The count type list feeds an IN clause: one type for monthly, two for daily plus weekly.
        If isDailyStock = False Then
            strDeclareDoc = CStr(DOCUMENTTYPE_MONTHLYSTOCK)
        Else
            strDeclareDoc = CStr(DOCUMENTTYPE_DAILYSTOCK) & ", " & CStr(DOCUMENTTYPE_WEEKLYSTOCK)
        End If

        ' d1 is the stock count and d2 any document pointing to it through DocumentIDRef and
        ' DocIDRefShopID. Both must have status 2, and d2's type row is read with LangID 1 and
        ' ComputerID 0.
        strSQL = "Insert INTO StockcardAdjustStockCountTemp" & staffID & "(DocumentID, ShopID, " + _
                        " DocumentTypeID, MovementInStock) " + _
                        "Select d2.DocumentID, d2.ShopID, d2.DocumentTypeID, dt.MovementInStock " + _
                        "From Document d1, Document d2, DocumentType dt " + _
                        "Where d1.DocumentTypeID IN (" & strDeclareDoc & ") AND " + _
                        "d1.DocumentDate = " & strInvStDateForMySQL + " AND " + _
                        " d1.ProductLevelID In (" & groupOfInvID & ") AND " + _
                        "d1.DocumentStatus = " & 2 & " AND " + _
                        " d1.DocumentID = d2.DocumentIDRef AND d1.ShopID = d2.DocIDRefShopID AND d2.DocumentStatus = " & 2 & " AND " + _
                        " dt.LangID = 1 AND dt.ShopID = d2.ShopID AND dt.ComputerID = 0 AND " + _
                        " dt.DocumentTypeID = d2.DocumentTypeID "
        dbUtil.sqlExecute(strSQL, objCnn)

        'Select material of document into temp table
        strSQL = "Drop Table If Exists StockcardAdjustMaterialTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists StockcardAdjustMaterialTemp" & staffID & " (MaterialID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Monthly counts list their materials in DocDetail, while daily and weekly counts list
        ' them in StockDetailHistory, so the source table differs by branch.
        If isDailyStock = False Then
            strDeclareDoc = CStr(DOCUMENTTYPE_MONTHLYSTOCK)
            strSQL = "Insert INTO StockcardAdjustMaterialTemp" & staffID & "(MaterialID) " + _
                            "Select Distinct dd.ProductID " + _
                            "From Document d, DocDetail dd " + _
                            "Where d.DocumentTypeID IN (" & strDeclareDoc & ") AND " + _
                            "d.DocumentDate = " & strInvStDateForMySQL + " AND " + _
                            " d.ProductLevelID In (" & groupOfInvID & ") AND " + _
                            "d.DocumentStatus = " & 2 & " AND " + _
                            " d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID "
            dbUtil.sqlExecute(strSQL, objCnn)

        Else
            strDeclareDoc = CStr(DOCUMENTTYPE_DAILYSTOCK) & ", " & CStr(DOCUMENTTYPE_WEEKLYSTOCK)
            strSQL = "Insert INTO StockcardAdjustMaterialTemp" & staffID & "(MaterialID) " + _
                            "Select Distinct sd.MaterialID " + _
                            "From Document d, StockDetailHistory sd " + _
                            "Where d.DocumentTypeID IN (" & strDeclareDoc & ") AND " + _
                            "d.DocumentDate = " & strInvStDateForMySQL + " AND " + _
                            " d.ProductLevelID In (" & groupOfInvID & ") AND " + _
                            "d.DocumentStatus = " & 2 & " AND " + _
                            " d.DocumentID = sd.DocumentID AND d.ShopID = sd.ShopID "
            dbUtil.sqlExecute(strSQL, objCnn)

        End If

        'Select material adjust amount
        strSQL = "Drop Table If Exists StockcardAdjustEndingAmount" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Final per-staff result of this method, read by StockcardAdjustEndingAmount and indexed
        ' on MaterialID for that join.
        strSQL = "Create Table If Not Exists StockcardAdjustEndingAmount" & staffID & " (MaterialID int NOT NULL, " + _
                         "AdjustAmount decimal(18,4)); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockcardAdjustEndingAmount" & staffID & " ADD INDEX " + _
                        " StockcardAdjustEndingAmount" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)

        'Insert into Stockcard EndingAmount
        strSQL = "Insert INTO StockcardAdjustEndingAmount" & staffID & "(MaterialID, AdjustAmount) " + _
                        "Select dd.ProductID, Sum(UnitSmallAmount * d.MovementInStock) " + _
                        "From StockcardAdjustStockCountTemp" & staffID & " d, DocDetail dd,  StockcardSelectMaterial" & staffID & " sv " + _
                        "Where d.DocumentID = dd.DocumentID AND " + _
                        "d.ShopID = dd.ShopID AND " + _
                        "dd.ProductID = sv.MaterialID " + _
                        "Group by dd.ProductID "
        ' Sums small-unit amounts times the sign per material, keeping only selected materials.
        ' For example, a referring document with sign -1 and 3 units plus another with sign +1 and
        ' 5 units gives 2.
        dbUtil.sqlExecute(strSQL, objCnn)

        'Select material in Stockcard EndingAmount
        strSQL = "Select Distinct MaterialID From StockcardAdjustEndingAmount" & staffID
        ' Collects the materials that already have an amount so the zero rows below do not
        ' duplicate them.
        dtbData = dbUtil.List(strSQL, objCnn)

        strMaterialID = ""
        For i = 0 To dtbData.Rows.Count - 1
            strMaterialID = strMaterialID & dtbData.Rows(i).Item("MaterialID") & ", "
        Next i

        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)
        Else
            ' -1 stands in so the NOT IN still has content when no material has an amount.
            strMaterialID = "-1"
        End If

        ' Counted materials with no referring lines. This list is not limited to the selection,
        ' but the report query joins from the selection, so extra rows are not read.
        strSQL = " Select MaterialID  From StockcardAdjustMaterialTemp" & staffID & " Where MaterialID NOT IN (" & strMaterialID & ")"
        dtbData = dbUtil.List(strSQL, objCnn)

        'Add Material to StockcardEndingAmount
        strMaterialID = ""
        For i = 0 To dtbData.Rows.Count - 1
            ' Builds a multi-row VALUES list. For example, IDs 4 and 9 give "(4, 0), (9, 0), ",
            ' trimmed below to "(4, 0), (9, 0)".
            strMaterialID = strMaterialID & "(" & dtbData.Rows(i).Item("MaterialID") & ", 0), "
        Next i
        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)

            strSQL = "Insert INTO StockcardAdjustEndingAmount" & staffID & "(MaterialID, AdjustAmount) " + _
                            "VALUES " & strMaterialID
            ' Inserts all zero rows in one statement, and only when there is at least one.
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        'Drop StockcardEndingTempTable
        strSQL = "Drop Table If Exists StockcardAdjustStockCountTemp" & staffID & ";"
        ' The two helper tables are dropped here; the amount table stays for the query functions.
        dbUtil.sqlExecute(strSQL, objCnn)

        'Drop StockcardEndingTempTable
        strSQL = "Drop Table If Exists StockcardAdjustMaterialTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

    End Sub

    '******************************
    'Query Stockcard table
    Public Shared Function StockcardInitAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer, ByVal bolViewOnlyHasMovement As Boolean) As DataTable
        ' With bolViewOnlyHasMovement, only materials flagged as moved are returned; otherwise
        ' non-deleted materials, plus deleted ones that moved.
        Dim strSQL, strCondition As String
        If bolViewOnlyHasMovement = True Then
            strCondition = " AND ssm.HasMovement = 1 "
        Else
            strCondition = " AND ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        ' Gives one row per non-deleted unit ratio of each material, or one row with null units
        ' when it has none, ordered by report position and then by largest UnitSmallRatio first.
        ' Every selected material is kept, as in the other queries walked beside this one.
        strSQL = "Select ssm.*, si.InitAmount, us.UnitSmallID, " + _
                        " us.UnitSmallName, ul.UnitLargeID, ul.UnitLargeName, ur.UnitLargeRatio, ur.UnitSmallRatio " + _
                        "From (StockcardSelectMaterial" & staffID & " ssm, Materials m) " + _
                        " LEFT OUTER JOIN StockcardInitAmount" & staffID & " si ON si.MaterialID = ssm.MaterialID " + _
                        " LEFT OUTER JOIN UnitSmall us ON m.UnitSmallID = us.UnitSmallID " + _
                        " LEFT OUTER JOIN UnitRatio ur ON us.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 " + _
                        " LEFT OUTER JOIN UnitLarge ul ON ur.UnitLargeID = ul.UnitLargeID " + _
                        "Where ssm.MaterialID = m.MaterialID " & strCondition + _
                        "Order by ssm.MaterialOrdering, ur.UnitSmallRatio DESC "
        ' InitAmount is NULL rather than 0 for materials with no opening row, so readers must
        ' handle DBNull.
        Return dbUtil.List(strSQL, objCnn)

    End Function

    'Get Stockcard Adjust Ending Amount 
    Public Shared Function StockcardAdjustEndingAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer, ByVal bolViewOnlyHasMovement As Boolean) As DataTable
        ' Same material filter as StockcardInitAmount, written as a WHERE because nothing else
        ' precedes it.
        Dim strSQL, strCondition As String
        If bolViewOnlyHasMovement = True Then
            strCondition = " Where ssm.HasMovement = 1 "
        Else
            strCondition = " Where ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        ' Joins from the selection, so each selected material appears once in report order, with
        ' AdjustAmount NULL when it had no count.
        strSQL = "Select ssm.*, se.AdjustAmount " + _
                        "From StockcardSelectMaterial" & staffID & " ssm LEFT OUTER JOIN StockcardAdjustEndingAmount" & staffID & " se " + _
                        " ON se.MaterialID = ssm.MaterialID " & strCondition + _
                        "Order by ssm.MaterialOrdering "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    'Get Movement Amount detail (5 buoc lam)
    Public Shared Function StockcardMovementAmountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer, ByVal bolViewOnlyHasMovement As Boolean, ByVal isLeftSideSale As Boolean) As DataTable

        ' Gives one row per selected material and shown group: materials are crossed with groups,
        ' then amounts are left-joined. A group with no movement still yields a row, with
        ' MovementAmount NULL. isLeftSideSale picks groups with Ordering 0 to 1000 when True, and
        ' above 1000 when False. Ordering -1 falls in neither range.
        Dim strSQL As String
        Dim hasMovementCondition As String
        Dim leftSaleCondition As String
        If bolViewOnlyHasMovement = True Then
            hasMovementCondition = " AND ssm.HasMovement = 1 "
        Else
            hasMovementCondition = " AND ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        If isLeftSideSale = True Then
            leftSaleCondition = " AND dtg.Ordering >= 0 AND dtg.Ordering <= 1000 "
        Else
            leftSaleCondition = " AND dtg.Ordering > 1000 "
        End If

        ' Rows come out material by material, and within a material in the same group order as
        ' ListDocumentTypeGroupForStockCard, so row i lines up with column i.
        strSQL = "Select ssm.*, dtg.DocumentTypeGroupID, sv.MovementAmount " + _
                        "From (StockcardSelectMaterial" & staffID & " ssm, DocumentTypeGroup dtg) " + _
                        " LEFT OUTER JOIN StockcardView" & staffID & " sv ON sv.MaterialID = ssm.MaterialID AND " + _
                        "   sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID " + _
                        "Where dtg.ShowInStockcard = 1 " & hasMovementCondition & leftSaleCondition + _
                        "Order by ssm.MaterialOrdering, dtg.Ordering, dtg.DocumentTypeGroupID "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    Public Shared Function StockcardSaleAmountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer, ByVal bolViewOnlyHasMovement As Boolean) As DataTable

        ' Same material-by-group grid as StockcardMovementAmountDetail, but only for groups with
        ' Ordering -1.
        Dim strSQL, strCondition As String
        If bolViewOnlyHasMovement = True Then
            strCondition = " ssm.HasMovement = 1 "
        Else
            strCondition = " ((ssm.Deleted = 0) OR ((ssm.Deleted = 1) AND (ssm.HasMovement = 1))) "
        End If

        'Select total sale (group sale by document group)
        strSQL = "Select ssm.*, dtg.DocumentTypeGroupID, sv.MovementAmount " + _
                         "From (StockcardSelectMaterial" & staffID & " ssm, DocumentTypeGroup dtg) " + _
                         " LEFT OUTER JOIN StockcardView" & staffID & " sv ON sv.MaterialID = ssm.MaterialID AND  " + _
                         "  sv.DocumentTypeGroupID = dtg.DocumentTypeGroupID " + _
                         "Where dtg.ShowInStockcard = 1 AND " & strCondition + _
                         " AND dtg.Ordering = -1 " + _
                         "Order by ssm.MaterialOrdering, dtg.Ordering "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns one unit row per material: the default setting row if there is one, otherwise the
    ''' row with the smallest UnitSmallRatio. The sort puts that row first, and the loop drops the
    ''' rows after it.
    ''' </summary>
    Public Shared Function StockcardMaterialUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal staffID As Integer) As DataTable
        Dim strSQL As String
        Dim dtbData As DataTable
        Dim i As Integer
        Dim preMaterialID As Integer

        strSQL = "Select *  From StockSelectMaterialUnit" & staffID & " " + _
                        "Order by MaterialID, IsDefault DESC, UnitSmallRatio "
        dtbData = dbUtil.List(strSQL, objCnn)

        ' The For end value is computed once, so after rows are removed the guard below stops the
        ' loop once i passes the shrunken count.
        For i = 0 To dtbData.Rows.Count - 1
            If i >= dtbData.Rows.Count Then
                Exit For
            End If
            ' A repeated MaterialID is removed, and i is stepped back so the row that shifted into
            ' slot i is checked next. For example, rows for 5 (default), 5 and 8 leave 5 (default)
            ' and 8.
            If preMaterialID = dtbData.Rows(i).Item("MaterialID") Then
                dtbData.Rows.RemoveAt(i)
                i = i - 1
            Else
                preMaterialID = CInt(dtbData.Rows(i).Item("MaterialID"))

            End If
        Next i
        Return dtbData
    End Function

    'Shedule Register
    'Get Minimum Stock Material
    Public Shared Function ListMinimumStockMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal isListMaterialFromMonthlyStock As Boolean, ByVal invID As Integer, ByVal langID As Integer, ByVal staffID As Integer, ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMat As Integer, ByVal startDate As String, ByVal EnableDocGroupSetting As Boolean, ByRef dtMaterialUnit As DataTable) As DataTable

        ' Sums each material's signed stock from startDate on for one inventory level and returns
        ' the materials whose MinimumStock is above that sum. The unit rows for the same materials
        ' come back through dtMaterialUnit. startDate goes into the SQL text unchanged, unlike the
        ' Date parameters elsewhere that pass through FormatDateForMySQL.
        Dim strSQL, strOrderCondition As String

        Dim dtbData As DataTable
        Dim strMaterialID As String
        Dim i As Integer

        'if ordering g-d-m
        'Cond: Order By mg, md, m
        'if ordering m
        'Cond: Order By m
        strOrderCondition = ""
        ' Each sort piece ends in a comma, and sv.CurrentAmount is appended last to close the
        ' list. For example, orderingType 1 with orderMat 2 gives "Order By  m.MaterialName,
        ' m.MaterialID,  sv.CurrentAmount ".
        strOrderCondition = "Order By "
        Select Case orderingType
            Case 0
                'Ordering by Group-Department-Material
                'Group
                Select Case orderGroup
                    Case 0
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupCode, "
                    Case 2
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupName, "
                End Select

                'Department
                Select Case orderDept
                    Case 0
                        strOrderCondition = strOrderCondition & " md.MaterialDeptID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " md.MaterialDeptCode, "
                    Case 2
                        strOrderCondition = strOrderCondition & " md.MaterialDeptName, "
                End Select

                'Material
                Select Case orderMat
                    Case 0
                        strOrderCondition = strOrderCondition & " m.MaterialID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderCondition = strOrderCondition & " m.MaterialName, m.MaterialID, "
                End Select
            Case 1
                'Ordering by Material
                Select Case orderMat
                    Case 0
                        strOrderCondition = strOrderCondition & " m.MaterialID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderCondition = strOrderCondition & " m.MaterialName, m.MaterialID, "
                End Select
        End Select
        strOrderCondition = strOrderCondition & " sv.CurrentAmount "

        'Insert minimum stock material
        'Insert StockMinimumTables
        strSQL = "Drop Table If Exists StockcardForMinimum" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Holds one current-amount row per material that has documents since startDate.
        strSQL = "Create Table If Not Exists StockcardForMinimum" & staffID & " (MaterialID int NOT NULL, " + _
                                "CurrentAmount decimal(18,4)); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "ALTER TABLE StockcardForMinimum" & staffID & " ADD INDEX " + _
                        " StockcardForMinimum" & staffID & "Index (MaterialID);"
        dbUtil.sqlExecute(strSQL, objCnn)
        ' Without the monthly-stock setting, every material with documents is summed; with it,
        ' only materials listed in MonthlyStockMaterial for invID. There is no end date, so all
        ' later documents count.
        If isListMaterialFromMonthlyStock = False Then
            strSQL = "Insert INTO StockcardForMinimum" & staffID & " " + _
                              "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount) " + _
                            "From Document d, DocDetail dd, DocumentType dt " + _
                              "Where d.DocumentID = dd.DocumentID AND " + _
                              "d.ShopID = dd.ShopID AND " + _
                              "d.ProductLevelID = " & invID & " AND " + _
                              "d.DocumentTypeID = dt.DocumentTypeID AND " + _
                              "d.ShopID = dt.ShopID AND " + _
                              " dt.LangID = " & langID & " AND " + _
                              "dt.ComputerID = 0 AND " + _
                              "d.DocumentDate >= " & startDate + " AND " + _
                              " d.DocumentStatus = 2 " + _
                              "Group by dd.ProductID "
        Else
            strSQL = " Insert INTO StockcardForMinimum" & staffID & "  " + _
                    "Select dd.ProductID, Sum(MovementInStock * UnitSmallAmount)  " + _
                    "From Document d, DocDetail dd, DocumentType dt, MonthlyStockMaterial msm  " + _
                    "Where d.DocumentID = dd.DocumentID AND  " + _
                    " d.ShopID = dd.ShopID AND   " + _
                    " d.ProductLevelID = " & invID & " AND  " + _
                    " d.DocumentTypeID = dt.DocumentTypeID AND  " + _
                    " d.ShopID = dt.ShopID AND   " + _
                    " dt.LangID = " & langID & " AND  " + _
                    " dt.ComputerID = 0 AND  " + _
                    " d.DocumentDate >= " & startDate + " AND   " + _
                    " d.DocumentStatus = 2 AND " + _
                    " dd.ProductID = msm.MaterialID AND msm.ProductLevelID = " & invID & _
                    " Group by dd.ProductID "


        End If
        dbUtil.sqlExecute(strSQL, objCnn)


        'Get Material Unit
        strSQL = "Drop Table If Exists MinimumSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Same layout as StockSelectMaterialUnit, filled by the same setting-then-fallback rule.
        strSQL = "Create Table If Not Exists MinimumSelectMaterialUnit" & staffID & " (" + _
                        " MaterialID int NOT NULL, " + _
                        " UnitSmallName varchar(50), " + _
                        " UnitLargeName varchar(50), " + _
                        " UnitSmallRatio int, " + _
                        " UnitLargeRatio int, " + _
                        " IsDefault tinyint default '0'); "
        dbUtil.sqlExecute(strSQL, objCnn)


        Dim settingGroupID As Integer

        If EnableDocGroupSetting = True Then
            ' invID is converted to text for the string parameter, and ToIDList parses it back
            ' into a single ID.
            settingGroupID = GetMaterialUnitSettingGroup(dbUtil, objCnn, invID)
        Else
            settingGroupID = 1
        End If

        ' Materials with a monthly-stock unit setting in this group take their setting rows, as in
        ' the summary build.
        strSQL = "Select Distinct m.MaterialID From StockcardForMinimum" & staffID & " m, MaterialDocumentTypeUnitSetting md Where m.MaterialID = md.MaterialID AND md.SettingGroupID = " & settingGroupID & " AND " + _
                          " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK

        dtbData = dbUtil.List(strSQL, objCnn)
        strMaterialID = ""

        For i = 0 To dtbData.Rows.Count - 1
            strMaterialID = strMaterialID & dtbData.Rows(i).Item("MaterialID") & ", "
        Next i

        If strMaterialID <> "" Then
            strMaterialID = Mid(strMaterialID, 1, Len(strMaterialID) - 2)

            '[20101208]- [Lay don vi theo group set]
            strSQL = "Insert INTO MinimumSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " + _
                            " UnitSmallRatio, UnitLargeRatio, IsDefault) " + _
                            " Select md.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                            "ur.UnitSmallRatio, ur.UnitLargeRatio,  " + _
                            "md.IsDefault " + _
                            "From MaterialDocumentTypeUnitSetting md, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                            "Where md.MaterialID IN (" & strMaterialID & ") AND " + _
                            "md.SettingGroupID = " & settingGroupID & " AND " + _
                            " md.DocumentTypeID = " & DOCUMENTTYPE_MONTHLYSTOCK & " AND " + _
                            "ul.UnitLargeID = md.SelectUnitLargeID AND " + _
                            " us.UnitSmallID = md.UnitSmallID AND " + _
                            "ur.Deleted = 0 AND " + _
                            "ur.UnitSmallID = us.UnitSmallID AND " + _
                            " ur.UnitLargeID = ul.UnitLargeID "
            dbUtil.sqlExecute(strSQL, objCnn)
        Else
            strMaterialID = "-1"
        End If

        ' StockcardForMinimum has no unit column, so the fallback joins Materials to reach each
        ' material's small unit.
        strSQL = "Insert INTO MinimumSelectMaterialUnit" & staffID & "(MaterialID, UnitSmallName, UnitLargeName, " + _
                        " UnitSmallRatio, UnitLargeRatio, IsDefault) " + _
                        " Select m.MaterialID, us.UnitSmallName, ul.UnitLargeName, " + _
                        "ur.UnitSmallRatio, ur.UnitLargeRatio, 0 " + _
                        "From StockcardForMinimum" & staffID & " sf, Materials m, UnitSmall us, UnitLarge ul, UnitRatio ur " + _
                        "Where sf.MaterialID NOT IN (" & strMaterialID & ") AND " + _
                        "sf.MaterialID = m.MaterialID AND " + _
                        " m.UnitSmallID = us.UnitSmallID AND " + _
                        " ur.Deleted = 0 AND " + _
                        " ur.UnitSmallID = us.UnitSmallID AND " + _
                        "ur.UnitLargeID = ul.UnitLargeID "
        dbUtil.sqlExecute(strSQL, objCnn)

        'Get Material Unit

        strSQL = " Select *  From MinimumSelectMaterialUnit" & staffID & " " + _
                         "Order by MaterialID, IsDefault DESC, UnitSmallRatio "
        ' Read into the ByRef table before the work table is dropped. Unlike
        ' StockcardMaterialUnit, every unit row is kept, sorted with each material's default
        ' first.
        dtMaterialUnit = dbUtil.List(strSQL, objCnn)


        ' The comparison is strict: MinimumStock 10 with a current amount of 10 is not listed, but
        ' 9.5 is. Materials with no documents since startDate have no row and are never listed.
        strSQL = "Select mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " + _
                             " md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " + _
                             " m.MaterialID, m.MaterialCode, m.MaterialName, sv.CurrentAmount, m.MinimumStock " + _
                             "From MaterialGroup mg, MaterialDept md, Materials m, StockcardForMinimum" & staffID & " sv " + _
                             "Where mg.MaterialGroupID = md.MaterialGroupID AND " + _
                             " md.MaterialDeptID = m.MaterialDeptID AND " + _
                             " m.MaterialID = sv.MaterialID AND m.Deleted = 0 AND " + _
                             " m.MinimumStock > sv.CurrentAmount " & strOrderCondition

        dtbData = dbUtil.List(strSQL, objCnn)

        'Drop StockcardForMinimumTempTable
        strSQL = "Drop Table If Exists StockcardForMinimum" & staffID & ";"
        ' Both work tables are dropped after the results are loaded into DataTables, so the
        ' returned data does not depend on them.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists MinimumSelectMaterialUnit" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)


        Return dtbData


    End Function

    'Shedule Register
    'Get Material missing unit
    Public Shared Function ListMaterialMissingUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal langID As Integer, ByVal staffID As Integer, ByVal orderingType As Integer, ByVal orderGroup As Integer, ByVal orderDept As Integer, ByVal orderMat As Integer) As DataTable

        ' Lists non-deleted materials whose units are incomplete, with MissingType 3, 1 or 2. Type
        ' 3 means the small unit row is absent, and type 1 means the small unit has no non-deleted
        ' ratio. Type 2 means every non-deleted ratio of the small unit points to a large unit
        ' that is missing or has no name. The sort is built as in ListMinimumStockMaterial, with
        ' MissingType as the last key.
        Dim strSQL, strOrderCondition As String
        Dim dtbData As DataTable

        'if ordering g-d-m
        'Cond: Order By mg, md, m
        'if ordering m
        'Cond: Order By m
        strOrderCondition = ""
        strOrderCondition = "Order By "
        Select Case orderingType
            Case 0
                'Ordering by Group-Department-Material
                'Group
                Select Case orderGroup
                    Case 0
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupCode, "
                    Case 2
                        strOrderCondition = strOrderCondition & " mg.MaterialGroupName, "
                End Select

                'Department
                Select Case orderDept
                    Case 0
                        strOrderCondition = strOrderCondition & " md.MaterialDeptID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " md.MaterialDeptCode, "
                    Case 2
                        strOrderCondition = strOrderCondition & " md.MaterialDeptName, "
                End Select

                'Material
                Select Case orderMat
                    Case 0
                        strOrderCondition = strOrderCondition & " m.MaterialID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderCondition = strOrderCondition & " m.MaterialName, m.MaterialID, "
                End Select
            Case 1
                'Ordering by Material
                Select Case orderMat
                    Case 0
                        strOrderCondition = strOrderCondition & " m.MaterialID, "
                    Case 1
                        strOrderCondition = strOrderCondition & " m.MaterialCode, m.MaterialID, "
                    Case 2
                        strOrderCondition = strOrderCondition & " m.MaterialName, m.MaterialID, "
                End Select
        End Select
        strOrderCondition = strOrderCondition & " mu.MissingType "

        'Insert material inv unit missing
        strSQL = "Drop Table If Exists MaterialMissingUnitTemp" & staffID & ";"
        ' All four work tables are dropped and recreated so no rows from an earlier run carry
        ' over.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists MaterialMissingUnitTemp" & staffID & " (MaterialID int NOT NULL, " + _
                                "MissingType int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists MissingUnitTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists MissingUnitTemp" & staffID & " (UnitSmallID int NOT NULL, " + _
                                "MissingType int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists UnitRatioNumber" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists UnitRatioNumber" & staffID & " (UnitSmallID int NOT NULL, " + _
                                "NumberRatio int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists UnitLargeMissing" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists UnitLargeMissing" & staffID & " (UnitSmallID int NOT NULL, " + _
                                "NumberMissing int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Counts, per small unit, the non-deleted ratios whose large unit is absent or has a NULL
        ' name; the left join makes both cases show up as a NULL UnitLargeName.
        strSQL = "Insert INTO UnitLargeMissing" & staffID & " " + _
                      "Select ur.UnitSmallID, Count(*) " + _
                      "From UnitRatio ur LEFT OUTER JOIN UnitLarge ul " + _
                      "ON ur.UnitLargeID = ul.UnitLargeID " + _
                      "Where ur.Deleted = 0 AND " + _
                      "ul.UnitLargeName IS NULL " + _
                      "Group by ur.UnitSmallID "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Counts all non-deleted ratios, but only for small units that already have at least one
        ' missing large unit.
        strSQL = "Insert INTO UnitRatioNumber" & staffID & " " + _
                       "Select ur.UnitSmallID, Count(*) " + _
                       "From UnitRatio ur, UnitLargeMissing" & staffID & " um " + _
                       "Where ur.Deleted = 0 AND " + _
                       "ur.UnitSmallID = um.UnitSmallID " + _
                       "Group by ur.UnitSmallID "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' Type 2 is set only when every ratio is missing its large unit. For example, 3 ratios
        ' with 3 missing gives type 2, while 2 missing out of 3 is not listed.
        strSQL = "Insert INTO MissingUnitTemp" & staffID & "(UnitSmallID, MissingType) " + _
                          "Select um.UnitSmallID, 2 From UnitLargeMissing" & staffID & " um, UnitRatioNumber" & staffID & " un " + _
                          "Where um.UnitSmallID = un.UnitSmallID AND " + _
                          " um.NumberMissing = un.NumberRatio "
        dbUtil.sqlExecute(strSQL, objCnn)


        ' Deleted = 0 sits in the ON clause so small units whose ratios are all deleted still
        ' join. Count(ur.UnitSmallID) counts only matched rows, giving 0 for them, so they get
        ' type 1.
        strSQL = "Insert INTO MissingUnitTemp" & staffID & "(UnitSmallID, MissingType) " + _
                         "Select us.UnitSmallID, 1 From UnitSmall us LEFT OUTER JOIN UnitRatio ur ON " + _
                         " us.UnitSmallID = ur.UnitSmallID AND ur.Deleted = 0 " + _
                         "Group by us.UnitSmallID Having Count(ur.UnitSmallID) = 0 "
        ' Types 1 and 2 exclude each other, since type 2 needs at least one non-deleted ratio and
        ' type 1 needs none.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Insert INTO MaterialMissingUnitTemp" & staffID & "(MaterialID, MissingType) " + _
                         "Select m.MaterialID, 3 From Materials m LEFT OUTER JOIN UnitSmall us ON " + _
                         " m.UnitSmallID = us.UnitSmallID " + _
                         "Where m.Deleted = 0 AND " + _
                         "us.UnitSmallID IS NULL "
        ' Type 3 is a material whose UnitSmallID finds no UnitSmall row at all.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Insert INTO MaterialMissingUnitTemp" & staffID & "(MaterialID, MissingType) " + _
                         "Select m.MaterialID, mu.MissingType From Materials m, MissingUnitTemp" & staffID & " mu " + _
                         "Where m.Deleted = 0 AND " + _
                         "m.UnitSmallID = mu.UnitSmallID "
        ' Carries the small-unit types over to every non-deleted material using that small unit.
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, " + _
                        " md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " + _
                        " m.MaterialID, m.MaterialCode, m.MaterialName, mu.MissingType " + _
                        "From MaterialGroup mg, MaterialDept md, Materials m, MaterialMissingUnitTemp" & staffID & " mu " + _
                        "Where mg.MaterialGroupID = md.MaterialGroupID AND " + _
                        " md.MaterialDeptID = m.MaterialDeptID AND " + _
                        " m.MaterialID = mu.MaterialID AND m.Deleted = 0 " & strOrderCondition

        ' Only materials in an existing group and department appear, because of the inner joins to
        ' MaterialGroup and MaterialDept.
        dtbData = dbUtil.List(strSQL, objCnn)

        'Drop missing unit temp tables
        strSQL = "Drop Table If Exists MaterialMissingUnitTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists MissingUnitTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists MissingUnitTemp" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists UnitRatioNumber" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Drop Table If Exists UnitLargeMissing" & staffID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)


        Return dtbData
    End Function

    'CheckCalDailyStock
    'Check Setting "list material by setting monthly"
    Public Shared Function IsListMaterialFromMonthlyStockMaterial(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal groupOfInvID As String) As Boolean
        ' Returns True only when every listed level that exists has a nonzero
        ' ListMaterialSetByMonthlyStock; IDs with no ProductLevel row are ignored. The DESC sort
        ' puts the smallest flag last, so checking the last row covers them all. For example,
        ' flags 1 and 0 give False, flags 1 and 1 give True, and no rows give False.
        Dim strSQL As String
        Dim dtbData As DataTable
        groupOfInvID = ToIDList(groupOfInvID)
        strSQL = "Select ProductLevelID, ListMaterialSetByMonthlyStock " + _
                        "From ProductLevel " + _
                        "Where ProductLevelID IN (" & groupOfInvID & ") " + _
                        "Order by ListMaterialSetByMonthlyStock DESC "
        dtbData = dbUtil.List(strSQL, objCnn)

        If dtbData.Rows.Count = 0 Then
            Return False
        Else
            'Get the first ListMaterialSetByMonthlyStock = 0
            If dtbData.Rows(dtbData.Rows.Count - 1).Item("ListMaterialSetByMonthlyStock") = 0 Then
                Return False
            End If

            Return True

        End If
    End Function
    ''' <summary>
    ''' Reads the flag from the first Property row. No rows, a zero value or any exception all give
    ''' False.
    ''' </summary>
    Public Shared Function IsEnableDocumentGroupSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection) As Boolean
        Dim strSQL As String
        Dim dtbData As DataTable
        strSQL = "Select EnableDocGroupSetting From Property "

        Try
            dtbData = dbUtil.List(strSQL, objCnn)
            If dtbData.Rows.Count = 0 Then
                Return False
            Else
                If dtbData.Rows(0)("EnableDocGroupSetting") = 0 Then
                    Return False
                Else
                    Return True
                End If
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Passes a staff-named table to the costing class's MaterialStdCost and reads every row back
    ''' from that table name. It then drops the table, so the costing rows live only in the returned
    ''' DataTable.
    ''' </summary>
    Public Shared Function GetMaterialStandardPricePerUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As OdbcConnection, ByVal stockMonth As Integer, ByVal stockYear As Integer, ByVal invID As Integer, ByVal staffID As Integer) As DataTable
        Dim objCosting As New CostingClass.pRoMiSeCosting.CostClass
        objCosting.MaterialStdCost("StockcardMaterialPricePerUnit" & staffID, stockMonth, stockYear, invID, objCnn)

        Dim dtbStandardPricePerUnit As DataTable
        Dim strSql As String
        strSql = "Select * From StockcardMaterialPricePerUnit" & staffID
        dtbStandardPricePerUnit = dbUtil.List(strSql, objCnn)

        strSql = "Drop Table If Exists StockcardMaterialPricePerUnit" & staffID & ";"
        dbUtil.sqlExecute(strSql, objCnn)

        Return dtbStandardPricePerUnit

    End Function

    ''' <summary>
    ''' Splits on commas, trims each part and parses it as an invariant-culture integer, then
    ''' rejoins with ", ". For example, " 3,12 ,-1" becomes "3, 12, -1". "3,,4" or an empty string
    ''' throws ArgumentException, so the output holds only integers and separators.
    ''' </summary>
    Private Shared Function ToIDList(ByVal idList As String) As String
        Dim ids As New List(Of String)
        For Each part As String In idList.Split(","c)
            Dim value As Integer
            If Not Integer.TryParse(part.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                Throw New ArgumentException("Invalid ID list.", "idList")
            End If
            ' Writing the parsed value back instead of the input text drops spacing and a leading
            ' plus sign, and keeps the digits culture-independent.
            ids.Add(value.ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(", ", ids.ToArray())
    End Function


End Class
