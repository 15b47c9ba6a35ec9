Imports System.Collections.Generic
Imports MySql.Data.MySqlClient
Imports System.Data
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports System.Globalization

''' <summary>
''' Turns the rows of inventory document queries into a flat, ordered list of preformatted
''' InventoryReport_Data lines. The public DisplayInventoryReport overloads pick one worker by
''' report type and grouping. Each worker queries its rows, loads its price tables, then walks the
''' rows writing detail, heading, blank and summary lines while rolling DocDetailPriceReport totals
''' upward. All members are Shared and hold no state between calls, so each report run builds its
''' own tables, formats and accumulators.
''' </summary>
Public Class InventoryReportModule

    ''' <summary>
    ''' The feature type comes from the settings. 1 switches document and due dates to
    ''' StringFormat_Date_ForCydeBex with the invariant culture; any other value uses the
    ''' configured date format.
    ''' </summary>
    Private Const FEATURETYPE_DEFAULT As Integer = 0
    Private Const FEATURETYPE_CYDEBEX_DUEDATE As Integer = 1

    ''' <summary>
    ''' Default entry point. It views documents in a fixed status list and always shows average
    ''' and last prices. The status values are passed to the query unchanged.
    ''' </summary>
    Public Shared Function DisplayInventoryReport(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal viewReportType As ReportType, _
                                           ByVal reportGroupType As ReportGroupBy, _
                                           ByVal viewDocType As String, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal vendorGroupID As Integer, _
                                           ByVal vendorShopID As Integer, _
                                           ByVal vendorID As Integer, _
                                           ByVal productLevelID As Integer, _
                                           ByVal toOrFromProductLevelID As String, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportID As String, _
                                           ByRef strErr As String, _
                                           ByRef returnReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        ' Joined as a comma-separated list for the query: "2, 4, 3".
        Dim viewDocStatus As String = CStr(GlobalVariable.DOCUMENTSTATUS_APPROVE) _
                                        + ", " + CStr(GlobalVariable.DOCUMENTSTATUS_FINISH) _
                                        + ", " + CStr(GlobalVariable.DOCUMENTSTATUS_REFERED)

        ' Forwards to the full overload with the fixed status list as viewDocStatus and True for
        ' displayAverageAndLastPrice. The Boolean result, strErr and returnReportList all come
        ' straight from that overload, so this wrapper adds no handling of its own. A caller that
        ' needs other statuses, or no average and last prices, must call the full overload
        ' directly.
        Return DisplayInventoryReport(dbUtil, _
                                    docConn, _
                                    viewReportType, _
                                    reportGroupType, _
                                    viewDocType, _
                                    viewDocStatus, _
                                    viewOnlySummary, _
                                    True, _
                                    materialGroupID, _
                                    materialDeptID, _
                                    materialID, _
                                    vendorGroupID, _
                                    vendorShopID, _
                                    vendorID, _
                                    productLevelID, _
                                    toOrFromProductLevelID, _
                                    startDate, _
                                    endDate, _
                                    reportID, _
                                    strErr, _
                                    returnReportList)
    End Function

    ''' <summary>
    ''' Builds the report lines for one report type and grouping into returnReportList. On any
    ''' exception it returns False and fills strErr. The list then holds the lines added before
    ''' the failure.
    ''' </summary>
    Public Shared Function DisplayInventoryReport(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal viewReportType As ReportType, _
                                           ByVal reportGroupType As ReportGroupBy, _
                                           ByVal viewDocType As String, _
                                           ByVal viewDocStatus As String, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal displayAverageAndLastPrice As Boolean, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal vendorGroupID As Integer, _
                                           ByVal vendorShopID As Integer, _
                                           ByVal vendorID As Integer, _
                                           ByVal productLevelID As Integer, _
                                           ByVal toOrFromProductLevelID As String, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportID As String, _
                                           ByRef strErr As String, _
                                           ByRef returnReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        ' A fresh list, so a call never appends to a list the caller passes in.
        returnReportList = New List(Of InventoryReport_Data)
        ' processFunction and the ByRef processStep record how far the build got, so the error
        ' text names the routine and step that threw.
        Dim processFunction As String = ""
        ' Passed ByRef into every worker, which overwrites it as it moves from query to price
        ' lookup to list insertion. When an exception escapes, the catch block reads whatever the
        ' worker last stored. That is how the error text points at the failing phase without any
        ' try blocks inside the workers.
        Dim processStep As String = ""

        ' The Try starts before the format and feature-type reads. A failing property query, a
        ' failing settings query, a missing column, a DBNull cast or an invalid conversion inside
        ' any worker therefore ends in the Catch below with a False result, and no exception
        ' reaches the caller.
        Try
        Dim df As StringFormatForReport_Data

        ' Format strings are read once and shared by every line of this report.
        df = StringFormatForReport_Data.NewStringFormatForReport(dbUtil, docConn)
        Dim reportFeatureType As Integer
        ' Read once per report and handed to every worker as reportFeatureType. The workers do not
        ' read the setting again, so all date columns of one report share the same choice between
        ' the invariant-culture pattern and the configured date format.
        reportFeatureType = InventoryReportSQL.GetInventoryReportFeatureType(dbUtil, docConn)
        If reportFeatureType = FEATURETYPE_CYDEBEX_DUEDATE Then
            ' NewStringFormatForReport already assigns this same pattern, so for feature type 1
            ' the field holds "yyyy-MM-dd" either way.
            df.StringFormat_Date_ForCydeBex = "yyyy-MM-dd"
        End If

        Dim isTest As Boolean = False
        If isTest = True Then
            Dim strText As String = "ViewReportType = " + CStr(CInt(viewReportType)) _
                               + ", ReportGroupType = " + CStr(CInt(reportGroupType)) _
                               + ", ViewDocType = '" + viewDocType + "'" _
                               + ",ViewDocStatus = '" + viewDocStatus + "'" _
                               + ", ViewOnlySummary = " + CStr(viewOnlySummary) _
                               + ", DisplayAverageAndLastPrice = " + CStr(displayAverageAndLastPrice) _
                               + ", MaterialGroupID = " + CStr(materialGroupID) _
                               + ", MaterialDeptID = " + CStr(materialDeptID) _
                               + ", MaterialID = " + CStr(materialID) _
                               + ", VendorGroupID = " + CStr(vendorGroupID) _
                               + ", VendorShopID = " + CStr(vendorShopID) _
                               + ", VendorID = " + CStr(vendorID) _
                               + ", ProductLevelID = " + CStr(productLevelID) _
                               + ", ToOrFromProductLevelID = '" + toOrFromProductLevelID + "'" _
                               + ", StartDate = " + Format(startDate, "dd MMMM yyyy") _
                               + ", EndDate = " + Format(endDate, "dd MMMM yyyy") _
                               + ", ReportID = " + reportID
            InventoryReportSQL.InsertDataToErrorLog(dbUtil, docConn, strText)
        End If
            ' Two-level dispatch, first on report type and then on grouping. Workers are invoked
            ' with Call, so their Boolean results are discarded, and the output travels only
            ' through returnReportList and, on failure, through the exception. Each branch stores
            ' processFunction just before its call so the catch block can name the worker that
            ' threw.
            Select Case viewReportType
                ' Purchases, direct receipts and receipts against orders share one routine
                ' pair. They differ only in the adjust document type passed to the query.
                Case ReportType.Report_Purchase, ReportType.Report_DirectRO, ReportType.report_ReceiveFromPO
                    ' Handed unchanged to CreateInventoryReportForPO_DRO together with the
                    ' adjustment table that the workers later read and mark. Which adjustment rows
                    ' that table receives for each code is decided by the query.
                    Dim adjustDocType As String
                    Select Case viewReportType
                        Case ReportType.Report_Purchase
                            ' Empty for purchases. The other two pass numeric type codes as
                            ' text.
                            adjustDocType = ""
                        Case ReportType.report_ReceiveFromPO
                            adjustDocType = CStr(GlobalVariable.DOCUMENTTYPE_ADJUSTROPO)
                        Case ReportType.Report_DirectRO
                            adjustDocType = CStr(GlobalVariable.DOCUMENTTYPE_ADJUSTDIRECTRO)
                        Case Else
                            adjustDocType = ""
                    End Select

                    ' Grouping by material has its own routine, because it walks a material
                    ' list rather than the document lines.
                    Select Case reportGroupType
                        Case ReportGroupBy.ByMaterial
                            processFunction = "DisplayInventoryReportForPO_RO_GroupByMaterial"
                            ' The material routine takes no reportGroupType argument. It always
                            ' queries with ReportGroupBy.ByMaterial itself and also asks the query
                            ' for the material list it walks, so this branch is the only path to
                            ' material grouping for purchase-type reports.
                            Call DisplayInventoryReportForPO_RO_GroupByMaterial(dbUtil, docConn, viewReportType, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                            viewDocType, _
                                                                            viewDocStatus, _
                                                                            adjustDocType, _
                                                                            displayAverageAndLastPrice, _
                                                                            materialGroupID, _
                                                                            materialDeptID, _
                                                                            materialID, _
                                                                            vendorGroupID, _
                                                                            vendorShopID, _
                                                                            vendorID, _
                                                                            productLevelID, _
                                                                            startDate, _
                                                                            endDate, _
                                                                            df, _
                                                                            reportID, _
                                                                            processStep, _
                                                                            returnReportList)

                        Case Else
                            processFunction = "DisplayInventoryReportForPO_RO"
                            ' Every grouping other than ByMaterial lands here with reportGroupType
                            ' unchanged. That includes inventory groupings, for which this worker
                            ' has no break test of its own.
                            Call DisplayInventoryReportForPO_RO(dbUtil, docConn, viewReportType, _
                                                                         reportGroupType, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                            viewDocType, _
                                                                            viewDocStatus, _
                                                                            adjustDocType, _
                                                                            displayAverageAndLastPrice, _
                                                                            materialGroupID, _
                                                                            materialDeptID, _
                                                                            materialID, _
                                                                            vendorGroupID, _
                                                                            vendorShopID, _
                                                                            vendorID, _
                                                                            productLevelID, _
                                                                            startDate, _
                                                                            endDate, _
                                                                            df, _
                                                                            reportID, _
                                                                            processStep, _
                                                                            returnReportList)

                    End Select

                ' Both transfer directions, with and without cost, share one routine pair. The
                ' cost flag selects document prices instead of average-price valuation.
                Case ReportType.Report_TransferIn, ReportType.Report_TransferOut, _
                        ReportType.Report_TransferInWithCost, ReportType.Report_TransferOutWithCost
                    ' Always assigned by the inner Select below, because the outer Case admits
                    ' exactly the four transfer report types that the inner Select lists in its
                    ' two branches.
                    Dim isForTransferWithCost As Boolean

                    Select Case viewReportType
                        Case ReportType.Report_TransferIn, ReportType.Report_TransferOut
                            isForTransferWithCost = False
                        Case ReportType.Report_TransferInWithCost, ReportType.Report_TransferOutWithCost
                            isForTransferWithCost = True
                    End Select

                    Select Case reportGroupType
                        Case ReportGroupBy.ByMaterial
                            processFunction = "DisplayInventoryReportForTransferInOrOut_GroupByMaterial"
                            ' Like the purchase material routine, this worker takes no grouping
                            ' argument and queries with ReportGroupBy.ByMaterial. Vendor filters
                            ' are not forwarded for transfers; the counterpart store filter
                            ' toOrFromProductLevelID is passed in their place, along with the cost
                            ' flag chosen above.
                            Call DisplayInventoryReportForTransferInOrOut_GroupByMaterial(dbUtil, docConn, viewReportType, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                         viewDocType, _
                                                                         viewDocStatus, _
                                                                         materialGroupID, _
                                                                         materialDeptID, _
                                                                         materialID, _
                                                                         productLevelID, _
                                                                         toOrFromProductLevelID, _
                                                                         startDate, endDate, _
                                                                         isForTransferWithCost, _
                                                                         df, _
                                                                         reportID, _
                                                                         processStep, _
                                                                         returnReportList)
                        Case Else
                            processFunction = "DisplayInventoryReportForTransferInOrOut"

                            ' reportGroupType goes through unchanged. The worker itself swaps
                            ' ByFromInventory and ByToInventory by transfer direction, so a caller
                            ' may name either inventory grouping for both transfer in and transfer
                            ' out.
                            Call DisplayInventoryReportForTransferInOrOut(dbUtil, docConn, viewReportType, _
                                                                         reportGroupType, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                         viewDocType, _
                                                                         viewDocStatus, _
                                                                         materialGroupID, _
                                                                         materialDeptID, _
                                                                         materialID, _
                                                                         productLevelID, _
                                                                         toOrFromProductLevelID, _
                                                                         startDate, endDate, _
                                                                         isForTransferWithCost, _
                                                                         df, _
                                                                         reportID, _
                                                                         processStep, _
                                                                         returnReportList)
                    End Select

                ' Stock adjustments take no vendor filters and show no last price.
                Case ReportType.Report_AdjustAmount
                    Select Case reportGroupType
                        Case ReportGroupBy.ByMaterial
                            processFunction = "DisplayInventoryReportForAddReduce_GroupByMaterial"
                            ' Adjustment reports receive only the product level and material
                            ' filters. The vendor IDs, the counterpart store filter and
                            ' displayAverageAndLastPrice are not forwarded, because this worker
                            ' prices every line at the average and shows no last price.
                            Call DisplayInventoryReportForAddReduce_GroupByMaterial(dbUtil, docConn, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                         viewDocType, _
                                                                         viewDocStatus, _
                                                                         materialGroupID, _
                                                                         materialDeptID, _
                                                                         materialID, _
                                                                         productLevelID, _
                                                                           startDate, endDate, _
                                                                           df, _
                                                                           reportID, _
                                                                           processStep, _
                                                                           returnReportList)
                        Case Else
                            processFunction = "DisplayInventoryReportForAddReduce"
                            ' Same arguments as the material variant plus reportGroupType. Inside
                            ' this worker only document number and document date produce breaks.
                            Call DisplayInventoryReportForAddReduce(dbUtil, docConn, reportGroupType, _
                                                                         reportFeatureType, _
                                                                         viewOnlySummary, _
                                                                         viewDocType, _
                                                                         viewDocStatus, _
                                                                         materialGroupID, _
                                                                         materialDeptID, _
                                                                         materialID, _
                                                                         productLevelID, _
                                                                           startDate, endDate, _
                                                                           df, _
                                                                           reportID, _
                                                                           processStep, _
                                                                           returnReportList)
                    End Select

            End Select

            ' A report type not listed above produces an empty list and still returns True.
            Return True
        Catch ex As Exception
            ' processFunction stays empty when the failure happens before dispatch, for example
            ' while reading formats or the feature type. The message then starts with "Error At
            ' Function : " and nothing after it.
            strErr = "Error At Function : " & processFunction
            ' The step is added to the message only when one was recorded.
            If processStep <> "" Then strErr &= " At Step : " & processStep
            ' ex.ToString gives the exception type, message and stack trace, including any inner
            ' exception. It is placed on its own line after the function and step text.
            strErr &= "  " & vbLf & ex.ToString
            Return False
        End Try

    End Function


    ''' <summary>
    ''' One adjustment line, already formatted for display. It also holds the reference document
    ''' and shop IDs used to look up that document's header when grouping by material.
    ''' </summary>
    Private Class DocDetailReport_Data
        ''' <summary>
        ''' Figures arrive already formatted as text with the report's price or amount pattern.
        ''' Names and codes are copied from the adjustment row. The class only stores strings and
        ''' never formats or parses them.
        ''' </summary>
        Public MaterialGroupCode As String
        Public MaterialGroupName As String
        Public MaterialDeptCode As String
        Public MaterialDeptName As String
        Public MaterialCode As String
        ''' <summary>
        ''' Holds the adjustment label built by CreateAdjustDocumentDataList rather than the bare
        ''' material name. In document mode that is the name plus an edit tag; in material mode it
        ''' is only the edit tag.
        ''' </summary>
        Public MaterialName As String
        Public UnitName As String
        Public MaterialAmount As String
        Public AveragePricePerUnit As String
        Public LastPricePerUnit As String
        Public PricePerUnit As String
        Public Discount As String
        Public NetPrice As String
        Public VAT As String
        Public NetPriceIncludeVAT As String
        ''' <summary>
        ''' Copied as integers from DocumentIDRef and DocIDRefShopID of the adjustment row. The
        ''' material-grouped purchase routine compares them with DocumentID and ShopID in dtData to
        ''' find the document whose number, dates and vendor it prints with the adjustment line.
        ''' </summary>
        Public DocumentIDRef As Integer
        Public DocShopIDRef As Integer

        ''' <summary>
        ''' Positional factory with fifteen String arguments followed by two Integers. Neighbouring
        ''' arguments share a type, so swapping two of them still compiles and silently moves values
        ''' between columns. The order must therefore match the call in CreateAdjustDocumentDataList
        ''' exactly.
        ''' </summary>
        Public Shared Function NewDocDetailReportData(ByVal materialGroupCode As String, _
                                                      ByVal materialGroupName As String, _
                                                      ByVal materialDeptCode As String, _
                                                      ByVal materialDeptName As String, _
                                                      ByVal materialCode As String, _
                                                      ByVal materialName As String, _
                                                      ByVal unitName As String, _
                                                      ByVal materialAmount As String, _
                                                      ByVal avgPricePerUnit As String, _
                                                      ByVal lastPricePerUnit As String, _
                                                      ByVal pricePerUnit As String, _
                                                      ByVal discount As String, _
                                                      ByVal netPrice As String, _
                                                      ByVal vat As String, _
                                                      ByVal netPriceIncludeVAT As String, _
                                                      ByVal docIDRef As Integer, _
                                                      ByVal docShopIDRef As Integer _
                                                      ) As DocDetailReport_Data
            Dim rtDocData As New DocDetailReport_Data

            rtDocData.MaterialGroupCode = materialGroupCode
            rtDocData.MaterialGroupName = materialGroupName
            rtDocData.MaterialDeptCode = materialDeptCode
            rtDocData.MaterialDeptName = materialDeptName
            rtDocData.MaterialCode = materialCode
            rtDocData.MaterialName = materialName
            rtDocData.UnitName = unitName
            rtDocData.MaterialAmount = materialAmount
            rtDocData.AveragePricePerUnit = avgPricePerUnit
            rtDocData.LastPricePerUnit = lastPricePerUnit
            rtDocData.PricePerUnit = pricePerUnit
            rtDocData.Discount = discount
            rtDocData.NetPrice = netPrice
            rtDocData.VAT = vat
            rtDocData.NetPriceIncludeVAT = netPriceIncludeVAT
            rtDocData.DocumentIDRef = docIDRef
            rtDocData.DocShopIDRef = docShopIDRef

            Return rtDocData
        End Function
    End Class

    ''' <summary>
    ''' Display formats for prices, quantities and dates, read from the first row of the
    ''' property table, with fixed fallbacks.
    ''' </summary>
    Public Class StringFormatForReport_Data
        ''' <summary>
        ''' StringFormat_Price formats every money figure and unit price, and StringFormat_Amount
        ''' every quantity. StringFormat_Date formats every document and due date when the feature
        ''' type is not 1. These three are passed to VB Format, so they follow .NET custom format
        ''' syntax and the current culture.
        ''' </summary>
        Public StringFormat_Price As String
        Public StringFormat_Amount As String
        Public StringFormat_Date As String
        Public StringFormat_Date_ForCydeBex As String
        ''' <summary>
        ''' Builds a fresh instance per report from InventoryReportSQL.GetProperty. The fields are
        ''' public and mutable, so a caller may override any of them afterwards, as
        ''' DisplayInventoryReport does for the feature-type date pattern. Every worker then sees
        ''' the changed value through the one instance passed down.
        ''' </summary>
        Public Shared Function NewStringFormatForReport(ByVal dbUtil As CDBUtil, _
                                                        ByVal docConn As MySqlConnection _
                                                        ) As StringFormatForReport_Data
            Dim rtData As New StringFormatForReport_Data
            Dim dt As DataTable

            ' Only the first row is used. With no rows, every format falls back to its
            ' default.
            dt = InventoryReportSQL.GetProperty(dbUtil, docConn)

            ' Started empty so that the checks at the end can tell which formats could not be
            ' read, and give only those their defaults.
            rtData.StringFormat_Amount = ""
            rtData.StringFormat_Date = ""
            rtData.StringFormat_Price = ""

            If dt.Rows.Count > 0 Then
                ' Each read is wrapped separately. A missing column or a DBNull, which makes
                ' CStr throw, then leaves only that one format at its default.
                Try
                    ' A stored empty string reads without an exception. It is then replaced by the
                    ' default in the checks below, exactly like a missing column or a DBNull.
                    rtData.StringFormat_Price = CStr(dt.Rows(0)("CurrencyFormat"))
                Catch ex As Exception
                End Try

                ' MaterialQtyFormat is preferred. QtyFormat is tried only when reading the
                ' first one throws.
                Try
                    ' Reading a stored empty MaterialQtyFormat does not throw. QtyFormat is not
                    ' tried in that case, and the amount falls to the default "#,##0.##" instead.
                    rtData.StringFormat_Amount = CStr(dt.Rows(0)("MaterialQtyFormat"))
                Catch ex2 As Exception
                    Try
                        rtData.StringFormat_Amount = CStr(dt.Rows(0)("QtyFormat"))
                    Catch ex As Exception
                    End Try
                End Try

                Try
                    ' The stored pattern is used as it is. It is not checked here and only shows
                    ' its effect when Format applies it to a date.
                    rtData.StringFormat_Date = CStr(dt.Rows(0)("DateFormat"))
                Catch ex As Exception
                End Try
            End If

            ' With the defaults, 1234.5 shows as 1,234.50 for a price and 1,234.5 for a
            ' quantity, in a culture that groups with commas and uses a dot for decimals.
            If rtData.StringFormat_Price = "" Then rtData.StringFormat_Price = "#,##0.00"
            If rtData.StringFormat_Amount = "" Then rtData.StringFormat_Amount = "#,##0.##"
            ' The default date pattern writes the day as two digits, then the full month name of
            ' the current culture, then the four-digit year, separated by spaces.
            If rtData.StringFormat_Date = "" Then rtData.StringFormat_Date = "dd MMMM yyyy"


            ' Always this pattern, whatever the property table holds. It is only used when the
            ' feature type is 1.
            rtData.StringFormat_Date_ForCydeBex = "yyyy-MM-dd"

            ' Returned with all four formats non-empty, so the workers never test a format before
            ' passing it to Format.
            Return rtData
        End Function
    End Class

    ''' <summary>
    ''' Purchase, direct-receipt or receipt-from-order report grouped by document number, document
    ''' date or vendor. It walks dtData once per row plus one final pass. Each row gets a detail
    ''' line, followed by the adjustment lines tied to it. Each grouping break writes a subtotal,
    ''' and the end writes a grand total. Document header text is built only on a document change
    ''' and cleared after each row, so it prints once per document. Detail and adjustment figures
    ''' both feed the same running subtotal.
    ''' </summary>
    Private Shared Function DisplayInventoryReportForPO_RO(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportViewType As ReportType, _
                                           ByVal reportGroupType As ReportGroupBy, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal adjustDocType As String, _
                                           ByVal displayAverageAndLastPrice As Boolean, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal vendorGroupID As Integer, _
                                           ByVal vendorShopID As Integer, _
                                           ByVal vendorID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        ' dtData holds one row per document line in print order. dtAverage and dtLast are lookup
        ' tables keyed by MaterialID. Either may be an empty table, and the lookups then leave the
        ' matching price at 0.
        Dim dtData, dtAverage, dtLast As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean

        ' One Dim with "As New" and two names creates a separate instance for each name. The
        ' per-group subtotal and the grand total never share figures.
        Dim priceAllDocDetailData, totalPriceDocDetail As New DocDetailPriceReport

        ' The document of the previously read row. These start at -1 only under document-number
        ' grouping; under other groupings they start at 0. checkDocDate and checkVendorID carry
        ' the current document's grouping keys between rows.
        Dim checkDocID, checkDocShopID As Integer
        Dim checkDocDate As Date
        ' Material and unit of the previous row, handed to the price lookup so consecutive rows of
        ' the same material and unit reuse the prices still held in avgPricePerUnit and
        ' lastPricePerUnit. Both start at 0, so the first row looks prices up unless its ProductID
        ' and UnitID are both 0.
        Dim checkMaterialID, checkUnitID As Integer
        Dim RowIndex As Integer

        Dim amountWithVAT, amountText As String
        Dim pricePerUnitText As String
        Dim discountText, netPriceText As String
        Dim avgPricePerUnitText As String

        ' These three live across iterations on purpose. The lookup writes them ByRef and skips
        ' the average and last-price search when material and unit repeat, so the previous row's
        ' values are what the next row prints.
        Dim pricePerUnit, avgPricePerUnit, lastPricePerUnit As Decimal
        Dim docDate, docNumber, refDocNumber, invoiceRef As String
        Dim dueDate, remarkText, vendorName, productLevelCode As String
        Dim matGroupCode, matGroupName, matDeptCode, matDeptName, unitName, matCode, matName As String
        Dim lastPricePerUnitText As String
        ' Computed per row from that row's own quantity, price and discount columns. It is both
        ' printed and added to the running subtotal.
        Dim productDiscount As Decimal
        Dim productVAT As String

        ' Vendor of the current document's first row, used as the ByVendor break key.
        Dim checkVendorID As Integer

        Dim startDateForQuery, endDateForQuery As String
        ' Both query dates are converted once to text by FormatDateForMySQL. The same strings go
        ' to the main query and to the last-price query, so both cover the same range.
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)

        Dim chName As String
        ' Summary label. It is assigned only in summary view, when a group starts. In detail view
        ' it stays empty, and InsertSummaryDataIntoInventoryList turns the empty label into
        ' "Total".
        chName = ""

        ' Starts empty and is passed to the main query together with the adjustment document type.
        ' Every later CreateAdjustDocumentDataList call must receive this same instance, because
        ' the IsProcess marks that stop a row being printed twice live in its rows.
        Dim dtDataAdjust As New DataTable
        processStep = "Get Data From CreateInventoryReportForPO_DRO"

        ' The two branches differ only in the Boolean argument, which is True for receipts against
        ' purchase orders. A throwaway table fills the last argument, because this routine does
        ' not walk a material list.
        Select Case reportViewType
            Case ReportType.report_ReceiveFromPO
                dtData = InventoryReportSQL.CreateInventoryReportForPO_DRO(dbUtil, docConn, _
                                                                        startDateForQuery, _
                                                                        endDateForQuery, _
                                                                        docType, _
                                                                        docStatus, _
                                                                        invID, _
                                                                        vendorGroupID, _
                                                                        vendorShopID, _
                                                                        vendorID, _
                                                                        materialGroupID, _
                                                                        materialDeptID, _
                                                                        materialID, _
                                                                        reportGroupType, _
                                                                        reportID, _
                                                                        adjustDocType, _
                                                                        True, _
                                                                        dtDataAdjust, _
                                                                        New DataTable)
            Case Else
                dtData = InventoryReportSQL.CreateInventoryReportForPO_DRO(dbUtil, docConn, _
                                                                       startDateForQuery, _
                                                                       endDateForQuery, _
                                                                       docType, _
                                                                       docStatus, _
                                                                       invID, _
                                                                       vendorGroupID, _
                                                                       vendorShopID, _
                                                                       vendorID, _
                                                                       materialGroupID, _
                                                                       materialDeptID, _
                                                                       materialID, _
                                                                       reportGroupType, _
                                                                       reportID, _
                                                                       adjustDocType, _
                                                                       False, _
                                                                       dtDataAdjust, _
                                                                       New DataTable)
        End Select
        ' Read once per report. When True, the document number gets the template code through the
        ' helper library, and for receipts from orders the source number does too.
        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)


        ' Price tables are loaded only when detail lines with prices will be printed. The
        ' empty tables used otherwise make every average and last price 0.
        If viewOnlySummary = True Or displayAverageAndLastPrice = False Then
            dtAverage = New DataTable
            dtLast = New DataTable
        Else
            processStep = "Get Average Price"
            ' Average prices are taken for the month and year of startDate only, even when the
            ' range spans several months.
            dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, _
                                                                           startDate.Month, startDate.Year, _
                                                                           invID, reportID)
            processStep = "Get Last Price"
            ' The last-price query receives the document type, the same date range and the store,
            ' but no status list.
            dtLast = InventoryReportSQL.GetMaterialLastPricePerUnit(dbUtil, docConn, _
                                                                    startDateForQuery, endDateForQuery, _
                                                                    docType, invID)
        End If

        ' Guarded so that the date initialisation below never reads row 0 of an empty table. With
        ' no rows, the loop runs only its final pass, and the summary step is skipped because
        ' RowIndex is 0.
        If dtData.Rows.Count > 0 Then
            Select Case reportGroupType
                Case ReportGroupBy.ByDocumentNumber
                    ' -1 differs from any stored document ID, so row 0 always counts as a new
                    ' document and a new group.
                    checkDocID = -1
                    checkDocShopID = -1
                Case ReportGroupBy.ByDocumentDate
                    ' RowIndex is still 0 here. Starting one day before the first row's date
                    ' makes the first row count as a new date.
                    checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                    checkDocDate = checkDocDate.AddDays(-1)
                Case ReportGroupBy.ByVendor
                    ' -1 so that row 0 starts the first vendor group.
                    checkVendorID = -1
            End Select
        End If

        ' Blank before the loop, so the adjustment step in the first pass, which runs before any
        ' header is built, prints no header text.
        docDate = ""
        docNumber = ""
        refDocNumber = ""
        invoiceRef = ""
        remarkText = ""
        vendorName = ""
        dueDate = ""
        productLevelCode = ""

        processStep = "Insert Data To ReportList"
        ' Holds two different tests in turn inside each pass. First it records whether the
        ' previous document has ended, then whether the grouping key changed. The second result is
        ' read again when the header is rebuilt, to decide which grouping column to blank.
        Dim processDocDetail As Boolean
        ' Each CreateAdjustDocumentDataList call returns a new list here, and it is printed at
        ' once.
        Dim retAdjstDocList As List(Of DocDetailReport_Data)
        ' Runs one pass past the last row (RowIndex = Rows.Count). The final document's
        ' adjustments and the final group summary are then written by the same code as a
        ' mid-list break. That extra pass leaves at the Exit For below before any row is read.
        For RowIndex = 0 To dtData.Rows.Count
            ' First trigger: a document change, or the end of the list, means the previous
            ' document is complete. Its remaining adjustment rows are written before anything
            ' of the new document. This relies on each document's lines arriving together in
            ' dtData.
            If RowIndex = dtData.Rows.Count Then
                processDocDetail = True
            ElseIf checkDocID <> dtData.Rows(RowIndex)("DocumentID") _
                Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                processDocDetail = True
            Else
                processDocDetail = False
            End If

            If processDocDetail = True Then
                processStep = "Create Adjust Document Data List"
                ' -1 for material and unit takes every adjustment row of the previous document
                ' not already placed under one of its detail lines. It runs before the group
                ' summary so these figures are included in that summary's totals.
                retAdjstDocList = CreateAdjustDocumentDataList(dtDataAdjust, dtAverage, dtLast, checkDocID, checkDocShopID, -1, -1, checkDocDate, False, reportStringFormat, priceAllDocDetailData)

                ' Lines are suppressed in summary view, but the call above has already run, so
                ' its figures still reach the totals.
                If viewOnlySummary = False Then
                    processStep = "Insert Adjust Document Into List"
                    For Each dt As DocDetailReport_Data In retAdjstDocList
                        ' The date, number, remark, invoice and vendor columns are blank on
                        ' these lines because they were cleared after the previous detail
                        ' line.
                        InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                              docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                              dt.MaterialGroupCode, dt.MaterialGroupName, dt.MaterialDeptCode, dt.MaterialDeptName, _
                                                                              dt.MaterialCode, dt.MaterialName, dt.UnitName, _
                                                                              dt.LastPricePerUnit, _
                                                                              dt.AveragePricePerUnit, dt.PricePerUnit, _
                                                                              dt.MaterialAmount, _
                                                                              dt.Discount, dt.NetPrice, dt.VAT, _
                                                                              dt.NetPriceIncludeVAT, _
                                                                              remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

                    Next
                End If

            End If

            ' Second trigger: whether the grouping key changed. Only document number, date and
            ' vendor are tested. For any other grouping the key never changes, and a single
            ' summary appears at the end.
            If RowIndex = dtData.Rows.Count Then
                processDocDetail = True
            Else
                processDocDetail = False

                Select Case reportGroupType
                    Case ReportGroupBy.ByDocumentNumber
                        If checkDocID <> dtData.Rows(RowIndex)("DocumentID") _
                              Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByDocumentDate
                        ' checkDocDate is the date of the current document's first row, converted
                        ' with CDate. Two documents on the same date therefore stay in one group.
                        If checkDocDate <> dtData.Rows(RowIndex)("DocumentDate") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByVendor
                        If checkVendorID <> dtData.Rows(RowIndex)("VendorID") Then
                            processDocDetail = True
                        End If
                End Select
            End If

            ' RowIndex <> 0 skips a break before the first row, when nothing has been
            ' accumulated yet. The group subtotal is rolled into the grand total and then
            ' cleared, in that order; clearing first would lose it.
            If processDocDetail = True And RowIndex <> 0 Then
                processStep = "Insert Summary Data"
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                     chName, _
                                                                     priceAllDocDetailData, _
                                                                     reportStringFormat, _
                                                                     InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    ' In summary view the subtotals follow one another with no blank line between
                    ' them.
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(priceAllDocDetailData)
                priceAllDocDetailData.ClearAllPriceData()
            End If

            ' The extra pass stops here, before dtData.Rows(RowIndex) would be read past the
            ' end.
            If RowIndex = dtData.Rows.Count Then Exit For

            ' Header fields are rebuilt on every document change, whatever the grouping. The
            ' grouping test further down decides which of them are printed.
            If checkDocID <> dtData.Rows(RowIndex)("DocumentID") Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                ' From here the check variables describe the new document. The adjustment step at
                ' the top of the next pass that sees a change therefore works on this document's
                ' IDs.
                checkDocID = dtData.Rows(RowIndex)("DocumentID")
                checkDocShopID = dtData.Rows(RowIndex)("ShopID")
                ' Read once per document and reused both for the date column and as the
                ' ByDocumentDate key.
                checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                ' checkVendorID and checkDocDate are only updated on a document change. The
                ' grouping test above therefore compares against the first line of the current
                ' document.
                checkVendorID = dtData.Rows(RowIndex)("VendorID")

                processStep = "Create Document Header"
                ' Display number built by GetDocumentHeader from the type header, year, month and
                ' running-number columns, under the year setting in
                ' GlobalVariable.DocYearSettingType.
                docNumber = GetDocumentHeader(CStr(dtData.Rows(RowIndex)("DocumentTypeHeader")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentYear")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentMonth")), _
                                                CStr(dtData.Rows(RowIndex)("DocumentNumber")), _
                                                GlobalVariable.DocYearSettingType)
                ' A DBNull template code is written back as an empty string in dtData itself,
                ' because CStr throws on DBNull.
                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                    If IsDBNull(dtData.Rows(RowIndex)("TemplateCode")) = True Then dtData.Rows(RowIndex)("TemplateCode") = ""
                    docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                    CStr(dtData.Rows(RowIndex)("TemplateCode")))

                End If


                ' Only receipts against a purchase order carry a source document number. Every
                ' other report type leaves that column empty.
                Select Case reportViewType
                    Case ReportType.report_ReceiveFromPO
                        processStep = "Create Document Header For Reference Document"
                        ' Built the same way from the source document's columns, so receipt rows
                        ' must carry the From columns. Other report types do not read them.
                        refDocNumber = GetDocumentHeader(CStr(dtData.Rows(RowIndex)("FromDocumentTypeHeader")), _
                                                        CInt(dtData.Rows(RowIndex)("FromDocumentYear")), _
                                                        CInt(dtData.Rows(RowIndex)("FromDocumentMonth")), _
                                                        CStr(dtData.Rows(RowIndex)("FromDocumentNumber")), _
                                                        GlobalVariable.DocYearSettingType)
                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                            If IsDBNull(dtData.Rows(RowIndex)("FromTemplateCode")) = True Then dtData.Rows(RowIndex)("FromTemplateCode") = ""
                            refDocNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(refDocNumber, _
                                                                    CStr(dtData.Rows(RowIndex)("FromTemplateCode")))

                        End If
                    Case Else
                        refDocNumber = ""
                End Select

                ' Feature type 1 prints dates with StringFormat_Date_ForCydeBex and the
                ' invariant culture. Any other type uses the configured date format with the
                ' current culture.
                Select Case reportFeatureType
                    Case FEATURETYPE_CYDEBEX_DUEDATE
                        docDate = DisplayDateForInvariantCulture(checkDocDate, reportStringFormat.StringFormat_Date_ForCydeBex)
                    Case Else
                        ' Format uses the current culture here, so the month names in the default
                        ' pattern follow the machine's regional settings.
                        docDate = Format(checkDocDate, reportStringFormat.StringFormat_Date)
                End Select

                ' Each optional text column is checked for DBNull first, because CStr throws on
                ' DBNull. A null becomes an empty string rather than an error.
                If IsDBNull(dtData.Rows(RowIndex)("Remark")) = False Then
                    remarkText = CStr(dtData.Rows(RowIndex)("Remark"))
                Else
                    remarkText = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("InvoiceRef")) = False Then
                    invoiceRef = CStr(dtData.Rows(RowIndex)("InvoiceRef"))
                Else
                    invoiceRef = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("VendorName")) = False Then
                    vendorName = CStr(dtData.Rows(RowIndex)("VendorName"))
                Else
                    vendorName = ""
                End If

                ' dueDate and productLevelCode are not among the fields cleared after each row.
                ' They therefore repeat on every line of the same document, and on that document's
                ' catch-all adjustment lines written at the next document change.
                If IsDBNull(dtData.Rows(RowIndex)("DueDate")) = False Then
                    Select Case reportFeatureType
                        Case FEATURETYPE_CYDEBEX_DUEDATE
                            dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(RowIndex)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                        Case Else
                            dueDate = Format(dtData.Rows(RowIndex)("DueDate"), reportStringFormat.StringFormat_Date)
                    End Select
                Else
                    dueDate = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("ProductLevelCode")) = False Then
                    productLevelCode = CStr(dtData.Rows(RowIndex)("ProductLevelCode"))
                Else
                    productLevelCode = ""
                End If

                ' processDocDetail still holds the grouping test from above. A new document
                ' inside the same group blanks the grouping column, so the group value prints
                ' once, on the group's first line.
                If processDocDetail = False Then
                    ' Only the column that identifies the group is blanked. The other header
                    ' columns of the new document still print on its first line.
                    Select Case reportGroupType
                        Case ReportGroupBy.ByDocumentDate
                            docDate = ""
                        Case ReportGroupBy.ByDocumentNumber
                            docNumber = ""
                            refDocNumber = ""
                        Case ReportGroupBy.ByVendor
                            vendorName = ""
                        Case ReportGroupBy.ByMaterial

                    End Select
                Else
                    ' In summary view the group label is captured when the group starts and
                    ' used by the summary line written when the group ends.
                    If viewOnlySummary = True Then
                        Select Case reportGroupType
                            Case ReportGroupBy.ByDocumentDate
                                chName = docDate
                            Case ReportGroupBy.ByDocumentNumber
                                chName = docNumber
                            Case ReportGroupBy.ByVendor
                                chName = vendorName
                        End Select
                    End If
                End If

            End If
            ' Cleared so the adjustment step at the top of the next pass starts from False.
            processDocDetail = False

            ' These six columns go through CStr without a DBNull check, so the query must always
            ' return them filled. A null here throws and ends the whole report with False.
            matGroupCode = CStr(dtData.Rows(RowIndex)("MaterialGroupCode"))
            matGroupName = CStr(dtData.Rows(RowIndex)("MaterialGroupName"))
            matDeptCode = CStr(dtData.Rows(RowIndex)("MaterialDeptCode"))
            matDeptName = CStr(dtData.Rows(RowIndex)("MaterialDeptName"))
            matCode = CStr(dtData.Rows(RowIndex)("MaterialCode"))
            matName = CStr(dtData.Rows(RowIndex)("MaterialName"))

            If IsDBNull(dtData.Rows(RowIndex)("UnitName")) = False Then
                unitName = CStr(dtData.Rows(RowIndex)("UnitName"))
            Else
                unitName = ""
            End If

            ' checkMaterialID and checkUnitID still hold the previous row's IDs here.
            ' Consecutive rows of the same material and unit therefore reuse the prices
            ' already held in avgPricePerUnit and lastPricePerUnit.
            processStep = "Get Material Average and Last Price Per Unit"
            ' The last two arguments are the previous row's IDs, because checkMaterialID and
            ' checkUnitID are updated only after this call. pricePerUnit is recomputed on every
            ' call whatever they hold.
            Call GetMaterialAverageAndLastAndPricePerUnit(dtData, RowIndex, dtAverage, dtLast, avgPricePerUnit, lastPricePerUnit, _
                                              pricePerUnit, checkMaterialID, checkUnitID)
            ' pricePerUnit is the row's own price. For include-VAT rows the lookup has already
            ' scaled it down to the share excluding VAT.
            pricePerUnitText = Format(pricePerUnit, reportStringFormat.StringFormat_Price)
            avgPricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)
            lastPricePerUnitText = Format(lastPricePerUnit, reportStringFormat.StringFormat_Price)

            ' Formatted from the raw cell with the amount pattern. With the default, 12.5 prints
            ' as 12.5 and 12 prints as 12.
            amountText = Format(dtData.Rows(RowIndex)("ProductAmount"), reportStringFormat.StringFormat_Amount)

            ' The discount is gross times the percentage plus the fixed discount amount.
            ' Example: 10 × 25.00 = 250.00, 4% gives 10.00, plus 5.00 gives 15.00.
            productDiscount = CDec(dtData.Rows(RowIndex)("ProductAmount") * dtData.Rows(RowIndex)("ProductPricePerUnit"))
            productDiscount = CDec(productDiscount * dtData.Rows(RowIndex)("ProductDiscount") / 100 + dtData.Rows(RowIndex)("ProductDiscountAmount"))
            discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)

            ' ProductNetPrice fills the total-excluding-VAT column. The including-VAT column
            ' is ProductNetPrice plus ProductTax. Example: 100.00 + 7.00 = 107.00.
            netPriceText = Format(dtData.Rows(RowIndex)("ProductNetPrice"), reportStringFormat.StringFormat_Price)
            productVAT = Format(dtData.Rows(RowIndex)("ProductTax"), reportStringFormat.StringFormat_Price)
            amountWithVAT = Format(dtData.Rows(RowIndex)("ProductNetPrice") + dtData.Rows(RowIndex)("ProductTax"), reportStringFormat.StringFormat_Price)

            If viewOnlySummary = False Then
                processStep = "Insert Data Into DataTable"
                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                     docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                         matGroupCode, matGroupName, matDeptCode, matDeptName, matCode, matName, unitName, lastPricePerUnitText, avgPricePerUnitText, pricePerUnitText, _
                                                                         amountText, discountText, netPriceText, productVAT, amountWithVAT, _
                                                                         remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)
            End If
            ' Totals are accumulated even in summary view, since they are all the summary-only
            ' report prints.
            With priceAllDocDetailData
                ' Quantities are added as plain numbers, whatever each row's unit.
                .MaterialAmount += dtData.Rows(RowIndex)("ProductAmount")
                .Discount += productDiscount
                .NetPrice += dtData.Rows(RowIndex)("ProductNetPrice")
                .VAT += dtData.Rows(RowIndex)("ProductTax")
            End With

            ' Stored after the price lookup, so the next row's call can tell whether the
            ' material or unit changed.
            checkMaterialID = CInt(dtData.Rows(RowIndex)("ProductID"))
            checkUnitID = CInt(dtData.Rows(RowIndex)("UnitID"))

            ' Cleared so the following lines of the same document show the header only once.
            docNumber = ""
            refDocNumber = ""
            docDate = ""
            remarkText = ""
            invoiceRef = ""
            vendorName = ""

            processStep = "Create Adjust Document Data"
            ' Adjustment rows tied to this document, material and unit follow directly below
            ' the line they adjust. Rows of the document that match no line are picked up at
            ' the next document change.
            retAdjstDocList = CreateAdjustDocumentDataList(dtDataAdjust, dtAverage, dtLast, checkDocID, checkDocShopID, checkMaterialID, checkUnitID, checkDocDate, False, reportStringFormat, priceAllDocDetailData)

            If viewOnlySummary = False Then
                ' Printed with the header variables just cleared, so these lines show no document
                ' number, date, remark, invoice or vendor. dueDate and productLevelCode still
                ' carry the document's values.
                For Each dt As DocDetailReport_Data In retAdjstDocList
                    InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                          docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                          dt.MaterialGroupCode, dt.MaterialGroupName, dt.MaterialDeptCode, dt.MaterialDeptName, _
                                                                          dt.MaterialCode, dt.MaterialName, dt.UnitName, _
                                                                          dt.LastPricePerUnit, _
                                                                          dt.AveragePricePerUnit, dt.PricePerUnit, _
                                                                          dt.MaterialAmount, _
                                                                          dt.Discount, dt.NetPrice, dt.VAT, _
                                                                          dt.NetPriceIncludeVAT, _
                                                                          remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

                Next
            End If
        Next

        processStep = "Insert Grand Summary"
        ' An empty result produces no lines at all, not even a zero grand total.
        If dtData.Rows.Count <> 0 Then
            ' Prints the sum of all group subtotals. The label is empty, so it becomes "Grand
            ' Total".
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    totalPriceDocDetail, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If

        ' Left empty on success. The other workers leave their last step text in place.
        processStep = ""
        Return True
    End Function


    ''' <summary>
    ''' Purchase-type report grouped by material group, department and material. The outer loop
    ''' walks dtMaterial, where each row is one material on one document date. For each of these
    ''' rows the matching lines are taken from dtData. Totals roll up from material to
    ''' department to group to grand total.
    ''' </summary>
    Private Shared Function DisplayInventoryReportForPO_RO_GroupByMaterial(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportViewType As ReportType, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal adjustDocType As String, _
                                           ByVal displayAverageAndLastPrice As Boolean, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal vendorGroupID As Integer, _
                                           ByVal vendorShopID As Integer, _
                                           ByVal vendorID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        ' Same tables as the document routine, plus dtMaterial declared below. Lookups against
        ' empty price tables yield 0.
        Dim dtData, dtAverage, dtLast As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean
        Dim retAdjstDocList As List(Of DocDetailReport_Data)

        ' Four separate instances: totalPriceData for the current material, totalPriceDocDetail
        ' for the department, groupTotalPriceData for the group and grandTotalPriceData for the
        ' whole report.
        Dim totalPriceData, totalPriceDocDetail, groupTotalPriceData, grandTotalPriceData As New DocDetailPriceReport

        Dim checkDocID, checkDocShopID As Integer

        ' Index into dtData for the line scan. It is reused afterwards by the reference-document
        ' search for the catch-all adjustments.
        Dim indexDocDetail As Integer
        Dim RowIndex As Integer
        ' processDocDetail stays True until the current material-and-date row has printed its
        ' date. processFirst turns True at the first matching dtData line, which lets the scan
        ' stop at the end of the block.
        Dim processDocDetail, processFirst As Boolean

        Dim amountWithVAT, amountText As String
        Dim pricePerUnitText As String
        Dim discountText, netPriceText As String
        Dim avgPricePerUnitText As String

        Dim pricePerUnit, avgPricePerUnit, lastPricePerUnit As Decimal
        Dim docDate, docNumber, refDocNumber, invoiceRef As String
        Dim dueDate, remarkText, vendorName, productLevelCode As String
        Dim matGroupCode, matGroupName, matDeptCode, matDeptName, unitName, matCode, matName As String
        Dim lastPricePerUnitText As String
        Dim productDiscount As Decimal
        Dim productVAT As String

        Dim startDateForQuery, endDateForQuery As String
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)


        ' chName labels the material summary; groupName and deptName label the group and
        ' department summaries. Each holds the name from the latest heading. That is still the
        ' right name when its summary is written, because summaries run before the next heading.
        Dim chName, groupName, deptName As String
        groupName = ""
        deptName = ""

        ' Break flags, recomputed each pass. processMatID is the exception: it stays True from a
        ' material's first dtMaterial row until that material's first printed line.
        Dim processMatID, processMatSummary, processMatGroupID, processMatDeptID As Boolean
        ' Previous row's ID at each level. checkUnitID is the unit of the previous matching line
        ' within the current dtMaterial row.
        Dim checkMatID, checkMatGroupID, checkMatDeptID, checkUnitID As Integer

        ' Shared by every CreateAdjustDocumentDataList call of this report. Its IsProcess marks
        ' carry over from the per-line calls to the catch-all call of each material and date.
        Dim dtDataAdjust As New DataTable
        ' The loop below walks dtMaterial only, so a report with no material rows is empty
        ' whatever dtData holds.
        Dim dtMaterial As New DataTable
        processStep = "Get Data From CreateInventoryReportForPO_DRO"
        ' Both branches pass dtMaterial, which the query fills with the material-and-date rows the
        ' loop walks. They differ only in the Boolean, which is True for receipts against orders.
        Select Case reportViewType
            Case ReportType.report_ReceiveFromPO
                dtData = InventoryReportSQL.CreateInventoryReportForPO_DRO(dbUtil, docConn, _
                                                                    startDateForQuery, _
                                                                    endDateForQuery, _
                                                                    docType, _
                                                                    docStatus, _
                                                                    invID, _
                                                                    vendorGroupID, _
                                                                    vendorShopID, _
                                                                    vendorID, _
                                                                    materialGroupID, _
                                                                    materialDeptID, _
                                                                    materialID, _
                                                                    ReportGroupBy.ByMaterial, _
                                                                    reportID, _
                                                                    adjustDocType, _
                                                                    True, _
                                                                    dtDataAdjust, _
                                                                    dtMaterial)
            Case Else
                dtData = InventoryReportSQL.CreateInventoryReportForPO_DRO(dbUtil, docConn, _
                                                                       startDateForQuery, _
                                                                       endDateForQuery, _
                                                                       docType, _
                                                                       docStatus, _
                                                                       invID, _
                                                                       vendorGroupID, _
                                                                       vendorShopID, _
                                                                       vendorID, _
                                                                       materialGroupID, _
                                                                       materialDeptID, _
                                                                       materialID, _
                                                                       ReportGroupBy.ByMaterial, _
                                                                       reportID, _
                                                                       adjustDocType, _
                                                                       False, _
                                                                       dtDataAdjust, _
                                                                       dtMaterial)
        End Select

        ' Same template-code switch as the document routine, applied to every document number
        ' built below.
        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)

        ' Without details or with prices switched off, empty price tables are used and every
        ' average and last price is 0.
        If viewOnlySummary = True Or displayAverageAndLastPrice = False Then
            dtAverage = New DataTable
            dtLast = New DataTable
        Else
            dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, _
                                                                 startDate.Month, startDate.Year, _
                                                                 invID, reportID)
            dtLast = InventoryReportSQL.GetMaterialLastPricePerUnit(dbUtil, docConn, _
                                                                    startDateForQuery, endDateForQuery, _
                                                                    docType, invID)
        End If


        ' -1 marks that there is no previous group, department or material, so the first row
        ' opens all three.
        checkMatID = -1
        checkMatDeptID = -1
        checkMatGroupID = -1

        ' All header and material text starts blank, so the first heading and summary steps read
        ' defined strings.
        docDate = ""
        matGroupCode = ""
        matGroupName = ""
        matDeptCode = ""
        matDeptName = ""
        matName = ""
        chName = ""
        docNumber = ""
        refDocNumber = ""
        invoiceRef = ""
        remarkText = ""
        vendorName = ""
        productLevelCode = ""
        dueDate = ""

        processStep = "Insert Data To List"

        ' One pass past the end, as in the document routine, so the last material, department
        ' and group summaries are written by the same break logic.
        For RowIndex = 0 To dtMaterial.Rows.Count
            ' The three breaks run innermost first: material, then department, then group.
            ' Each summary adds its totals into the next level and then clears its own, so a
            ' department summary already includes the material just closed. In any other
            ' order, a department or group total would print without its last material. This
            ' relies on dtMaterial being ordered by group, department and material. A key that
            ' appears again later starts a second, separate subtotal.
            If RowIndex = dtMaterial.Rows.Count Then
                processMatSummary = True
            Else
                ' The cell is compared with the Integer check value. The first row always differs
                ' from -1 and so breaks, but with RowIndex 0 no summary is written.
                If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                    processMatSummary = True
                Else
                    processMatSummary = False
                End If
            End If

            ' The material summary is labelled with chName, which holds the material name set
            ' when the material's first dtMaterial row is reached.
            If processMatSummary = True And RowIndex <> 0 Then
                ' Prints the material subtotal labelled with chName. chName still holds the
                ' closing material's name, because it is only replaced further down in this pass.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                           chName, totalPriceData, _
                                                                           reportStringFormat, _
                                                                           InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(totalPriceData)
                totalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatDeptID = True
            Else
                If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                    processMatDeptID = True
                Else
                    processMatDeptID = False
                End If
            End If

            If processMatDeptID = True And RowIndex <> 0 Then
                ' Labelled "Dept : " plus deptName, which still names the department being closed.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Dept : " + deptName, _
                                                                        totalPriceDocDetail, _
                                                                        reportStringFormat, _
                                                                        InventoryReport_Data.ReportLineType.Summary)
                ' The blank line after a department summary is written even in summary view,
                ' unlike the material and group summaries.
                InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                groupTotalPriceData.SumDataAllPriceData(totalPriceDocDetail)
                totalPriceDocDetail.ClearAllPriceData()

            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatGroupID = True
            Else
                If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                    processMatGroupID = True
                Else
                    processMatGroupID = False
                End If
            End If

            If processMatGroupID = True And RowIndex <> 0 Then
                ' Labelled "Group : " plus groupName, which still names the group being closed.
                ' Its totals already include the department closed just above in the same pass.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Group : " + groupName, _
                                                                         groupTotalPriceData, _
                                                                         reportStringFormat, _
                                                                         InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                grandTotalPriceData.SumDataAllPriceData(groupTotalPriceData)
                groupTotalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then Exit For

            ' The group test comes before the department and material tests, so headings print
            ' outermost first: group heading, department heading, then the material's lines.
            If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                checkMatGroupID = dtMaterial.Rows(RowIndex)("MaterialGroupID")
                groupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))

                ' Group and department headings are written as Detail lines with the label in
                ' the material name column. They appear in summary view too.
                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", "Group :" + groupName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)


            End If

            If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                deptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                ' A department is tracked by its ID alone, independently of the group. Its heading
                ' prints whenever the ID differs from the previous row's.
                checkMatDeptID = dtMaterial.Rows(RowIndex)("MaterialDeptID")

                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", " Dept :" + deptName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

            End If

            ' processMatID stays True until the material's first printed line. Codes and names
            ' therefore appear once per material across all its dates.
            If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                processMatID = True
                checkMatID = dtMaterial.Rows(RowIndex)("MaterialID")
                ' Captured whenever the material changes. It is set again at the first matching
                ' line, and the summary uses whichever value is current when the material closes.
                chName = CStr(dtMaterial.Rows(RowIndex)("MaterialName"))
            End If

            ' Reset for each dtMaterial row. The first matching line prints the date, the
            ' document check starts over, and unit -1 forces a fresh price lookup.
            checkDocID = -1
            checkDocShopID = -1
            checkUnitID = -1
            ' True means this dtMaterial row has not printed its date yet. The first matching
            ' line, or failing that the first catch-all adjustment line, prints it and sets this
            ' False.
            processDocDetail = True
            processFirst = False

            ' Matching lines are expected to be contiguous in dtData. After the first match,
            ' the first non-matching row ends the scan.
            For indexDocDetail = 0 To dtData.Rows.Count - 1
                ' Lines match on ProductID and DocumentDate. The same material on another date
                ' belongs to another dtMaterial row.
                If dtMaterial.Rows(RowIndex)("MaterialID") = dtData.Rows(indexDocDetail)("ProductID") _
                    And dtMaterial.Rows(RowIndex)("DocumentDate") = dtData.Rows(indexDocDetail)("DocumentDate") Then
                    If processMatID = True Then

                        matGroupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))
                        matGroupCode = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupCode"))
                        matDeptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                        matDeptCode = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptCode"))
                        matName = CStr(dtMaterial.Rows(RowIndex)("MaterialName"))
                        matCode = CStr(dtMaterial.Rows(RowIndex)("MaterialCode"))

                        chName = matName

                        processMatID = False

                    Else
                        matGroupCode = ""
                        matGroupName = ""
                        matDeptCode = ""
                        matDeptName = ""
                        matName = ""
                        matCode = ""

                    End If

                    processFirst = True

                    ' Only the first matching line of this dtMaterial row prints the date. Later
                    ' lines on the same date print it blank.
                    If processDocDetail = True Then

                        Select Case reportFeatureType
                            Case FEATURETYPE_CYDEBEX_DUEDATE
                                docDate = DisplayDateForInvariantCulture(CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                            Case Else
                                ' The date comes from dtMaterial, not from the line, so every line
                                ' under this row shows the row's date.
                                docDate = Format(dtMaterial.Rows(RowIndex)("DocumentDate"), reportStringFormat.StringFormat_Date)
                        End Select


                        processDocDetail = False
                    Else
                        docDate = ""

                    End If

                    ' Document header fields are rebuilt only when the document changes.
                    ' Further lines of the same document print them blank because they are
                    ' cleared after each line.
                    If checkDocID <> dtData.Rows(indexDocDetail)("DocumentID") _
                       Or checkDocShopID <> dtData.Rows(indexDocDetail)("ShopID") Then
                        ' Updated before the header text is built. It is then used as the document
                        ' passed to the per-line adjustment call below.
                        checkDocID = dtData.Rows(indexDocDetail)("DocumentID")
                        checkDocShopID = dtData.Rows(indexDocDetail)("ShopID")

                        docNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("DocumentTypeHeader")), _
                                                        CInt(dtData.Rows(indexDocDetail)("DocumentYear")), _
                                                        CInt(dtData.Rows(indexDocDetail)("DocumentMonth")), _
                                                        CStr(dtData.Rows(indexDocDetail)("DocumentNumber")), _
                                                        GlobalVariable.DocYearSettingType)
                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                            If IsDBNull(dtData.Rows(indexDocDetail)("TemplateCode")) = True Then dtData.Rows(indexDocDetail)("TemplateCode") = ""
                            docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                            CStr(dtData.Rows(indexDocDetail)("TemplateCode")))

                        End If


                        Select Case reportViewType
                            Case ReportType.report_ReceiveFromPO
                                refDocNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("FromDocumentTypeHeader")), _
                                                            CInt(dtData.Rows(indexDocDetail)("FromDocumentYear")), _
                                                            CInt(dtData.Rows(indexDocDetail)("FromDocumentMonth")), _
                                                            CStr(dtData.Rows(indexDocDetail)("FromDocumentNumber")), _
                                                            GlobalVariable.DocYearSettingType)
                                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                                    If IsDBNull(dtData.Rows(indexDocDetail)("FromTemplateCode")) = True Then dtData.Rows(indexDocDetail)("FromTemplateCode") = ""
                                    refDocNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(refDocNumber, _
                                                                                    CStr(dtData.Rows(indexDocDetail)("FromTemplateCode")))

                                End If

                            Case Else
                                refDocNumber = ""

                        End Select

                        ' Optional columns become empty text on DBNull, as in the document
                        ' routine.
                        If IsDBNull(dtData.Rows(indexDocDetail)("Remark")) = False Then
                            remarkText = CStr(dtData.Rows(indexDocDetail)("Remark"))
                        Else
                            remarkText = ""
                        End If
                        If IsDBNull(dtData.Rows(indexDocDetail)("InvoiceRef")) = False Then
                            invoiceRef = CStr(dtData.Rows(indexDocDetail)("InvoiceRef"))
                        Else
                            invoiceRef = ""
                        End If
                        If IsDBNull(dtData.Rows(indexDocDetail)("VendorName")) = False Then
                            vendorName = CStr(dtData.Rows(indexDocDetail)("VendorName"))
                        Else
                            vendorName = ""
                        End If
                        ' dueDate and productLevelCode are rebuilt only on a document change and
                        ' are not cleared after each line. They therefore repeat on later lines of
                        ' the same document.
                        If IsDBNull(dtData.Rows(indexDocDetail)("DueDate")) = False Then
                            Select Case reportFeatureType
                                Case FEATURETYPE_CYDEBEX_DUEDATE
                                    dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(indexDocDetail)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                                Case Else
                                    dueDate = Format(dtData.Rows(indexDocDetail)("DueDate"), reportStringFormat.StringFormat_Date)
                            End Select
                        Else
                            dueDate = ""
                        End If

                        If IsDBNull(dtData.Rows(indexDocDetail)("ProductLevelCode")) = False Then
                            productLevelCode = CStr(dtData.Rows(indexDocDetail)("ProductLevelCode"))
                        Else
                            productLevelCode = ""
                        End If
                    End If

                    If IsDBNull(dtData.Rows(indexDocDetail)("UnitName")) = False Then
                        unitName = CStr(dtData.Rows(indexDocDetail)("UnitName"))
                    Else
                        unitName = ""
                    End If

                    ' checkUnitID is -1 for the first line of each material and date, which
                    ' forces a lookup. After that it holds the previous line's unit.
                    Call GetMaterialAverageAndLastAndPricePerUnit(dtData, indexDocDetail, dtAverage, dtLast, _
                                                                       avgPricePerUnit, lastPricePerUnit, pricePerUnit, checkMatID, checkUnitID)
                    pricePerUnitText = Format(pricePerUnit, reportStringFormat.StringFormat_Price)
                    avgPricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)
                    lastPricePerUnitText = Format(lastPricePerUnit, reportStringFormat.StringFormat_Price)
                    ' The quantity uses the amount pattern; the money columns below use the price
                    ' pattern.
                    amountText = Format(dtData.Rows(indexDocDetail)("ProductAmount"), reportStringFormat.StringFormat_Amount)

                    ' Same discount rule as the document routine: gross × percentage / 100
                    ' plus the fixed amount.
                    productDiscount = CDec(dtData.Rows(indexDocDetail)("ProductAmount") * dtData.Rows(indexDocDetail)("ProductPricePerUnit"))
                    productDiscount = CDec(productDiscount * dtData.Rows(indexDocDetail)("ProductDiscount") / 100 + dtData.Rows(indexDocDetail)("ProductDiscountAmount"))
                    discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)

                    ' Net, VAT and the sum including VAT come straight from the document columns,
                    ' as in the document routine.
                    netPriceText = Format(dtData.Rows(indexDocDetail)("ProductNetPrice"), reportStringFormat.StringFormat_Price)
                    productVAT = Format(dtData.Rows(indexDocDetail)("ProductTax"), reportStringFormat.StringFormat_Price)
                    amountWithVAT = Format(dtData.Rows(indexDocDetail)("ProductNetPrice") + dtData.Rows(indexDocDetail)("ProductTax"), reportStringFormat.StringFormat_Price)

                    If viewOnlySummary = False Then
                        InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                        docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, matGroupCode, matGroupName, _
                                        matDeptCode, matDeptName, matCode, matName, unitName, lastPricePerUnitText, avgPricePerUnitText, pricePerUnitText, amountText, discountText, _
                                        netPriceText, productVAT, amountWithVAT, remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)
                    End If

                    ' Added to the material subtotal whether or not the line is printed.
                    With totalPriceData
                        .MaterialAmount += dtData.Rows(indexDocDetail)("ProductAmount")
                        .Discount += productDiscount
                        .NetPrice += dtData.Rows(indexDocDetail)("ProductNetPrice")
                        .VAT += dtData.Rows(indexDocDetail)("ProductTax")
                    End With

                    ' Stored after the lookup, so the next matching line compares its own unit
                    ' with this one.
                    checkUnitID = CInt(dtData.Rows(indexDocDetail)("UnitID"))

                    ' Cleared so further lines of the same document show no header. dueDate and
                    ' productLevelCode are left set.
                    docNumber = ""
                    refDocNumber = ""
                    docDate = ""
                    remarkText = ""
                    invoiceRef = ""
                    vendorName = ""

                    ' Adjustment rows of this document, material and date go directly under
                    ' the line. In material mode the unit is not compared.
                    retAdjstDocList = CreateAdjustDocumentDataList(dtDataAdjust, dtAverage, dtLast, checkDocID, checkDocShopID, checkMatID, checkUnitID, CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), True, reportStringFormat, totalPriceData)

                    If viewOnlySummary = False Then
                        For Each dt As DocDetailReport_Data In retAdjstDocList
                            InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                                  docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                                  dt.MaterialGroupCode, dt.MaterialGroupName, dt.MaterialDeptCode, dt.MaterialDeptName, _
                                                                                  dt.MaterialCode, dt.MaterialName, dt.UnitName, _
                                                                                  dt.LastPricePerUnit, _
                                                                                  dt.AveragePricePerUnit, dt.PricePerUnit, _
                                                                                  dt.MaterialAmount, _
                                                                                  dt.Discount, dt.NetPrice, dt.VAT, _
                                                                                  dt.NetPriceIncludeVAT, _
                                                                                  remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

                        Next
                    End If
                Else
                    ' Stops at the end of the contiguous block instead of scanning the rest of
                    ' dtData.
                    If processFirst = True Then
                        Exit For
                    End If
                End If

            Next


            ' Catch-all for this material and date. Document -1 takes every adjustment row not
            ' already placed under a detail line, such as one whose reference document has no
            ' line in this result. Its figures still go into the material subtotal.
            retAdjstDocList = CreateAdjustDocumentDataList(dtDataAdjust, dtAverage, dtLast, -1, -1, checkMatID, -1, CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), True, reportStringFormat, totalPriceData)


            ' Only printing depends on the view. The catch-all call above has already added its
            ' rows to the material subtotal in either view.
            If viewOnlySummary = False Then
                ' The material texts and the date are prepared only when there is a leftover line
                ' to carry them.
                If retAdjstDocList.Count > 0 Then


                    ' When the material has had no printed line yet, the first adjustment line
                    ' carries its codes and names.
                    If processMatID = True Then

                        matGroupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))
                        matGroupCode = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupCode"))
                        matDeptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                        matDeptCode = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptCode"))
                        matName = CStr(dtMaterial.Rows(RowIndex)("MaterialName"))
                        matCode = CStr(dtMaterial.Rows(RowIndex)("MaterialCode"))

                    Else
                        matGroupName = ""
                        matGroupCode = ""
                        matDeptName = ""
                        matDeptCode = ""
                        matName = ""
                        matCode = ""
                    End If

                    ' processDocDetail is still True when no dtData line matched this material and
                    ' date. The first adjustment line then carries the date.
                    If processDocDetail = True Then

                        Select Case reportFeatureType
                            Case FEATURETYPE_CYDEBEX_DUEDATE
                                docDate = DisplayDateForInvariantCulture(CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                            Case Else
                                docDate = Format(dtMaterial.Rows(RowIndex)("DocumentDate"), reportStringFormat.StringFormat_Date)
                        End Select

                        processDocDetail = False
                    Else
                        docDate = ""

                    End If

                End If

                ' Reset so the first adjustment line always looks up its reference document.
                checkDocID = -1
                checkDocShopID = -1

                For Each dt As DocDetailReport_Data In retAdjstDocList

                    ' Consecutive lines with the same reference document share one search. The
                    ' header columns are cleared after each printed line, so only the first of
                    ' those lines shows them.
                    If checkDocID <> dt.DocumentIDRef Or checkDocShopID <> dt.DocShopIDRef Then
                        checkDocID = dt.DocumentIDRef
                        checkDocShopID = dt.DocShopIDRef
                        ' Finds the reference document in dtData to fill its number, dates,
                        ' remark, invoice and vendor. When the document is not there, these
                        ' columns stay blank, as cleared after the previous line.
                        For indexDocDetail = 0 To dtData.Rows.Count - 1
                            ' Linear search through dtData for the first row of the reference
                            ' document.
                            If checkDocID = dtData.Rows(indexDocDetail)("DocumentID") _
                                And checkDocShopID = dtData.Rows(indexDocDetail)("ShopID") Then
                                docNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("DocumentTypeHeader")), _
                                                                CInt(dtData.Rows(indexDocDetail)("DocumentYear")), _
                                                                CInt(dtData.Rows(indexDocDetail)("DocumentMonth")), _
                                                                CStr(dtData.Rows(indexDocDetail)("DocumentNumber")), _
                                                                GlobalVariable.DocYearSettingType)
                                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                                    If IsDBNull(dtData.Rows(indexDocDetail)("TemplateCode")) = True Then dtData.Rows(indexDocDetail)("TemplateCode") = ""
                                    docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                                    CStr(dtData.Rows(indexDocDetail)("TemplateCode")))

                                End If


                                Select Case reportViewType
                                    Case ReportType.report_ReceiveFromPO
                                        refDocNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("FromDocumentTypeHeader")), _
                                                                    CInt(dtData.Rows(indexDocDetail)("FromDocumentYear")), _
                                                                    CInt(dtData.Rows(indexDocDetail)("FromDocumentMonth")), _
                                                                    CStr(dtData.Rows(indexDocDetail)("FromDocumentNumber")), _
                                                                    GlobalVariable.DocYearSettingType)
                                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                                            If IsDBNull(dtData.Rows(indexDocDetail)("FromTemplateCode")) = True Then dtData.Rows(indexDocDetail)("FromTemplateCode") = ""
                                            refDocNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(refDocNumber, _
                                                                                            CStr(dtData.Rows(indexDocDetail)("FromTemplateCode")))

                                        End If

                                    Case Else
                                        refDocNumber = ""

                                End Select

                                If IsDBNull(dtData.Rows(indexDocDetail)("Remark")) = False Then
                                    remarkText = CStr(dtData.Rows(indexDocDetail)("Remark"))
                                Else
                                    remarkText = ""
                                End If
                                If IsDBNull(dtData.Rows(indexDocDetail)("InvoiceRef")) = False Then
                                    invoiceRef = CStr(dtData.Rows(indexDocDetail)("InvoiceRef"))
                                Else
                                    invoiceRef = ""
                                End If
                                If IsDBNull(dtData.Rows(indexDocDetail)("VendorName")) = False Then
                                    vendorName = CStr(dtData.Rows(indexDocDetail)("VendorName"))
                                Else
                                    vendorName = ""
                                End If
                                If IsDBNull(dtData.Rows(indexDocDetail)("DueDate")) = False Then
                                    Select Case reportFeatureType
                                        Case FEATURETYPE_CYDEBEX_DUEDATE
                                            dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(indexDocDetail)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                                        Case Else
                                            dueDate = Format(dtData.Rows(indexDocDetail)("DueDate"), reportStringFormat.StringFormat_Date)
                                    End Select
                                Else
                                    dueDate = ""
                                End If

                                If IsDBNull(dtData.Rows(indexDocDetail)("ProductLevelCode")) = False Then
                                    productLevelCode = CStr(dtData.Rows(indexDocDetail)("ProductLevelCode"))
                                Else
                                    productLevelCode = ""
                                End If

                                ' Stops at the first row of the document, since the header needs
                                ' only one row.
                                Exit For
                            End If

                        Next

                    End If

                    ' In material mode dt.MaterialName holds only " Edit# " and FromInvID.
                    ' Prefixing matName gives, for example, "Flour Edit# 3" on the material's
                    ' first line. Trim drops the leading space when matName is blank.
                    InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                         docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                         dt.MaterialGroupCode, dt.MaterialGroupName, dt.MaterialDeptCode, dt.MaterialDeptName, _
                                                                         dt.MaterialCode, Trim(matName + dt.MaterialName), dt.UnitName, _
                                                                         dt.LastPricePerUnit, _
                                                                         dt.AveragePricePerUnit, dt.PricePerUnit, _
                                                                         dt.MaterialAmount, _
                                                                         dt.Discount, dt.NetPrice, dt.VAT, _
                                                                         dt.NetPriceIncludeVAT, _
                                                                         remarkText, vendorName, "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

                    ' Unlike the detail loop, this also clears dueDate and productLevelCode. Each
                    ' reference document's header therefore prints only on its first adjustment
                    ' line.
                    docNumber = ""
                    refDocNumber = ""
                    docDate = ""
                    dueDate = ""
                    productLevelCode = ""
                    remarkText = ""
                    invoiceRef = ""
                    vendorName = ""

                Next

            End If

        Next

        ' A grand total is written only when there were material rows.
        If dtMaterial.Rows.Count <> 0 Then
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    grandTotalPriceData, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If


        ' Always True. Failures leave as exceptions and reach the catch block in
        ' DisplayInventoryReport.
        Return True
    End Function


    ''' <summary>
    ''' Collects the adjustment rows that belong to one place in the report, formats each as a
    ''' ready-to-print line, and adds its figures to totalPriceDocDetail. Every row it returns
    ''' is marked IsProcess = 1 in dtAdjust, which is shared across all calls for one report.
    ''' Each adjustment row is therefore emitted at most once per report. Because of that
    ''' marking, the order of calls matters. Narrow calls made right after a detail line claim
    ''' their rows before the wider catch-all calls made at the end of a document or material.
    ''' </summary>
    Private Shared Function CreateAdjustDocumentDataList( _
                                       ByRef dtAdjust As DataTable, _
                                       ByVal dtAvgPrice As DataTable, _
                                       ByVal dtLastPrice As DataTable, _
                                       ByVal checkDocID As Integer, _
                                       ByVal checkDocShopID As Integer, _
                                       ByVal checkMaterialID As Integer, _
                                       ByVal checkUnitID As Integer, _
                                       ByVal checkDocDate As Date, _
                                       ByVal forGroupByMaterial As Boolean, _
                                       ByVal reportStringFormat As StringFormatForReport_Data, _
                                       ByRef totalPriceDocDetail As DocDetailPriceReport) As List(Of DocDetailReport_Data)

        ' A new list per call. Callers print it in order, so adjustment lines appear in the row
        ' order of dtAdjust.
        Dim rtList As New List(Of DocDetailReport_Data)
        Dim processData As Boolean

        Dim avgPricePerUnit, lastPricePerUnit As Decimal
        Dim pricePerUnit As Decimal

        Dim chName As String
        Dim unitName As String
        Dim productDiscount As Decimal


        ' Every call scans all rows of dtAdjust. The IsProcess flag, not the scan, keeps each
        ' call's result apart from every other call's.
        For Index = 0 To dtAdjust.Rows.Count - 1
            ' Reset per row so a match on one row never carries over to the next.
            processData = False
            ' Document mode: the reference document and its shop must match. A material and
            ' unit of -1 act as a wildcard and take every remaining row of that document.
            ' Otherwise both the material and the unit must match too.
            If forGroupByMaterial = False Then
                ' A row counts as unclaimed only while IsProcess is 0, so the query must supply 0
                ' for fresh rows. Any other starting value hides the row from every call.
                If dtAdjust.Rows(Index)("IsProcess") = 0 _
                    And dtAdjust.Rows(Index)("DocumentIDRef") = checkDocID _
                    And dtAdjust.Rows(Index)("DocIDRefShopID") = checkDocShopID Then

                    ' Filtering by line needs both IDs. If either one is -1, the call takes every
                    ' unclaimed row of the document.
                    If checkMaterialID <> -1 And checkUnitID <> -1 Then
                        If checkMaterialID = dtAdjust.Rows(Index)("ProductID") _
                            And checkUnitID = dtAdjust.Rows(Index)("UnitID") Then

                            processData = True
                        End If
                    Else
                        processData = True
                    End If
                End If

            Else

                ' Material mode: the product and MainDocumentDate must match. A document or
                ' shop of -1 takes every remaining row of that material and date. Otherwise
                ' the reference document and shop must match as well. The unit is not compared
                ' in this mode, so checkUnitID has no effect here.
                If dtAdjust.Rows(Index)("IsProcess") = 0 _
                    And dtAdjust.Rows(Index)("ProductID") = checkMaterialID _
                    And dtAdjust.Rows(Index)("MainDocumentDate") = checkDocDate Then
                    ' In the same way, either ID at -1 widens the match to every unclaimed row of
                    ' the material and date.
                    If checkDocID <> -1 And checkDocShopID <> -1 Then
                        If checkDocID = dtAdjust.Rows(Index)("DocumentIDRef") _
                           And checkDocShopID = dtAdjust.Rows(Index)("DocIDRefShopID") Then

                            processData = True
                        End If
                    Else
                        processData = True
                    End If
                End If

            End If


            ' Only matched rows are formatted, totalled and marked. The others are left for later
            ' calls.
            If processData = True Then
                If forGroupByMaterial = False Then
                    ' In document mode the label carries the material name. In material mode
                    ' the caller prefixes the material name itself, so only the edit tag with
                    ' FromInvID is built here.
                    chName = CStr(dtAdjust.Rows(Index)("MaterialName") & " Edit# " & dtAdjust.Rows(Index)("FromInvID"))

                Else
                    chName = CStr(" Edit# " & dtAdjust.Rows(Index)("FromInvID"))
                End If

                ' The unit name becomes empty on DBNull. The material code, by contrast, goes
                ' through CStr below without that check, so the query must fill it.
                If IsDBNull(dtAdjust.Rows(Index)("UnitName")) = False Then
                    unitName = CStr(dtAdjust.Rows(Index)("UnitName"))
                Else
                    unitName = ""
                End If

                ' These four columns are replaced in dtAdjust itself because CStr throws on
                ' DBNull. The change stays visible to later calls on the same table.
                If IsDBNull(dtAdjust.Rows(Index)("MaterialGroupCode")) = True Then
                    dtAdjust.Rows(Index)("MaterialGroupCode") = ""
                End If
                If IsDBNull(dtAdjust.Rows(Index)("MaterialGroupName")) = True Then
                    dtAdjust.Rows(Index)("MaterialGroupName") = ""
                End If
                If IsDBNull(dtAdjust.Rows(Index)("MaterialDeptCode")) = True Then
                    dtAdjust.Rows(Index)("MaterialDeptCode") = ""
                End If
                If IsDBNull(dtAdjust.Rows(Index)("MaterialDeptName")) = True Then
                    dtAdjust.Rows(Index)("MaterialDeptName") = ""
                End If

                ' -1 for material and unit forces a fresh price lookup for every adjustment
                ' row, since successive rows here need not share a material or unit.
                Call GetMaterialAverageAndLastAndPricePerUnit(dtAdjust, Index, dtAvgPrice, dtLastPrice, _
                                                  avgPricePerUnit, lastPricePerUnit, pricePerUnit, -1, -1)

                ' The discount is a percentage of gross plus a fixed amount. Example: 10 ×
                ' 25.00 = 250.00 gross, 4% of that is 10.00, plus 5.00 fixed gives 15.00.
                productDiscount = CDec(dtAdjust.Rows(Index)("ProductAmount") * dtAdjust.Rows(Index)("ProductPricePerUnit"))
                productDiscount = CDec(productDiscount * dtAdjust.Rows(Index)("ProductDiscount") / 100 + dtAdjust.Rows(Index)("ProductDiscountAmount"))

                ' The label built above fills the material-name slot. The quantity uses the amount
                ' pattern, and the unit prices and money figures use the price pattern. The
                ' reference document and shop close the argument list for the caller's header
                ' lookup.
                rtList.Add(DocDetailReport_Data.NewDocDetailReportData(CStr(dtAdjust.Rows(Index)("MaterialGroupCode")), _
                                                                       CStr(dtAdjust.Rows(Index)("MaterialGroupName")), _
                                                                       CStr(dtAdjust.Rows(Index)("MaterialDeptCode")), _
                                                                       CStr(dtAdjust.Rows(Index)("MaterialDeptName")), _
                                                                       CStr(dtAdjust.Rows(Index)("MaterialCode")), _
                                                                       chName, _
                                                                       unitName, _
                                                                       Format(dtAdjust.Rows(Index)("ProductAmount"), reportStringFormat.StringFormat_Amount), _
                                                                       Format(avgPricePerUnit, reportStringFormat.StringFormat_Price), _
                                                                       Format(lastPricePerUnit, reportStringFormat.StringFormat_Price), _
                                                                       Format(pricePerUnit, reportStringFormat.StringFormat_Price), _
                                                                       Format(productDiscount, reportStringFormat.StringFormat_Price), _
                                                                       Format(dtAdjust.Rows(Index)("ProductNetPrice"), reportStringFormat.StringFormat_Price), _
                                                                       Format(dtAdjust.Rows(Index)("ProductTax"), reportStringFormat.StringFormat_Price), _
                                                                       Format(dtAdjust.Rows(Index)("ProductNetPrice") + dtAdjust.Rows(Index)("ProductTax"), reportStringFormat.StringFormat_Price), _
                                                                       CInt(dtAdjust.Rows(Index)("DocumentIDRef")), _
                                                                       CInt(dtAdjust.Rows(Index)("DocIDRefShopID"))))

                ' totalPriceDocDetail is the caller's running subtotal. Adjustment figures
                ' therefore land in the same summary line as the detail rows around them,
                ' including in summary-only view.
                With totalPriceDocDetail
                    .MaterialAmount += dtAdjust.Rows(Index)("ProductAmount")
                    .Discount += productDiscount
                    .NetPrice += dtAdjust.Rows(Index)("ProductNetPrice")
                    .VAT += dtAdjust.Rows(Index)("ProductTax")

                End With

                ' Marks the row as used, so no later call for this report can return it again.
                dtAdjust.Rows(Index)("IsProcess") = 1
            End If
        Next

        ' An empty list means no unclaimed row matched, and the caller's totals are then
        ' unchanged.
        Return rtList
    End Function
    ''' <summary>
    ''' Formats with the invariant culture, so the Gregorian calendar and invariant month names
    ''' are used whatever the thread culture is.
    ''' </summary>
    Private Shared Function DisplayDateForInvariantCulture(ByVal dt As Date, ByVal displayFormat As String) As String
        Return dt.ToString(displayFormat, CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Removes VAT from a VAT-inclusive unit price using the row's own net and VAT totals, so
    ''' no VAT percentage is needed. Example: price 107.00, net 100.00 and VAT 7.00 give 107 ×
    ''' 100 / 107 = 100.00.
    ''' </summary>
    Private Shared Function CalculatePricePerUnitWithoutVATFromDocDetail( _
                                    ByVal pricePerUnitIncludeVAT As Decimal, _
                                    ByVal materialNetprice As Decimal, _
                                    ByVal materialVAT As Decimal) As Decimal
        ' The row's net plus its VAT, which is the line total including VAT that the ratio is
        ' taken against.
        Dim total As Decimal

        total = materialNetprice + materialVAT
        ' A row whose net and VAT are both zero would divide by zero, so such a row reports a
        ' price of 0.
        If total <> 0 Then
            ' The unit price scaled by net over total, at full Decimal precision. Rounding happens
            ' only when Format applies the price pattern.
            Return (pricePerUnitIncludeVAT * materialNetprice) / total
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Fills the average, last and current price per unit for one row of a document-detail
    ''' table. Average and last prices are recomputed only when the row's ProductID or UnitID
    ''' differs from the IDs passed in. Otherwise avgPrice and lastPrice are left exactly as the
    ''' caller passed them. Callers must therefore pass the previous row's IDs together with the
    ''' same ByRef variables that still hold that row's prices. Passing -1 for both forces a
    ''' fresh lookup. pricePerUnit is set on every call.
    ''' </summary>
    Private Shared Sub GetMaterialAverageAndLastAndPricePerUnit( _
                        ByVal dtDocDetail As DataTable, _
                        ByVal indexInDocDetail As Integer, _
                        ByVal dtAvgPrice As DataTable, _
                        ByVal dtLastPrice As DataTable, _
                        ByRef avgPrice As Decimal, _
                        ByRef lastPrice As Decimal, _
                        ByRef pricePerUnit As Decimal, _
                        ByVal currentMaterialID As Integer, _
                        ByVal currentUnitID As Integer)
        ' Computed only when prices are looked up. The cached prices already include the rate of
        ' the row they were computed for, which is why a unit change must force a new lookup.
        Dim rate As Decimal
        ' Material and unit together decide whether to recompute. The same material in another
        ' unit needs another conversion rate, so a unit change alone also forces a new lookup.
        If currentMaterialID <> dtDocDetail.Rows(indexInDocDetail)("ProductID") _
               Or currentUnitID <> dtDocDetail.Rows(indexInDocDetail)("UnitID") Then
            ' currentMaterialID is ByVal, so this assignment only feeds the lookups below and
            ' never reaches the caller's variable.
            currentMaterialID = dtDocDetail.Rows(indexInDocDetail)("ProductID")
            ' rate is the number of smallest units in one unit of this row. Example: 5 boxes
            ' with UnitSmallAmount 60 give rate 12. A zero quantity would divide by zero, so
            ' the rate falls back to 1 and prices stay per smallest unit.
            If dtDocDetail.Rows(indexInDocDetail)("ProductAmount") <> 0 Then
                ' Decimal division, so a fractional rate is kept. For example, 3 units holding 10
                ' smallest units in total give a rate of about 3.333.
                rate = dtDocDetail.Rows(indexInDocDetail)("UnitSmallAmount") _
                        / dtDocDetail.Rows(indexInDocDetail)("ProductAmount")
            Else
                rate = 1
            End If

            ' Reset so that a material missing from dtAvgPrice, or an empty table, shows 0.
            avgPrice = 0
            ' There is no Exit For in this loop. When several average rows carry the same
            ' MaterialID, the last one decides avgPrice. An empty table leaves avgPrice at 0.
            For index = 0 To dtAvgPrice.Rows.Count - 1
                If currentMaterialID = dtAvgPrice.Rows(index)("MaterialID") Then
                    ' With no quantity in the period the average cannot be derived, so the
                    ' stored PricePerUnit is used, or the beginning price when that is zero.
                    ' Otherwise TotalPrice is divided by TotalAmount. Example: 1,200.00 / 400
                    ' = 3.00 per smallest unit.
                    If dtAvgPrice.Rows(index)("TotalAmount") = 0 Then
                        ' PricePerUnit is preferred over BeginningPricePerUnit only when it is
                        ' nonzero.
                        If dtAvgPrice.Rows(index)("PricePerUnit") <> 0 Then
                            avgPrice = CDec(dtAvgPrice.Rows(index)("PricePerUnit"))
                        Else
                            avgPrice = CDec(dtAvgPrice.Rows(index)("BeginningPricePerUnit"))
                        End If
                    ElseIf dtAvgPrice.Rows(index)("TotalAmount") <> 0 Then
                        avgPrice = dtAvgPrice.Rows(index)("TotalPrice") / dtAvgPrice.Rows(index)("TotalAmount")
                    Else
                        avgPrice = 0
                    End If
                    ' Average rows are per smallest unit, and multiplying by rate converts to
                    ' the row's unit. Example: 3.00 × rate 12 = 36.00 per box.
                    avgPrice *= rate
                End If
            Next

            ' Only the first row matching the material is used, because of the Exit For below.
            ' The row order of the last-price result therefore decides which receipt counts as
            ' the last one.
            lastPrice = 0
            For index = 0 To dtLastPrice.Rows.Count - 1
                If currentMaterialID = dtLastPrice.Rows(index)("MaterialID") Then
                    ' Tax type 2 prices are treated as VAT-inclusive and reduced by the row's
                    ' net-to-total ratio. Types 0 and 1 are taken as stored. Any other type
                    ' leaves lastPrice at 0 before the scaling below.
                    Select Case dtLastPrice.Rows(index)("ProductTaxType")
                        Case GlobalVariable.TAXTYPE_NOVAT, GlobalVariable.TAXTYPE_EXCLUDEVAT
                            lastPrice = CDec(dtLastPrice.Rows(index)("ProductPricePerUnit"))
                        Case GlobalVariable.TAXTYPE_INCLUDEVAT
                            lastPrice = CalculatePricePerUnitWithoutVATFromDocDetail( _
                                                    CDec(dtLastPrice.Rows(index)("ProductPricePerUnit")), _
                                                    CDec(dtLastPrice.Rows(index)("ProductNetPrice")), _
                                                    CDec(dtLastPrice.Rows(index)("ProductTax")))
                    End Select

                    ' Converts the last document's price to a per-smallest-unit figure, then
                    ' to the current row's unit through rate. Example: 30.00 per box, 2 boxes,
                    ' UnitSmallAmount 24 give 30 × 2 / 24 = 2.50 per smallest unit. With a
                    ' current rate of 12 that is 30.00 again. When UnitSmallAmount is 0 the
                    ' stored price is kept unscaled.
                    If dtLastPrice.Rows(index)("UnitSmallAmount") <> 0 Then
                        lastPrice = (lastPrice * dtLastPrice.Rows(index)("ProductAmount") * rate) / dtLastPrice.Rows(index)("UnitSmallAmount")
                    End If

                    ' Leaves the scan at the first match, so later rows for the same material are
                    ' not read.
                    Exit For
                End If
            Next


        End If


        ' This runs on every call, so the row's own price is never carried over from a
        ' previous row. For a tax type other than 0, 1 or 2, pricePerUnit keeps whatever value
        ' the caller passed in.
        Select Case dtDocDetail.Rows(indexInDocDetail)("ProductTaxType")
            Case GlobalVariable.TAXTYPE_NOVAT, GlobalVariable.TAXTYPE_EXCLUDEVAT
                ' No-VAT and exclude-VAT prices are taken as stored, with no ratio applied.
                pricePerUnit = CDec(dtDocDetail.Rows(indexInDocDetail)("ProductPricePerUnit"))
            Case GlobalVariable.TAXTYPE_INCLUDEVAT
                pricePerUnit = CalculatePricePerUnitWithoutVATFromDocDetail( _
                            CDec(dtDocDetail.Rows(indexInDocDetail)("ProductPricePerUnit")), _
                            CDec(dtDocDetail.Rows(indexInDocDetail)("ProductNetPrice")), _
                            CDec(dtDocDetail.Rows(indexInDocDetail)("ProductTax")))
        End Select


    End Sub

    ''' <summary>
    ''' Average-price-only counterpart, used by transfers without cost and by stock adjustments,
    ''' where no last price is shown. It follows the same caching rule: when ProductID and
    ''' UnitID equal the IDs passed in, avgPrice keeps the value it came in with. Unlike the
    ''' combined routine, it stops at the first matching average row.
    ''' </summary>
    Private Shared Sub GetMaterialAveragePrice( _
                        ByVal dtDocDetail As DataTable, _
                        ByVal indexInDocDetail As Integer, _
                        ByVal dtAvgPrice As DataTable, _
                        ByRef avgPrice As Decimal, _
                        ByVal currentMaterialID As Integer, _
                        ByVal currentUnitID As Integer)
        ' Same meaning as in the combined routine: smallest units per unit of this row, computed
        ' only when the lookup runs.
        Dim rate As Decimal
        If currentMaterialID <> dtDocDetail.Rows(indexInDocDetail)("ProductID") _
               Or currentUnitID <> dtDocDetail.Rows(indexInDocDetail)("UnitID") Then
            currentMaterialID = dtDocDetail.Rows(indexInDocDetail)("ProductID")
            ' Same conversion rate as the combined routine. A zero quantity gives rate 1, so
            ' the average stays per smallest unit.
            If dtDocDetail.Rows(indexInDocDetail)("ProductAmount") <> 0 Then
                rate = dtDocDetail.Rows(indexInDocDetail)("UnitSmallAmount") _
                        / dtDocDetail.Rows(indexInDocDetail)("ProductAmount")
            Else
                rate = 1
            End If

            ' Reset before the scan, so a material with no average row is priced at 0 and its
            ' lines net to 0.
            avgPrice = 0
            For index = 0 To dtAvgPrice.Rows.Count - 1
                If currentMaterialID = dtAvgPrice.Rows(index)("MaterialID") Then
                    If dtAvgPrice.Rows(index)("TotalAmount") = 0 Then
                        If dtAvgPrice.Rows(index)("PricePerUnit") <> 0 Then
                            avgPrice = CDec(dtAvgPrice.Rows(index)("PricePerUnit"))
                        Else
                            avgPrice = CDec(dtAvgPrice.Rows(index)("BeginningPricePerUnit"))
                        End If
                    ElseIf dtAvgPrice.Rows(index)("TotalAmount") <> 0 Then
                        avgPrice = dtAvgPrice.Rows(index)("TotalPrice") / dtAvgPrice.Rows(index)("TotalAmount")
                    Else
                        avgPrice = 0
                    End If
                    ' Converts from smallest unit to the row's unit. Example: 2.50 × rate 12 =
                    ' 30.00.
                    avgPrice *= rate
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Transfer-in or transfer-out report grouped by document number, date or counterpart
    ''' store. Without cost, each line is valued at average price times quantity, with VAT from
    ''' the store's VAT percentage. With cost, the document's own net price and tax are used.
    ''' </summary>
    Private Overloads Shared Function DisplayInventoryReportForTransferInOrOut(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportViewType As ReportType, _
                                           ByVal reportGroupType As ReportGroupBy, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal toOrFromInvID As String, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal isForTransferWithCost As Boolean, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        ' dtLast is loaded only for the with-cost variants. Without cost it stays an empty table
        ' and is not read.
        Dim dtData, dtAverage, dtLast As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean

        ' Separate instances for the group subtotal and the grand total, as in the purchase
        ' routine.
        Dim priceAllDocDetailData, totalPriceDocDetail As New DocDetailPriceReport

        Dim checkDocID, checkDocShopID As Integer
        Dim checkDocDate As Date
        Dim checkMaterialID, checkUnitID As Integer
        Dim RowIndex As Integer

        Dim amountWithVAT, amountText As String
        Dim discountText As String
        Dim netPriceText, pricePerUnitText As String
        Dim avgPricePerUnitText As String
        Dim lastPricePerUnitText As String
        Dim productVAT As String

        Dim pricePerUnit, avgPricePerUnit, lastPricePerUnit As Decimal
        Dim docDate, docNumber, refDocNumber, invoiceRef As String
        Dim dueDate, remarkText, productLevelCode As String
        Dim matGroupCode, matGroupName, matDeptCode, matDeptName, unitName, matCode, matName As String
        ' matInvName is the reporting store's name, taken from InventoryName. toInvName and
        ' fromInvName hold the counterpart store, and only the one that matches the direction is
        ' filled.
        Dim matInvName, toInvName, fromInvName As String
        ' Decimal values for the current line: discount, net excluding VAT and VAT. matVAT_Percent
        ' is the store's VAT percentage, read once.
        Dim productDiscount, amountExcludeVAT, matVAT, matVAT_Percent As Decimal

        ' Counterpart store of the current document: FromInventoryID for transfers in, ToInvID for
        ' transfers out.
        Dim checkInventoryID As Integer

        Dim chName As String

        fromInvName = ""
        toInvName = ""
        Dim startDateForQuery, endDateForQuery As String
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)
        chName = ""
        processStep = "Get Data From CreateInventoryReportForTransferDocument"

        Select Case reportViewType
            Case ReportType.Report_TransferOut, ReportType.Report_TransferOutWithCost
                ' reportGroupType is ByVal, so this remap is local. For a transfer out the
                ' counterpart column is ToInvID, so grouping by source is served by
                ' destination. The transfer-in branch below maps the other way, onto
                ' FromInventoryID.
                If reportGroupType = ReportGroupBy.ByFromInventory Then reportGroupType = ReportGroupBy.ByToInventory
                ' Transfer-out rows come from the transfer document query, and transfer-in rows,
                ' below, from the receive query. Only transfer-in rows must carry the From
                ' document and FromInventory columns, because the code reads them only for that
                ' direction.
                dtData = InventoryReportSQL.CreateInventoryReportForTransferDocument(dbUtil, docConn, _
                                                                        startDateForQuery, _
                                                                        endDateForQuery, _
                                                                        docType, _
                                                                        docStatus, _
                                                                        invID, _
                                                                        toOrFromInvID, _
                                                                        materialGroupID, _
                                                                        materialDeptID, _
                                                                        materialID, _
                                                                        reportGroupType, _
                                                                        reportID, New DataTable)
            Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                If reportGroupType = ReportGroupBy.ByToInventory Then reportGroupType = ReportGroupBy.ByFromInventory
                dtData = InventoryReportSQL.CreateInventoryReportForReceiveFromTransfer(dbUtil, docConn, _
                                                                        startDateForQuery, _
                                                                        endDateForQuery, _
                                                                        docType, _
                                                                        docStatus, _
                                                                        invID, _
                                                                        toOrFromInvID, _
                                                                        materialGroupID, _
                                                                        materialDeptID, _
                                                                        materialID, _
                                                                        reportGroupType, _
                                                                        reportID, New DataTable)
            ' An unlisted report type yields an empty table. Only the final pass then runs, and no
            ' summary or grand total is written.
            Case Else
                dtData = New System.Data.DataTable

        End Select

        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)

        processStep = "Get Average Price"
        ' Always loaded, because the without-cost variant values every line at the average
        ' price.
        dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, _
                                                                       startDate.Month, startDate.Year, _
                                                                       invID, reportID)
        If isForTransferWithCost = True Then
            processStep = "Get Last Price"
            dtLast = InventoryReportSQL.GetMaterialLastPricePerUnit(dbUtil, docConn, _
                                                                    startDateForQuery, endDateForQuery, _
                                                                    docType, invID)
        Else
            dtLast = New System.Data.DataTable()
        End If


        ' The store's VAT percentage, used only by the without-cost valuation.
        matVAT_Percent = InventoryReportSQL.GetInventoryVATPercent(dbUtil, docConn, invID)

        ' Guarded so the date initialisation never reads an empty table.
        If dtData.Rows.Count > 0 Then
            Select Case reportGroupType
                Case ReportGroupBy.ByDocumentNumber
                    checkDocID = -1
                    checkDocShopID = -1
                Case ReportGroupBy.ByDocumentDate
                    ' RowIndex is still 0 here. One day before the first date makes the first
                    ' row count as a new date.
                    checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                    checkDocDate = checkDocDate.AddDays(-1)

                Case ReportGroupBy.ByToInventory, ReportGroupBy.ByFromInventory
                    ' -1 so that row 0 starts the first counterpart-store group.
                    checkInventoryID = -1

            End Select
        End If

        docDate = ""
        docNumber = ""
        refDocNumber = ""
        invoiceRef = ""
        matInvName = ""
        remarkText = ""
        dueDate = ""
        productLevelCode = ""

        processStep = "Insert Data To List"
        Dim processDocDetail As Boolean
        ' One pass past the end, as elsewhere, so the last group's summary is written before
        ' the grand total.
        For RowIndex = 0 To dtData.Rows.Count
            If RowIndex = dtData.Rows.Count Then
                processDocDetail = True
            Else
                processDocDetail = False

                ' Transfers break only on the grouping key. There is no per-document
                ' adjustment step in this routine.
                Select Case reportGroupType
                    Case ReportGroupBy.ByDocumentNumber
                        If checkDocID <> dtData.Rows(RowIndex)("DocumentID") _
                              Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByDocumentDate
                        If checkDocDate <> dtData.Rows(RowIndex)("DocumentDate") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByToInventory
                        ' After the remap, an inventory grouping always tests ToInvID for a
                        ' transfer out and FromInventoryID for a transfer in.
                        If checkInventoryID <> dtData.Rows(RowIndex)("ToInvID") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByFromInventory
                        If checkInventoryID <> dtData.Rows(RowIndex)("FromInventoryID") Then
                            processDocDetail = True
                        End If
                End Select
            End If


            ' Same roll-up as the purchase routine: the subtotal goes into the grand total and
            ' is then cleared.
            If processDocDetail = True And RowIndex <> 0 Then
                ' Subtotal labelled with chName. In summary view chName was captured at the
                ' group's start; otherwise it is empty and prints as "Total".
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                     chName, _
                                                                     priceAllDocDetailData, _
                                                                     reportStringFormat, _
                                                                     InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(priceAllDocDetailData)
                priceAllDocDetailData.ClearAllPriceData()
            End If

            If RowIndex = dtData.Rows.Count Then Exit For

            ' Header rebuilt on each document change. The counterpart store is refreshed here too,
            ' so the inventory break tests above compare against the current document.
            If checkDocID <> dtData.Rows(RowIndex)("DocumentID") Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                checkDocID = dtData.Rows(RowIndex)("DocumentID")
                checkDocShopID = dtData.Rows(RowIndex)("ShopID")
                checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                ' The direction comes from the report type, independently of the grouping remap.
                If reportViewType = ReportType.Report_TransferIn Or reportViewType = ReportType.Report_TransferInWithCost Then
                    checkInventoryID = CInt(dtData.Rows(RowIndex)("FromInventoryID"))
                Else
                    checkInventoryID = CInt(dtData.Rows(RowIndex)("ToInvID"))
                End If


                docNumber = GetDocumentHeader(CStr(dtData.Rows(RowIndex)("DocumentTypeHeader")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentYear")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentMonth")), _
                                                CStr(dtData.Rows(RowIndex)("DocumentNumber")), _
                                                GlobalVariable.DocYearSettingType)
                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                    If IsDBNull(dtData.Rows(RowIndex)("TemplateCode")) = True Then dtData.Rows(RowIndex)("TemplateCode") = ""
                    docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                    CStr(dtData.Rows(RowIndex)("TemplateCode")))

                End If


                Select Case reportViewType
                    Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                        ' Transfers in show their source transfer document as the reference
                        ' number. Transfers out leave that column empty.
                        refDocNumber = GetDocumentHeader(CStr(dtData.Rows(RowIndex)("FromDocumentTypeHeader")), _
                                                        CInt(dtData.Rows(RowIndex)("FromDocumentYear")), _
                                                        CInt(dtData.Rows(RowIndex)("FromDocumentMonth")), _
                                                        CStr(dtData.Rows(RowIndex)("FromDocumentNumber")), _
                                                        GlobalVariable.DocYearSettingType)

                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                            If IsDBNull(dtData.Rows(RowIndex)("FromTemplateCode")) = True Then dtData.Rows(RowIndex)("FromTemplateCode") = ""
                            refDocNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(refDocNumber, _
                                                                            CStr(dtData.Rows(RowIndex)("FromTemplateCode")))

                        End If

                    Case Else
                        refDocNumber = ""

                End Select

                Select Case reportFeatureType
                    Case FEATURETYPE_CYDEBEX_DUEDATE
                        docDate = DisplayDateForInvariantCulture(checkDocDate, reportStringFormat.StringFormat_Date_ForCydeBex)
                    Case Else
                        ' Format uses the current culture, so the default month names follow the
                        ' regional settings.
                        docDate = Format(checkDocDate, reportStringFormat.StringFormat_Date)
                End Select

                If IsDBNull(dtData.Rows(RowIndex)("DueDate")) = False Then
                    Select Case reportFeatureType
                        Case FEATURETYPE_CYDEBEX_DUEDATE
                            dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(RowIndex)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                        Case Else
                            dueDate = Format(dtData.Rows(RowIndex)("DueDate"), reportStringFormat.StringFormat_Date)
                    End Select
                Else
                    dueDate = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("ProductLevelCode")) = False Then
                    productLevelCode = CStr(dtData.Rows(RowIndex)("ProductLevelCode"))
                Else
                    productLevelCode = ""
                End If
                If IsDBNull(dtData.Rows(RowIndex)("Remark")) = False Then
                    remarkText = CStr(dtData.Rows(RowIndex)("Remark"))
                Else
                    remarkText = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("InvoiceRef")) = False Then
                    invoiceRef = CStr(dtData.Rows(RowIndex)("InvoiceRef"))
                Else
                    invoiceRef = ""
                End If

                ' InventoryName is converted without a DBNull check, so the query must always fill
                ' it.
                matInvName = CStr(dtData.Rows(RowIndex)("InventoryName"))
                ' Only the counterpart column for this direction gets a name; the other is set to
                ' empty.
                Select Case reportViewType
                    Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                        If IsDBNull(dtData.Rows(RowIndex)("FromInventoryName")) = False Then
                            fromInvName = CStr(dtData.Rows(RowIndex)("FromInventoryName"))
                        Else
                            fromInvName = ""
                        End If
                        toInvName = ""
                    Case ReportType.Report_TransferOut, ReportType.Report_TransferOutWithCost

                        If IsDBNull(dtData.Rows(RowIndex)("ToInventoryName")) = False Then
                            toInvName = CStr(dtData.Rows(RowIndex)("ToInventoryName"))
                        Else
                            toInvName = ""
                        End If
                        fromInvName = ""
                End Select

                ' Inside a group, the grouping column is blanked on every document after the
                ' first.
                If processDocDetail = False Then
                    ' Blanks only the grouping column on later documents of the same group. The
                    ' rest of the new document's header text still prints.
                    Select Case reportGroupType
                        Case ReportGroupBy.ByDocumentDate
                            docDate = ""
                        Case ReportGroupBy.ByDocumentNumber
                            docNumber = ""
                            refDocNumber = ""

                        Case ReportGroupBy.ByFromInventory
                            fromInvName = ""

                        Case ReportGroupBy.ByToInventory
                            toInvName = ""

                        Case ReportGroupBy.ByMaterial, ReportGroupBy.ByVendor

                    End Select
                Else
                    If viewOnlySummary = True Then
                        ' Group label captured at the group's start and used by the summary
                        ' written when the group ends.
                        Select Case reportGroupType
                            Case ReportGroupBy.ByDocumentDate
                                chName = docDate
                            Case ReportGroupBy.ByDocumentNumber
                                chName = docNumber
                            Case ReportGroupBy.ByFromInventory
                                chName = fromInvName
                            Case ReportGroupBy.ByToInventory
                                chName = toInvName

                        End Select
                    End If
                End If
            End If
            processDocDetail = False

            ' Material columns are converted without DBNull checks, so the query must fill them.
            matGroupCode = CStr(dtData.Rows(RowIndex)("MaterialGroupCode"))
            matGroupName = CStr(dtData.Rows(RowIndex)("MaterialGroupName"))
            matDeptCode = CStr(dtData.Rows(RowIndex)("MaterialDeptCode"))
            matDeptName = CStr(dtData.Rows(RowIndex)("MaterialDeptName"))
            matCode = CStr(dtData.Rows(RowIndex)("MaterialCode"))
            matName = CStr(dtData.Rows(RowIndex)("MaterialName"))

            If IsDBNull(dtData.Rows(RowIndex)("UnitName")) = False Then
                unitName = CStr(dtData.Rows(RowIndex)("UnitName"))
            Else
                unitName = ""
            End If

            ' Without cost: priced at the average, no discount, and VAT from the store's
            ' percentage for tax types 1 and 2 only. Example: average 2.50 × quantity 40 =
            ' 100.00 net.
            If isForTransferWithCost = False Then
                amountText = Format(dtData.Rows(RowIndex)("ProductAmount"), reportStringFormat.StringFormat_Amount)
                pricePerUnitText = Format(dtData.Rows(RowIndex)("ProductPricePerUnit"), reportStringFormat.StringFormat_Price)

                ' Passes the previous row's material and unit, so consecutive rows of the same
                ' material and unit reuse the average already held in avgPricePerUnit.
                Call GetMaterialAveragePrice(dtData, RowIndex, dtAverage, _
                                                    avgPricePerUnit, checkMaterialID, checkUnitID)

                ' The average price is what fills the price-per-unit column in this variant.
                pricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)

                productDiscount = 0
                amountExcludeVAT = CDec(avgPricePerUnit * dtData.Rows(RowIndex)("ProductAmount"))

                ' Include-VAT and exclude-VAT lines are treated alike: both get
                ' CalculateProductVAT applied to the average-based net at the store's percentage.
                Select Case dtData.Rows(RowIndex)("ProductTaxType")
                    Case GlobalVariable.TAXTYPE_NOVAT
                        matVAT = 0
                    Case GlobalVariable.TAXTYPE_EXCLUDEVAT, GlobalVariable.TAXTYPE_INCLUDEVAT
                        matVAT = CalculateProductVAT(amountExcludeVAT, matVAT_Percent)
                End Select


                discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)
                ' The net column holds the average-based amount. The document's own
                ' ProductNetPrice is not used in this variant.
                netPriceText = Format(amountExcludeVAT, reportStringFormat.StringFormat_Price)
                productVAT = Format(matVAT, reportStringFormat.StringFormat_Price)

                amountWithVAT = Format(amountExcludeVAT + matVAT, reportStringFormat.StringFormat_Price)

                ' The average and last-price columns stay empty in the without-cost variant.
                avgPricePerUnitText = ""
                lastPricePerUnitText = ""
            Else
                processStep = "Get Material Average and Last Price Per Unit"
                ' Same combined lookup as the purchase routines, with the previous row's material
                ' and unit passed for reuse.
                Call GetMaterialAverageAndLastAndPricePerUnit(dtData, RowIndex, dtAverage, dtLast, _
                                                    avgPricePerUnit, lastPricePerUnit, pricePerUnit, checkMaterialID, checkUnitID)
                pricePerUnitText = Format(pricePerUnit, reportStringFormat.StringFormat_Price)
                avgPricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)
                lastPricePerUnitText = Format(lastPricePerUnit, reportStringFormat.StringFormat_Price)

                amountText = Format(dtData.Rows(RowIndex)("ProductAmount"), reportStringFormat.StringFormat_Amount)

                ' Same discount rule as elsewhere: gross times percentage over 100, plus the fixed
                ' amount.
                productDiscount = CDec(dtData.Rows(RowIndex)("ProductAmount") * dtData.Rows(RowIndex)("ProductPricePerUnit"))
                productDiscount = CDec(productDiscount * dtData.Rows(RowIndex)("ProductDiscount") / 100 + dtData.Rows(RowIndex)("ProductDiscountAmount"))

                ' With cost: ProductNetPrice is the net figure and ProductTax the VAT, so the
                ' totals follow the documents.
                matVAT = CDec(dtData.Rows(RowIndex)("ProductTax"))
                amountExcludeVAT = CDec(dtData.Rows(RowIndex)("ProductNetPrice"))
                discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)
                netPriceText = Format(amountExcludeVAT, reportStringFormat.StringFormat_Price)
                productVAT = Format(matVAT, reportStringFormat.StringFormat_Price)
                amountWithVAT = Format(dtData.Rows(RowIndex)("ProductNetPrice") + dtData.Rows(RowIndex)("ProductTax"), reportStringFormat.StringFormat_Price)
            End If

            If viewOnlySummary = False Then
                ' Slot order after the unit is last price, average, price per unit, quantity,
                ' discount, net, VAT and total.
                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                     docDate, docNumber, refDocNumber, invoiceRef, dueDate, _
                                                                     productLevelCode, matGroupCode, matGroupName, matDeptCode, _
                                                                     matDeptName, matCode, matName, unitName, lastPricePerUnitText, avgPricePerUnitText, _
                                                                     pricePerUnitText, amountText, discountText, netPriceText, productVAT, amountWithVAT, _
                                                                     remarkText, "", matInvName, toInvName, fromInvName, "", InventoryReport_Data.ReportLineType.Detail)

            End If
            ' amountExcludeVAT and matVAT hold either the average-based or the document
            ' figures, depending on the variant.
            With priceAllDocDetailData
                ' Quantity and discount are summed the same way in both variants.
                .MaterialAmount += dtData.Rows(RowIndex)("ProductAmount")
                .Discount += productDiscount
                .NetPrice += amountExcludeVAT
                .VAT += matVAT
            End With


            ' Kept for the next row's price lookup, which only recomputes when the material or
            ' unit changes.
            checkMaterialID = CInt(dtData.Rows(RowIndex)("ProductID"))
            checkUnitID = CInt(dtData.Rows(RowIndex)("UnitID"))


            ' Unlike the purchase routine, dueDate and productLevelCode are cleared too. Every
            ' header column therefore prints only on a document's first line.
            docNumber = ""
            refDocNumber = ""
            docDate = ""
            dueDate = ""
            productLevelCode = ""
            remarkText = ""
            invoiceRef = ""
            matInvName = ""
            toInvName = ""
            fromInvName = ""

        Next

        If dtData.Rows.Count <> 0 Then
            ' Grand total over all groups, labelled "Grand Total" through the empty label.
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    totalPriceDocDetail, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Transfer report grouped by material group, department and material. It uses the same
    ''' ordered roll-up as the purchase version, without adjustment rows, and values lines as
    ''' the transfer document routine does.
    ''' </summary>
    Private Shared Function DisplayInventoryReportForTransferInOrOut_GroupByMaterial(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportViewType As ReportType, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal toOrFromInvID As String, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal isForTransferWithCost As Boolean, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean
        Dim dtData, dtAverage, dtLast As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean

        ' One accumulator per level: material, department, group and grand total.
        Dim totalPriceData, totalPriceDocDetail, groupTotalPriceData, grandTotalPriceData As New DocDetailPriceReport

        Dim checkDocID, checkDocShopID As Integer

        Dim indexDocDetail As Integer
        Dim RowIndex As Integer
        Dim processDocDetail, processFirst As Boolean

        Dim amountWithVAT, amountText As String
        Dim discountText As String
        Dim netPriceText, pricePerUnitText As String
        Dim avgPricePerUnitText As String
        Dim productLevelCode As String
        Dim productVAT As String
        Dim amountExcludeVAT As Decimal

        Dim pricePerUnit, avgPricePerUnit, lastPricePerUnit As Decimal
        Dim docDate, docNumber, refDocNumber, invoiceRef As String
        Dim dueDate, remarkText, lastPricePerUnitText As String
        Dim matGroupCode, matGroupName, matDeptCode, matDeptName, unitName, matCode, matName As String
        Dim matInvName, fromInvName, toInvName As String
        Dim productDiscount, matVAT, matVAT_Percent As Decimal

        Dim startDateForQuery, endDateForQuery As String
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)


        Dim chName, groupName, deptName As String
        groupName = ""
        deptName = ""

        Dim processMatID, processMatSummary, processMatGroupID, processMatDeptID As Boolean
        Dim checkMatID, checkMatGroupID, checkMatDeptID, checkUnitID As Integer

        ' Filled by the query below. The loop walks only this table.
        Dim dtMaterial As New DataTable
        processStep = "Get Data From CreateInventoryReportForReceiveFromTransfer"

        ' Transfers in use the receive query and transfers out use the transfer document query.
        ' Both are asked to fill dtMaterial.
        Select Case reportViewType
            Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                dtData = InventoryReportSQL.CreateInventoryReportForReceiveFromTransfer(dbUtil, docConn, _
                                                                        startDateForQuery, _
                                                                        endDateForQuery, _
                                                                        docType, _
                                                                        docStatus, _
                                                                        invID, _
                                                                        toOrFromInvID, _
                                                                        materialGroupID, _
                                                                        materialDeptID, _
                                                                        materialID, _
                                                                        ReportGroupBy.ByMaterial, _
                                                                        reportID, dtMaterial)
            Case ReportType.Report_TransferOut, ReportType.Report_TransferOutWithCost
                dtData = InventoryReportSQL.CreateInventoryReportForTransferDocument(dbUtil, docConn, _
                                                                        startDateForQuery, _
                                                                        endDateForQuery, _
                                                                        docType, _
                                                                        docStatus, _
                                                                        invID, _
                                                                        toOrFromInvID, _
                                                                        materialGroupID, _
                                                                        materialDeptID, _
                                                                        materialID, _
                                                                        ReportGroupBy.ByMaterial, _
                                                                        reportID, dtMaterial)
            Case Else
                ' An unlisted type leaves both tables empty. The loop then runs only its final
                ' pass, and nothing is written.
                dtData = New System.Data.DataTable

        End Select

        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)

        processStep = "Get Average Price"
        dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, _
                                                                       startDate.Month, startDate.Year, _
                                                                       invID, reportID)
        If isForTransferWithCost = True Then
            processStep = "Get Last Price"
            dtLast = InventoryReportSQL.GetMaterialLastPricePerUnit(dbUtil, docConn, _
                                                                    startDateForQuery, endDateForQuery, _
                                                                    docType, invID)
        Else
            dtLast = New System.Data.DataTable()
        End If

        ' Store VAT percentage for the without-cost valuation, read once.
        matVAT_Percent = InventoryReportSQL.GetInventoryVATPercent(dbUtil, docConn, invID)


        ' -1 so the first dtMaterial row opens a group, a department and a material.
        checkMatID = -1
        checkMatDeptID = -1
        checkMatGroupID = -1

        chName = ""
        docNumber = ""
        refDocNumber = ""
        dueDate = ""
        productLevelCode = ""
        invoiceRef = ""
        remarkText = ""
        matInvName = ""
        toInvName = ""
        fromInvName = ""

        ' One pass past the end, so the final material, department and group summaries are
        ' written by the break logic.
        For RowIndex = 0 To dtMaterial.Rows.Count
            If RowIndex = dtMaterial.Rows.Count Then
                processMatSummary = True
            Else
                If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                    processMatSummary = True
                Else
                    processMatSummary = False
                End If
            End If

            ' Breaks run material, then department, then group, so each outer total already
            ' includes the level just closed.
            If processMatSummary = True And RowIndex <> 0 Then
                ' Material subtotal labelled with chName, which still names the closing material.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                           chName, totalPriceData, _
                                                                           reportStringFormat, _
                                                                           InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(totalPriceData)
                totalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatDeptID = True
            Else
                If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                    processMatDeptID = True
                Else
                    processMatDeptID = False
                End If
            End If

            If processMatDeptID = True And RowIndex <> 0 Then
                ' Department subtotal labelled with the closing department's name, followed by a
                ' blank line in either view.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Dept : " + deptName, _
                                                                        totalPriceDocDetail, _
                                                                        reportStringFormat, _
                                                                        InventoryReport_Data.ReportLineType.Summary)
                InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                groupTotalPriceData.SumDataAllPriceData(totalPriceDocDetail)
                totalPriceDocDetail.ClearAllPriceData()

            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatGroupID = True
            Else
                If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                    processMatGroupID = True
                Else
                    processMatGroupID = False
                End If
            End If

            If processMatGroupID = True And RowIndex <> 0 Then
                ' Group subtotal, already including the department closed just above.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Group : " + groupName, _
                                                                         groupTotalPriceData, _
                                                                         reportStringFormat, _
                                                                         InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                grandTotalPriceData.SumDataAllPriceData(groupTotalPriceData)
                groupTotalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then Exit For

            ' Group heading first, then department heading, so headings nest in print order.
            If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                checkMatGroupID = dtMaterial.Rows(RowIndex)("MaterialGroupID")
                groupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))

                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", "Group :" + groupName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)


            End If

            If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                deptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                checkMatDeptID = dtMaterial.Rows(RowIndex)("MaterialDeptID")

                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", " Dept :" + deptName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

            End If

            ' chName is not set here. It is assigned only at the material's first matching line.
            If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                processMatID = True
                checkMatID = dtMaterial.Rows(RowIndex)("MaterialID")
            End If

            ' Reset for each material-and-date row. The first matching line prints the date and
            ' its document header, and unit -1 forces a fresh price lookup.
            checkDocID = -1
            checkDocShopID = -1
            checkUnitID = -1
            processDocDetail = True
            processFirst = False

            processStep = "Insert Data To List"
            ' Matching lines must be contiguous in dtData. The scan ends at the first
            ' non-matching row after a match.
            For indexDocDetail = 0 To dtData.Rows.Count - 1
                ' Lines match on material and document date, as in the purchase version.
                If dtMaterial.Rows(RowIndex)("MaterialID") = dtData.Rows(indexDocDetail)("ProductID") _
                    And dtMaterial.Rows(RowIndex)("DocumentDate") = dtData.Rows(indexDocDetail)("DocumentDate") Then
                    If processMatID = True Then

                        matGroupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))
                        matGroupCode = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupCode"))
                        matDeptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                        matDeptCode = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptCode"))
                        matName = CStr(dtMaterial.Rows(RowIndex)("MaterialName"))
                        matCode = CStr(dtMaterial.Rows(RowIndex)("MaterialCode"))

                        chName = matName

                        processMatID = False

                    Else
                        matGroupName = ""
                        matGroupCode = ""
                        matDeptName = ""
                        matDeptCode = ""
                        matName = ""
                        matCode = ""

                    End If

                    processFirst = True
                    ' The date prints once per material-and-date row, on its first matching line.
                    If processDocDetail = True Then
                        Select Case reportFeatureType
                            Case FEATURETYPE_CYDEBEX_DUEDATE
                                docDate = DisplayDateForInvariantCulture(CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                            Case Else
                                docDate = Format(dtMaterial.Rows(RowIndex)("DocumentDate"), reportStringFormat.StringFormat_Date)
                        End Select
                        processDocDetail = False
                    Else
                        docDate = ""

                    End If

                    ' Header columns are rebuilt only when the document changes within this row's
                    ' lines.
                    If checkDocID <> dtData.Rows(indexDocDetail)("DocumentID") _
                       Or checkDocShopID <> dtData.Rows(indexDocDetail)("ShopID") Then
                        checkDocID = dtData.Rows(indexDocDetail)("DocumentID")
                        checkDocShopID = dtData.Rows(indexDocDetail)("ShopID")


                        docNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("DocumentTypeHeader")), _
                                                            CInt(dtData.Rows(indexDocDetail)("DocumentYear")), _
                                                            CInt(dtData.Rows(indexDocDetail)("DocumentMonth")), _
                                                            CStr(dtData.Rows(indexDocDetail)("DocumentNumber")), _
                                                            GlobalVariable.DocYearSettingType)
                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                            If IsDBNull(dtData.Rows(indexDocDetail)("TemplateCode")) = True Then dtData.Rows(indexDocDetail)("TemplateCode") = ""
                            docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                        CStr(dtData.Rows(indexDocDetail)("TemplateCode")))

                        End If

                        Select Case reportViewType
                            Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                                ' Transfers in show the source transfer document number. Transfers
                                ' out leave the reference empty.
                                refDocNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("FromDocumentTypeHeader")), _
                                                            CInt(dtData.Rows(indexDocDetail)("FromDocumentYear")), _
                                                            CInt(dtData.Rows(indexDocDetail)("FromDocumentMonth")), _
                                                            CStr(dtData.Rows(indexDocDetail)("FromDocumentNumber")), _
                                                            GlobalVariable.DocYearSettingType)
                                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                                    If IsDBNull(dtData.Rows(indexDocDetail)("FromTemplateCode")) = True Then dtData.Rows(indexDocDetail)("FromTemplateCode") = ""
                                    refDocNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(refDocNumber, _
                                                                                    CStr(dtData.Rows(indexDocDetail)("FromTemplateCode")))

                                End If
                            Case Else
                                refDocNumber = ""
                        End Select

                        If IsDBNull(dtData.Rows(indexDocDetail)("DueDate")) = False Then
                            Select Case reportFeatureType
                                Case FEATURETYPE_CYDEBEX_DUEDATE
                                    dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(indexDocDetail)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                                Case Else
                                    dueDate = Format(dtData.Rows(indexDocDetail)("DueDate"), reportStringFormat.StringFormat_Date)
                            End Select
                        Else
                            dueDate = ""
                        End If

                        If IsDBNull(dtData.Rows(indexDocDetail)("ProductLevelCode")) = False Then
                            productLevelCode = CStr(dtData.Rows(indexDocDetail)("ProductLevelCode"))
                        Else
                            productLevelCode = ""
                        End If
                        If IsDBNull(dtData.Rows(indexDocDetail)("Remark")) = False Then
                            remarkText = CStr(dtData.Rows(indexDocDetail)("Remark"))
                        Else
                            remarkText = ""
                        End If
                        If IsDBNull(dtData.Rows(indexDocDetail)("InvoiceRef")) = False Then
                            invoiceRef = CStr(dtData.Rows(indexDocDetail)("InvoiceRef"))
                        Else
                            invoiceRef = ""
                        End If

                        ' InventoryName is converted without a DBNull check, so it must be filled.
                        matInvName = CStr(dtData.Rows(indexDocDetail)("InventoryName"))
                        Select Case reportViewType
                            Case ReportType.Report_TransferIn, ReportType.Report_TransferInWithCost
                                If IsDBNull(dtData.Rows(indexDocDetail)("FromInventoryName")) = False Then
                                    fromInvName = CStr(dtData.Rows(indexDocDetail)("FromInventoryName"))
                                Else
                                    fromInvName = ""
                                End If
                                toInvName = ""
                            Case ReportType.Report_TransferOut, ReportType.Report_TransferOutWithCost

                                If IsDBNull(dtData.Rows(indexDocDetail)("ToInventoryName")) = False Then
                                    toInvName = CStr(dtData.Rows(indexDocDetail)("ToInventoryName"))
                                Else
                                    toInvName = ""
                                End If
                                fromInvName = ""
                        End Select
                    End If

                    If IsDBNull(dtData.Rows(indexDocDetail)("UnitName")) = False Then
                        unitName = CStr(dtData.Rows(indexDocDetail)("UnitName"))
                    Else
                        unitName = ""
                    End If

                    ' Same valuation split as the document routine: average price times
                    ' quantity without cost, document net and tax with cost.
                    If isForTransferWithCost = False Then
                        amountText = Format(dtData.Rows(indexDocDetail)("ProductAmount"), reportStringFormat.StringFormat_Amount)

                        ' checkMatID equals this line's material, so only a unit change or the -1
                        ' reset triggers a new average lookup.
                        Call GetMaterialAveragePrice(dtData, indexDocDetail, dtAverage, _
                                                            avgPricePerUnit, checkMatID, checkUnitID)

                        pricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)

                        productDiscount = 0
                        ' Average price times quantity, for example 2.50 × 40 = 100.00.
                        amountExcludeVAT = CDec(avgPricePerUnit * dtData.Rows(indexDocDetail)("ProductAmount"))

                        ' Include-VAT and exclude-VAT lines both get VAT from CalculateProductVAT
                        ' on the average-based net at the store percentage.
                        Select Case dtData.Rows(indexDocDetail)("ProductTaxType")
                            Case GlobalVariable.TAXTYPE_NOVAT
                                matVAT = 0
                            Case GlobalVariable.TAXTYPE_EXCLUDEVAT, GlobalVariable.TAXTYPE_INCLUDEVAT
                                matVAT = CalculateProductVAT(amountExcludeVAT, matVAT_Percent)
                        End Select


                        discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)
                        netPriceText = Format(amountExcludeVAT, reportStringFormat.StringFormat_Price)
                        productVAT = Format(matVAT, reportStringFormat.StringFormat_Price)
                        amountWithVAT = Format(amountExcludeVAT + matVAT, reportStringFormat.StringFormat_Price)

                        lastPricePerUnitText = ""
                        avgPricePerUnitText = ""

                    Else
                        ' With cost, the combined lookup fills all three prices and reuses them
                        ' while the unit repeats.
                        Call GetMaterialAverageAndLastAndPricePerUnit(dtData, indexDocDetail, dtAverage, dtLast, _
                                                              avgPricePerUnit, lastPricePerUnit, pricePerUnit, checkMatID, checkUnitID)
                        pricePerUnitText = Format(pricePerUnit, reportStringFormat.StringFormat_Price)
                        avgPricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)
                        lastPricePerUnitText = Format(lastPricePerUnit, reportStringFormat.StringFormat_Price)

                        amountText = Format(dtData.Rows(indexDocDetail)("ProductAmount"), reportStringFormat.StringFormat_Amount)

                        productDiscount = CDec(dtData.Rows(indexDocDetail)("ProductAmount") * dtData.Rows(indexDocDetail)("ProductPricePerUnit"))
                        productDiscount = CDec(productDiscount * dtData.Rows(indexDocDetail)("ProductDiscount") / 100 + dtData.Rows(indexDocDetail)("ProductDiscountAmount"))

                        discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)

                        netPriceText = Format(dtData.Rows(indexDocDetail)("ProductNetPrice"), reportStringFormat.StringFormat_Price)
                        productVAT = Format(dtData.Rows(indexDocDetail)("ProductTax"), reportStringFormat.StringFormat_Price)
                        amountWithVAT = Format(dtData.Rows(indexDocDetail)("ProductNetPrice") + dtData.Rows(indexDocDetail)("ProductTax"), reportStringFormat.StringFormat_Price)

                        ' Set after the texts, so the subtotal below receives the document's net
                        ' and tax rather than average-based figures.
                        amountExcludeVAT = CDec(dtData.Rows(indexDocDetail)("ProductNetPrice"))
                        matVAT = CDec(dtData.Rows(indexDocDetail)("ProductTax"))
                    End If

                    If viewOnlySummary = False Then
                        InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                            docDate, docNumber, refDocNumber, invoiceRef, dueDate, productLevelCode, _
                                                                            matGroupCode, matGroupName, matDeptCode, matDeptName, matCode, matName, unitName, lastPricePerUnitText, avgPricePerUnitText, pricePerUnitText, _
                                                                            amountText, discountText, netPriceText, productVAT, amountWithVAT, _
                                                                            remarkText, "", matInvName, toInvName, fromInvName, "", InventoryReport_Data.ReportLineType.Detail)

                    End If
                    ' Added whether or not the line is printed.
                    With totalPriceData
                        .MaterialAmount += dtData.Rows(indexDocDetail)("ProductAmount")
                        .Discount += productDiscount
                        .NetPrice += amountExcludeVAT
                        .VAT += matVAT
                    End With

                    ' Holds the previous line's unit, so the next line of the same unit reuses
                    ' the prices already looked up.
                    checkUnitID = CInt(dtData.Rows(indexDocDetail)("UnitID"))

                    ' dueDate and productLevelCode are not cleared here, unlike in the
                    ' document-level transfer routine. They therefore repeat on later lines of the
                    ' same document.
                    docNumber = ""
                    refDocNumber = ""
                    docDate = ""
                    remarkText = ""
                    invoiceRef = ""
                    matInvName = ""
                    toInvName = ""
                    fromInvName = ""

                Else
                    If processFirst = True Then
                        Exit For
                    End If
                End If

            Next

        Next

        If dtMaterial.Rows.Count <> 0 Then
            ' Grand total over all groups, written only when there were material rows.
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    grandTotalPriceData, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If

        Return True
    End Function
    ''' <summary>
    ''' Stock adjustment report grouped by document number or date. Each line is valued at
    ''' average price times quantity. The discount is always 0 and VAT is neither computed nor
    ''' shown, so summaries show VAT 0 and a total equal to the net.
    ''' </summary>
    Private Shared Function DisplayInventoryReportForAddReduce(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportGroupType As ReportGroupBy, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean

        ' Only an average table is needed, because adjustment lines show no last price.
        Dim dtData, dtAverage As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean

        Dim priceAllDocDetailData, totalPriceDocDetail As New DocDetailPriceReport

        Dim checkDocID, checkDocShopID As Integer
        Dim checkDocDate As Date
        Dim checkMaterialID, checkUnitID As Integer
        Dim RowIndex As Integer

        Dim amountText, discountText As String
        Dim netPriceText, pricePerUnitText As String
        Dim productDiscount, amountExcludeVAT As Decimal
        Dim avgPrice As Decimal

        ' docTypeName fills the last text slot of each line and is cleared after each row, like
        ' the other header text.
        Dim docDate, docNumber, docTypeName As String
        Dim productLevelCode As String, matGroupCode, matGroupName, matDeptCode, matDeptName As String
        Dim matCode, matName, dueDate, remarkText, unitName As String
        Dim productVAT, amountWithVAT As String

        Dim chName As String

        Dim startDateForQuery, endDateForQuery As String
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)
        chName = ""

        processStep = "Get Data From CreateInventoryReportForAddReduceReport"

        ' A throwaway table fills the material-list argument, because this routine walks dtData
        ' directly.
        dtData = InventoryReportSQL.CreateInventoryReportForAddReduceReport(dbUtil, docConn, _
                                                                startDateForQuery, _
                                                                endDateForQuery, _
                                                                docType, _
                                                                docStatus, _
                                                                invID, _
                                                                materialGroupID, _
                                                                materialDeptID, _
                                                                materialID, _
                                                                reportGroupType, _
                                                                reportID, New DataTable)
        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)
        ' Averages for the month and year of startDate, as in the other routines.
        dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, _
                                                                       startDate.Month, startDate.Year, _
                                                                       invID, reportID)

        ' Guarded so the date initialisation never reads row 0 of an empty table.
        If dtData.Rows.Count > 0 Then
            Select Case reportGroupType
                Case ReportGroupBy.ByDocumentNumber
                    checkDocID = -1
                    checkDocShopID = -1
                Case ReportGroupBy.ByDocumentDate
                    ' RowIndex is still 0 here. One day before the first date makes the first
                    ' row count as a new date.
                    checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                    checkDocDate = checkDocDate.AddDays(-1)
            End Select
        End If

        docDate = ""
        docNumber = ""
        dueDate = ""
        productLevelCode = ""
        remarkText = ""
        docTypeName = ""

        processStep = "Insert Data To List"
        Dim processDocDetail As Boolean
        ' One pass past the end, so the final group summary is written before the grand total.
        For RowIndex = 0 To dtData.Rows.Count
            If RowIndex = dtData.Rows.Count Then
                processDocDetail = True
            Else
                processDocDetail = False

                ' Only document number and date produce breaks. Any other grouping keeps a single
                ' group that ends at the final pass.
                Select Case reportGroupType
                    Case ReportGroupBy.ByDocumentNumber
                        If checkDocID <> dtData.Rows(RowIndex)("DocumentID") _
                              Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                            processDocDetail = True
                        End If
                    Case ReportGroupBy.ByDocumentDate
                        If checkDocDate <> dtData.Rows(RowIndex)("DocumentDate") Then
                            processDocDetail = True
                        End If
                End Select
            End If


            If processDocDetail = True And RowIndex <> 0 Then
                ' Subtotal labelled with chName, which is set only in summary view.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                     chName, _
                                                                     priceAllDocDetailData, _
                                                                     reportStringFormat, _
                                                                     InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(priceAllDocDetailData)
                priceAllDocDetailData.ClearAllPriceData()
            End If

            If RowIndex = dtData.Rows.Count Then Exit For

            ' A document is identified by DocumentID together with ShopID.
            If checkDocID <> dtData.Rows(RowIndex)("DocumentID") Or checkDocShopID <> dtData.Rows(RowIndex)("ShopID") Then
                checkDocID = dtData.Rows(RowIndex)("DocumentID")
                checkDocShopID = dtData.Rows(RowIndex)("ShopID")
                checkDocDate = CDate(dtData.Rows(RowIndex)("DocumentDate"))
                ' Built as in the other routines. Adjustment lines carry no reference or invoice
                ' columns, so those are passed empty below.
                docNumber = GetDocumentHeader(CStr(dtData.Rows(RowIndex)("DocumentTypeHeader")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentYear")), _
                                                CInt(dtData.Rows(RowIndex)("DocumentMonth")), _
                                                CStr(dtData.Rows(RowIndex)("DocumentNumber")), _
                                                GlobalVariable.DocYearSettingType)
                If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                    If IsDBNull(dtData.Rows(RowIndex)("TemplateCode")) = True Then dtData.Rows(RowIndex)("TemplateCode") = ""
                    docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                    CStr(dtData.Rows(RowIndex)("TemplateCode")))

                End If

                Select Case reportFeatureType
                    Case FEATURETYPE_CYDEBEX_DUEDATE
                        docDate = DisplayDateForInvariantCulture(checkDocDate, reportStringFormat.StringFormat_Date_ForCydeBex)
                    Case Else
                        docDate = Format(checkDocDate, reportStringFormat.StringFormat_Date)
                End Select


                If IsDBNull(dtData.Rows(RowIndex)("DueDate")) = False Then
                    Select Case reportFeatureType
                        Case FEATURETYPE_CYDEBEX_DUEDATE
                            dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(RowIndex)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                        Case Else
                            dueDate = Format(dtData.Rows(RowIndex)("DueDate"), reportStringFormat.StringFormat_Date)
                    End Select
                Else
                    dueDate = ""
                End If

                If IsDBNull(dtData.Rows(RowIndex)("ProductLevelCode")) = False Then
                    productLevelCode = CStr(dtData.Rows(RowIndex)("ProductLevelCode"))
                Else
                    productLevelCode = ""
                End If
                If IsDBNull(dtData.Rows(RowIndex)("Remark")) = False Then
                    remarkText = CStr(dtData.Rows(RowIndex)("Remark"))
                Else
                    remarkText = ""
                End If

                ' A DBNull DocumentTypeName becomes empty text.
                If IsDBNull(dtData.Rows(RowIndex)("DocumentTypeName")) = False Then
                    docTypeName = CStr(dtData.Rows(RowIndex)("DocumentTypeName"))
                Else
                    docTypeName = ""
                End If


                ' Blanks the grouping column on later documents of the same group.
                If processDocDetail = False Then
                    Select Case reportGroupType
                        Case ReportGroupBy.ByDocumentDate
                            docDate = ""
                        Case ReportGroupBy.ByDocumentNumber
                            docNumber = ""
                    End Select
                Else
                    If viewOnlySummary = True Then
                        Select Case reportGroupType
                            Case ReportGroupBy.ByDocumentDate
                                chName = docDate
                            Case ReportGroupBy.ByDocumentNumber
                                chName = docNumber
                        End Select
                    End If
                End If

            End If
            processDocDetail = False

            ' Material columns have no DBNull checks, so the query must fill them.
            matGroupCode = CStr(dtData.Rows(RowIndex)("MaterialGroupCode"))
            matGroupName = CStr(dtData.Rows(RowIndex)("MaterialGroupName"))
            matDeptCode = CStr(dtData.Rows(RowIndex)("MaterialDeptCode"))
            matDeptName = CStr(dtData.Rows(RowIndex)("MaterialDeptName"))
            matCode = CStr(dtData.Rows(RowIndex)("MaterialCode"))
            matName = CStr(dtData.Rows(RowIndex)("MaterialName"))

            If IsDBNull(dtData.Rows(RowIndex)("UnitName")) = False Then
                unitName = CStr(dtData.Rows(RowIndex)("UnitName"))
            Else
                unitName = ""
            End If


            ' Reuses the previous average when the material and unit match the previous row.
            Call GetMaterialAveragePrice(dtData, RowIndex, dtAverage, avgPrice, checkMaterialID, checkUnitID)
            pricePerUnitText = Format(avgPrice, reportStringFormat.StringFormat_Price)
            amountText = Format(dtData.Rows(RowIndex)("ProductAmount"), reportStringFormat.StringFormat_Amount)

            ' The discount is always 0 for adjustments.
            productDiscount = 0
            ' Example: average 3.00 × quantity 12 = 36.00.
            amountExcludeVAT = CDec(avgPrice * dtData.Rows(RowIndex)("ProductAmount"))

            discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)
            ' The net column holds average times quantity.
            netPriceText = Format(amountExcludeVAT, reportStringFormat.StringFormat_Price)

            productVAT = ""
            amountWithVAT = ""

            If viewOnlySummary = False Then
                ' The last and average-price columns stay empty. The average fills the
                ' price-per-unit column and the VAT columns are blank.
                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                     docDate, docNumber, "", "", dueDate, productLevelCode, _
                                                                     matGroupCode, matGroupName, matDeptCode, matDeptName, matCode, matName, unitName, "", "", pricePerUnitText, _
                                                                     amountText, discountText, netPriceText, productVAT, amountWithVAT, _
                                                                     remarkText, "", "", "", "", docTypeName, InventoryReport_Data.ReportLineType.Detail)

            End If
            With priceAllDocDetailData
                .MaterialAmount += dtData.Rows(RowIndex)("ProductAmount")
                .Discount += productDiscount
                .NetPrice += amountExcludeVAT
                ' VAT contributes nothing, so every summary shows VAT 0.
                .VAT += 0
            End With

            ' Stored after the lookup so the next row can reuse the average.
            checkMaterialID = CInt(dtData.Rows(RowIndex)("ProductID"))
            checkUnitID = CInt(dtData.Rows(RowIndex)("UnitID"))

            ' dueDate and productLevelCode are not cleared, so they repeat on every line of the
            ' same document.
            docNumber = ""
            docDate = ""
            remarkText = ""
            docTypeName = ""

        Next

        If dtData.Rows.Count <> 0 Then
            ' The grand total is written only when there were rows.
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    totalPriceDocDetail, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Adjustment report grouped by material group, department and material. It uses the same
    ''' valuation as the document version and the same innermost-first roll-up as the other
    ''' material routines.
    ''' </summary>
    Private Overloads Shared Function DisplayInventoryReportForAddReduce_GroupByMaterial(ByVal dbUtil As CDBUtil, _
                                           ByVal docConn As MySqlConnection, _
                                           ByVal reportFeatureType As Integer, _
                                           ByVal viewOnlySummary As Boolean, _
                                           ByVal docType As String, _
                                           ByVal docStatus As String, _
                                           ByVal materialGroupID As Integer, _
                                           ByVal materialDeptID As Integer, _
                                           ByVal materialID As Integer, _
                                           ByVal invID As Integer, _
                                           ByVal startDate As Date, _
                                           ByVal endDate As Date, _
                                           ByVal reportStringFormat As StringFormatForReport_Data, _
                                           ByVal reportID As String, _
                                           ByRef processStep As String, _
                                           ByRef invenReportList As List(Of InventoryReport_Data) _
                                           ) As Boolean


        ' Only an average table; no last-price data is needed.
        Dim dtData, dtAverage As DataTable
        Dim ckIsDisplayTemplateCodeInDocumentNumber As Boolean

        ' Accumulators for material, department, group and grand total, each a separate instance.
        Dim totalPriceData, totalPriceDocDetail, groupTotalPriceData, grandTotalPriceData As New DocDetailPriceReport

        Dim checkDocID, checkDocShopID As Integer

        Dim indexDocDetail As Integer
        Dim RowIndex As Integer
        Dim processDocDetail, processFirst As Boolean

        Dim amountWithVAT, amountText As String

        Dim productLevelCode As String

        Dim docDate, docNumber, docTypeName As String
        Dim dueDate, remarkText As String
        Dim matGroupCode, matGroupName, matDeptCode, matDeptName, unitName, matCode, matName As String
        Dim discountText, productVAT As String
        Dim netPriceText, pricePerUnitText As String
        Dim avgPricePerUnit, productDiscount, amountExcludeVAT As Decimal

        Dim startDateForQuery, endDateForQuery As String
        startDateForQuery = FormatDateForMySQL(startDate)
        endDateForQuery = FormatDateForMySQL(endDate)

        Dim chName, groupName, deptName As String
        groupName = ""
        deptName = ""

        Dim processMatID, processMatSummary, processMatGroupID, processMatDeptID As Boolean
        Dim checkMatID, checkMatGroupID, checkMatDeptID, checkUnitID As Integer

        ' Filled by the query below with the material-and-date rows the loop walks.
        Dim dtMaterial As New DataTable
        processStep = "Get Data From CreateInventoryReportForAddReduceReport"

        ' Queried with ReportGroupBy.ByMaterial so that dtMaterial is filled.
        dtData = InventoryReportSQL.CreateInventoryReportForAddReduceReport(dbUtil, docConn, _
                                                                startDateForQuery, _
                                                                endDateForQuery, _
                                                                docType, _
                                                                docStatus, _
                                                                invID, _
                                                                materialGroupID, _
                                                                materialDeptID, _
                                                                materialID, _
                                                                ReportGroupBy.ByMaterial, _
                                                                reportID, dtMaterial)
        ckIsDisplayTemplateCodeInDocumentNumber = InventoryReportSQL.IsDisplayTemplateCodeInDocumentNumber(dbUtil, docConn)
        dtAverage = InventoryReportSQL.GetMaterialStandardPricePerUnit(dbUtil, docConn, startDate.Month, startDate.Year, invID, reportID)

        ' -1 so the first row opens a group, a department and a material.
        checkMatID = -1
        checkMatDeptID = -1
        checkMatGroupID = -1

        chName = ""
        docTypeName = ""
        docNumber = ""
        remarkText = ""
        dueDate = ""
        productLevelCode = ""

        ' Same break order as the other material routines: material summary, department summary,
        ' group summary, then the exit on the extra pass.
        For RowIndex = 0 To dtMaterial.Rows.Count
            If RowIndex = dtMaterial.Rows.Count Then
                processMatSummary = True
            Else
                If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                    processMatSummary = True
                Else
                    processMatSummary = False
                End If
            End If

            If processMatSummary = True And RowIndex <> 0 Then
                ' Material subtotal labelled with chName.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                           chName, totalPriceData, _
                                                                           reportStringFormat, _
                                                                           InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                totalPriceDocDetail.SumDataAllPriceData(totalPriceData)
                totalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatDeptID = True
            Else
                If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                    processMatDeptID = True
                Else
                    processMatDeptID = False
                End If
            End If

            If processMatDeptID = True And RowIndex <> 0 Then
                ' Department subtotal, followed by a blank line in either view.
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Dept : " + deptName, _
                                                                        totalPriceDocDetail, _
                                                                        reportStringFormat, _
                                                                        InventoryReport_Data.ReportLineType.Summary)
                InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                groupTotalPriceData.SumDataAllPriceData(totalPriceDocDetail)
                totalPriceDocDetail.ClearAllPriceData()

            End If

            If RowIndex = dtMaterial.Rows.Count Then
                processMatGroupID = True
            Else
                If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                    processMatGroupID = True
                Else
                    processMatGroupID = False
                End If
            End If

            If processMatGroupID = True And RowIndex <> 0 Then
                InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                        "Group : " + groupName, _
                                                                         groupTotalPriceData, _
                                                                         reportStringFormat, _
                                                                         InventoryReport_Data.ReportLineType.Summary)
                If viewOnlySummary = False Then
                    InventoryReport_Data.InsertBlankLineIntoInventoryList(invenReportList)
                End If

                ' The group subtotal reaches the grand total before it is cleared.
                grandTotalPriceData.SumDataAllPriceData(groupTotalPriceData)
                groupTotalPriceData.ClearAllPriceData()
            End If

            If RowIndex = dtMaterial.Rows.Count Then Exit For

            ' Group heading, then department heading, then the material's lines.
            If checkMatGroupID <> dtMaterial.Rows(RowIndex)("MaterialGroupID") Then
                checkMatGroupID = dtMaterial.Rows(RowIndex)("MaterialGroupID")
                groupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))

                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", "Group :" + groupName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)


            End If

            If checkMatDeptID <> dtMaterial.Rows(RowIndex)("MaterialDeptID") Then
                deptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                checkMatDeptID = dtMaterial.Rows(RowIndex)("MaterialDeptID")

                InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                                                 "", "", "", "", "", _
                                                                 "", " Dept :" + deptName, "", "", "", "", _
                                                                 "", "", "", "", "", "", _
                                                                 "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)

            End If

            ' chName is assigned at the first matching line, not here.
            If checkMatID <> dtMaterial.Rows(RowIndex)("MaterialID") Then
                processMatID = True
                checkMatID = dtMaterial.Rows(RowIndex)("MaterialID")
            End If

            ' Reset per material-and-date row, so the date prints on that row's first line and
            ' unit -1 forces a fresh average lookup.
            checkDocID = -1
            checkDocShopID = -1
            checkUnitID = -1
            processDocDetail = True
            processFirst = False

            processStep = "Insert Data To List"
            ' Relies on the matching lines being contiguous in dtData, as in the other
            ' material routines.
            For indexDocDetail = 0 To dtData.Rows.Count - 1
                If dtMaterial.Rows(RowIndex)("MaterialID") = dtData.Rows(indexDocDetail)("ProductID") _
                    And dtMaterial.Rows(RowIndex)("DocumentDate") = dtData.Rows(indexDocDetail)("DocumentDate") Then

                    If processMatID = True Then

                        matGroupName = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupName"))
                        matGroupCode = CStr(dtMaterial.Rows(RowIndex)("MaterialGroupCode"))
                        matDeptName = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptName"))
                        matDeptCode = CStr(dtMaterial.Rows(RowIndex)("MaterialDeptCode"))
                        matName = CStr(dtMaterial.Rows(RowIndex)("MaterialName"))
                        matCode = CStr(dtMaterial.Rows(RowIndex)("MaterialCode"))

                        chName = matName

                        processMatID = False

                    Else
                        matGroupName = ""
                        matGroupCode = ""
                        matDeptName = ""
                        matDeptCode = ""
                        matName = ""
                        matCode = ""

                    End If

                    processFirst = True

                    ' The date comes from dtMaterial and prints once per material-and-date row.
                    If processDocDetail = True Then
                        Select Case reportFeatureType
                            Case FEATURETYPE_CYDEBEX_DUEDATE
                                docDate = DisplayDateForInvariantCulture(CDate(dtMaterial.Rows(RowIndex)("DocumentDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                            Case Else
                                docDate = Format(dtMaterial.Rows(RowIndex)("DocumentDate"), reportStringFormat.StringFormat_Date)
                        End Select
                        processDocDetail = False
                    Else
                        docDate = ""

                    End If

                    ' The header is rebuilt only on a document change.
                    If checkDocID <> dtData.Rows(indexDocDetail)("DocumentID") _
                       Or checkDocShopID <> dtData.Rows(indexDocDetail)("ShopID") Then
                        checkDocID = dtData.Rows(indexDocDetail)("DocumentID")
                        checkDocShopID = dtData.Rows(indexDocDetail)("ShopID")


                        docNumber = GetDocumentHeader(CStr(dtData.Rows(indexDocDetail)("DocumentTypeHeader")), _
                                                            CInt(dtData.Rows(indexDocDetail)("DocumentYear")), _
                                                            CInt(dtData.Rows(indexDocDetail)("DocumentMonth")), _
                                                            CStr(dtData.Rows(indexDocDetail)("DocumentNumber")), _
                                                            GlobalVariable.DocYearSettingType)
                        If ckIsDisplayTemplateCodeInDocumentNumber = True Then
                            If IsDBNull(dtData.Rows(indexDocDetail)("TemplateCode")) = True Then dtData.Rows(indexDocDetail)("TemplateCode") = ""
                            docNumber = pRoMiSeUtil.pRoMiSeUtil.SetTemplateCodeToDocumentNumber(docNumber, _
                                                                        CStr(dtData.Rows(indexDocDetail)("TemplateCode")))

                        End If

                        If IsDBNull(dtData.Rows(indexDocDetail)("DueDate")) = False Then
                            Select Case reportFeatureType
                                Case FEATURETYPE_CYDEBEX_DUEDATE
                                    dueDate = DisplayDateForInvariantCulture(CDate(dtData.Rows(indexDocDetail)("DueDate")), reportStringFormat.StringFormat_Date_ForCydeBex)
                                Case Else
                                    dueDate = Format(dtData.Rows(indexDocDetail)("DueDate"), reportStringFormat.StringFormat_Date)
                            End Select
                        Else
                            dueDate = ""
                        End If

                        If IsDBNull(dtData.Rows(indexDocDetail)("ProductLevelCode")) = False Then
                            productLevelCode = CStr(dtData.Rows(indexDocDetail)("ProductLevelCode"))
                        Else
                            productLevelCode = ""
                        End If
                        If IsDBNull(dtData.Rows(indexDocDetail)("Remark")) = False Then
                            remarkText = CStr(dtData.Rows(indexDocDetail)("Remark"))
                        Else
                            remarkText = ""
                        End If

                        If IsDBNull(dtData.Rows(indexDocDetail)("DocumentTypeName")) = False Then
                            docTypeName = CStr(dtData.Rows(indexDocDetail)("DocumentTypeName"))
                        Else
                            docTypeName = ""
                        End If

                    End If

                    If IsDBNull(dtData.Rows(indexDocDetail)("UnitName")) = False Then
                        unitName = CStr(dtData.Rows(indexDocDetail)("UnitName"))
                    Else
                        unitName = ""
                    End If

                    ' checkMatID equals this line's material, so only a unit change or the -1
                    ' reset triggers a fresh average.
                    Call GetMaterialAveragePrice(dtData, indexDocDetail, dtAverage, avgPricePerUnit, checkMatID, checkUnitID)
                    pricePerUnitText = Format(avgPricePerUnit, reportStringFormat.StringFormat_Price)

                    amountText = Format(dtData.Rows(indexDocDetail)("ProductAmount"), reportStringFormat.StringFormat_Amount)

                    productDiscount = 0
                    ' Example: average 1.25 × quantity 8 = 10.00.
                    amountExcludeVAT = CDec(avgPricePerUnit * dtData.Rows(indexDocDetail)("ProductAmount"))

                    discountText = Format(productDiscount, reportStringFormat.StringFormat_Price)
                    netPriceText = Format(amountExcludeVAT, reportStringFormat.StringFormat_Price)
                    ' VAT columns are blank on detail lines; the summaries show a formatted zero
                    ' VAT.
                    productVAT = ""
                    amountWithVAT = ""

                    If viewOnlySummary = False Then
                        InventoryReport_Data.InsertInventoryDataIntoList(invenReportList, _
                                                                                docDate, docNumber, "", "", dueDate, productLevelCode, _
                                                                                matGroupCode, matGroupName, matDeptCode, matDeptName, matCode, matName, unitName, "", "", pricePerUnitText, _
                                                                                amountText, discountText, netPriceText, productVAT, amountWithVAT, _
                                                                                remarkText, "", "", "", "", docTypeName, InventoryReport_Data.ReportLineType.Detail)

                    End If
                    ' VAT adds nothing, and the net is average-based.
                    With totalPriceData
                        .MaterialAmount += dtData.Rows(indexDocDetail)("ProductAmount")
                        .Discount += productDiscount
                        .NetPrice += amountExcludeVAT
                        .VAT += 0
                    End With

                    checkUnitID = CInt(dtData.Rows(indexDocDetail)("UnitID"))

                    ' dueDate and productLevelCode are not cleared, so they repeat on the
                    ' document's later lines.
                    docNumber = ""
                    docDate = ""
                    remarkText = ""
                    docTypeName = ""

                Else
                    If processFirst = True Then
                        Exit For
                    End If
                End If

            Next

        Next

        If dtMaterial.Rows.Count <> 0 Then
            ' The grand total is written only when there were material rows.
            InventoryReport_Data.InsertSummaryDataIntoInventoryList(invenReportList, _
                                                                    "", _
                                                                    grandTotalPriceData, _
                                                                    reportStringFormat, _
                                                                    InventoryReport_Data.ReportLineType.GrandSummary)
        End If


        Return True
    End Function

    ''' <summary>
    ''' One printed line of the report. Every figure is preformatted text. LineType tells the
    ''' consumer whether the line is a detail, a group summary or the grand total. Headings and
    ''' blank separators are Detail lines.
    ''' </summary>
    Public Class InventoryReport_Data
        ''' <summary>
        ''' Every field is display text. Numeric columns arrive already formatted, so they cannot be
        ''' summed again without parsing them back with the patterns that produced them.
        ''' </summary>
        Public DocumentDate As String
        Public DocumentNumber As String
        Public ReferenceDocumentNumber As String
        Public InvoiceReference As String
        Public DueDate As String
        Public StoreCode As String
        Public MaterialGroupCode As String
        Public MaterialGroupName As String
        Public MaterialDeptCode As String
        Public MaterialDeptName As String
        Public MaterialCode As String
        Public MaterialName As String
        Public UnitName As String
        Public LastPricePerUnit As String
        Public AveragePricePerUnit As String
        Public PricePerUnit As String
        Public Qty As String
        Public Discount As String
        Public TotalPriceExcludeVAT As String
        Public VAT As String
        Public TotalPriceIncludeVAT As String
        Public Remark As String
        Public VendorName As String
        Public InventoryName As String
        Public ToInventoryName As String
        Public FromInventoryName As String
        Public DocumentTypeName As String
        ''' <summary>
        ''' Detail also covers headings and blank separators, so a consumer that needs to tell them
        ''' apart must look at the text fields.
        ''' </summary>
        Public LineType As ReportLineType

        ''' <summary>
        ''' The implicit values are Detail 0, Summary 1 and GrandSummary 2.
        ''' </summary>
        Public Enum ReportLineType
            Detail
            Summary
            GrandSummary
        End Enum

        ''' <summary>
        ''' Positional: 27 text arguments in fixed order, then the line type. Callers pass the
        ''' product level code as shopCode, which lands in StoreCode.
        ''' </summary>
        Public Shared Sub InsertInventoryDataIntoList(ByRef invenReportList As List(Of InventoryReport_Data), ByVal docDate As String, ByVal docNumber As String, ByVal refDocNumber As String, ByVal invoiceRef As String, ByVal dueDate As String, _
                                                      ByVal shopCode As String, ByVal materialGroupCode As String, ByVal materialGroupName As String, ByVal materialDeptCode As String, ByVal materialDeptName As String, _
                                                      ByVal materialCode As String, ByVal materialName As String, ByVal unitName As String, ByVal lastPricePerUnit As String, ByVal avgPricePerUnit As String, ByVal pricePerUnit As String, ByVal materialAmount As String, _
                                                      ByVal discount As String, ByVal totalExcludeVAT As String, ByVal VAT As String, ByVal totalIncludeVAT As String, _
                                                      ByVal remark As String, ByVal vendorName As String, ByVal inventoryName As String, ByVal toInvName As String, ByVal fromInvName As String, ByVal docTypeName As String, ByVal lineType As ReportLineType)
            Dim rtnData As InventoryReport_Data
            rtnData = New InventoryReport_Data
            rtnData.DocumentDate = docDate
            rtnData.DocumentNumber = docNumber
            rtnData.ReferenceDocumentNumber = refDocNumber
            rtnData.InvoiceReference = invoiceRef
            rtnData.DueDate = dueDate
            rtnData.StoreCode = shopCode
            rtnData.MaterialGroupCode = materialGroupCode
            rtnData.MaterialGroupName = materialGroupName
            rtnData.MaterialDeptCode = materialDeptCode
            rtnData.MaterialDeptName = materialDeptName
            rtnData.MaterialCode = materialCode
            rtnData.MaterialName = materialName
            rtnData.UnitName = unitName
            rtnData.LastPricePerUnit = lastPricePerUnit
            rtnData.AveragePricePerUnit = avgPricePerUnit
            rtnData.PricePerUnit = pricePerUnit
            rtnData.Qty = materialAmount
            rtnData.Discount = discount
            rtnData.TotalPriceExcludeVAT = totalExcludeVAT
            rtnData.VAT = VAT
            rtnData.TotalPriceIncludeVAT = totalIncludeVAT
            rtnData.Remark = remark
            rtnData.VendorName = vendorName
            rtnData.InventoryName = inventoryName
            rtnData.FromInventoryName = fromInvName
            rtnData.ToInventoryName = toInvName
            rtnData.DocumentTypeName = docTypeName
            rtnData.LineType = lineType
            ' Appends at the end, so the list order is the print order the workers produce.
            invenReportList.Add(rtnData)
        End Sub

        ''' <summary>
        ''' A blank separator is a Detail line with all 27 fields empty.
        ''' </summary>
        Public Shared Sub InsertBlankLineIntoInventoryList(ByRef invenReportList As List(Of InventoryReport_Data))
            ' Every text argument is empty and the line type is Detail.
            Call InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                        "", "", "", "", "", _
                                        "", "", "", "", "", "", _
                                        "", "", "", "", "", "", _
                                        "", "", "", "", "", InventoryReport_Data.ReportLineType.Detail)
        End Sub

        ''' <summary>
        ''' Writes one subtotal line with its label in the material name column. An empty label
        ''' becomes "Grand Total" or "Total" by line type.
        ''' </summary>
        Public Shared Sub InsertSummaryDataIntoInventoryList(ByRef invenReportList As List(Of InventoryReport_Data), _
                                                              ByVal totalColumnName As String, _
                                                             ByVal sumPriceDocData As DocDetailPriceReport, _
                                                              ByVal reportStringFormat As StringFormatForReport_Data, _
                                                             ByVal lineType As ReportLineType)


            ' Derived from the summed net and VAT rather than accumulated separately.
            Dim amountWithVAT As Decimal
            ' Example: net 100.00 + VAT 7.00 = 107.00.
            amountWithVAT = sumPriceDocData.NetPrice + sumPriceDocData.VAT
            ' Only an empty label gets a default. A label from the caller is used as it is.
            If totalColumnName = "" Then
                Select Case lineType
                    Case ReportLineType.GrandSummary
                        totalColumnName = "Grand Total"
                    Case ReportLineType.Summary
                        totalColumnName = "Total"
                    ' A Detail line with an empty label keeps the label empty.
                    Case Else
                        totalColumnName = ""
                End Select
            End If

            ' The quantity uses the amount format and every money column uses the price
            ' format. Unit-price columns stay empty on summary lines.
            Call InsertInventoryDataIntoList(invenReportList, "", "", "", "", "", _
                                             "", "", "", "", "", _
                                             "", totalColumnName, "", "", "", "", _
                                             Format(sumPriceDocData.MaterialAmount, reportStringFormat.StringFormat_Amount), _
                                             Format(sumPriceDocData.Discount, reportStringFormat.StringFormat_Price), _
                                             Format(sumPriceDocData.NetPrice, reportStringFormat.StringFormat_Price), _
                                             Format(sumPriceDocData.VAT, reportStringFormat.StringFormat_Price), _
                                             Format(amountWithVAT, reportStringFormat.StringFormat_Price), _
                                             "", "", "", "", "", "", lineType)
        End Sub

    End Class

    ''' <summary>
    ''' Running totals of quantity, discount, net and VAT for one level of the report. Levels
    ''' are rolled up with SumDataAllPriceData and then reset with ClearAllPriceData.
    ''' </summary>
    Public Class DocDetailPriceReport
        ''' <summary>
        ''' Decimal fields, so repeated additions of money amounts carry no binary rounding.
        ''' </summary>
        Public MaterialAmount, Discount, NetPrice, VAT As Decimal
        Public Sub New()
            ' Decimal fields already start at 0. Calling the reset keeps construction and clearing
            ' identical.
            Call Me.ClearAllPriceData()
        End Sub

        ''' <summary>
        ''' Zeroes all four totals. Callers use it right after a level has been added into its
        ''' parent.
        ''' </summary>
        Public Sub ClearAllPriceData()
            Me.MaterialAmount = 0
            Me.Discount = 0
            Me.NetPrice = 0
            Me.VAT = 0
        End Sub
        ''' <summary>
        ''' Adds another level's totals into this one without changing the source. Callers clear
        ''' the source afterwards.
        ''' </summary>
        Public Sub SumDataAllPriceData(ByVal sumPriceData As DocDetailPriceReport)
            ' Adds field by field. The argument is only read.
            Me.MaterialAmount += sumPriceData.MaterialAmount
            Me.Discount += sumPriceData.Discount
            Me.NetPrice += sumPriceData.NetPrice
            Me.VAT += sumPriceData.VAT
        End Sub
    End Class

End Class
