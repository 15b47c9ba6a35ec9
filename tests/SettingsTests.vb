Imports pRoMiSeInventoryReportModule
Imports POSMySQL.POSControl
Imports Xunit

Public Class SettingsTests
    Inherits ReportDatabase

    ''' <summary>
    ''' Seeds one purchase line of 10 at 25.25, dated the 1st and numbered 7 from the last two
    ''' arguments, with a due date and a link to template 5, whose code BKK only shows once prefixes
    ''' are on.
    ''' </summary>
    Public Sub New()
        AddDocument(1, 1, 1, 7)
        AddLine(1, 1, 101, 10, 25.25D)
        Execute("Update Document Set FromTemplateID = 5, FromTemplateShopID = 1, DueDate = '2026-12-31' Where DocumentID = 1")
        Insert("DocumentTemplate", "TemplateID, TemplateShopID, TemplateCode", 5, 1, "BKK")
    End Sub

    <Fact>
    Public Sub ReportSettingsFormatNumbersDatesAndDocumentNumbers()
        ' MaterialQtyFormat is empty, so QtyFormat formats the quantity.
        Insert("Property", "CurrencyFormat, MaterialQtyFormat, QtyFormat, DateFormat", "0.000", Nothing, "0.0", "yyyy/MM/dd")
        Dim lines = Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1")
        ' 10 × 25.250 = 252.500, plus 7% VAT 17.675, gives 270.175; CurrencyFormat sets three
        ' decimals on money and QtyFormat one on quantity.
        Assert.Equal("D|2026/12/01|PO202612/0007||Flour|kg|10.0|0.000|25.250|25.250|0.000|252.500|17.675|270.175", Show(lines)(0))
        Assert.Equal("2026/12/31", lines(0).DueDate)

        ' Property 25 turns on template-code prefixes; with the feature setting for report type 1,
        ' dates switch to 2026-12-01 form and the number gains BKK.
        Insert("ProgramProperty", "ProgramTypeID, PropertyTypeID, PropertyID, PropertyValue", 3, 1, 25, 1)
        Insert("ReportFeatureSetting", "PermissionItemID, ReportTypeID", 40222, 1)
        lines = Report(ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, "1")
        Assert.Equal({"2026-12-01", "BKK-PO202612/0007", "2026-12-31"}, {lines(0).DocumentDate, lines(0).DocumentNumber, lines(0).DueDate})
    End Sub

    <Fact>
    Public Sub FailingQueryNamesRoutineAndStep()
        Dim lines As List(Of InventoryReportModule.InventoryReport_Data) = Nothing
        Dim strErr As String = ""

        ' The stray parenthesis in the document-type filter breaks the SQL, so MySQL rejects the
        ' query and the message names the routine and step.
        Assert.False(InventoryReportModule.DisplayInventoryReport(New CDBUtil, Connection, ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, _
                        "1)", False, -1, -1, -1, -1, -1, -1, 1, "", New Date(2026, 12, 1), New Date(2026, 12, 31), "Test", strErr, lines))
        Assert.StartsWith("Error At Function : DisplayInventoryReportForPO_RO At Step : Get Data From CreateInventoryReportForPO_DRO", strErr)
        Assert.Contains("MySqlException", strErr)
        ' After a failure the list comes back empty rather than Nothing.
        Assert.Empty(lines)
    End Sub

    <Fact>
    Public Sub MissingSettingsTableGivesFalse()
        Dim lines As List(Of InventoryReportModule.InventoryReport_Data) = Nothing
        Dim strErr As String = ""

        ' Renaming the settings table makes the settings read fail.
        Execute("Rename Table Property To PropertyAway")
        Try
            Assert.False(InventoryReportModule.DisplayInventoryReport(New CDBUtil, Connection, ReportType.Report_Purchase, ReportGroupBy.ByDocumentNumber, _
                            "1", False, -1, -1, -1, -1, -1, -1, 1, "", New Date(2026, 12, 1), New Date(2026, 12, 31), "Test", strErr, lines))
        Finally
            ' Restored in Finally so the table is back even when the assertion fails.
            Execute("Rename Table PropertyAway To Property")
        End Try
        Assert.Contains("Property' doesn't exist", strErr)
    End Sub
End Class
