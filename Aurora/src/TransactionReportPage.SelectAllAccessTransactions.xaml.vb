' Selects predefined groups of transaction types in the page's transaction grid. For each wanted
' Enums.TransactionType value, a method looks up the matching entry in the TransactionTypes
' collection and adds it to TransactionGridView.SelectedItems. Both methods only add to the
' selection and never clear it, so the result depends on what was already selected. Calling one
' method after the other leaves both groups selected together. TransactionTypes and the grid are
' shared page state, so both must already be filled before either method runs.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Reporting
Imports Telerik.ReportViewer.Wpf
Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Variables"


#End Region

    ''' <summary>
    ''' Adds the twenty-five denial-related types to the current selection. The group covers more
    ''' than card denials: it also includes disabled readers, invalid levels, holiday and privilege
    ''' groups, reader modes, and failed logons. To extend the group, add one more line of the same
    ''' shape with a new enum member.
    ''' </summary>
    Private Sub SelectAllAccessDeniedTransactions()
        'For Access Denied Transaction types
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.ReaderDisabledAfterFailedAttempts))
        ' Each line repeats the same pattern: the lambda compares an entry's EnumValue with one
        ' enum member, and Find hands back the matching TransactionTypes entry, which then joins
        ' the selection.
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedTimeZoneViolation))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.InvalidLevel))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedContingencyLockdown))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedLockdown))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedAreaAlreadyEntered))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.InvalidHolidayGroup))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedReaderInterlockActive))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.UnknownOrExpiredCard))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.ReaderDisabledViaHost))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.UnknownCard))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedUserCodeAndCredential))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessAreaIsLocked))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.LogonInvalidOperatorCode))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.LogonFailureDurressPinEntered))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedEscortRequired))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedAntipassback))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedAfterRequestToExitHasPreviouslyBeenImplemented))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedDoorInterlockActive))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.InvalidReaderMode))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedAreaNotPreviouslyEntered))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedScheduledAreaIsLocked))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.InvalidPriviledgeGroup))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedReaderInDirectionLockoutState))
        ' The group ends here; any type not named in this method keeps whatever selection state it
        ' had before the call.
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessDeniedAreaCapacityAtMaximum))

    End Sub

    ''' <summary>
    ''' Adds the seven granted-side types without deselecting the denied group, so the two can be
    ''' combined. The group includes both request-to-exit outcomes, logon, a door opening after
    ''' valid access, and the secure and unsecure door mode changes.
    ''' </summary>
    Private Sub SelectAllAccessGrantedTransactions()
        'For Access Granted Transaction types
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.AccessGranted))
        ' The matching is by EnumValue, as in the denied group, so renaming or removing an enum
        ' member here has to match an entry that TransactionTypes actually holds.
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.RequestToExitWithAccessAllowed))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.RequestToExitWithAccessDenied))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.Logon))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.DoorOpensAfterValidAccess))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.DoorModeChangedSecure))
        TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Enums.TransactionType.DoorModeChangedUnsecure))
    End Sub

End Class
