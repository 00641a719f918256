' Turns a pick in the quick action combo box into a preset selection of transaction types in the
' report grid, so a whole family of types can be marked with one choice. The single handler maps
' each quick action enum value to a fixed set of types. It looks each one up in TransactionTypes
' by its EnumValue and adds the result to TransactionGridView.SelectedItems. Items are only ever
' added, so each quick action extends whatever the grid already has selected rather than replacing
' it. Afterwards the combo box is put back on its first entry, so the same action can be picked
' again; when that changes the index, the handler runs a second time.
Imports Valvivio.My.Resources

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region " Methods "

#Region " - General "

    ''' <summary>
    ''' Runs on every selection change of QuickActionComboBox, including the one it causes itself at
    ''' the end. It returns nothing; its whole effect is on the grid's SelectedItems and on the
    ''' combo box index, and earlier picks stay selected because nothing here clears the grid.
    ''' </summary>
    Private Sub QuickActionComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles QuickActionComboBox.SelectionChanged
        ' A cleared selection leaves SelectedItem as Nothing. The guard then skips the cast and
        ' the lookups, but the reset below still runs, so the box always ends on index 0 whichever
        ' branch was taken.
        If QuickActionComboBox.SelectedItem IsNot Nothing Then
            ' sender is the combo box named in the Handles clause, and SelectedItem is reached on
            ' it by late binding because sender is typed Object. CType then turns the chosen item
            ' into the quick action enum. A value that matches no Case falls through with nothing
            ' added to the grid.
            Select Case CType(sender.SelectedItem, Enums.TransactionReportQuickAction)
                ' The access granted and denied actions hand off to helper methods of this page
                ' rather than listing their types inline like the other cases.
                Case Enums.TransactionReportQuickAction.SelectAllAccessGranted
                    SelectAllAccessGrantedTransactions()

                Case Enums.TransactionReportQuickAction.SelectAllAccessDenied
                    SelectAllAccessDeniedTransactions()

                ' Alarm action: five types covering armed with or without violations, disarmed,
                ' reset violations and cleared. Each line finds the entry in TransactionTypes
                ' whose EnumValue equals the given type and adds that entry to the grid selection.
                ' The lines do not depend on one another, so their order only sets the order in
                ' which items enter SelectedItems.
                Case Enums.TransactionReportQuickAction.SelectAllAlarms
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ArmedWithViolations))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ArmedWithoutViolations))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.Disarmed))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ResetViolations))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.Cleared))

                ' Admin function action: 56 types covering operator, card, access level, holiday,
                ' schedule, door, input, output, area, group, ACU, database, report, settings,
                ' time, alarm, elevator, site, printing and firmware events. To make this action
                ' pick another type, append one more line of the same shape; a type missing from
                ' this list is never picked by this action.
                Case Enums.TransactionReportQuickAction.SelectAllAdminFunctions
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OperatorLoggedIn))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OperatorLoggedOut))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CardAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CardDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CardChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CardsDownloaded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AccessLevelAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AccessLevelDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.HolidayAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.HolidayDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ScheduleAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ScheduleChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ScheduleDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorCommanded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.InputAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.InputDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OutputAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OutputDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AreaAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AreaDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.GroupAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.GroupDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.GroupChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AccessLevelChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OperatorAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OperatorChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.OperatorDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.PasswordChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.PointCommanded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AreaCommanded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.PointSchedule))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AreaSchedule))
                    ' ACU command, download, add, delete and change types are spread through the
                    ' list rather than grouped, so search the whole case before adding one to
                    ' avoid listing it twice.
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ACUOutputCommand))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ACUDownloaded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DatabaseBackup))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DatabaseRestore))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ReportGenerated))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ReportPrinted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.SystemSettingsChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.SiteSettingsChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.TimeSynchronized))
                    ' AlarmAcknowledged, AlarmCleared and AlarmReset belong to this admin action,
                    ' not to the alarm action above, which uses the separate Cleared and
                    ' ResetViolations types.
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AlarmAcknowledged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ACUAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ACUDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ACUChanged))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AlarmCleared))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.AlarmReset))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ElevatorAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ElevatorDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.SiteAdded))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.SiteDeleted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CardPrinted))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.FirmwareUpdated))

                ' CCTV action: just two entries, the connect and disconnect types.
                Case Enums.TransactionReportQuickAction.SelectAllCCTVViolations
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CCTVConnect))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.CCTVDisconnect))

                ' Door action: seven types. Besides forced, held open, held restored, unlocked and
                ' locked, it also takes InfoBits and ExitGranted, so choosing it widens the report
                ' beyond door fault events.
                Case Enums.TransactionReportQuickAction.SelectAllDoorViolations
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorForced))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorHeldOpen))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorUnlocked))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorLocked))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.DoorHeldRestored))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.InfoBits))
                    TransactionGridView.SelectedItems.Add(TransactionTypes.Find(Function(x) x.EnumValue = Valvivio.Enums.TransactionType.ExitGranted))
            End Select
        End If

        ' Resetting to index 0 runs after the Select Case, so the items just added stay selected
        ' in the grid. When the chosen index was not 0, this change raises SelectionChanged again,
        ' and the handler runs once more for the entry at index 0; whatever Case that value
        ' matches also executes. On that second pass the index is already 0, so setting it again
        ' raises no further event and the chain stops after two runs. For example, picking index 3
        ' gives a run for index 3, then a run for index 0, then none.
        QuickActionComboBox.SelectedIndex = 0
    End Sub

#End Region

#End Region

End Class
