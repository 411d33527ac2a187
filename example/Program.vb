Imports POSMySQL.POSControl
Imports pRoMiSeStockCardModule

' Prints the stock card (cost and totals on), the minimum-stock list and the materials missing a
' unit from the database that STOCKCARD_ODBC points at.
' Usage: dotnet run --project example -- <inventory IDs, e.g. 1,2> <date from> <date to> (yyyy-MM-dd)
Module Program

    ''' <summary>
    ''' Returns 2 on a wrong argument count, 1 when the stock card call reports failure (its text
    ''' goes to standard error), and 0 after all three tables print. A date not in yyyy-MM-dd throws
    ''' from ParseExact instead.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("usage: Example <inventory IDs> <date from> <date to>")
            Return 2
        End If
        Dim dateFrom As Date = Date.ParseExact(args(1), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim dateTo As Date = Date.ParseExact(args(2), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' An unset or empty STOCKCARD_ODBC falls back to a local MariaDB database named stockcard.
        Dim connectionString As String = Environment.GetEnvironmentVariable("STOCKCARD_ODBC")
        If String.IsNullOrEmpty(connectionString) Then
            connectionString = "Driver={MariaDB Unicode};Server=localhost;Database=stockcard;Uid=stockcard;Pwd=stockcard;"
        End If
        Dim dbUtil As New CDBUtil
        Dim dtColumn As DataTable = Nothing
        Dim dtData As DataTable = Nothing
        Dim resultText As String = ""

        Using conn As New OdbcConnection(connectionString)
            conn.Open()
            ' The arguments match the tests' Card helper in position: movement filter off, daily
            ' count off, group and department -1, cost on, two decimals and totals on. The call
            ' fills dtColumn, dtData and resultText.
            If Not StockCardModule.CreateStockCardForBackOffice(dbUtil, conn, False, args(0), _
                    dateFrom.Day, dateFrom.Month, dateFrom.Year, dateTo.Day, dateTo.Month, dateTo.Year, _
                    False, -1, -1, 0, 0, 0, 0, 1, True, 2, True, dtColumn, dtData, resultText) Then
                Console.Error.WriteLine(resultText)
                Return 1
            End If
            Console.WriteLine("== Stock card")
            ' The header is the three name columns followed by each ColumnName of dtColumn in
            ' order, so with cost on it includes PricePerUnit and the _Cost columns.
            PrintTable(dtData, New String() {"MaterialCode", "MaterialName", "UnitName"}.Concat( _
                       dtColumn.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ColumnName")))).ToArray())

            Console.WriteLine("== Minimum stock")
            ' The minimum-stock list takes a single inventory, the first of the comma list: "1,2"
            ' gives 1.
            PrintTable(StockCardModule.MinimumStockViewDetail(dbUtil, conn, CInt(args(0).Split(","c)(0)), dateFrom, False, 0, 0, 0, 0, 1, False), _
                       "MaterialCode", "MaterialName", "UnitName", "MinimumAmount", "CurrentAmount")

            Console.WriteLine("== Materials missing a unit")
            PrintTable(StockCardModule.ListMissingUnitMaterialDetail(dbUtil, conn, 0, 0, 0, 0, 1), _
                       "MaterialCode", "MaterialName", "MissingReason")
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Prints a tab-separated header of the given names, then each row's cells in that order. A
    ''' name the table lacks throws from the row indexer, and DBNull prints as empty.
    ''' </summary>
    Private Sub PrintTable(ByVal dtTable As DataTable, ByVal ParamArray names() As String)
        Console.WriteLine(String.Join(vbTab, names))
        For Each row As DataRow In dtTable.Rows
            Console.WriteLine(String.Join(vbTab, names.Select(Function(n) row(n).ToString())))
        Next
    End Sub

End Module
