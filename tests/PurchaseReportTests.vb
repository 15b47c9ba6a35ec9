Imports pRoMiSeInventoryReportModule
Imports POSMySQL.POSControl
Imports Xunit

''' <summary>
''' Every document here is in store 1 and in December, inside the range Report asks for unless
''' fromDay narrows it.
''' </summary>
Public Class PurchaseReportTests
    Inherits ReportDatabase

    ''' <summary>Two orders of vendor 1 (numbers 7 and 9) and one of vendor 2 (number 8).</summary>
    Private Sub AddPurchaseOrders()
        ' Nets: flour 10 x 25.00 less 4% and 5.00 is 235.00, sugar 2 x 30.00 is 60.00, beef 5 x
        ' 120.00 is 600.00 and the second sugar 30.00; VAT at 7% gives 16.45, 4.20, 42.00 and
        ' 2.10.
        AddDocument(1, 1, 1, 7)
        AddLine(1, 1, 101, 10, 25, discount:=4, discountAmount:=5)
        AddLine(1, 2, 102, 2, 30)
        AddDocument(2, 1, 2, 8, vendor:=2)
        AddLine(2, 1, 201, 5, 120, unit:=2, smallAmount:=60)
        AddDocument(3, 1, 2, 9)
        AddLine(3, 1, 102, 1, 30)
    End Sub

    ''' <summary>A direct receipt of flour and sugar, and an adjustment (edit 1) that takes back a kilo of flour.</summary>
    Private Sub AddDirectReceiptWithAdjustment()
        AddDocument(1, 39, 1, 1)
        AddLine(1, 1, 101, 10, 25)
        AddLine(1, 2, 102, 2, 30)
        ' Type 50 points back at receipt 1 through refDoc; the report prints the fromInv value as
        ' the edit number.
        AddDocument(2, 50, 2, 1, refDoc:=1, fromInv:=1)
        AddLine(2, 1, 101, -1, 25)
    End Sub

    <Fact>
    Public Sub PurchaseReportByDocumentNumber()
        AddPurchaseOrders()
        ' Only document 1 gets an invoice reference and a remark, so they can be checked on its
        ' first row.
        Execute("Update Document Set InvoiceRef = 'INV-1', Remark = 'first' Where DocumentID = 1")

        Dim lines = Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1")

        ' The discount is 10 x 25.00 x 4% plus 5.00; no receipts, so no average price.
        Assert.Equal({"D|01 December 2026|PO202612/0007||Flour|kg|10|0.00|25.00|25.00|15.00|235.00|16.45|251.45",
                      "D||||Sugar|kg|2|0.00|30.00|30.00|0.00|60.00|4.20|64.20",
                      "S||||Total||12||||15.00|295.00|20.65|315.65",
                      "D|||||||||||||",
                      "D|02 December 2026|PO202612/0008||Beef|box|5|0.00|120.00|120.00|0.00|600.00|42.00|642.00",
                      "S||||Total||5||||0.00|600.00|42.00|642.00",
                      "D|||||||||||||",
                      "D|02 December 2026|PO202612/0009||Sugar|kg|1|0.00|30.00|30.00|0.00|30.00|2.10|32.10",
                      "S||||Total||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "G||||Grand Total||18||||15.00|925.00|64.75|989.75"}, Show(lines))
        ' The first row of a document carries the vendor name, the store code and the material
        ' code as well as the invoice reference and remark set above.
        Assert.Equal({"INV-1", "first", "Alpha Foods", "S1", "M101"},
                     {lines(0).InvoiceReference, lines(0).Remark, lines(0).VendorName, lines(0).StoreCode, lines(0).MaterialCode})
        Assert.Equal("", lines(1).VendorName)
    End Sub

    <Fact>
    Public Sub PurchaseReportGroupedByDateOrVendorAndFilteredByVendor()
        AddPurchaseOrders()

        ' By date, orders 8 and 9 of the 2nd share one subtotal: 5 + 1 = 6 and 600.00 + 30.00 =
        ' 630.00; the second order shows its number but not the repeated date.
        Assert.Equal({"D|01 December 2026|PO202612/0007||Flour|kg|10|0.00|25.00|25.00|15.00|235.00|16.45|251.45",
                      "D||||Sugar|kg|2|0.00|30.00|30.00|0.00|60.00|4.20|64.20",
                      "S||||Total||12||||15.00|295.00|20.65|315.65",
                      "D|||||||||||||",
                      "D|02 December 2026|PO202612/0008||Beef|box|5|0.00|120.00|120.00|0.00|600.00|42.00|642.00",
                      "D||PO202612/0009||Sugar|kg|1|0.00|30.00|30.00|0.00|30.00|2.10|32.10",
                      "S||||Total||6||||0.00|630.00|44.10|674.10",
                      "D|||||||||||||",
                      "G||||Grand Total||18||||15.00|925.00|64.75|989.75"},
                     Show(Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentDate, "1")))

        Dim byVendor = Report(ReportType.Report_Purchase, ReportGroupBy.ByVendor, "1")
        ' Vendor 1 takes five rows (three lines, a subtotal and an empty row) and vendor 2 three,
        ' then comes the grand total: nine rows, with a vendor name only on each group's first
        ' row.
        Assert.Equal({"Alpha Foods", "", "", "", "", "Beta Supply", "", "", ""}, byVendor.Select(Function(l) l.VendorName))
        ' Vendor 1's subtotal joins orders 7 and 9: 12 + 1 = 13 and 295.00 + 30.00 = 325.00.
        Assert.Equal({"S||||Total||13||||15.00|325.00|22.75|347.75", "S||||Total||5||||0.00|600.00|42.00|642.00"},
                     Show(byVendor).Where(Function(l) l.StartsWith("S")))

        ' The vendor filter keeps only order 8; the empty numbers of continuation, subtotal and
        ' empty rows are dropped before comparing.
        Assert.Equal({"PO202612/0008"}, Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1", vendorID:=2) _
                                         .Select(Function(l) l.DocumentNumber).Where(Function(n) n <> ""))
        ' Vendor group 1 holds only vendor 1, so its orders 7 and 9 remain.
        Assert.Equal({"PO202612/0007", "PO202612/0009"}, Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1", vendorGroupID:=1) _
                                         .Select(Function(l) l.DocumentNumber).Where(Function(n) n <> ""))
    End Sub

    <Fact>
    Public Sub SummaryOnlyViewLabelsEachGroup()
        AddPurchaseOrders()

        ' With onlySummary the detail and empty rows are left out, and each subtotal takes the
        ' vendor's name instead of Total.
        Assert.Equal({"S||||Alpha Foods||13||||15.00|325.00|22.75|347.75",
                      "S||||Beta Supply||5||||0.00|600.00|42.00|642.00",
                      "G||||Grand Total||18||||15.00|925.00|64.75|989.75"},
                     Show(Report(ReportType.Report_Purchase, ReportGroupBy.ByVendor, "1", onlySummary:=True)))
    End Sub

    <Fact>
    Public Sub PurchaseReportGroupedByMaterial()
        AddPurchaseOrders()

        ' Sugar's two lines share one subtotal, 2 + 1 = 3 and 60.00 + 30.00 = 90.00, and the
        ' second line shows its own date because it differs from the first; the Dept and Group
        ' subtotals repeat the 13 and 325.00 of their only department.
        Assert.Equal({"D||||Group :Dry|||||||||",
                      "D|||| Dept :Baking|||||||||",
                      "D|01 December 2026|PO202612/0007||Flour|kg|10|0.00|25.00|25.00|15.00|235.00|16.45|251.45",
                      "S||||Flour||10||||15.00|235.00|16.45|251.45",
                      "D|||||||||||||",
                      "D|01 December 2026|PO202612/0007||Sugar|kg|2|0.00|30.00|30.00|0.00|60.00|4.20|64.20",
                      "D|02 December 2026|PO202612/0009|||kg|1|0.00|30.00|30.00|0.00|30.00|2.10|32.10",
                      "S||||Sugar||3||||0.00|90.00|6.30|96.30",
                      "D|||||||||||||",
                      "S||||Dept : Baking||13||||15.00|325.00|22.75|347.75",
                      "D|||||||||||||",
                      "S||||Group : Dry||13||||15.00|325.00|22.75|347.75",
                      "D|||||||||||||",
                      "D||||Group :Fresh|||||||||",
                      "D|||| Dept :Meat|||||||||",
                      "D|02 December 2026|PO202612/0008||Beef|box|5|0.00|120.00|120.00|0.00|600.00|42.00|642.00",
                      "S||||Beef||5||||0.00|600.00|42.00|642.00",
                      "D|||||||||||||",
                      "S||||Dept : Meat||5||||0.00|600.00|42.00|642.00",
                      "D|||||||||||||",
                      "S||||Group : Fresh||5||||0.00|600.00|42.00|642.00",
                      "D|||||||||||||",
                      "G||||Grand Total||18||||15.00|925.00|64.75|989.75"},
                     Show(Report(ReportType.Report_Purchase, ReportGroupBy.ByMaterial, "1")))
    End Sub

    <Fact>
    Public Sub DirectReceiptListsAdjustmentUnderTheLineItAdjusts()
        AddDirectReceiptWithAdjustment()

        ' The receipt sets the December average and is the last price: 25.00 for flour.
        Assert.Equal({"D|01 December 2026|DR202612/0001||Flour|kg|10|25.00|25.00|25.00|0.00|250.00|17.50|267.50",
                      "D||||Flour Edit# 1|kg|-1|25.00|25.00|25.00|0.00|-25.00|-1.75|-26.75",
                      "D||||Sugar|kg|2|30.00|30.00|30.00|0.00|60.00|4.20|64.20",
                      "S||||Total||11||||0.00|285.00|19.95|304.95",
                      "D|||||||||||||",
                      "G||||Grand Total||11||||0.00|285.00|19.95|304.95"},
                     Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByDocumentNumber, "39")))
    End Sub

    <Fact>
    Public Sub DirectReceiptGroupedByMaterialKeepsAdjustmentInItsMaterial()
        AddDirectReceiptWithAdjustment()

        Dim lines = Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByMaterial, "39"))

        ' Skip(2) passes the Dry and Baking headers; here the edit row drops the material name but
        ' keeps its leading space, and flour's subtotal is 10 - 1 = 9 and 250.00 - 25.00 = 225.00.
        Assert.Equal({"D|01 December 2026|DR202612/0001||Flour|kg|10|25.00|25.00|25.00|0.00|250.00|17.50|267.50",
                      "D|||| Edit# 1|kg|-1|25.00|25.00|25.00|0.00|-25.00|-1.75|-26.75",
                      "S||||Flour||9||||0.00|225.00|15.75|240.75"}, lines.Skip(2).Take(3))
        Assert.Equal("G||||Grand Total||11||||0.00|285.00|19.95|304.95", lines.Last())
    End Sub

    <Fact>
    Public Sub ReceiveFromPurchaseOrderShowsTheOrderAndItsAdjustment()
        ' The order has no lines and its type is not requested, so it appears only as the
        ' reference number of the receipt that points at it.
        AddDocument(1, 1, 1, 7)
        AddDocument(2, 2, 2, 3, refDoc:=1)
        AddLine(2, 1, 101, 10, 25)
        ' The adjustment's own number is 1 but fromInv is 2, and its row reads Edit# 2.
        AddDocument(3, 53, 3, 1, refDoc:=2, fromInv:=2)
        AddLine(3, 1, 101, -2, 25)

        ' Totals: 10 - 2 = 8, 250.00 - 50.00 = 200.00 and 17.50 - 3.50 = 14.00.
        Assert.Equal({"D|02 December 2026|RO202612/0003|PO202612/0007|Flour|kg|10|25.00|25.00|25.00|0.00|250.00|17.50|267.50",
                      "D||||Flour Edit# 2|kg|-2|25.00|25.00|25.00|0.00|-50.00|-3.50|-53.50",
                      "S||||Total||8||||0.00|200.00|14.00|214.00",
                      "D|||||||||||||",
                      "G||||Grand Total||8||||0.00|200.00|14.00|214.00"},
                     Show(Report(ReportType.report_ReceiveFromPO, ReportGroupBy.ByDocumentNumber, "2")))
    End Sub

    <Fact>
    Public Sub AdjustmentLinesArePlacedOnceAndTheRestAtTheDocumentChange()
        AddDocument(1, 39, 1, 1)
        AddLine(1, 1, 101, 10, 25)
        ' Two flour lines in one receipt check that the flour adjustment is placed only after the
        ' first of them.
        AddLine(1, 2, 101, 4, 25)
        AddDocument(2, 39, 2, 2)
        AddLine(2, 1, 102, 1, 30)
        AddDocument(3, 50, 3, 1, refDoc:=1, fromInv:=1)
        AddLine(3, 1, 101, -1, 25)
        ' Beef was never received, so its adjustment row shows 0.00 as both its average and its
        ' last price.
        AddLine(3, 2, 201, -1, 30, unit:=2, smallAmount:=-12)

        ' Beef has no line in the receipt: it follows the receipt's last line, inside its total.
        Assert.Equal({"D|01 December 2026|DR202612/0001||Flour|kg|10|25.00|25.00|25.00|0.00|250.00|17.50|267.50",
                      "D||||Flour Edit# 1|kg|-1|25.00|25.00|25.00|0.00|-25.00|-1.75|-26.75",
                      "D||||Flour|kg|4|25.00|25.00|25.00|0.00|100.00|7.00|107.00",
                      "D||||Beef Edit# 1|box|-1|0.00|0.00|30.00|0.00|-30.00|-2.10|-32.10",
                      "S||||Total||12||||0.00|295.00|20.65|315.65",
                      "D|||||||||||||",
                      "D|02 December 2026|DR202612/0002||Sugar|kg|1|30.00|30.00|30.00|0.00|30.00|2.10|32.10",
                      "S||||Total||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "G||||Grand Total||13||||0.00|325.00|22.75|347.75"},
                     Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByDocumentNumber, "39")))
        ' Grouped by material, beef comes on its receipt's date and its subtotal bears its name.
        Assert.Equal({"D|01 December 2026|DR202612/0001||Beef Edit# 1|box|-1|0.00|0.00|30.00|0.00|-30.00|-2.10|-32.10",
                      "S||||Beef||-1||||0.00|-30.00|-2.10|-32.10"},
                     Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByMaterial, "39")).SkipWhile(Function(l) Not l.Contains("Beef")).Take(2))
        ' Even in the summary-only view, beef gets its own subtotal under its name.
        Assert.Contains("S||||Beef||-1||||0.00|-30.00|-2.10|-32.10",
                        Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByMaterial, "39", onlySummary:=True)))
    End Sub

    <Fact>
    Public Sub AverageAndLastPricesFollowTheLineUnitAndTaxType()
        AddDocument(1, 39, 1, 1)
        AddLine(1, 1, 201, 2, 30, unit:=2, smallAmount:=24)
        AddDocument(2, 39, 2, 2)
        ' Unit 3 leaves smallAmount at its default, so the 24 pieces count as 24 smallest units,
        ' the same as the two boxes of the 1st.
        AddLine(2, 1, 201, 24, 2.6D, unit:=3)
        AddDocument(3, 39, 3, 3)
        ' The report prints 100.00 in the average, last and price columns, not the 107.00 stored
        ' as ProductPricePerUnit.
        AddLine(3, 1, 101, 1, 107, taxType:=2)

        ' Beef averages 122.40 / 48 = 2.55 a piece, last bought at 2.60: a box of 12 is 30.60 and
        ' 31.20. The tax type 2 price of 107.00 holds 7.00 VAT.
        Assert.Equal({"D|01 December 2026|DR202612/0001||Beef|box|2|30.60|31.20|30.00|0.00|60.00|4.20|64.20",
                      "D|02 December 2026|DR202612/0002||Beef|pc|24|2.55|2.60|2.60|0.00|62.40|4.37|66.77",
                      "D|03 December 2026|DR202612/0003||Flour|kg|1|100.00|100.00|100.00|0.00|100.00|7.00|107.00"},
                     Show(Report(ReportType.Report_DirectRO, ReportGroupBy.ByDocumentNumber, "39")).Where(Function(l) l.StartsWith("D|0")))
    End Sub

    <Fact>
    Public Sub EmptyDateRangeGivesNoLines()
        AddPurchaseOrders()

        ' The orders of the 1st and 2nd fall before a range that starts on the 20th, so the list
        ' comes back empty, without even a grand total row.
        Assert.Empty(Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1", fromDay:=20))
    End Sub
End Class
