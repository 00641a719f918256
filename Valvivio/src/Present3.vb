' Wraps one DataRow holding a mode and a name, plus child lists of partitions, areas and toggle
' time zones and two group ranges, and tracks whether anything beneath it changed. Setting Mode
' validates the value, records history and clears the children the new mode does not use. Save
' later writes the row and then, for each child already created, either saves it or deletes its
' join rows, depending on Mode. Child events flow into PropertyWasChanged, CollectionWasChanged
' and ListWasChanged, which set _wasModified and raise ItemChanged unless IsRefreshing is set.
' Refresh, AcceptChanges and RejectChanges walk the same children and skip any that were never
' created.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.DAL

Public Class Present3
	Inherits UniqueBase
#Region "Events"
	''' <summary>
	''' Raised with this object as sender when Name is set, and when a child handler reports a
	''' change outside a refresh.
	''' </summary>
	Friend Event ItemChanged(ByVal sender As Object)

#End Region
#Region "Property Event Args"
	' Event that notifies when a scalar property is changed
	Protected Shared ReadOnly ModeEventArgs As New PropertyChangedEventArgs("Mode")
	Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
	Protected Shared ReadOnly PartitionEventArgs As New PropertyChangedEventArgs("ArmPartitions")
	Protected Shared ReadOnly AreaEventArgs As New PropertyChangedEventArgs("ArmAreas")
	Protected Shared ReadOnly GroupAEventArgs As New PropertyChangedEventArgs("GroupA")
	Protected Shared ReadOnly GroupBEventArgs As New PropertyChangedEventArgs("GroupB")
	Protected Shared ReadOnly TimeZoneEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ToggleTimeZones")
