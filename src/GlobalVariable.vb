''' <summary>
''' Shared integer codes for document types, document statuses and tax treatment, plus one writable
''' setting, all reachable project-wide without qualification.
''' </summary>
Module GlobalVariable

    ''' <summary>
    ''' These codes are not sequential, so test against these names, not numeric ranges.
    ''' </summary>
    Public Const DOCUMENTTYPE_PO As Integer = 1
    Public Const DOCUMENTTYPE_RO As Integer = 2
    Public Const DOCUMENTTYPE_DRO As Integer = 39
    Public Const DOCUMENTTYPE_TRANSFER As Integer = 3
    Public Const DOCUMENTTYPE_ROTRNSFER As Integer = 25
    Public Const DOCUMENTTYPE_REQUEST As Integer = 17
    Public Const DOCUMENTTYPE_ADJUSTDIRECTRO As Integer = 50
    Public Const DOCUMENTTYPE_ADJUSTROPO As Integer = 53

    Public Const DOCUMENTSTATUS_WORKING As Integer = 1
    Public Const DOCUMENTSTATUS_APPROVE As Integer = 2
    Public Const DOCUMENTSTATUS_REFERED As Integer = 3
    Public Const DOCUMENTSTATUS_FINISH As Integer = 4
    Public Const DOCUMENTSTATUS_CANCEL As Integer = 99

    Public Const TAXTYPE_NOVAT As Integer = 0
    Public Const TAXTYPE_EXCLUDEVAT As Integer = 1
    Public Const TAXTYPE_INCLUDEVAT As Integer = 2

    ''' <summary>
    ''' Not constant: any code may reassign it at run time, and every reader sees the change.
    ''' </summary>
    Public DocYearSettingType As Integer = 1
End Module
