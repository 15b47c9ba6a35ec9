Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeInventoryReportModule

''' <summary>
''' Prints one inventory report:
''' connectionString reportType groupBy docTypes storeID startDate endDate [summary]
''' with the report type and grouping by their enum names and the dates as yyyy-MM-dd.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 0 after printing the rows, or 1 after printing strErr; args(0) to args(6) must all
    ''' be given, and a shorter array throws IndexOutOfRangeException.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim strErr As String = ""
        Dim lines As List(Of InventoryReportModule.InventoryReport_Data) = Nothing

        Using conn As New MySqlConnection(args(0))
            conn.Open()
            ' The -1 values are passed where the tests pass their unfiltered defaults; args(4) is
            ' the store, and the summary-only view is chosen only when an eighth argument is
            ' exactly the lower-case "summary".
            If InventoryReportModule.DisplayInventoryReport(New CDBUtil, conn, [Enum].Parse(Of ReportType)(args(1)), _
                                                            [Enum].Parse(Of ReportGroupBy)(args(2)), args(3), _
                                                            args.Length > 7 AndAlso args(7) = "summary", _
                                                            -1, -1, -1, -1, -1, -1, CInt(args(4)), "", _
                                                            Date.ParseExact(args(5), "yyyy-MM-dd", CultureInfo.InvariantCulture), _
                                                            Date.ParseExact(args(6), "yyyy-MM-dd", CultureInfo.InvariantCulture), _
                                                            "Example", strErr, lines) = False Then
                Console.WriteLine(strErr)
                Return 1
            End If
        End Using

        For Each line In lines
            ' Reflection takes every public String field of the row and drops the empty ones, so
            ' columns shift from row to row and fields of other types are never printed.
            Dim columns = GetType(InventoryReportModule.InventoryReport_Data).GetFields() _
                .Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(line))).Where(Function(v) v <> "")
            Console.WriteLine(line.LineType.ToString() & vbTab & String.Join(vbTab, columns))
        Next
        Return 0
    End Function
End Module
