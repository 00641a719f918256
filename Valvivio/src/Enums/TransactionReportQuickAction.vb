Namespace Enums
''' <summary>
''' The transaction report page's quick-action list. None is the list's first entry: picking it
''' selects nothing, and the page returns to it after each action.
''' </summary>
Public Enum TransactionReportQuickAction
    None = 0
    SelectAllAccessGranted = 1
    SelectAllAccessDenied = 2
    SelectAllAlarms = 3
    SelectAllAdminFunctions = 4
    SelectAllCCTVViolations = 5
    SelectAllDoorViolations = 6
End Enum
End Namespace
