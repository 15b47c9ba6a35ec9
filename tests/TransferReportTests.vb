Imports pRoMiSeInventoryReportModule
Imports Xunit

Public Class TransferReportTests
    Inherits ReportDatabase

    ''' <summary>
    ''' A direct receipt that sets the December averages (flour 25.00 a kg, beef 2.50 a piece, 30.00
    ''' a box of 12), transfers out to the kitchen and the bar, and receipts of transfers made there.
    ''' </summary>
    Public Sub New()
        AddDocument(1, 39, 1, 1)
        AddLine(1, 1, 101, 10, 25)
        ' Two boxes entered as 24 small units at 30.00 a box give 12 pieces a box, so 2.50 a
        ' piece.
        AddLine(1, 2, 201, 2, 30, unit:=2, smallAmount:=24)
        ' Type 3 is a transfer out and toInv the receiving store, here the kitchen; the third
        ' argument sets the day and the fourth the running number TO202612/0003.
        AddDocument(2, 3, 3, 3, toInv:=2)
        AddLine(2, 1, 101, 4, 26)
        AddDocument(3, 3, 4, 4, toInv:=3)
        AddLine(3, 1, 201, 1, 32, unit:=2, smallAmount:=12)
        ' Transfers from store 2 (kitchen) and 3 (bar) carry no lines; their type 25 receipts do,
        ' tied back through refDoc.
        AddDocument(10, 3, 2, 5, store:=2, toInv:=1)
        AddDocument(11, 25, 3, 9, refDoc:=10)
        AddLine(11, 1, 101, 4, 26)
        AddDocument(12, 3, 2, 6, store:=3, toInv:=1)
        AddDocument(13, 25, 5, 10, refDoc:=12)
        AddLine(13, 1, 201, 1, 32, unit:=2, smallAmount:=12)
        ' A second receipt against transfer 10 brings sugar, which the direct receipt never
        ' priced, so its average is 0.00.
        AddDocument(14, 25, 6, 11, refDoc:=10)
        AddLine(14, 1, 102, 2, 30)
    End Sub

    <Fact>
    Public Sub TransferOutValuedAtAveragePriceWithTheStoreVAT()
        ' A store VAT of 10% replaces the 7% the other tests show: 4 kg × 25.00 average = 100.00,
        ' VAT 10.00, total 110.00, though the line says 26.
        Execute("Update CompanyProfile Set CompanyVAT = 10")

        Dim lines = Report(ReportType.Report_TransferOut, ReportGroupBy.ByDocumentNumber, "3")

        Assert.Equal({"D|03 December 2026|TO202612/0003||Flour|kg|4|||25.00|0.00|100.00|10.00|110.00",
                      "S||||Total||4||||0.00|100.00|10.00|110.00",
                      "D|||||||||||||",
                      "D|04 December 2026|TO202612/0004||Beef|box|1|||30.00|0.00|30.00|3.00|33.00",
                      "S||||Total||1||||0.00|30.00|3.00|33.00",
                      "D|||||||||||||",
                      "G||||Grand Total||5||||0.00|130.00|13.00|143.00"}, Show(lines))
        ' Transfers out name the sending and receiving stores but leave FromInventoryName blank.
        Assert.Equal({"Main Store", "Kitchen", "", "Main Store", "Bar", ""}, {lines(0).InventoryName, lines(0).ToInventoryName, lines(0).FromInventoryName,
                                                                            lines(3).InventoryName, lines(3).ToInventoryName, lines(3).FromInventoryName})
    End Sub

    <Fact>
    Public Sub TransferInShowsTheSourceTransferAndStore()
        ' Receipts are valued at the average too, so sugar at 0.00 adds nothing to the 130.00
        ' grand total.
        Dim lines = Report(ReportType.Report_TransferIn, ReportGroupBy.ByDocumentNumber, "25")

        Assert.Equal({"D|03 December 2026|TI202612/0009|TO202612/0005|Flour|kg|4|||25.00|0.00|100.00|7.00|107.00",
                      "S||||Total||4||||0.00|100.00|7.00|107.00",
                      "D|||||||||||||",
                      "D|05 December 2026|TI202612/0010|TO202612/0006|Beef|box|1|||30.00|0.00|30.00|2.10|32.10",
                      "S||||Total||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "D|06 December 2026|TI202612/0011|TO202612/0005|Sugar|kg|2|||0.00|0.00|0.00|0.00|0.00",
                      "S||||Total||2||||0.00|0.00|0.00|0.00",
                      "D|||||||||||||",
                      "G||||Grand Total||7||||0.00|130.00|9.10|139.10"}, Show(lines))
        ' The source store comes from the referenced transfer: TI202612/0009 and /0011 point at
        ' TO202612/0005 from the kitchen, /0010 at /0006 from the bar.
        Assert.Equal({"Kitchen", "Bar", "Kitchen"}, {lines(0).FromInventoryName, lines(3).FromInventoryName, lines(6).FromInventoryName})
    End Sub

    <Fact>
    Public Sub TransferOutWithCostUsesDocumentPrices()
        ' With cost the price becomes the document price: 4 × 26.00 = 104.00, VAT 7.28, 111.28,
        ' with the 25.00 average still beside it.
        Dim lines = Report(ReportType.Report_TransferOutWithCost, ReportGroupBy.ByDocumentNumber, "3")

        ' Averages come from the receipt, last prices from the transfers themselves.
        Assert.Equal({"D|03 December 2026|TO202612/0003||Flour|kg|4|25.00|26.00|26.00|0.00|104.00|7.28|111.28",
                      "S||||Total||4||||0.00|104.00|7.28|111.28",
                      "D|||||||||||||",
                      "D|04 December 2026|TO202612/0004||Beef|box|1|30.00|32.00|32.00|0.00|32.00|2.24|34.24",
                      "S||||Total||1||||0.00|32.00|2.24|34.24",
                      "D|||||||||||||",
                      "G||||Grand Total||5||||0.00|136.00|9.52|145.52"}, Show(lines))
        Assert.Equal({"Kitchen", "Bar"}, {lines(0).ToInventoryName, lines(3).ToInventoryName})
    End Sub

    <Fact>
    Public Sub TransferInWithCostGroupedBySourceStore()
        ' Subtotals per source store: bar 1, kitchen 4 + 2 = 6; sugar counts as 2 × 30.00 = 60.00
        ' because cost reports use document prices.
        Dim lines = Report(ReportType.Report_TransferInWithCost, ReportGroupBy.ByFromInventory, "25")

        Assert.Equal({"D|05 December 2026|TI202612/0010|TO202612/0006|Beef|box|1|30.00|32.00|32.00|0.00|32.00|2.24|34.24",
                      "S||||Total||1||||0.00|32.00|2.24|34.24",
                      "D|||||||||||||",
                      "D|03 December 2026|TI202612/0009|TO202612/0005|Flour|kg|4|25.00|26.00|26.00|0.00|104.00|7.28|111.28",
                      "D|06 December 2026|TI202612/0011|TO202612/0005|Sugar|kg|2|0.00|30.00|30.00|0.00|60.00|4.20|64.20",
                      "S||||Total||6||||0.00|164.00|11.48|175.48",
                      "D|||||||||||||",
                      "G||||Grand Total||7||||0.00|196.00|13.72|209.72"}, Show(lines))
        ' The store name sits on the first line of each group only, so the sugar line under the
        ' kitchen leaves it blank.
        Assert.Equal({"Bar", "Kitchen", ""}, {lines(0).FromInventoryName, lines(3).FromInventoryName, lines(4).FromInventoryName})
        ' With onlySummary the detail and blank lines drop out and each subtotal is labelled with
        ' its store instead of Total.
        Assert.Equal({"S||||Bar||1||||0.00|32.00|2.24|34.24",
                      "S||||Kitchen||6||||0.00|164.00|11.48|175.48",
                      "G||||Grand Total||7||||0.00|196.00|13.72|209.72"},
                     Show(Report(ReportType.Report_TransferInWithCost, ReportGroupBy.ByFromInventory, "25", onlySummary:=True)))
    End Sub

    <Fact>
    Public Sub TransferReportGroupedByMaterial()
        ' Each group, department and material opens with a header and closes with a subtotal and
        ' blank line; the kitchen flour and sugar roll up to 6 under Dry.
        Assert.Equal({"D||||Group :Dry|||||||||",
                      "D|||| Dept :Baking|||||||||",
                      "D|03 December 2026|TI202612/0009|TO202612/0005|Flour|kg|4|||25.00|0.00|100.00|7.00|107.00",
                      "S||||Flour||4||||0.00|100.00|7.00|107.00",
                      "D|||||||||||||",
                      "D|06 December 2026|TI202612/0011|TO202612/0005|Sugar|kg|2|||0.00|0.00|0.00|0.00|0.00",
                      "S||||Sugar||2||||0.00|0.00|0.00|0.00",
                      "D|||||||||||||",
                      "S||||Dept : Baking||6||||0.00|100.00|7.00|107.00",
                      "D|||||||||||||",
                      "S||||Group : Dry||6||||0.00|100.00|7.00|107.00",
                      "D|||||||||||||",
                      "D||||Group :Fresh|||||||||",
                      "D|||| Dept :Meat|||||||||",
                      "D|05 December 2026|TI202612/0010|TO202612/0006|Beef|box|1|||30.00|0.00|30.00|2.10|32.10",
                      "S||||Beef||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "S||||Dept : Meat||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "S||||Group : Fresh||1||||0.00|30.00|2.10|32.10",
                      "D|||||||||||||",
                      "G||||Grand Total||7||||0.00|130.00|9.10|139.10"},
                     Show(Report(ReportType.Report_TransferIn, ReportGroupBy.ByMaterial, "25")))
    End Sub

    <Fact>
    Public Sub TemplateCodesStandBeforeTransferNumbers()
        ' Template 5 carries NTH and is set on transfers 2 and 10 only, so TO202612/0004 stays
        ' bare.
        Insert("ProgramProperty", "ProgramTypeID, PropertyTypeID, PropertyID, PropertyValue", 3, 1, 25, 1)
        Insert("DocumentTemplate", "TemplateID, TemplateShopID, TemplateCode", 5, 1, "NTH")
        Execute("Update Document Set FromTemplateID = 5, FromTemplateShopID = 1 Where DocumentID In (2, 10)")

        Dim lines = Report(ReportType.Report_TransferOut, ReportGroupBy.ByDocumentNumber, "3")
        Assert.Equal({"NTH-TO202612/0003", "TO202612/0004"}, {lines(0).DocumentNumber, lines(3).DocumentNumber})
        ' The receipt has no template of its own; its source transfer has.
        lines = Report(ReportType.Report_TransferIn, ReportGroupBy.ByMaterial, "25")
        ' In the material layout index 2 is the flour receipt and 14 the beef receipt, whose
        ' source TO202612/0006 has no template.
        Assert.Equal({"TI202612/0009", "NTH-TO202612/0005", "TO202612/0006"}, {lines(2).DocumentNumber, lines(2).ReferenceDocumentNumber, lines(14).ReferenceDocumentNumber})
    End Sub

    <Fact>
    Public Sub MaterialAndStoreFiltersNarrowTheLines()
        ' Header, subtotal and blank lines have no unit, so this keeps the detail lines' material
        ' names.
        Dim materials = Function(lines As List(Of InventoryReportModule.InventoryReport_Data)) _
            lines.Where(Function(l) l.UnitName <> "").Select(Function(l) l.MaterialName).ToArray()

        ' Group 1 holds flour and sugar, department 21 beef, material 102 sugar.
        Assert.Equal({"Flour", "Sugar"}, materials(Report(ReportType.Report_TransferIn, ReportGroupBy.ByDocumentNumber, "25", materialGroupID:=1)))
        Assert.Equal({"Beef"}, materials(Report(ReportType.Report_TransferIn, ReportGroupBy.ByDocumentNumber, "25", materialDeptID:=21)))
        Assert.Equal({"Sugar"}, materials(Report(ReportType.Report_TransferIn, ReportGroupBy.ByDocumentNumber, "25", materialID:=102)))
        ' On receipts the store filter matches the source store, so 2 keeps the kitchen's flour
        ' and sugar; on transfers out it matches the receiving store, so 3 keeps the bar's beef.
        Assert.Equal({"Flour", "Sugar"}, materials(Report(ReportType.Report_TransferIn, ReportGroupBy.ByDocumentNumber, "25", toOrFromStore:="2")))
        Assert.Equal({"Beef"}, materials(Report(ReportType.Report_TransferOut, ReportGroupBy.ByToInventory, "3", toOrFromStore:="3")))
    End Sub
End Class
