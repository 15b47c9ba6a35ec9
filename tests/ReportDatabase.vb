Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeInventoryReportModule.InventoryReportModule
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database, emptied and given the same masters for every test, with helpers that
''' insert documents of December 2026 and run a report through DisplayInventoryReport.
''' </summary>
Public Class ReportDatabase
    Implements IDisposable

    ''' <summary>
    ''' Opened once for each test instance and closed by Dispose; every helper sends its SQL through
    ''' it.
    ''' </summary>
    Public ReadOnly Connection As MySqlConnection

    Public Sub New()
        ' With the culture fixed, any culture-dependent formatting of dates and numbers gives the
        ' same text on every machine.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        ' The connection string is read from the INVENTORYREPORT_CONNECTION environment variable.
        Connection = New MySqlConnection(Environment.GetEnvironmentVariable("INVENTORYREPORT_CONNECTION"))
        Connection.Open()
        ' Every table the tests touch is emptied first because all tests share one database, which
        ' is also why the assembly attribute above turns off parallel runs.
        For Each table In {"Document", "DocDetail", "DocumentType", "DocumentTemplate", "Vendors", "MaterialGroup", "MaterialDept", _
                           "Materials", "ProductLevel", "InventoryView", "CompanyProfile", "Property", "ReportFeatureSetting", "ProgramProperty"}
            Execute("Delete From " & table)
        Next
        ' Each entry is an ID, a header and a name split on spaces, so a name must be one word;
        ' the header becomes the prefix of printed numbers such as PO202612/0007.
        For Each docType In {"1 PO Purchase", "2 RO Receive", "39 DR Direct-Receive", "3 TO Transfer", "25 TI Receive-Transfer", _
                             "50 AD Adjust-Direct-Receive", "53 AR Adjust-Receive", "10 AJ Stock-Adjust", "11 SC Stock-Count"}
            Dim f = docType.Split(" "c)
            Insert("DocumentType", "DocumentTypeID, ShopID, ComputerID, LangID, DocumentTypeHeader, DocumentTypeName", f(0), 1, 0, 2, f(1), f(2))
        Next
        ' Two groups with one department each: Dry and Baking hold flour 101 and sugar 102, and
        ' Fresh and Meat hold beef 201; the material-grouped tests print these names as headers
        ' and subtotals.
        Insert("MaterialGroup", "MaterialGroupID, MaterialGroupCode, MaterialGroupName", 1, "G1", "Dry")
        Insert("MaterialGroup", "MaterialGroupID, MaterialGroupCode, MaterialGroupName", 2, "G2", "Fresh")
        Insert("MaterialDept", "MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName", 11, 1, "D11", "Baking")
        Insert("MaterialDept", "MaterialDeptID, MaterialGroupID, MaterialDeptCode, MaterialDeptName", 21, 2, "D21", "Meat")
        Insert("Materials", "MaterialID, MaterialDeptID, MaterialCode, MaterialName", 101, 11, "M101", "Flour")
        Insert("Materials", "MaterialID, MaterialDeptID, MaterialCode, MaterialName", 102, 11, "M102", "Sugar")
        Insert("Materials", "MaterialID, MaterialDeptID, MaterialCode, MaterialName", 201, 21, "M201", "Beef")
        ' Report asks for store 1, and the InventoryView rows below list stores 2 and 3 as the
        ' inventories seen from store 1.
        Insert("ProductLevel", "ProductLevelID, ProductLevelCode, ProductLevelName", 1, "S1", "Main Store")
        Insert("ProductLevel", "ProductLevelID, ProductLevelCode, ProductLevelName", 2, "S2", "Kitchen")
        Insert("ProductLevel", "ProductLevelID, ProductLevelCode, ProductLevelName", 3, "S3", "Bar")
        Insert("InventoryView", "ViewFromProductLevelID, InventoryID, InventoryName", 1, 2, "Kitchen")
        Insert("InventoryView", "ViewFromProductLevelID, InventoryID, InventoryName", 1, 3, "Bar")
        ' Vendor 1 is in vendor group 1 and vendor 2 in group 2, which the vendor-group filter
        ' test depends on.
        Insert("Vendors", "VendorID, ShopID, VendorGroupID, VendorCode, VendorName", 1, 1, 1, "V1", "Alpha Foods")
        Insert("Vendors", "VendorID, ShopID, VendorGroupID, VendorCode, VendorName", 2, 1, 2, "V2", "Beta Supply")
        Insert("CompanyProfile", "CompanyID, CompanyVAT", 1, 7)
    End Sub

    ''' <summary>Runs sql with values bound to @p0, @p1 and so on.</summary>
    Public Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        ' The i-th value is bound to @pi, so placeholders in sql must follow that naming.
        Using cmd As New MySqlCommand(sql, Connection)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Insert(ByVal table As String, ByVal columns As String, ByVal ParamArray values() As Object)
        ' There is one placeholder per value, so the column list must name as many columns as
        ' there are values, in the same order.
        Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)
        Execute("Insert Into " & table & " (" & columns & ") Values (" & String.Join(", ", names) & ")", values)
    End Sub

    ''' <summary>A document of shop 1 dated day December 2026; refDoc is a document of shop 1.</summary>
    Public Sub AddDocument(ByVal id As Integer, ByVal typeID As Integer, ByVal day As Integer, ByVal number As Integer, _
                           Optional ByVal store As Integer = 1, Optional ByVal vendor As Integer = 1, Optional ByVal toInv As Integer = 0, _
                           Optional ByVal refDoc As Integer = 0, Optional ByVal fromInv As Integer = 0, Optional ByVal status As Integer = 2)
        ' The year and month columns repeat the year and month of the date; DocIDRefShopID is 1
        ' only when refDoc is set, so a document with no reference stores 0 in both.
        Insert("Document", "DocumentID, ShopID, DocumentTypeID, DocumentDate, DocumentYear, DocumentMonth, DocumentNumber, DocumentStatus, " & _
               "ProductLevelID, VendorID, ToInvID, FromInvID, DocumentIDRef, DocIDRefShopID", _
               id, 1, typeID, New Date(2026, 12, day), 2026, 12, number, status, store, vendor, toInv, fromInv, refDoc, If(refDoc = 0, 0, 1))
    End Sub

    ''' <summary>
    ''' A line of unit 1 (kg), 2 (box) or 3 (pc). The net is amount x price less the discount; tax
    ''' type 1 adds 7% VAT, tax type 2 takes it out of that net, tax type 0 has none.
    ''' </summary>
    Public Sub AddLine(ByVal docID As Integer, ByVal detailID As Integer, ByVal product As Integer, ByVal amount As Decimal, _
                       ByVal price As Decimal, Optional ByVal unit As Integer = 1, Optional ByVal smallAmount As Decimal = -1, _
                       Optional ByVal discount As Decimal = 0, Optional ByVal discountAmount As Decimal = 0, Optional ByVal taxType As Integer = 1)
        ' Worked example: 10 x 25.00 with a 4% discount and 5.00 off is 250.00 x 96 / 100 - 5.00 =
        ' 235.00.
        Dim net As Decimal = amount * price * (100 - discount) / 100 - discountAmount
        Dim tax As Decimal = 0
        If taxType = 1 Then tax = net * 7 / 100
        ' For tax type 2 the price includes VAT: a net of 107.00 splits into 7.00 tax and 100.00
        ' net.
        If taxType = 2 Then tax = net - net * 100 / 107 : net -= tax
        ' UnitName is looked up by the unit number, so unit 0 gives an empty name and a unit above
        ' 3 throws; a smallAmount left at -1 stores the ordered amount instead.
        Insert("DocDetail", "DocDetailID, DocumentID, ShopID, ProductID, UnitID, UnitName, ProductAmount, UnitSmallAmount, " & _
               "ProductPricePerUnit, ProductDiscount, ProductDiscountAmount, ProductNetPrice, ProductTax, ProductTaxType", _
               detailID, docID, 1, product, unit, {"", "kg", "box", "pc"}(unit), amount, If(smallAmount = -1, amount, smallAmount), _
               price, discount, discountAmount, net, tax, taxType)
    End Sub

    ''' <summary>Runs the short overload for store 1 over December 2026 and asserts that it succeeds.</summary>
    Public Function Report(ByVal reportType As ReportType, ByVal groupBy As ReportGroupBy, ByVal docType As String, _
                           Optional ByVal onlySummary As Boolean = False, Optional ByVal toOrFromStore As String = "", _
                           Optional ByVal materialGroupID As Integer = -1, Optional ByVal materialDeptID As Integer = -1, _
                           Optional ByVal materialID As Integer = -1, Optional ByVal vendorGroupID As Integer = -1, _
                           Optional ByVal vendorID As Integer = -1, Optional ByVal fromDay As Integer = 1) As List(Of InventoryReport_Data)
        Dim lines As List(Of InventoryReport_Data) = Nothing
        Dim strErr As String = ""
        ' Store 1 and a range from fromDay to the 31st are fixed; strErr is the assertion message,
        ' so a failed report shows its error text.
        Assert.True(InventoryReportModule.DisplayInventoryReport(New CDBUtil, Connection, reportType, groupBy, docType, onlySummary, _
                        materialGroupID, materialDeptID, materialID, vendorGroupID, 1, vendorID, 1, toOrFromStore, _
                        New Date(2026, 12, fromDay), New Date(2026, 12, 31), "Test", strErr, lines), strErr)
        ' An empty range gives an empty list, not Nothing.
        Return lines
    End Function

    ''' <summary>
    ''' Each line as "type|date|number|reference|material|unit|qty|average|last|price|discount|net|VAT|total".
    ''' </summary>
    Public Shared Function Show(ByVal lines As List(Of InventoryReport_Data)) As String()
        ' The type column is the first letter of the LineType name, which is D, S or G in these
        ' tests.
        Return lines.Select(Function(l) String.Join("|", l.LineType.ToString()(0), l.DocumentDate, l.DocumentNumber, l.ReferenceDocumentNumber, _
                            l.MaterialName, l.UnitName, l.Qty, l.AveragePricePerUnit, l.LastPricePerUnit, l.PricePerUnit, l.Discount, _
                            l.TotalPriceExcludeVAT, l.VAT, l.TotalPriceIncludeVAT)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Dispose()
    End Sub
End Class