#End Region
#Region "Fields"
	''' <summary>
	''' Each child stays Nothing until its property getter first runs; Save, Refresh, AcceptChanges
	''' and RejectChanges skip Nothing children, so a child that was never read is neither written
	''' nor cleared in the database.
	''' </summary>
	Private _armPartitions As IntrusionPartitionList
	Private _armAreas As IntrusionAreaList
	Private _groupA As GroupRange
	Private _groupB As GroupRange
	Private _toggleTimeZones As TimeZoneList = Nothing

	''' <summary>
	''' Set by Name, ClearChildren and the child handlers, and cleared by AcceptChanges and
	''' RejectChanges; Save and Validate do nothing while it is False.
	''' </summary>
	Private _wasModified As Boolean
	''' <summary>
	''' Captured by Refresh before Populate, so CheckForChanges can tell whether the reload brought
	''' a newer row version.
	''' </summary>
	Private _previousMaxRowVersion As Long

#End Region
#Region "Properties"
	''' <summary>
	''' Built once per instance, with MemberName set so that Validator.ValidateProperty checks the
	''' attributes on that property.
	''' </summary>
	Private ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
	Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
	Private ScheduleValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ToggleTimeZones"}

	<Required(ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), EnumDataType(GetType(Enums.Present3Mode), ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Mode As Enums.Present3Mode
		Get
			' Deleted or detached rows and DBNull values read as NotUsed, so the getter never
			' throws on a removed row.
			Return CType(If(_row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row("Mode")), _row("Mode"), Enums.Present3Mode.NotUsed), Enums.Present3Mode)
		End Get
		Set(ByVal value As Enums.Present3Mode)
			' ValidateProperty throws ValidationException before history or the row is touched, so
			' an invalid mode changes nothing.
			Validator.ValidateProperty(value, ModeValidationContext)
			' The getter still returns the old mode here, so history records the previous value.
			_propertyHistory.Add("Mode", Mode, Me, False, "Present 3 Mode")
			_row("Mode") = value

			' The row is already updated, which matters because ClearChildren reads Mode when it
			' decides whether to clear time zones.
			If value = 0 Then
				' Clears groups, partitions, areas and time zones, since Mode now reads as unused;
				' reading GroupA and GroupB below creates them if needed.
				ClearChildren(False, False, False, False)
				GroupA.IsRequired = False
				GroupA.RaisePropertyChangedEvents()
				GroupB.RaisePropertyChangedEvents()
			ElseIf value = Enums.Present3Mode.DoorToggle Then
				' Keeps groups but clears partitions and areas; time zones are also cleared,
				' because ClearChildren sees Mode = DoorToggle.
				ClearChildren(True, False, False, False)
				GroupA.IsRequired = True
			ElseIf value = Enums.Present3Mode.TimeZoneWithCardLockout Then
				GroupA.IsRequired = True
				' Keeps groups, partitions and areas; keepTimeZones is False, but ClearChildren
				' only clears time zones in DoorToggle or NotUsed mode, so they survive.
				ClearChildren(True, True, True, False)
			Else
				GroupA.IsRequired = True
			End If
			OnPropertyChanged(ModeEventArgs)
			' Called directly so the mode change marks the item modified and raises ItemChanged;
			' the time-zone notification follows because Item's ToggleTimeZones error depends on
			' Mode.
			PropertyWasChanged(Me, ModeEventArgs)
			OnPropertyChanged(TimeZoneEventArgs)
		End Set
	End Property

	<Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Name As String
		Get
			Return CType(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Name")), _row("Name"), String.Empty), String)
		End Get
		Set(ByVal value As String)
			Validator.ValidateProperty(value, NameValidationContext)
			_propertyHistory.Add("Name", Name, Me, False, "Present 3 Name")
			_row("Name") = value
			' Unlike the child handlers, this marks the item modified and raises ItemChanged even
			' while IsRefreshing is set.
			_wasModified = True
			OnPropertyChanged(NameEventArgs)
			RaiseEvent ItemChanged(Me)
		End Set
	End Property

	Public ReadOnly Property ArmPartitions As IntrusionPartitionList
		Get
			' Handlers are attached once, when the list is created; both CollectionChanged and
			' ListChanged go to the same shared handlers.
			If _armPartitions Is Nothing Then
				_armPartitions = New IntrusionPartitionList(Me)
				AddHandler _armPartitions.CollectionChanged, AddressOf CollectionWasChanged
				AddHandler _armPartitions.ListChanged, AddressOf ListWasChanged
			End If
			Return _armPartitions
		End Get
	End Property

	Public ReadOnly Property ArmAreas As IntrusionAreaList
		Get
			If _armAreas Is Nothing Then
				_armAreas = New IntrusionAreaList(Me)
				AddHandler _armAreas.CollectionChanged, AddressOf CollectionWasChanged
				AddHandler _armAreas.ListChanged, AddressOf ListWasChanged
			End If
			Return _armAreas
		End Get
	End Property

	Public ReadOnly Property GroupA As GroupRange
		Get
			If _groupA Is Nothing Then
				_groupA = New GroupRange(Me, 0)
				_groupA.Name = "Present 3 Group A"
				' Both groups share this object's history list, so their edits appear in the same
				' history as Mode and Name.
				_groupA._propertyHistory = Me._propertyHistory
				' PropertyWasChanged marks this item modified, and GroupAPropertyWasChanged
				' re-raises the change as GroupA on this object.
				AddHandler _groupA.PropertyChanged, AddressOf PropertyWasChanged
				AddHandler _groupA.PropertyChanged, AddressOf GroupAPropertyWasChanged
			End If
			Return _groupA
		End Get
	End Property

	Public ReadOnly Property GroupB As GroupRange
		Get
			If _groupB Is Nothing Then
				_groupB = New GroupRange(Me, 1)
				_groupB.Name = "Present 3 Group B"
				_groupB._propertyHistory = Me._propertyHistory
				AddHandler _groupB.PropertyChanged, AddressOf PropertyWasChanged
				AddHandler _groupB.PropertyChanged, AddressOf GroupBPropertyWasChanged
			End If
			Return _groupB
		End Get
	End Property

	Public ReadOnly Property ToggleTimeZones As TimeZoneList
		Get
			' Only ListChanged is subscribed here, not CollectionChanged.
			If _toggleTimeZones Is Nothing Then
				_toggleTimeZones = New TimeZoneList(Me)
				AddHandler _toggleTimeZones.ListChanged, AddressOf ListWasChanged
			End If
			Return _toggleTimeZones
		End Get
	End Property

#End Region

	Public Overrides ReadOnly Property WasModified As Boolean
		Get
			Return _wasModified
		End Get
	End Property

	''' <summary>
	''' Adds two mode-dependent errors on top of the base class errors. Example: with Mode =
	''' TimeZoneWithCardLockout and no time zones, Item("ToggleTimeZones") returns the MinSchedules
	''' text. Reading GroupA or ToggleTimeZones here creates those children if they do not exist
	''' yet.
	''' </summary>
	Default Public Overrides ReadOnly Property Item(propertyName As String) As String
		Get
			Dim errorString = MyBase.Item(propertyName)
			If propertyName = "GroupA" AndAlso Mode <> Enums.Present3Mode.NotUsed _
				AndAlso (GroupA.BeginningGroup Is Nothing OrElse GroupA.EndingGroup Is Nothing) Then
				errorString = Utils.GetResource("GroupRangeAIsRequired")
			End If
			If propertyName = "ToggleTimeZones" AndAlso Mode <> Enums.Present3Mode.DoorToggle AndAlso Mode <> Enums.Present3Mode.NotUsed AndAlso ToggleTimeZones.Count = 0 Then
				errorString = Utils.GetResource("MinSchedules")
			End If
			Return errorString
		End Get
	End Property

	''' <summary>
	''' Wraps a row loaded from the database. The history list belongs to the reader and is shared,
	''' not copied.
	''' </summary>
	Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Reader, ByVal readerPropertyHistory As PropertyHistoryList)
		MyBase.New(row, parent)
		_propertyHistory = readerPropertyHistory

		If Mode <> Enums.Present3Mode.NotUsed Then
			Me.GroupA.IsRequired = True
		End If
		' Handler for a shared event, so every instance receives every removal and filters it by
		' ID in ModifiedRowDeleted.
		AddHandler DAL.Present3.ModifiedPresent3Removed, AddressOf ModifiedRowDeleted
	End Sub

	' Create Present 3 object
	Protected Friend Sub New(ByVal reader As Reader, ByVal name As String, ByVal readerPropertyHistory As PropertyHistoryList)
		MyBase.New(DAL.Present3.Create(name), reader)
		_propertyHistory = readerPropertyHistory
		' A new item starts modified so that its first Save writes the row.
		_wasModified = True
		AddHandler DAL.Present3.ModifiedPresent3Removed, AddressOf ModifiedRowDeleted
		' For new items, any property change raised by this object is also routed into
		' PropertyWasChanged.
		AddHandler PropertyChanged, AddressOf PropertyWasChanged
	End Sub

	Friend Sub Save(transaction As DbTransaction)
		If _wasModified Then
			' Forces the row to Modified so the DAL writes it when only children or derived data
			' changed.
			If _wasModified AndAlso _row.RowState = DataRowState.Unchanged Then
				' need this for things like changing a partition's port - which could affect child rows' data
				_row.SetModified()
			End If
			If _row.RowState <> DataRowState.Unchanged Then
				' Only Added, Modified or Deleted rows reach PreSave and the DAL.
				PreSave()
				DAL.Present3.Add(_row)
				DAL.Present3.Save(_row, transaction)
			End If
			Try
				If _armPartitions IsNot Nothing Then
					' In these four modes partitions are not used, so their join rows are deleted
					' instead of saved.
					If Mode = Enums.Present3Mode.NotUsed Or Mode = Enums.Present3Mode.DoorToggle Or Mode = Enums.Present3Mode.TimeZoneWithCardLockout Or Mode = Enums.Present3Mode.TimeZoneWithoutCardLockout Then
						DAL.JoinPresent3IntrusionPartitions.ClearP3PartitionsFromDatabase(ID, transaction)
					Else
						_armPartitions.Save(transaction)
					End If
				End If
				If _armAreas IsNot Nothing Then
					If Mode = Enums.Present3Mode.NotUsed Or Mode = Enums.Present3Mode.DoorToggle Or Mode = Enums.Present3Mode.TimeZoneWithCardLockout Or Mode = Enums.Present3Mode.TimeZoneWithoutCardLockout Then
						DAL.JoinPresent3IntrusionAreas.ClearP3AreasFromDatabase(ID, transaction)
					Else
						_armAreas.Save(transaction)
					End If
				End If
				If _toggleTimeZones IsNot Nothing Then
					' Time zones are kept in both time-zone modes and are only cleared for NotUsed
					' and DoorToggle.
					If Mode = Enums.Present3Mode.NotUsed OrElse Mode = Enums.Present3Mode.DoorToggle Then
						DAL.JoinPresent3TimeZones.ClearP3TimeZonesFromDatabase(ID, transaction)
					Else
						_toggleTimeZones.Save(transaction)
					End If
				End If
				If _groupA IsNot Nothing Then
					_groupA.Save(transaction)
				End If
				If _groupB IsNot Nothing Then
					_groupB.Save(transaction)
				End If
			Catch ex As Exception
				' Logs the exception text and stack trace, then rethrows a plain Exception whose
				' message is the full original text, so callers lose the original exception type.
				Dim errorText As String = String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace)
				ErrorManagement.LogError(errorText)
				Throw New Exception(ex.ToString())
			End Try
		End If
	End Sub

	Friend Sub PreSave()
		MyBase.PreSave()
	End Sub

	Protected Friend Overrides Sub Delete()
		DAL.Present3.Delete(_row)
	End Sub

	''' <summary>
	''' Commits the row and every loaded child, then clears the modified flag; it follows a
	''' successful Save.
	''' </summary>
	Friend Sub AcceptChanges()
		DAL.Present3.AcceptChanges(_row)
		If _armPartitions IsNot Nothing Then
			_armPartitions.AcceptChanges()
		End If
		If _armAreas IsNot Nothing Then
			_armAreas.AcceptChanges()
		End If
		If _toggleTimeZones IsNot Nothing Then
			_toggleTimeZones.AcceptChanges()
		End If
		If _groupA IsNot Nothing Then
			_groupA.AcceptChanges()
		End If
		If _groupB IsNot Nothing Then
			_groupB.AcceptChanges()
		End If
		_wasModified = False
	End Sub

	Public Overloads Sub Refresh(Optional keepChanges As Boolean = False)
		' While IsRefreshing is True the handlers raise notifications but do not set _wasModified.
		IsRefreshing = True
		Dim modifiedIds As New List(Of Guid)
		If _wasModified Then
			' Populate receives this item's ID when it has unsaved edits, along with keepChanges,
			' which lets it treat the row differently.
			modifiedIds.Add(ID)
		End If
		_previousMaxRowVersion = DAL.Present3.GetMaxRowVersion(ID)
		DAL.Present3.Populate(ID, keepChanges, modifiedIds)
		If _armPartitions IsNot Nothing Then
			_armPartitions.Refresh(keepChanges, Nothing, ID)
		End If
		If _armAreas IsNot Nothing Then
			_armAreas.Refresh(keepChanges, Nothing, ID)
		End If
		If _toggleTimeZones IsNot Nothing Then
			_toggleTimeZones.Refresh(keepChanges)
		End If
		If _groupA IsNot Nothing Then
			_groupA.Refresh(keepChanges)
		End If
		If _groupB IsNot Nothing Then
			_groupB.Refresh(keepChanges)
		End If
		' Compares the reloaded OriginalRowVersion with the version captured before Populate.
		CheckForChanges(_previousMaxRowVersion)
		CheckForChangesInChildren()
		IsRefreshing = False
	End Sub

	''' <summary>
	''' Each True flag protects that child. Lists are cleared only when they are non-empty. Time
	''' zones are cleared only when Mode is DoorToggle or NotUsed. The item is marked modified even
	''' if nothing was cleared.
	''' </summary>
	Public Sub ClearChildren(keepGroups As Boolean, keepPartitions As Boolean, keepAreas As Boolean, keepTimeZones As Boolean)
		If (Not keepPartitions AndAlso _armPartitions IsNot Nothing AndAlso _armPartitions.Count <> 0) Then
			_armPartitions.Clear()
		End If
		If (Not keepAreas AndAlso _armAreas IsNot Nothing AndAlso _armAreas.Count <> 0) Then
			_armAreas.Clear()
		End If
		If Not keepGroups Then
			If _groupA IsNot Nothing Then
				_groupA.IsRequired = False
				_groupA.Clear()
			End If
			If _groupB IsNot Nothing Then
				_groupB.Clear()
			End If
		End If
		If (Not keepTimeZones AndAlso _toggleTimeZones IsNot Nothing AndAlso _toggleTimeZones.Count <> 0) Then
			If Mode = Enums.Present3Mode.DoorToggle Or Mode = Enums.Present3Mode.NotUsed Then
				_toggleTimeZones.Clear()
			End If
		End If
		_wasModified = True
	End Sub


	''' <summary>
	''' Children are rolled back before the row, so the notifications raised below see their
	''' restored state.
	''' </summary>
	Public Overrides Sub RejectChanges()
		If _armPartitions IsNot Nothing Then
			_armPartitions.RejectChanges()
		End If
		If _armAreas IsNot Nothing Then
			_armAreas.RejectChanges()
		End If
		If _groupA IsNot Nothing Then
			_groupA.RejectChanges()
		End If
		If _groupB IsNot Nothing Then
			_groupB.RejectChanges()
		End If
		If _toggleTimeZones IsNot Nothing Then
			_toggleTimeZones.RejectChanges()
		End If
		If _row.RowState <> DataRowState.Detached Then
			_row.RejectChanges()
			' An Added row becomes Detached after RejectChanges, so Present3Rejected tells the
			' owner to drop this unsaved item.
			If _row.RowState = DataRowState.Detached Then
				RaiseEvent Present3Rejected(Me)
			Else
				RaisePropertyChangedEvents()
				' Recomputes GroupA.IsRequired from the restored Mode, matching the rule the
				' constructor applies.
				If Mode <> Enums.Present3Mode.NotUsed Then
					Me.GroupA.IsRequired = True
				Else
					Me.GroupA.IsRequired = False
				End If
			End If
		Else
			RaiseEvent Present3Rejected(Me)
		End If
		_wasModified = False
	End Sub

	Protected Overrides Sub RaisePropertyChangedEvents()
		MyBase.RaisePropertyChangedEvents()
		OnPropertyChanged(NameEventArgs)
		OnPropertyChanged(ModeEventArgs)
		OnPropertyChanged(PartitionEventArgs)
		OnPropertyChanged(AreaEventArgs)
		OnPropertyChanged(GroupAEventArgs)
		OnPropertyChanged(GroupBEventArgs)
		OnPropertyChanged(TimeZoneEventArgs)
	End Sub

	''' <summary>
	''' Example: a version of 100 captured before Refresh and a reloaded OriginalRowVersion of 105
	''' mean the database held a newer version, so all properties are re-announced; new items are
	''' skipped.
	''' </summary>
	Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
		If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
			RaisePropertyChangedEvents()
		End If
	End Sub

	Friend Overloads Sub CheckForChanges()
		CheckForChanges(_previousMaxRowVersion)
	End Sub

	Friend Sub CheckForChangesInChildren()
		If _armPartitions IsNot Nothing Then
			_armPartitions.CheckForChanges()
		End If
		If _armAreas IsNot Nothing Then
			_armAreas.CheckForChanges()
		End If
		' Groups will be raised from the direct property change - no need to redo that
		' timezone will be raised from its property change
	End Sub

	''' <summary>
	''' Always re-raises every property; the modified flag is left alone while refreshing.
	''' </summary>
	Friend Sub ChildChanged()
		RaisePropertyChangedEvents()
		If Not IsRefreshing Then
			_wasModified = True
		End If
	End Sub

	''' <summary>
	''' An unmodified item returns True without checking anything. The non-short-circuit And lets
	''' each child's Validate run and add its own errors even after an earlier failure.
	''' </summary>
	Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
		If _wasModified Then
			Dim isValid = MyBase.Validate(validationErrors)
			If _groupA IsNot Nothing Then
				Dim groupErrors = Me.Item("GroupA")
				' A missing GroupA bound is reported on this object, and the group's own Validate
				' is skipped.
				If Not String.IsNullOrEmpty(groupErrors) Then
					validationErrors.Add(New ValvivioValidationError(Me, {"GroupA"}, groupErrors))
					isValid = False
				Else
					isValid = isValid And _groupA.Validate(validationErrors)
				End If
			End If
			If _groupB IsNot Nothing Then
				isValid = isValid And _groupB.Validate(validationErrors)
			End If
			If _toggleTimeZones IsNot Nothing Then
				Dim timezonesErrors As String = Me.Item("ToggleTimeZones")
				If Not String.IsNullOrEmpty(timezonesErrors) Then
					validationErrors.Add(New ValvivioValidationError(Me, {"ToggleTimeZones"}, timezonesErrors))
					isValid = False
				End If
			End If
			Return isValid
		End If
		Return True
	End Function

	''' <summary>
	''' Replaces this object's row with the one in the event when the IDs match, after removing the
	''' old row from its table.
	''' </summary>
	Private Sub ModifiedRowDeleted(ByVal r As DataRow)
		If Object.Equals(r("ID"), ID) Then
			_row.Table.Rows.Remove(_row)
			_row = r
		End If
	End Sub

	Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		' LastRefreshed changes are only bookkeeping and do not count as edits.
		If e.PropertyName <> "LastRefreshed" AndAlso Not IsRefreshing Then
			_wasModified = True
			RaiseEvent ItemChanged(Me)
		End If
	End Sub

	Private Sub GroupAPropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName <> "LastRefreshed" Then
			OnPropertyChanged(GroupAEventArgs)
		End If
	End Sub

	Private Sub GroupBPropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName <> "LastRefreshed" Then
			OnPropertyChanged(GroupBEventArgs)
		End If
	End Sub
	Private Sub ArmPartitionsPropertyWasChanged()
		OnPropertyChanged(PartitionEventArgs)
	End Sub

	Private Sub ArmAreasPropertyWasChanged()
		OnPropertyChanged(AreaEventArgs)
	End Sub

	Private Sub TimeZonesPropertyWasChanged()
		OnPropertyChanged(TimeZoneEventArgs)
	End Sub

	''' <summary>
	''' The three list notifications are raised even during a refresh, and all three go out because
	''' the sender is not checked.
	''' </summary>
	Private Sub CollectionWasChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
		If Not IsRefreshing Then
			_wasModified = True
			RaiseEvent ItemChanged(Me)
		End If
		OnPropertyChanged(TimeZoneEventArgs)
		OnPropertyChanged(PartitionEventArgs)
		OnPropertyChanged(AreaEventArgs)
	End Sub

	Private Sub ListWasChanged(ByVal sender As Object)
		If Not IsRefreshing Then
			_wasModified = True
			RaiseEvent ItemChanged(Me)
		End If
		OnPropertyChanged(TimeZoneEventArgs)
		OnPropertyChanged(PartitionEventArgs)
		OnPropertyChanged(AreaEventArgs)
	End Sub
	''' <summary>
	''' Raised from RejectChanges when the row ends up detached, which means the item no longer
	''' exists.
	''' </summary>
	Friend Event Present3Rejected(ByVal item As Present3)
End Class
