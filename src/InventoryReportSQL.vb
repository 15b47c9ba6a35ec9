Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports CostingClass.pRoMiSeCosting


''' <summary>
''' Shared report query helpers with no fields of their own; every method works only through the
''' CDBUtil and open MySqlConnection passed in. The report builders create a scratch table whose
''' name ends with reportID, fill it, read from it and drop it before returning, so two reports
''' running at the same time must be given different reportID values or they will drop and refill
''' each other's tables.
''' </summary>
Friend Class InventoryReportSQL

    ''' <summary>
    ''' Delegates the standard cost calculation to CostClass.MaterialStdCost, which receives the
    ''' table name "InventoryStandardPricePerUnit" plus reportID along with the month, year and
    ''' inventory; this method then reads every row of that table and drops it. The table must exist
    ''' when MaterialStdCost returns, or the Select below fails. No Order by is used, so row order
    ''' is whatever the server returns.
    ''' </summary>
    Public Shared Function GetMaterialStandardPricePerUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docMonth As Integer, ByVal docYear As Integer, ByVal invID As Integer, ByVal reportID As String) As DataTable
        Dim objCostClass As New CostingClass.pRoMiSeCosting.CostClass
        ' The table name built here must match the name read and the name dropped below exactly;
        ' if one is changed and the others are not, either the read fails or the table is left
        ' behind.
        Call objCostClass.MaterialStdCost("InventoryStandardPricePerUnit" & reportID, docMonth, docYear, invID, objCnn)
        Dim StdDT As DataTable
        Dim StrSQL As String
        StrSQL = "Select * From InventoryStandardPricePerUnit" & reportID
        StdDT = dbUtil.List(StrSQL, objCnn)
        ' StdDT is returned only after this drop, so the caller sees exactly the rows read just
        ' above, and the next call with the same reportID starts from a table MaterialStdCost
        ' builds again.
        StrSQL = "Drop Table If Exists InventoryStandardPricePerUnit" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        Return StdDT

    End Function

    ''' <summary>
    ''' Returns one row per material: the newest document line for that material among documents of
    ''' the listed types and inventories in the date range. startDate and endDate are concatenated
    ''' straight into the SQL, so they must already be valid SQL date literals. docType and invID
    ''' are comma-separated ID lists placed inside IN (...), and neither may be empty.
    ''' </summary>
    Public Shared Function GetMaterialLastPricePerUnit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, ByVal docType As String, ByVal invID As String) As DataTable
        Dim StrSQL As String
        Dim LastRefMatID As Integer
        Dim LastPricePerUnitDT As DataTable
        Dim i As Integer

        ' The ordering is what makes the loop below work. Rows come grouped by ProductID, and
        ' inside each group the newest line comes first: latest date, then highest document
        ' number, document ID and detail ID.
        StrSQL = "Select dd.ProductID as MaterialID, dd.ProductNetPrice, dd.UnitSmallAmount, " & _
                " dd.ProductPricePerUnit, dd.ProductTaxType, dd.ProductAmount, dd.ProductTax " & _
                "From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND " & _
                "d.ShopID = dd.ShopID AND  d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & _
                " AND  d.DocumentTypeID IN (" & docType & ") AND d.ProductLevelID In (" & invID & _
                ") Order by dd.ProductID, d.DocumentDate DESC, d.DocumentNumber DESC, " & _
                "d.DocumentID DESC,  dd.DocDetailID DESC "
        ' The dedupe below edits this DataTable in place, and the same table object is what gets
        ' returned.
        LastPricePerUnitDT = dbUtil.List(StrSQL, objCnn)

        ' Keeps the first row of each ProductID run and removes the rest. A VB For loop evaluates
        ' its upper bound once, so after removals the bound points past the shrunken table, and
        ' the check just inside stops it. Example with IDs 5, 5, 8 (3 rows, bound 2): i=0 keeps 5;
        ' i=1 matches 5, so the row is removed and i steps back to 0; Next brings i to 1 again,
        ' now the 8 row, which is kept; at i=2, Rows.Count is 2, so the loop exits.
        For i = 0 To LastPricePerUnitDT.Rows.Count - 1
            If i >= LastPricePerUnitDT.Rows.Count Then
                Exit For
            End If
            ' LastRefMatID holds the material of the last row kept. Because the rows are sorted by
            ' ProductID, a change of value marks the first, newest line of the next material.
            If LastRefMatID <> LastPricePerUnitDT.Rows(i)("MaterialID") Then
                LastRefMatID = LastPricePerUnitDT.Rows(i)("MaterialID")
            Else
                LastPricePerUnitDT.Rows.RemoveAt(i)
                ' Stepping back one makes up for the row that slid into position i after RemoveAt,
                ' so that row is checked rather than skipped.
                i = i - 1
            End If
        Next

        Return LastPricePerUnitDT
    End Function


    ''' <summary>
    ''' Builds the detail rows for document reports grouped by material, vendor, document date or
    ''' document number, and fills two ByRef tables. dtAdjustDoc receives lines of approved
    ''' documents that point at the selected documents, and dtMaterialData receives the material
    ''' list used for ByMaterial. The order of work is: select headers into a scratch table, read
    ''' detail rows joined to it, read referencing documents and the material list through it, then
    ''' drop it. Both ByRef tables are assigned on every path, as an empty DataTable when not used.
    ''' </summary>
    Public Shared Function CreateInventoryReportForPO_DRO(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal docType As String, ByVal docStatus As String, ByVal invID As String, ByVal vendorGroupID As Integer, ByVal vendorShopID As Integer, ByVal vendorID As Integer, _
                                                        ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialID As Integer, _
                                                        ByVal groupBy As ReportGroupBy, ByVal reportID As String, _
                                                        ByVal adjustDocType As String, ByVal isRequireRefDocument As Boolean, _
                                                        ByRef dtAdjustDoc As DataTable, ByRef dtMaterialData As DataTable) As DataTable
        Dim StrSQL As String
        Dim i As Integer
        Dim strCon As String
        Dim strOrder As String
        Dim docReportDT As DataTable
        Dim matIDList As String
        ' Starts as a single space so it can be appended to the WHERE clause unchanged when no
        ' vendor filter applies. A value of -1 in vendorGroupID or vendorID means no filter.
        Dim vendorCon As String = " "

        ' A vendor group filter also pins the vendor's ShopID to vendorShopID. Vendors is
        ' left-joined, so any condition on v placed in the WHERE clause also drops documents that
        ' have no matching vendor row.
        If vendorGroupID <> -1 Then
            vendorCon = vendorCon & " AND v.VendorGroupID = " & vendorGroupID & " AND v.ShopID = " & vendorShopID & " "
        End If
        If vendorID <> -1 Then
            vendorCon = vendorCon & " AND v.VendorID = " & vendorID & " "
        End If

        'Get All Document Data (Header) First
        StrSQL = "Drop Table If Exists SelectDocumentForInventoryReport" & reportID & ";"
        ' Dropping first clears a table left by an earlier run with the same reportID. Otherwise
        ' Create Table If Not Exists would keep the old rows for the Insert to add to, and adding
        ' the index would hit an existing key name.
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        ' Holds one row per selected header: vendor, template and, when a reference document is
        ' required, the referenced document's date, type, number and template. Later queries join
        ' on this table instead of repeating the header filters.
        StrSQL = "Create Table If Not Exists SelectDocumentForInventoryReport" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, " & _
                "DocumentTypeHeader varchar(20) NULL,  DocumentDate date NULL, DocumentYear int NOT NULL, " & _
                "DocumentMonth tinyint NOT NULL,  DocumentNumber int NOT NULL, TemplateCode varchar(50) NULL, VendorCode varchar(50) NULL, VendorName varchar(200) NULL, " & _
                " FromDocumentDate date NULL, FromDocumentTypeHeader varchar(20) NULL, FromDocumentYear int, " & _
                " FromDocumentMonth int, FromDocumentNumber int, FromTemplateCode varchar(50) NULL); "
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' The index on (DocumentID, ShopID) matches the join keys that every later query in this
        ' method uses against the table.
        StrSQL = "ALTER TABLE SelectDocumentForInventoryReport" & reportID & " ADD INDEX SelectDocIndex (DocumentID, ShopID);"
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' Without a required reference, the From columns get NULL, '' and 0 so that both branches
        ' insert the same column set. FromDocumentDate stays NULL.
        If isRequireRefDocument = False Then
            StrSQL = "Insert INTO SelectDocumentForInventoryReport" & reportID & _
                    "(DocumentID, ShopID, DocumentTypeHeader, DocumentDate, DocumentYear, " & _
                    "DocumentMonth, DocumentNumber, TemplateCode, VendorCode, VendorName, FromDocumentDate, " & _
                    "FromDocumentTypeHeader, FromDocumentYear, FromDocumentMonth, FromDocumentNumber, " & _
                    "FromTemplateCode) " & _
                    "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentDate, d.DocumentYear,  " & _
                    "d.DocumentMonth, d.DocumentNumber, dp.TemplateCode, v.VendorCode, v.VendorName, NULL, " & _
                    "'', 0, 0, 0, '' " & _
                    "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                    "d.ShopID = dt.ShopID AND  dt.ComputerID = 0 AND dt.LangID = 2  LEFT OUTER JOIN " & _
                    "Vendors v ON d.VendorID = v.VendorID  LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND " & _
                    "d.FromTemplateShopID = dp.TemplateShopID Where d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & _
                    " AND  d.ProductLevelID IN (" & invID & ") AND d.DocumentTypeID IN (" & docType & ") AND  d.DocumentStatus IN (" & docStatus & ") " & vendorCon
        Else
            ' With a reference required, the INNER JOIN to the referenced document d2 and its type
            ' drops every header whose DocumentIDRef and DocIDRefShopID do not match an existing
            ' document. Only documents created from another document are listed.
            StrSQL = "Insert INTO SelectDocumentForInventoryReport" & reportID & _
                     "(DocumentID, ShopID, DocumentTypeHeader, DocumentDate, DocumentYear, " & _
                     "DocumentMonth, DocumentNumber, TemplateCode, VendorCode, VendorName, FromDocumentDate, " & _
                     "FromDocumentTypeHeader, FromDocumentYear, FromDocumentMonth, FromDocumentNumber, " & _
                     "FromTemplateCode) " & _
                     "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentDate, d.DocumentYear,  " & _
                     "d.DocumentMonth, d.DocumentNumber, dp.TemplateCode, v.VendorCode, v.VendorName, d2.DocumentDate, " & _
                     " dt2.DocumentTypeHeader, d2.DocumentYear, d2.DocumentMonth, d2.DocumentNumber, " & _
                     "dp2.TemplateCode From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                     "d.ShopID = dt.ShopID AND  dt.ComputerID = 0 AND dt.LangID = 2  INNER JOIN " & _
                    "Document d2 ON d.DocumentIDRef = d2.DocumentID AND d.DocIDRefShopID = d2.ShopID  INNER JOIN " & _
                    "DocumentType dt2 ON d2.DocumentTypeID = dt2.DocumentTypeID AND d2.ShopID = dt2.ShopID AND " & _
                    "dt2.ComputerID = 0 AND dt2.LangID = 2  LEFT OUTER JOIN Vendors v ON d.VendorID = v.VendorID  " & _
                    "LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID " & _
                    " LEFT OUTER JOIN DocumentTemplate dp2 ON d2.FromTemplateID = dp2.TemplateID AND d2.FromTemplateShopID = dp2.TemplateShopID" & _
                    " Where d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & _
                    " AND  d.ProductLevelID IN (" & invID & ") AND d.DocumentTypeID IN (" & _
                    docType & ") AND  d.DocumentStatus IN (" & docStatus & ") " & vendorCon
        End If
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' Material filters use -1 for no filter. strCon starts with a space so it can always
        ' follow the last join condition, and the same string is applied to both the detail query
        ' and the adjustment query.
        strCon = " "
        'Get All Document Data
        If materialGroupID <> -1 Then
            strCon = strCon & " AND mg.MaterialGroupID = " & materialGroupID & " "
        End If
        If materialDeptID <> -1 Then
            strCon = strCon & " AND md.MaterialDeptID = " & materialDeptID & " "
        End If
        If materialID <> -1 Then
            strCon = strCon & " AND m.MaterialID = " & materialID & " "
        End If
        ' Sets how the caller's rows come out grouped. Every branch includes document year, month
        ' and number. All branches except ByMaterial end with detail ID and material name, and
        ' Case Else uses the same order as ByDocumentDate.
        Select Case groupBy
            Case ReportGroupBy.ByMaterial
                strOrder = "Order by m.MaterialID, d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
            Case ReportGroupBy.ByVendor
                strOrder = "Order by sd.VendorCode, sd.VendorName, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, " & _
                        "d.DocumentDate, dd.DocDetailID, m.MaterialName "
            Case ReportGroupBy.ByDocumentDate
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dd.DocDetailID, " & _
                        "m.MaterialName "
            Case ReportGroupBy.ByDocumentNumber
                strOrder = "Order by d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, dd.DocDetailID, " & _
                        "m.MaterialName "
            Case Else
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, dd.DocDetailID, " & _
                        "m.MaterialName "
        End Select

        ' Each row is one document line (d.* and dd.*) plus header fields from the scratch table
        ' and the material's group, department and product level code. These are inner joins, so a
        ' line whose material, department, group or product level row is missing is left out.
        StrSQL = "Select d.*, dd.*, sd.VendorCode, sd.VendorName, mg.MaterialGroupID, mg.MaterialGroupCode, " & _
                            " mg.MaterialGroupName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " m.MaterialCode, m.MaterialName, sd.DocumentTypeHeader, sd.TemplateCode, sd.FromDocumentTypeHeader, " & _
                " sd.FromDocumentYear, sd.FromDocumentMonth, sd.FromDocumentNumber, sd.FromTemplateCode, pl.ProductLevelCode " & _
                 "From SelectDocumentForInventoryReport" & reportID & " sd, Document d, DocDetail dd, " & _
                 " Materials m, MaterialDept md, MaterialGroup mg, ProductLevel pl " & _
                "Where sd.DocumentID = d.DocumentID AND sd.ShopID = d.ShopID AND d.DocumentID = dd.DocumentID AND " & _
                " d.ShopID = dd.ShopID AND d.ProductLevelID = pl.ProductLevelID AND " & _
                " dd.ProductID = m.MaterialID AND  m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = " & _
                "mg.MaterialGroupID " & strCon & strOrder
        docReportDT = dbUtil.List(StrSQL, objCnn)


        ' Adjustment documents are read only when adjustDocType lists some types. Otherwise
        ' dtAdjustDoc is a new DataTable with no columns and no rows.
        If adjustDocType <> "" Then
            ' Only four groupings are handled here. For any other groupBy, strOrder keeps the
            ' order chosen above for the detail query.
            Select Case groupBy
                Case ReportGroupBy.ByMaterial
                    strOrder = "Order by m.MaterialID, MainDocumentDate, MainDocumentYear, " & _
                            "MainDocumentMonth, MainDocumentNumber  "
                Case ReportGroupBy.ByDocumentDate, ReportGroupBy.ByDocumentNumber, ReportGroupBy.ByVendor
                    ' Non-material groupings sort adjustments by the document they refer to, so
                    ' all adjustments of one main document come out together.
                    strOrder = " Order by d.DocumentIDRef, d.DocIDRefShopID, d.FromInvID, dd.DocDetailID "

            End Select

            ' Joins on d.DocumentIDRef rather than d.DocumentID, so it picks documents that point
            ' at a selected header, not the headers themselves. Only documents with status
            ' DOCUMENTSTATUS_APPROVE are taken, whatever docStatus says. The Main aliases copy the
            ' referenced header's date, type, number and template onto each row, and TemplateCode
            ' is '' and IsProcess is 0 on every row.
            StrSQL = "Select d.*, dd.*, mg.MaterialGroupID, mg.MaterialGroupCode, " & _
                                " mg.MaterialGroupName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                    " m.MaterialCode, m.MaterialName, '' as TemplateCode, dt.DocumentTypeHeader, " & _
                     "sd.DocumentDate as MainDocumentDate,  sd.DocumentTypeHeader as MainDocumentTypeHeader, " & _
                     "sd.DocumentYear as MainDocumentYear,  sd.DocumentMonth as MainDocumentMonth, " & _
                     "sd.DocumentNumber as MainDocumentNumber, sd.TemplateCode as MainTemplateCode, " & _
                       " pl.ProductLevelCode, 0 as IsProcess From SelectDocumentForInventoryReport" & reportID & _
                      " sd, Document d, DocDetail dd, " & _
                     " Materials m, MaterialDept md, MaterialGroup mg, DocumentType dt, ProductLevel pl" & _
                     " Where sd.DocumentID = d.DocumentIDRef AND sd.ShopID = d.DocIDRefShopID AND " & _
                     " d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dt.DocumentTypeID = d.DocumentTypeID AND " & _
                     " dt.ShopID = d.ShopID AND dt.LangID = 2 AND dt.ComputerID = 0 AND  d.DocumentStatus = " & _
                     GlobalVariable.DOCUMENTSTATUS_APPROVE & " AND d.DocumentTypeID IN (" & adjustDocType & ") AND " & _
                     " dd.ProductID = m.MaterialID AND m.MaterialDeptID = md.MaterialDeptID AND " & _
                     "d.ProductLevelID = pl.ProductLevelID AND  md.MaterialGroupID = mg.MaterialGroupID " & strCon & strOrder
            ' The same material filters as the detail query apply here, so an adjustment line for
            ' a filtered-out material is not returned.
            dtAdjustDoc = dbUtil.List(StrSQL, objCnn)
        Else
            dtAdjustDoc = New DataTable
        End If

        ' The material list is built only for ByMaterial; other groupings get an empty DataTable.
        If groupBy = ReportGroupBy.ByMaterial Then
            matIDList = ""
            ' Collects ProductID from both the detail rows and the adjustment rows, each followed
            ' by ", ". Repeated IDs do no harm inside IN (...).
            For i = 0 To docReportDT.Rows.Count - 1
                matIDList = matIDList & docReportDT.Rows(i)("ProductID") & ", "
            Next
            For i = 0 To dtAdjustDoc.Rows.Count - 1
                matIDList = matIDList & dtAdjustDoc.Rows(i)("ProductID") & ", "
            Next
            ' With no rows the list would be empty, and IN () is not valid SQL, so the list
            ' becomes -1. Otherwise Mid drops the trailing ", ": "5, 8, " has 6 characters, and
            ' its first 4 give "5, 8".
            If matIDList = "" Then
                matIDList = "-1"
            Else
                matIDList = Mid(matIDList, 1, Len(matIDList) - 2)
            End If
            ' Returns distinct rows of group, department, material and header DocumentDate,
            ' reached through documents that either are a selected header or refer to one.
            ' Materials seen only in adjustments therefore also appear. A material appears once
            ' for each distinct header date. Rows are sorted by group, department and material
            ' code and name.
            StrSQL = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, m.MaterialCode, m.MaterialName, " & _
            " sd.DocumentDate From MaterialGroup mg, MaterialDept md, Materials m, SelectDocumentForInventoryReport" & reportID & " sd, Document d, DocDetail dd" & _
            " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
            " (d.DocumentID = sd.DocumentID AND d.ShopID = sd.ShopID OR d.DocumentIDRef = sd.DocumentID AND d.DocIDRefShopID = sd.ShopID) AND " & _
            " d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
            " m.MaterialID IN (" & matIDList & ") Order by mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptCode, " & _
            "md.MaterialDeptName, " & _
            " m.MaterialCode, m.MaterialName, m.MaterialID, sd.DocumentDate "
            dtMaterialData = dbUtil.List(StrSQL, objCnn)
        Else
            dtMaterialData = New DataTable
        End If

        ' The drop comes after all three reads, since the adjustment query and the material query
        ' both join on the scratch table.
        StrSQL = "Drop Table If Exists SelectDocumentForInventoryReport" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        Return docReportDT

    End Function

    ''' <summary>
    ''' Same pattern for received documents that come from a transfer. Each selected document must
    ''' reference a source document d2, and that document's inventory can be limited by fromInvID.
    ''' Returns detail rows; dtMaterialData is filled for ByMaterial and is an empty DataTable
    ''' otherwise.
    ''' </summary>
    Public Shared Function CreateInventoryReportForReceiveFromTransfer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal docType As String, ByVal docStatus As String, ByVal invID As String, ByVal fromInvID As String, _
                                                        ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialID As Integer, _
                                                        ByVal groupBy As ReportGroupBy, ByVal reportID As String, _
                                                        ByRef dtMaterialData As DataTable) As DataTable
        Dim StrSQL As String
        Dim i As Integer
        Dim strCon As String
        Dim strOrder As String
        Dim docReportDT As DataTable
        Dim matIDList As String
        Dim fromInvCon As String

        'Get All Document Data (Header) First
        If fromInvID <> "" Then
            fromInvCon = " AND d2.ProductLevelID IN (" & fromInvID & ") "
        Else
            fromInvCon = " "
        End If
        StrSQL = "Drop Table If Exists SelectDocumentForReceiveTransferReport" & reportID & ";"
        ' The drop before the create clears rows and the index left by an earlier run with the
        ' same reportID.
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        ' InventoryName comes from the receiving document's product level. FromInventoryName comes
        ' from InventoryView, and FromInventoryID is the source document's ProductLevelID.
        StrSQL = "Create Table If Not Exists SelectDocumentForReceiveTransferReport" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, " & _
                "DocumentTypeHeader varchar(20) NULL,  DocumentDate date NULL, InventoryName varchar(100), FromInventoryName varchar(100), " & _
                " FromDocumentDate date NULL, FromDocumentTypeHeader varchar(20) NULL, FromDocumentYear int, " & _
                " FromDocumentMonth int, FromDocumentNumber int, FromTemplateCode varchar(50) NULL, FromInventoryID int); "

        Call dbUtil.sqlExecute(StrSQL, objCnn)

        StrSQL = "ALTER TABLE SelectDocumentForReceiveTransferReport" & reportID & " ADD INDEX SelectDocIndex (DocumentID, ShopID);"
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' The INNER JOINs to d2 and its type keep only documents whose reference resolves. The
        ' InventoryView join matches the source document's ToInvID against ViewFromProductLevelID
        ' and its ProductLevelID against InventoryID. It is a left outer join, so
        ' FromInventoryName is NULL when no view row matches. The template code comes from the
        ' source document.
        StrSQL = "Insert INTO SelectDocumentForReceiveTransferReport" & reportID & _
                 "(DocumentID, ShopID, DocumentTypeHeader, DocumentDate, InventoryName, FromInventoryName, FromDocumentDate, " & _
                 "FromDocumentTypeHeader, FromDocumentYear, FromDocumentMonth, FromDocumentNumber, " & _
                 "FromTemplateCode, FromInventoryID) " & _
                "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, d.DocumentDate, pl.ProductLevelName,  " & _
                "iv.InventoryName, d2.DocumentDate, " & _
                 "dt2.DocumentTypeHeader, d2.DocumentYear,  d2.DocumentMonth, d2.DocumentNumber, " & _
                 "dp.TemplateCode, d2.ProductLevelID From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                 "d.ShopID = dt.ShopID AND  dt.ComputerID = 0 AND dt.LangID = 2  INNER JOIN " & _
                "Document d2 ON d.DocumentIDRef = d2.DocumentID AND d.DocIDRefShopID = d2.ShopID  INNER JOIN " & _
                "DocumentType dt2 ON d2.DocumentTypeID = dt2.DocumentTypeID AND d2.ShopID = dt2.ShopID AND " & _
                "dt2.ComputerID = 0 AND dt2.LangID = 2  INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
                " LEFT OUTER JOIN InventoryView iv ON d2.ToInvID = iv.ViewFromProductLevelID AND d2.ProductLevelID = iv.InventoryID " & _
                " LEFT OUTER JOIN DocumentTemplate dp ON d2.FromTemplateID = dp.TemplateID AND " & _
                "d2.FromTemplateShopID = dp.TemplateShopID Where d.DocumentDate >= " & startDate & _
                " AND d.DocumentDate <= " & endDate & _
                " AND  d.ProductLevelID IN (" & invID & ") AND d.DocumentTypeID IN (" & _
                docType & ") AND  d.DocumentStatus IN (" & docStatus & ") " & fromInvCon
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' Same -1 means no filter convention for the material filters as in the other report
        ' builders.
        strCon = " "
        'Get All Document Data
        If materialGroupID <> -1 Then
            strCon = strCon & " AND mg.MaterialGroupID = " & materialGroupID & " "
        End If
        If materialDeptID <> -1 Then
            strCon = strCon & " AND md.MaterialDeptID = " & materialDeptID & " "
        End If
        If materialID <> -1 Then
            strCon = strCon & " AND m.MaterialID = " & materialID & " "
        End If
        ' ByFromInventory sorts by the source inventory name. There is no vendor grouping here,
        ' Case Else matches ByDocumentDate, and unlike the purchase report no DocDetailID key is
        ' used.
        Select Case groupBy
            Case ReportGroupBy.ByMaterial
                strOrder = "Order by m.MaterialID, d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
            Case ReportGroupBy.ByFromInventory
                strOrder = "Order by sd.FromInventoryName, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, m.MaterialName "
            Case ReportGroupBy.ByDocumentDate
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
            Case ReportGroupBy.ByDocumentNumber
                strOrder = "Order by d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, m.MaterialName "
            Case Else
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
        End Select

        ' TemplateCode is returned as '' for every row, while the source document's template comes
        ' back as FromTemplateCode.
        StrSQL = "Select d.*, dd.*, sd.InventoryName, sd.FromInventoryName, sd.FromInventoryID, " & _
                            " mg.MaterialGroupID, mg.MaterialGroupCode, " & _
                            " mg.MaterialGroupName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " m.MaterialCode, m.MaterialName, sd.DocumentTypeHeader, '' as TemplateCode, sd.FromDocumentTypeHeader, " & _
                " sd.FromDocumentYear, sd.FromDocumentMonth, sd.FromDocumentNumber, sd.FromTemplateCode, pl.ProductLevelCode " & _
                 "From SelectDocumentForReceiveTransferReport" & reportID & " sd, Document d, DocDetail dd, " & _
                 " Materials m, MaterialDept md, MaterialGroup mg, ProductLevel pl " & _
                "Where sd.DocumentID = d.DocumentID AND sd.ShopID = d.ShopID AND d.DocumentID = dd.DocumentID AND " & _
                " d.ShopID = dd.ShopID AND d.ProductLevelID = pl.ProductLevelID AND" & _
                " dd.ProductID = m.MaterialID AND  m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = " & _
                "mg.MaterialGroupID " & strCon & strOrder
        docReportDT = dbUtil.List(StrSQL, objCnn)

        ' This report has no adjustment rows, so only the detail rows feed the ID list; the same
        ' -1 and trailing-comma handling follows.
        If groupBy = ReportGroupBy.ByMaterial Then
            matIDList = ""
            For i = 0 To docReportDT.Rows.Count - 1
                matIDList = matIDList & docReportDT.Rows(i)("ProductID") & ", "
            Next
            If matIDList = "" Then
                matIDList = "-1"
            Else
                matIDList = Mid(matIDList, 1, Len(matIDList) - 2)
            End If
            ' Here DocDetail is joined straight to the scratch table, so only lines of the
            ' selected documents themselves count.
            StrSQL = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, m.MaterialCode, m.MaterialName, " & _
            "sd.DocumentDate From MaterialGroup mg, MaterialDept md, Materials m, " & _
            " SelectDocumentForReceiveTransferReport" & reportID & " sd, DocDetail dd" & _
            " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
            " sd.DocumentID = dd.DocumentID AND sd.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
            " m.MaterialID IN (" & matIDList & ") Order by mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptCode, " & _
            "md.MaterialDeptName, " & _
            " m.MaterialCode, m.MaterialName, m.MaterialID, sd.DocumentDate "
            dtMaterialData = dbUtil.List(StrSQL, objCnn)
        Else
            dtMaterialData = New DataTable
        End If

        ' Dropped only after the material query, which still reads the scratch table.
        StrSQL = "Drop Table If Exists SelectDocumentForReceiveTransferReport" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        Return docReportDT

    End Function


    ''' <summary>
    ''' Transfer documents sent from the given inventories. The optional toInvID list filters the
    ''' destination (d.ToInvID), and an empty string means any destination. Returns detail rows;
    ''' dtMaterialData is filled for ByMaterial and is an empty DataTable otherwise.
    ''' </summary>
    Public Shared Function CreateInventoryReportForTransferDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal docType As String, ByVal docStatus As String, ByVal invID As String, ByVal toInvID As String, _
                                                        ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialID As Integer, _
                                                        ByVal groupBy As ReportGroupBy, ByVal reportID As String, _
                                                        ByRef dtMaterialData As DataTable) As DataTable
        Dim StrSQL As String
        Dim i As Integer
        Dim strCon As String
        Dim strOrder As String
        Dim docReportDT As DataTable
        Dim toInvCon As String

        'Get All Document Data (Header) First
        If toInvID <> "" Then
            toInvCon = " AND d.ToInvID IN (" & toInvID & ") "
        Else
            toInvCon = " "
        End If
        ' Clears any table left by an earlier run with the same reportID before it is created
        ' again.
        StrSQL = "Drop Table If Exists SelectDocumentForTransferReport" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        ' A smaller scratch table with no From fields. ToInventoryName is the only name looked up
        ' through InventoryView.
        StrSQL = "Create Table If Not Exists SelectDocumentForTransferReport" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, " & _
                "DocumentTypeHeader varchar(20) NULL, TemplateCode varchar(50) NULL,  DocumentDate date, InventoryName varchar(100), ToInventoryName varchar(100)); "
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        StrSQL = "ALTER TABLE SelectDocumentForTransferReport" & reportID & " ADD INDEX SelectDocIndex (DocumentID, ShopID);"
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' The InventoryView join runs the other way from the receive report: the document's own
        ' ProductLevelID is matched against ViewFromProductLevelID and its ToInvID against
        ' InventoryID. It is left outer, so ToInventoryName is NULL when no view row matches.
        StrSQL = "Insert INTO SelectDocumentForTransferReport" & reportID & _
                "(DocumentID, ShopID, DocumentTypeHeader, TemplateCode, DocumentDate, InventoryName, ToInventoryName) " & _
                "Select d.DocumentID, d.ShopID, dt.DocumentTypeHeader, dp.TemplateCode, d.DocumentDate, " & _
        "pl.ProductLevelName, iv.InventoryName From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
        "d.ShopID = dt.ShopID AND  dt.ComputerID = 0 AND dt.LangID = 2  INNER JOIN ProductLevel pl ON d.ProductLevelID = pl.ProductLevelID " & _
        " LEFT OUTER JOIN InventoryView iv ON d.ProductLevelID = iv.ViewFromProductLevelID AND d.ToInvID = iv.InventoryID " & _
        " LEFT OUTER JOIN DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID" & _
        " Where d.DocumentDate >= " & startDate & " AND d.DocumentDate <= " & endDate & _
                " AND  d.ProductLevelID IN (" & invID & ") AND d.DocumentTypeID IN (" & _
                docType & ") AND  d.DocumentStatus IN (" & docStatus & ") " & toInvCon
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        strCon = " "
        'Get All Document Data
        If materialGroupID <> -1 Then
            strCon = strCon & " AND mg.MaterialGroupID = " & materialGroupID & " "
        End If
        If materialDeptID <> -1 Then
            strCon = strCon & " AND md.MaterialDeptID = " & materialDeptID & " "
        End If
        If materialID <> -1 Then
            strCon = strCon & " AND m.MaterialID = " & materialID & " "
        End If
        ' ByToInventory sorts by destination inventory name. Every other grouping falls back to
        ' the same keys as the receive report.
        Select Case groupBy
            Case ReportGroupBy.ByMaterial
                strOrder = "Order by m.MaterialID, d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
            Case ReportGroupBy.ByToInventory
                strOrder = "Order by sd.ToInventoryName, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, m.MaterialName "
            Case ReportGroupBy.ByDocumentDate
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
            Case ReportGroupBy.ByDocumentNumber
                strOrder = "Order by d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, m.MaterialName "
            Case Else
                strOrder = "Order by d.DocumentDate, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
        End Select

        StrSQL = "Select d.*, dd.*, sd.ToInventoryName, sd.InventoryName, mg.MaterialGroupID, mg.MaterialGroupCode, " & _
                            " mg.MaterialGroupName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " m.MaterialCode, m.MaterialName, sd.DocumentTypeHeader, sd.TemplateCode, pl.ProductLevelCode " & _
                 "From SelectDocumentForTransferReport" & reportID & " sd, Document d, DocDetail dd, " & _
                 " Materials m, MaterialDept md, MaterialGroup mg, ProductLevel pl " & _
                "Where sd.DocumentID = d.DocumentID AND sd.ShopID = d.ShopID AND d.DocumentID = dd.DocumentID AND " & _
                " d.ShopID = dd.ShopID AND d.ProductLevelID = pl.ProductLevelID AND" & _
                " dd.ProductID = m.MaterialID AND  m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = " & _
                "mg.MaterialGroupID " & strCon & strOrder
        ' Each row is one line of a selected transfer document, with both inventory names attached
        ' from the scratch table.
        docReportDT = dbUtil.List(StrSQL, objCnn)

        If groupBy = ReportGroupBy.ByMaterial Then
            ' The material filter in strCon is overwritten here by the ID list. It was already
            ' used by the detail query above, so this block must stay after that call.
            strCon = ""
            For i = 0 To docReportDT.Rows.Count - 1
                strCon = strCon & docReportDT.Rows(i)("ProductID") & ", "
            Next
            If strCon = "" Then
                strCon = "-1"
            Else
                strCon = Mid(strCon, 1, Len(strCon) - 2)
            End If
            ' Same material list query as the receive report: distinct group, department, material
            ' and header date for lines of the selected documents.
            StrSQL = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, m.MaterialCode, m.MaterialName, " & _
            " sd.DocumentDate From MaterialGroup mg, MaterialDept md, Materials m, " & _
            " SelectDocumentForTransferReport" & reportID & " sd, DocDetail dd" & _
            " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
            " sd.DocumentID = dd.DocumentID AND sd.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
            " m.MaterialID IN (" & strCon & ") Order by mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptCode, " & _
            "md.MaterialDeptName, " & _
            " m.MaterialCode, m.MaterialName, m.MaterialID, sd.DocumentDate "
            dtMaterialData = dbUtil.List(StrSQL, objCnn)
        Else
            dtMaterialData = New DataTable
        End If

        ' Dropped last because the material query above still reads it.
        StrSQL = "Drop Table If Exists SelectDocumentForTransferReport" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        Return docReportDT

    End Function
    ''' <summary>
    ''' Add and reduce documents, selected by header filters only: dates, inventories, types and
    ''' statuses. There are no vendor or reference joins. The scratch table also stores
    ''' DocumentTypeName, which each detail row carries so add and reduce lines can be told apart.
    ''' </summary>
    Public Shared Function CreateInventoryReportForAddReduceReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal startDate As String, ByVal endDate As String, _
                                                        ByVal docType As String, ByVal docStatus As String, ByVal invID As String, _
                                                        ByVal materialGroupID As Integer, ByVal materialDeptID As Integer, ByVal materialID As Integer, _
                                                        ByVal groupBy As ReportGroupBy, ByVal reportID As String, _
                                                        ByRef dtMaterialData As DataTable) As DataTable
        Dim StrSQL As String
        Dim i As Integer
        Dim strCon As String
        Dim strOrder As String
        Dim docReportDT As DataTable

        'Get All Document Data (Header) First
        StrSQL = "Drop Table If Exists SelectDocumentForAddReduceReport" & reportID & ";"
        ' The drop before the create makes sure the insert starts from an empty table for this
        ' reportID.
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        StrSQL = "Create Table If Not Exists SelectDocumentForAddReduceReport" & reportID & " (DocumentID int NOT NULL, ShopID int NOT NULL, " & _
                "TemplateCode varchar(50) NULL, DocumentTypeHeader varchar(20) NULL,  " & _
                "DocumentTypeName varchar(100) NULL, DocumentDate date NULL); "
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        StrSQL = "ALTER TABLE SelectDocumentForAddReduceReport" & reportID & " ADD INDEX SelectDocIndex (DocumentID, ShopID);"
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        StrSQL = "Insert INTO SelectDocumentForAddReduceReport" & reportID & _
                "(DocumentID, ShopID, TemplateCode, DocumentTypeHeader, DocumentTypeName, DocumentDate) " & _
                "Select d.DocumentID, d.ShopID, dp.TemplateCode, dt.DocumentTypeHeader, dt.DocumentTypeName, d.DocumentDate " & _
                "From Document d INNER JOIN DocumentType dt ON d.DocumentTypeID = dt.DocumentTypeID AND " & _
                "d.ShopID = dt.ShopID AND  dt.ComputerID = 0 AND dt.LangID = 2 LEFT OUTER JOIN " & _
                 "DocumentTemplate dp ON d.FromTemplateID = dp.TemplateID AND d.FromTemplateShopID = dp.TemplateShopID Where d.DocumentDate >= " & startDate & _
                " AND d.DocumentDate <= " & endDate & _
                " AND  d.ProductLevelID IN (" & invID & ") AND d.DocumentTypeID IN (" & _
                docType & ") " & _
                " AND d.DocumentStatus IN (" & docStatus & ") "
        Call dbUtil.sqlExecute(StrSQL, objCnn)

        ' Same -1 means no filter convention; strCon is appended after the last join condition of
        ' the detail query.
        strCon = " "
        'Get All Document Data
        If materialGroupID <> -1 Then
            strCon = strCon & " AND mg.MaterialGroupID = " & materialGroupID & " "
        End If
        If materialDeptID <> -1 Then
            strCon = strCon & " AND md.MaterialDeptID = " & materialDeptID & " "
        End If
        If materialID <> -1 Then
            strCon = strCon & " AND m.MaterialID = " & materialID & " "
        End If
        ' Every ordering includes DocumentTypeID, because several document types share this
        ' report. ByDocumentNumber sorts by type first, so each type's numbers run separately. The
        ' date-based orders place types side by side within a date.
        Select Case groupBy
            Case ReportGroupBy.ByMaterial
                strOrder = "Order by m.MaterialID, d.DocumentDate, d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber "
            Case ReportGroupBy.ByDocumentDate
                strOrder = "Order by d.DocumentDate, d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
            Case ReportGroupBy.ByDocumentNumber
                strOrder = "Order by d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, d.DocumentDate, m.MaterialName "
            Case Else
                strOrder = "Order by d.DocumentDate, d.DocumentTypeID, d.DocumentYear, d.DocumentMonth, d.DocumentNumber, m.MaterialName "
        End Select

        StrSQL = "Select d.*, dd.*, sd.DocumentTypeName, mg.MaterialGroupID, mg.MaterialGroupCode, " & _
                            " mg.MaterialGroupName, md.MaterialDeptID, md.MaterialDeptCode, md.MaterialDeptName, " & _
                " m.MaterialCode, m.MaterialName, sd.TemplateCode, sd.DocumentTypeHeader, pl.ProductLevelCode " & _
                 "From SelectDocumentForAddReduceReport" & reportID & " sd, Document d, DocDetail dd, " & _
                 " Materials m, MaterialDept md, MaterialGroup mg, ProductLevel pl " & _
                "Where sd.DocumentID = d.DocumentID AND sd.ShopID = d.ShopID AND d.DocumentID = dd.DocumentID AND " & _
                " d.ShopID = dd.ShopID AND d.ProductLevelID = pl.ProductLevelID AND" & _
                " dd.ProductID = m.MaterialID AND  m.MaterialDeptID = md.MaterialDeptID AND md.MaterialGroupID = " & _
                "mg.MaterialGroupID " & strCon & strOrder
        ' Detail rows carry sd.DocumentTypeName and sd.TemplateCode from the scratch table
        ' alongside the document and line columns.
        docReportDT = dbUtil.List(StrSQL, objCnn)

        If groupBy = ReportGroupBy.ByMaterial Then
            ' strCon is reused for the ID list after the detail query has consumed its filter; the
            ' -1 fallback and Mid trimming work as in the other builders.
            strCon = ""
            For i = 0 To docReportDT.Rows.Count - 1
                strCon = strCon & docReportDT.Rows(i)("ProductID") & ", "
            Next
            If strCon = "" Then
                strCon = "-1"
            Else
                strCon = Mid(strCon, 1, Len(strCon) - 2)
            End If
            StrSQL = "Select Distinct mg.MaterialGroupID, mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptID, " & _
            " md.MaterialDeptCode, md.MaterialDeptName, m.MaterialID, m.MaterialCode, m.MaterialName, " & _
            " sd.DocumentDate From MaterialGroup mg, MaterialDept md, Materials m, " & _
            " SelectDocumentForAddReduceReport" & reportID & " sd, DocDetail dd" & _
            " Where mg.MaterialGroupID = md.MaterialGroupID AND md.MaterialDeptID = m.MaterialDeptID AND " & _
            " sd.DocumentID = dd.DocumentID AND sd.ShopID = dd.ShopID AND dd.ProductID = m.MaterialID AND " & _
            " m.MaterialID IN (" & strCon & ") Order by mg.MaterialGroupCode, mg.MaterialGroupName, md.MaterialDeptCode, " & _
            "md.MaterialDeptName, " & _
            " m.MaterialCode, m.MaterialName, m.MaterialID, sd.DocumentDate "
            dtMaterialData = dbUtil.List(StrSQL, objCnn)
        Else
            dtMaterialData = New DataTable
        End If

        ' The scratch table is dropped after the material query, the last reader of it.
        StrSQL = "Drop Table If Exists SelectDocumentForAddReduceReport" & reportID & ";"
        Call dbUtil.sqlExecute(StrSQL, objCnn)
        Return docReportDT

    End Function

    ''' <summary>
    ''' invID is placed inside IN (...) as a CompanyID list, and only the first row's CompanyVAT is
    ''' used. With several IDs and no Order by, which row comes first is not fixed. Returns 7 when
    ''' no row matches.
    ''' </summary>
    Public Shared Function GetInventoryVATPercent(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As String) As Decimal
        Dim StrSQL As String
        Dim VatDT As DataTable
        StrSQL = "Select CompanyVAT From CompanyProfile Where CompanyID IN (" & invID & ")"
        VatDT = dbUtil.List(StrSQL, objCnn)
        If VatDT.Rows.Count = 0 Then
            Return 7
        Else
            Return VatDT.Rows(0)("CompanyVAT")
        End If
    End Function

    ''' <summary>
    ''' Returns every row and column of Property, with no filter.
    ''' </summary>
    Public Shared Function GetProperty(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim StrSQL As String
        StrSQL = "Select * From Property "
        Return dbUtil.List(StrSQL, objCnn)
    End Function


    ''' <summary>
    ''' The error text goes through ReplaceSuitableStringForSQL before being wrapped in quotes, and
    ''' the time is Now formatted by FormatDateTimeForMySQL. Returns whatever sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertDataToErrorLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                    ByVal errorText As String) As Integer
        Dim StrSQL As String

        StrSQL = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) VALUES('" & ReplaceSuitableStringForSQL(errorText) & "', " & _
            FormatDateTimeForMySQL(Now) & ")"
        Return dbUtil.sqlExecute(StrSQL, objCnn)
    End Function

    Public Shared Function GetInventoryReportFeatureType(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        'Default Feature Type (Not Display Vendor) is in backoffice program is 0
        Dim StrSQL As String
        Dim ReportFeatureTypeDT As DataTable

        StrSQL = "Select * From ReportFeatureSetting Where PermissionItemID = " & _
            40222
        ' Any exception from the query is turned into an empty table, so the method falls back to
        ' 0 rather than throwing to the caller.
        Try
            ReportFeatureTypeDT = dbUtil.List(StrSQL, objCnn)
        Catch ex As Exception
            ReportFeatureTypeDT = New DataTable
        End Try

        ' Only the first matching row's ReportTypeID is used.
        If ReportFeatureTypeDT.Rows.Count = 0 Then
            Return 0
        Else
            Return ReportFeatureTypeDT.Rows(0)("ReportTypeID")
        End If

    End Function

    ''' <summary>
    ''' Reads a program property through GetProgramPropertyValueInDB with fixed arguments. Any
    ''' nonzero value gives True, and 0 gives False.
    ''' </summary>
    Public Shared Function IsDisplayTemplateCodeInDocumentNumber(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean
        Dim IsDisplayDocTypeInDocNum As Integer

        IsDisplayDocTypeInDocNum = GetProgramPropertyValueInDB(dbUtil, objCnn, 3, 1, _
                                                    25, 0)
        If IsDisplayDocTypeInDocNum = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
End Class
