''' <summary>
''' Keeps an observable list of gateways loaded from the data layer and records which ones were
''' added or removed since changes were last accepted, so that Save, AcceptChanges and RejectChanges
''' can act on that pending set. A timer started in the constructor calls Refresh(True) on each
''' tick, reloading from the database while keeping local edits, and a lock-guarded flag skips a
''' tick if the previous refresh is still running. Data-layer events for added or deleted gateway
''' rows change the list through the base methods, so those changes are not recorded as pending.
''' Save checks roles for each item and reverts any change the current principal may not make.
''' </summary>
Public Class GatewayList
	Inherits HelperClasses.MTObservableCollection(Of Gateway)

#Region " Members "

	''' <summary>
	''' Gateways created or added since the last accept or reject; removing one of these only drops
	''' it from here, so it is never deleted in the database.
	''' </summary>
	Private _addedItems As List(Of Gateway)

	''' <summary>
	''' Gateways taken out of the visible list that Save must still delete; adding one back cancels
	''' the removal instead of recording an addition.
	''' </summary>
	Private _removedItems As List(Of Gateway)

	Private _refreshTimer As Timers.Timer

	''' <summary>
	''' Set when a timer-driven refresh starts and cleared when it ends, so overlapping ticks are
	''' skipped.
	''' </summary>
	Private _stillRefreshing As Boolean = False

	Private ReadOnly _refreshLock As New Object

#End Region

#Region " Properties "

	''' <summary>
	''' True if any item reports a modification, or if either pending list is non-empty; the loop
	''' stops at the first modified item.
	''' </summary>
	Public ReadOnly Property WasModified() As Boolean
		Get
			Dim modified As Boolean = False

			For Each x In Items.ToList
				If x.WasModified Then
					modified = True
					Exit For
				End If
			Next

			If modified = False Then

				modified = (_addedItems.Count > 0) Or (_removedItems.Count > 0)

			End If

			Return modified

		End Get
	End Property

	''' <summary>
	''' Created on first access with ApplicationSettings.RefreshTime as the interval; AutoRefresh
	''' reads that setting again after each run, so a changed setting applies from the next tick.
	''' </summary>
	Private ReadOnly Property RefreshTimer() As Timers.Timer
		Get
			If _refreshTimer Is Nothing Then
				_refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
				AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
			End If
			Return _refreshTimer
		End Get
	End Property

#End Region

#Region " Constructors "

	Protected Friend Sub New()
		MyBase.New(DAL.Gateway.GetGateways())

		_addedItems = New List(Of Gateway)

		_removedItems = New List(Of Gateway)

		' Rows added or deleted through the data layer are applied via the base methods, so they
		' are not tracked as pending changes.
		AddHandler DAL.Gateway.GatewayDeleted, AddressOf GatewayRemoved
		AddHandler DAL.Gateway.GatewayAdded, AddressOf GatewayAdded

		RefreshTimer.Start()

	End Sub

#End Region

#Region " Save/Accept/Reject "

	Public Sub Save(ByVal transaction As DbTransaction)

		' Removals are saved first: each is marked deleted and then saved in the given
		' transaction. ToList copies the list because HavePermissionsToSave may take a denied item
		' out of _removedItems and put it back in the list.
		For Each x In _removedItems.ToList
			If HavePermissionsToSave(x, True) = False Then
				Continue For
			End If
			x.Delete()
			x.Save(transaction)
		Next

		' Every remaining item is saved; ToList copies the list because reverting a denied new
		' gateway removes it from the collection.
		For Each x In Items.ToList
			If HavePermissionsToSave(x) = False Then
				Continue For
			End If
			x.Save(transaction)
		Next

	End Sub

	Friend Sub AcceptChanges()

		' Removed items are accepted too, so their deleted state is settled before the pending
		' lists are cleared.
		For Each x In _removedItems
			x.AcceptChanges()
		Next
		For Each x In Items.ToList
			x.AcceptChanges()
		Next

		_addedItems.Clear()
		_removedItems.Clear()

	End Sub

	Public Sub RejectChanges()

		' Added items are reverted and dropped from the list, removed items are put back, and then
		' every item is reverted and logged.
		For Each x In _addedItems
			x.RejectChanges()
			MyBase.Remove(x)
		Next

		For Each x In _removedItems
			MyBase.Add(x)
		Next

		For Each x In Items.ToList
			x.RejectChanges()
		Next

		For Each x In Items.ToList
			x.SystemLoggingReject()
		Next

		_addedItems.Clear()
		_removedItems.Clear()

	End Sub

#End Region

#Region " Refresh "

	''' <summary>
	''' Reloads the list from the database
	''' </summary>
	''' <param name="keepChanges">If true, will re-accept any changes that were present before refreshing</param>
	Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)

		' When the database is flagged unreachable, nothing is reloaded and IsRefreshing is never
		' set.
		If DAL.DbExtensions.DatabaseState.CanConnect = False Then
			Exit Sub
		End If

		For Each x In Items.ToList
			x.IsRefreshing = True
		Next

		Dim modifiedItems As List(Of Guid) = New List(Of Guid)
		' With keepChanges, the IDs of modified items are passed to Populate so their local edits
		' are kept.
		If keepChanges Then
			For Each x In Items.ToList
				If x.WasModified Then
					modifiedItems.Add(x.ID)
				End If
			Next
		End If

		' The maximum row version is read before Populate runs, and each item then compares
		' against that value.
		Dim maxVersion As Long = DAL.Gateway.GetMaxRowVersion()

		DAL.Gateway.Populate(keepChanges, modifiedItems)

		For Each x In Items.ToList
			x.Routers.Refresh(keepChanges)
			x.CheckForChanges(maxVersion)
			x.IsRefreshing = False

		Next

	End Sub

#End Region

#Region " Validate "

	''' <summary>
	''' Each item appends its errors to the shared list. If the caller passes none, a local list is
	''' used and only the Boolean is returned; for example, two items each adding one error give a
	''' count of 2 and a result of False.
	''' </summary>
	Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean

		If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

		For Each x In Items.ToList
			x.Validate(validationErrors)
		Next

		Return (validationErrors.Count = 0)

	End Function

