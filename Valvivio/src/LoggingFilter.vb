' Wraps one DataRow for a logging filter owned by a TransactionSettings parent. The row holds a
' time zone and the IDs of two LoggingSettings children, one for "on" mode and one for "off" mode;
' each child is loaded lazily from its ID. Setters record old values in _propertyHistory and raise
' PropertyChanged. Save and Delete go through PreSave, Save inside a DbTransaction, then
' AcceptChanges or RejectChanges, and each step is passed on to whichever children are loaded.
' Save also writes an audit SystemTransaction built from the history, and Refresh reloads rows and
' compares row versions to decide which bindings to notify.
Imports System.ComponentModel

Public Class LoggingFilter
    Inherits Base
    Implements INotifyPropertyChanged

#Region "Events"

    Public Delegate Sub ItemChangedEventHandler(ByVal sender As LoggingSettings)
    Public Event ItemChanged As ItemChangedEventHandler

    ''' <summary>
    ''' Shared so that every notification for "TimeZone" reuses one args instance, both from the
    ''' setter and from RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")

#End Region

#Region "Variables"

    ''' <summary>
    ''' Cache of the resolved time zone; cleared by RejectChanges and RaisePropertyChangedEvents so
    ''' the next read resolves it again from the row.
    ''' </summary>
    Private _timeZone As TimeZone
    Private _timeZoneOffMode As LoggingSettings
    Private _timeZoneOnMode As LoggingSettings
    ''' <summary>
    ''' Row versions of the children, stored by Refresh before the reload and read later by
    ''' CheckForChanges.
    ''' </summary>
    Private maxRowVersionOnMode As Long
    Private maxRowVersionOffMode As Long
    ''' <summary>
    ''' Audit record written by the last Save and not yet accepted; AcceptChanges and RejectChanges
    ''' settle it and clear it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Public Property TimeZone As TimeZone
        Get
            If _timeZone Is Nothing Then
                ' Resolves the row's TimeZone_ID against the application's list; if no entry
                ' matches, the cache stays Nothing and the lookup runs again on the next read.
                _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, _row("TimeZone_ID")))
            End If
            Return _timeZone
        End Get
        Set
            If Value Is Nothing Then Throw New ArgumentException(Utils.GetResource("RequiredTimeZone"))
            ' The old value is read through the getter before assignment, so the history holds the
            ' resolved object even if the cache was empty.
            _propertyHistory.Add("TimeZone", Me.TimeZone, Me, False, "", True, Nothing)
            _timeZone = Value
            _row("TimeZone_ID") = _timeZone.ID
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

    Public ReadOnly Property TimeZoneOnMode As LoggingSettings
        Get
            ' The child is loaded and its handlers attached only on the first read, so each event
            ' is subscribed once per instance.
            If _timeZoneOnMode Is Nothing Then
                If IsDBNull(_row("LoggingSettingsOn_ID")) Then
                    ' With no stored ID, the one-argument overload is used, which the new-filter
                    ' constructor relies on to create fresh settings.
                    _timeZoneOnMode = DAL.LoggingSettings.GetLoggingSettings(Me)
                Else
                    _timeZoneOnMode = DAL.LoggingSettings.GetLoggingSettings(Me, _row("LoggingSettingsOn_ID"))
                End If
                AddHandler _timeZoneOnMode.PropertyChanged, AddressOf PropertyHasChanged
                AddHandler _timeZoneOnMode.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _timeZoneOnMode
        End Get
    End Property

    Public ReadOnly Property TimeZoneOffMode As LoggingSettings
        Get
            If _timeZoneOffMode Is Nothing Then
                If IsDBNull(_row("LoggingSettingsOff_ID")) Then
                    _timeZoneOffMode = DAL.LoggingSettings.GetLoggingSettings(Me)
                Else
                    _timeZoneOffMode = DAL.LoggingSettings.GetLoggingSettings(Me, _row("LoggingSettingsOff_ID"))
                End If
                AddHandler _timeZoneOffMode.PropertyChanged, AddressOf PropertyHasChanged
                AddHandler _timeZoneOffMode.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _timeZoneOffMode
        End Get
    End Property

    ''' <summary>
    ''' Besides returning the base validation message, this getter enforces a rule when there is no
    ''' error: an AllDay time zone forces the off-mode type to Standard. For example, with TimeZone
    ''' AllDay and an off-mode type other than Standard, reading Item("TimeZone") switches the type
    ''' and returns "".
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim errorString As String = ""

            ' Deleted rows are skipped because reading or writing their values is not permitted.
            If _row.RowState <> DataRowState.Deleted Then
                errorString = MyBase.Item(propertyName)
                If String.IsNullOrEmpty(errorString) Then
                    Select Case propertyName
                        Case "TimeZone"
                            If _timeZoneOffMode IsNot Nothing AndAlso _timeZone = TimeZone.AllDay AndAlso _timeZoneOffMode.Type <> Enums.LoggingFilterType.Standard Then _timeZoneOffMode.Type = Enums.LoggingFilterType.Standard
                        Case "TimeZoneOffMode"
                            If _timeZone = TimeZone.AllDay AndAlso _timeZoneOffMode.Type <> Enums.LoggingFilterType.Standard Then _timeZoneOffMode.Type = Enums.LoggingFilterType.Standard
                    End Select
                End If
            End If

            Return errorString
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)

        AddHandler DAL.LoggingFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
        ' For a new filter, reading TimeZoneOnMode and TimeZoneOffMode runs their lazy getters,
        ' and the IDs of the created settings are written into the row.
        MyBase.New(DAL.LoggingFilter.Create, parentTransactionSettings)

        _row("TransactionSettings_ID") = parentTransactionSettings.ID

        _row("LoggingSettingsOn_ID") = TimeZoneOnMode.ID
        _row("LoggingSettingsOff_ID") = TimeZoneOffMode.ID
        ' Assigned to the field rather than through the setter, so the default adds no history
        ' entry and raises no notification.
        _timeZone = TimeZone.AllDay
        _row("TimeZone_ID") = _timeZone.ID

        AddHandler DAL.LoggingFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' The result depends on the whole list, so errors that were already in it before the call
        ' also make this return False.
        MyBase.Validate(validationErrors)
        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.Validate(validationErrors)
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    Friend Sub PreSave()
        ' Applies the same AllDay rule as Item before saving, so the off-mode type is stored as
        ' Standard even if validation never ran.
        If _timeZoneOffMode IsNot Nothing AndAlso _timeZone = TimeZone.AllDay AndAlso _timeZoneOffMode.Type <> Enums.LoggingFilterType.Standard Then _timeZoneOffMode.Type = Enums.LoggingFilterType.Standard

        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.PreSave()
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.PreSave()
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        Dim type As Valvivio.Enums.SystemTransactionType = Nothing

        ' A Detached row is logged as Created; Deleted and every other state map to Deleted and
        ' Updated.
        If _row.RowState = DataRowState.Detached Then
            type = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = Enums.SystemTransactionType.Deleted
        Else
            type = Enums.SystemTransactionType.Updated
        End If

        ' The children are saved first, in the same transaction, before the filter row that stores
        ' their IDs; for a deleted filter they are not saved here.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
            If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.Save(transaction)
            If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.Save(transaction)
        End If

        DAL.LoggingFilter.Save(_row, transaction)

        ' Any audit record from an earlier Save that was not yet accepted is rejected before a new
        ' one is built from the current history.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        If _propertyHistory.Count > 0 Then
            ' Parent is the TransactionSettings, and its parent is cast to Site for the audit
            ' record; nothing is logged when no property changed.
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Parent.Parent, Site), "", Parent.Name)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Only children that are already loaded are deleted along with the filter.
        DAL.LoggingFilter.Delete(_row)
        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.Delete()
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.Delete()
    End Sub

    Friend Sub AcceptChanges()
        DAL.LoggingFilter.AcceptChanges(_row)
        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.AcceptChanges()
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.AcceptChanges()

        ' History is cleared after acceptance, so the next Save logs only edits made from this
        ' point on.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Versions are captured only for children that are already loaded. Versions are
    ''' captured before Populate reloads. For example, with a max of 100 captured and a reloaded
    ''' row at 105, notifications fire.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedGuids As List(Of Guid) = Nothing)
        Dim maxRowVersion As Long = DAL.LoggingFilter.GetMaxRowVersion(DirectCast(Parent, TransactionSettings).ID)

        ' Children that were never loaded keep their old stored versions, and CheckForChanges
        ' skips them anyway.
        If _timeZoneOnMode IsNot Nothing Then maxRowVersionOnMode = DAL.LoggingSettings.GetMaxRowVersion(_timeZoneOnMode.ID)
        If _timeZoneOffMode IsNot Nothing Then maxRowVersionOffMode = DAL.LoggingSettings.GetMaxRowVersion(_timeZoneOffMode.ID)

        DAL.LoggingFilter.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedGuids)

        ' The filter compares its own version with the local maximum, and each child compares
        ' against its own stored field value.
        CheckForChanges(maxRowVersion)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()

        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.CheckForChanges(maxRowVersionOnMode)
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.CheckForChanges(maxRowVersionOffMode)
    End Sub

    Public Overrides Sub RejectChanges()
        ' Clearing the cache lets the next TimeZone read come from the restored row.
        _timeZone = Nothing

        If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.RejectChanges()
        If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.RejectChanges()

        ' Only rows with pending edits are rolled back and announced; Detached and Unchanged rows
        ' skip the row rollback, but history and the audit record are still discarded.
        If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
            MyBase.RejectChanges()
            _row.RejectChanges()
            RaisePropertyChangedEvents()
        End If

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Private Sub ModifiedRowDeletedEventHandler(ByVal row As Data.DataRow)
        ' Every instance listens to the shared DAL event, so only the instance whose ID matches
        ' swaps its row: the old row is removed from its table and the passed row is adopted.
        If Equals(row("ID"), Id) Then
            _row.Table.Rows.Remove(_row)
            _row = row

            ' Each loaded child receives its own replacement row, looked up by its ID.
            If _timeZoneOnMode IsNot Nothing Then _timeZoneOnMode.ModifiedRowDeletedEventHandler(DAL.LoggingSettings.Find(_timeZoneOnMode.ID))
            If _timeZoneOffMode IsNot Nothing Then _timeZoneOffMode.ModifiedRowDeletedEventHandler(DAL.LoggingSettings.Find(_timeZoneOffMode.ID))
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        _timeZone = Nothing

        OnPropertyChanged(TimeZoneEventArgs)
    End Sub

#End Region

#Region "EventHandlers"

    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        'Nothing to do here, just forcing validation logic to run.
    End Sub

    Private Sub ItemHasChanged(sender As Object)
        ' Forwards change events from either child to this filter's listeners.
        If TypeOf sender Is LoggingSettings Then RaiseEvent ItemChanged(DirectCast(sender, LoggingSettings))
    End Sub

#End Region

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is passed to MTDispatchHelper.BeginInvoke instead of being raised inline, so
        ' handlers may run after the setter has returned.
        MTDispatchHelper.BeginInvoke(
            Sub()
                RaiseEvent PropertyChanged(Me, e)
            End Sub)
    End Sub

#End Region

End Class
