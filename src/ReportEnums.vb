''' <summary>
''' The report a caller asks DisplayInventoryReport for.
''' </summary>
Public Enum ReportType
    Report_Purchase
    Report_DirectRO
    report_ReceiveFromPO
    Report_TransferIn
    Report_TransferOut
    Report_TransferInWithCost
    Report_TransferOutWithCost
    Report_AdjustAmount
End Enum

''' <summary>
''' How the report lines are grouped into summaries.
''' </summary>
Public Enum ReportGroupBy
    ByDocumentNumber
    ByDocumentDate
    ByVendor
    ByMaterial
    ByToInventory
    ByFromInventory
End Enum