#End Region

	Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
		' Only the test and set of the flag is locked, so a tick that arrives during a refresh
		' returns at once. The Finally block clears the flag even if Refresh throws, so later
		' ticks still run.
		SyncLock _refreshLock
			If _stillRefreshing Then
				Exit Sub
			Else
				_stillRefreshing = True
			End If
		End SyncLock
		Try
			Me.Refresh(True)

			Me.RefreshTimer.Interval = ApplicationSettings.RefreshTime
		Finally
			_stillRefreshing = False
		End Try

	End Sub

	Private Sub GatewayAdded(ByVal row As DataRow)

		' Rows whose ID is already in the list are ignored, so duplicates are never added.
		If Items.ToList.FirstOrDefault(Function(x) x.ID = row("ID")) IsNot Nothing Then
			Exit Sub
		End If

		MyBase.Add(New Gateway(row))

	End Sub

	Private Sub GatewayRemoved(ByVal row As DataRow)

		' Equals is used because row("ID") is typed Object.
		Dim idx As Integer = Items.ToList.FindIndex(Function(x) Equals(x.ID, row("ID")))
		If idx < 0 Then Exit Sub

		MyBase.RemoveAt(idx)

	End Sub

#Region " Add "

	''' <summary>
	''' Throws on Nothing and on an item already in the list.
	''' </summary>
	Overloads Sub Add(ByVal item As Gateway)

		If item Is Nothing Then
			Throw New ArgumentNullException(Nothing, "Please provide a gateway")
		End If

		If Me.Contains(item) Then
			Throw New ArgumentException("This gateway already exists")
		End If

		If _removedItems.Contains(item) Then
			_removedItems.Remove(item)
		Else
			_addedItems.Add(item)
		End If

		MyBase.Add(item)

	End Sub

	''' <summary>
	''' Creates and returns a new Gateway
	''' </summary>
	Public Function Create(gatewayType As Enums.GatewayType) As Gateway

		' Requires the "Add-Hardware" role; the new gateway is recorded as a pending addition.
		If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Hardware") = False Then
			Throw New Security.SecurityException
		End If

		Dim newItem As Gateway = New Gateway(gatewayType)

		MyBase.Add(newItem)
		_addedItems.Add(newItem)

		Return newItem

	End Function

#End Region

#Region " Remove "

	Overloads Function Remove(ByVal item As Gateway) As Boolean

		' The role check comes before the argument checks; an item not in the list returns False
		' without changing the pending lists.
		If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Hardware") = False Then
			Throw New System.Security.SecurityException
		End If

		If item Is Nothing Then
			Throw New ArgumentNullException(Nothing, "Please provide a gateway")
		End If

		If Not Me.Contains(item) Then
			Return False
		End If

		If _addedItems.Contains(item) Then
			_addedItems.Remove(item)
		Else
			_removedItems.Add(item)
		End If

		Remove = MyBase.Remove(item)

	End Function

	Private Sub GatewayRejected(ByVal item As Gateway)
		MyBase.Remove(item)
	End Sub

#End Region

#Region " Have Permissions To Save "

	''' <summary>
	''' Deleting requires "Delete-Hardware"; a denied removal is reverted and put back in the list.
	''' For other saves, "Edit-Gateways" allows everything, and without it only new gateways with
	''' "Add-Hardware" pass. For example, a principal with only Add-Hardware saving an existing
	''' gateway gets False, and the change is reverted.
	''' </summary>
	Private Function HavePermissionsToSave(gate As Gateway, Optional Deleting As Boolean = False)

		If Deleting Then

			If System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-Hardware") = False Then
				gate.RejectChanges()
				gate.SystemLoggingReject()
				_removedItems.Remove(gate)
				MyBase.Add(gate)
				Return False
			End If

		Else

			If System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Gateways") = False Then
				If System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Hardware") = False OrElse gate.IsNew = False Then
					gate.RejectChanges()
					gate.SystemLoggingReject()
					If gate.IsNew Then
						_addedItems.Remove(gate)
						MyBase.Remove(gate)
					End If
					Return False
				End If
			End If

		End If

		Return True

	End Function

#End Region

End Class
