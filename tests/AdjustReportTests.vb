Imports pRoMiSeInventoryReportModule
Imports Xunit

''' <summary>
''' Each test gets the emptied database from the base constructor, then these four documents; the
''' tests ask only for types 10 and 11, so the type 39 receipt supplies prices but is never listed.
''' </summary>
Public Class AdjustReportTests
    Inherits ReportDatabase

    ''' <summary>
    ''' A receipt that sets the averages (flour 25.00 a kg, beef 30.00 a box), two stock
    ''' adjustments of type 10 and a stock count of type 11.
    ''' </summary>
    Public Sub New()
        AddDocument(1, 39, 1, 1)
        AddLine(1, 1, 101, 10, 25)
        ' Two boxes hold 24 smallest units, the same 12 a box that the -1 box and -12 of the
        ' adjustment below use.
        AddLine(1, 2, 201, 2, 30, unit:=2, smallAmount:=24)
        AddDocument(2, 10, 3, 1)
        AddLine(2, 1, 101, 3, 0)
        AddLine(2, 2, 201, -1, 0, unit:=2, smallAmount:=-12)
        AddDocument(3, 11, 3, 1)
        AddLine(3, 1, 101, -1, 0)
        ' Sugar has no receipt, so its adjustment is priced at 0.00.
        AddDocument(4, 10, 4, 2)
        AddLine(4, 1, 102, 1, 0)
    End Sub

    <Fact>
    Public Sub AdjustmentReportByDocumentNumber()
        Dim lines = Report(ReportType.Report_AdjustAmount, ReportGroupBy.ByDocumentNumber, "10, 11")

        ' Beef sorts before flour inside AJ0001, and only a document's first row carries its date
        ' and number; quantities are valued at the average, 3 x 25.00 = 75.00 and -1 x 30.00 =
        ' -30.00, so the grand net is 45.00 + 0.00 - 25.00 = 20.00. The stock count of the 3rd
        ' still comes after AJ0002 of the 4th.
        Assert.Equal({"D|03 December 2026|AJ202612/0001||Beef|box|-1|||30.00|0.00|-30.00||",
                      "D||||Flour|kg|3|||25.00|0.00|75.00||",
                      "S||||Total||2||||0.00|45.00|0.00|45.00",
                      "D|||||||||||||",
                      "D|04 December 2026|AJ202612/0002||Sugar|kg|1|||0.00|0.00|0.00||",
                      "S||||Total||1||||0.00|0.00|0.00|0.00",
                      "D|||||||||||||",
                      "D|03 December 2026|SC202612/0001||Flour|kg|-1|||25.00|0.00|-25.00||",
                      "S||||Total||-1||||0.00|-25.00|0.00|-25.00",
                      "D|||||||||||||",
                      "G||||Grand Total||2||||0.00|20.00|0.00|20.00"}, Show(lines))
        ' Row 1, the second row of AJ0001, has no type name.
        Assert.Equal({"Stock-Adjust", "", "Stock-Adjust", "Stock-Count"},
                     {lines(0).DocumentTypeName, lines(1).DocumentTypeName, lines(4).DocumentTypeName, lines(7).DocumentTypeName})
    End Sub

    <Fact>
    Public Sub AdjustmentReportByDateInSummaryView()
        ' Each subtotal is labelled with its date; the 3rd joins AJ0001 and the stock count: 2 - 1
        ' = 1 and 45.00 - 25.00 = 20.00.
        Assert.Equal({"S||||03 December 2026||1||||0.00|20.00|0.00|20.00",
                      "S||||04 December 2026||1||||0.00|0.00|0.00|0.00",
                      "G||||Grand Total||2||||0.00|20.00|0.00|20.00"},
                     Show(Report(ReportType.Report_AdjustAmount, ReportGroupBy.ByDocumentDate, "10, 11", onlySummary:=True)))
    End Sub

    <Fact>
    Public Sub AdjustmentReportGroupedByMaterial()
        Dim lines = Report(ReportType.Report_AdjustAmount, ReportGroupBy.ByMaterial, "10, 11")

        ' Headers read "Group :" and " Dept :" while subtotals read "Group : " and "Dept : "; the
        ' stock-count row under flour shows neither the material name nor its date, which matches
        ' the row above.
        Assert.Equal({"D||||Group :Dry|||||||||",
                      "D|||| Dept :Baking|||||||||",
                      "D|03 December 2026|AJ202612/0001||Flour|kg|3|||25.00|0.00|75.00||",
                      "D||SC202612/0001|||kg|-1|||25.00|0.00|-25.00||",
                      "S||||Flour||2||||0.00|50.00|0.00|50.00",
                      "D|||||||||||||",
                      "D|04 December 2026|AJ202612/0002||Sugar|kg|1|||0.00|0.00|0.00||",
                      "S||||Sugar||1||||0.00|0.00|0.00|0.00",
                      "D|||||||||||||",
                      "S||||Dept : Baking||3||||0.00|50.00|0.00|50.00",
                      "D|||||||||||||",
                      "S||||Group : Dry||3||||0.00|50.00|0.00|50.00",
                      "D|||||||||||||",
                      "D||||Group :Fresh|||||||||",
                      "D|||| Dept :Meat|||||||||",
                      "D|03 December 2026|AJ202612/0001||Beef|box|-1|||30.00|0.00|-30.00||",
                      "S||||Beef||-1||||0.00|-30.00|0.00|-30.00",
                      "D|||||||||||||",
                      "S||||Dept : Meat||-1||||0.00|-30.00|0.00|-30.00",
                      "D|||||||||||||",
                      "S||||Group : Fresh||-1||||0.00|-30.00|0.00|-30.00",
                      "D|||||||||||||",
                      "G||||Grand Total||2||||0.00|20.00|0.00|20.00"}, Show(lines))
        ' Row 3 is that stock-count row, so the type name appears when the document changes, even
        ' inside one material.
        Assert.Equal("Stock-Count", lines(3).DocumentTypeName)
    End Sub
End Class
