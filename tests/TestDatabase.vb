Imports POSMySQL.POSControl

' The tests share one database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the database that STOCKCARD_ODBC points at (db/setup.sh makes the default one), empties
''' it and inserts the rows a test needs.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Public ReadOnly Conn As OdbcConnection
    Public ReadOnly Util As New CDBUtil

    Private Shared ReadOnly Tables As String() = {"ProductLevel", "Property", "MaterialGroup", "MaterialDept", _
        "Materials", "MonthlyStockMaterial", "UnitSmall", "UnitLarge", "UnitRatio", "MaterialDocumentTypeUnitSetting", _
        "MaterialDocumentTypeUnitSettingShop", "DocumentType", "DocumentTypeGroup", "DocumentTypeGroupValue", _
        "Document", "DocDetail", "StockDetailHistory", "MaterialStdPrice"}

    Public Sub New()
        Dim connectionString As String = Environment.GetEnvironmentVariable("STOCKCARD_ODBC")
        If String.IsNullOrEmpty(connectionString) Then
            connectionString = "Driver={MariaDB Unicode};Server=localhost;Database=stockcard;Uid=stockcard;Pwd=stockcard;"
        End If
        Conn = New OdbcConnection(connectionString)
        Conn.Open()
        For Each table As String In Tables
            Util.sqlExecute("Delete From " & table, Conn)
        Next
    End Sub

    Public Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Using command As New OdbcCommand("Insert INTO " & table & " VALUES (" & String.Join(", ", values.Select(Function(v) "?")) & ")", Conn)
            For Each value As Object In values
                command.Parameters.AddWithValue("?", value)
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' An approved document of inventory 1, shop 1, with one line for each (material, amount) pair.
    ''' </summary>
    Public Sub Doc(ByVal id As Integer, ByVal typeID As Integer, ByVal day As Integer, ByVal refID As Integer, ByVal ParamArray lines() As Integer)
        Insert("Document", id, 1, 1, typeID, New Date(2026, 11, day), 2, refID, If(refID = 0, 0, 1))
        For i As Integer = 0 To lines.Length - 1 Step 2
            Insert("DocDetail", id, 1, lines(i), lines(i + 1))
        Next
    End Sub

    ''' <summary>
    ''' The worked case: material 1 (M1, grams, 1000 g to 1 kg) with 10000 g of type 10 on 1 Nov,
    ''' a receipt of 2000, a sale of 3000, an after-sale waste of 100 and, on 30 Nov, a type 7 count
    ''' with an adjust document of -500. Its standard price is 0.05 per g.
    ''' </summary>
    Public Shared Function WorkedCase() As TestDatabase
        Dim db As New TestDatabase
        db.Insert("ProductLevel", 1, 0)
        db.Insert("Property", 0)
        db.Insert("MaterialGroup", 1, "G1", "Food", 0)
        db.Insert("MaterialDept", 1, 1, "D1", "Dry", 0)
        db.Insert("UnitSmall", 1, "g")
        db.Insert("UnitLarge", 1, "kg")
        db.Insert("UnitRatio", 1, 1, 1000, 1, 0)
        db.Insert("Materials", 1, 1, "M1", "Flour", 1, 20000, 0)
        For Each type As Integer() In {({10, 1}), ({1, 1}), ({2, -1}), ({3, -1}), ({7, 1}), ({8, 1}), ({24, 1})}
            db.Insert("DocumentType", type(0), 1, 1, 0, type(1))
        Next
        db.Insert("DocumentTypeGroup", 1, "Receive", "Receipts", 1, 1)
        db.Insert("DocumentTypeGroup", 2, "Sale", "Sales", -1, 1)
        db.Insert("DocumentTypeGroup", 3, "Waste", "Waste after sale", 1001, 1)
        For group As Integer = 1 To 3
            db.Insert("DocumentTypeGroupValue", group, group)
        Next
        db.Doc(1, 10, 1, 0, 1, 10000)
        db.Doc(2, 1, 5, 0, 1, 2000)
        db.Doc(3, 2, 10, 0, 1, 3000)
        db.Doc(4, 3, 12, 0, 1, 100)
        db.Doc(5, 7, 30, 0, 1, 8400)
        db.Doc(6, 8, 30, 5, 1, -500)
        db.Insert("MaterialStdPrice", 1, 11, 2026, 1, 0.05D)
        Return db
    End Function

    ''' <summary>
    ''' CreateStockCardForBackOffice for inventory 1 in November 2026, ordered by group, department
    ''' and material, with two decimals; it must succeed.
    ''' </summary>
    Public Function Card(Optional ByVal dayFrom As Integer = 1, Optional ByVal cost As Boolean = True, _
                         Optional ByVal totals As Boolean = False, Optional ByVal viewOnlyHasMovement As Boolean = False, _
                         Optional ByVal daily As Boolean = False, Optional ByVal groupID As Integer = -1, _
                         Optional ByVal deptID As Integer = -1) As DataTable
        Dim dtColumn As DataTable = Nothing
        Dim dtData As DataTable = Nothing
        Dim resultText As String = ""
        Assert.True(StockCardModule.CreateStockCardForBackOffice(Util, Conn, viewOnlyHasMovement, "1", dayFrom, 11, 2026, 30, 11, 2026, _
            daily, groupID, deptID, 0, 0, 0, 0, 1, cost, 2, totals, dtColumn, dtData, resultText), resultText)
        Return dtData
    End Function

    Public Shared Function Row(ByVal dtData As DataTable, ByVal code As String) As DataRow
        Return dtData.Select("MaterialCode = '" & code & "'").Single()
    End Function

    Public Shared Function Cells(ByVal row As DataRow, ByVal ParamArray names() As String) As String
        Return String.Join(" ", names.Select(Function(n) row(n)))
    End Function

    Public Shared Function Codes(ByVal dtData As DataTable) As String
        Return String.Join(",", dtData.Rows.Cast(Of DataRow).Select(Function(r) r("MaterialCode")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

End Class
