Imports System.ComponentModel
Imports System.Timers

''' <summary>
''' Routers of one gateway. Removals are held in _removedItems until Save, AcceptChanges or
''' RejectChanges, and the list refreshes itself on a timer.
''' </summary>
Public Class RouterList
	Inherits HelperClasses.MTObservableCollection(Of Router)
	Implements IDisposable

	Private _removedItems As New List(Of Router)
	Private _refreshTimer As Timers.Timer
	Private _stillRefreshing As Boolean = False
	Private ReadOnly _refreshLock As New Object

	Private ReadOnly Property RefreshTimer As Timers.Timer
		Get
			If _refreshTimer Is Nothing Then
				' The interval is in milliseconds, taken from ApplicationSettings.RefreshTime.
				_refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
				AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
			End If
			Return _refreshTimer
		End Get
	End Property

	Private _parent As Gateway

	''' <summary>
	''' True when any router was modified or any removal is pending.
	''' </summary>
	Public ReadOnly Property WasModified As Boolean
		Get
			Dim result As Boolean = False
			For Each rt As Router In Me.Items
				If rt.WasModified Then
					result = True
					Exit For
				End If
			Next
			If result = False Then
				result = _removedItems.Count > 0
			End If
			Return result
		End Get
	End Property

	Protected Friend Sub New(g As Gateway)
		MyBase.New(DAL.Router.GetRouters(g))
		_parent = g
		AddHandler DAL.Router.RouterDeleted, AddressOf RouterRemoved
		AddHandler DAL.Router.RouterAdded, AddressOf RouterAdded
		' The timer starts at construction and repeats. Elapsed runs AutoRefresh off the
		' creating thread.
		RefreshTimer.Start()
	End Sub

	''' <summary>
	''' Saves the specified transaction.
	''' </summary>
	''' <param name="transaction">The transaction.</param>
	Public Sub Save(transaction As DbTransaction)
		' Iterates a copy because HavePermissionsToSave can remove entries from _removedItems
		' during the loop.
		For Each rt As Router In _removedItems.ToList
			If HavePermissionsToSave(rt, True) Then
				rt.Delete()
				rt.Save(transaction)
			End If
		Next
	End Sub

	''' <summary>
	''' Accepts the changes.
	''' </summary>
	Friend Overloads Sub AcceptChanges()
		For Each rt As Router In _removedItems
			rt.AcceptChanges()
		Next
		_removedItems.Clear()
	End Sub

	''' <summary>
	''' Rejects the changes.
	''' </summary>
	Public Overloads Sub RejectChanges()
		' Removed routers are re-added first, so the reject loop below also rolls them back.
		' New routers are dropped from the list.
		For Each rt As Router In _removedItems
			Me.Add(rt)
		Next
		For Each rt As Router In Me.Items.ToList
			rt.RejectChanges()
			rt.SystemLoggingReject()
			If rt.IsNew Then
				MyBase.Remove(rt)
			End If
		Next
		_removedItems.Clear()
	End Sub

	''' <summary>
	''' Refreshes the specified keep changes.
	''' </summary>
	''' <param name="keepChanges">if set to <c>True</c> [keep changes].</param>
	Public Sub Refresh(Optional keepChanges As Boolean = False)
		' Does nothing while the database cannot be reached.
		If DAL.DbExtensions.DatabaseState.CanConnect Then
			For Each rt As Router In Me.Items.ToList
				rt.IsRefreshing = True
			Next
			Dim changedIDs As New List(Of Guid)
			' With keepChanges, IDs of locally modified routers go to Populate so their edits
			' are kept.
			If keepChanges Then
				For Each rt As Router In Me.Items.ToList
					If rt.WasModified Then
						changedIDs.Add(rt.ID)
					End If
				Next
			End If
			' Read before Populate, then passed to each router's CheckForChanges.
			Dim maxRowVersion As Int64 = DAL.Router.GetMaxRowVersion()

			DAL.Router.Populate(_parent, keepChanges, changedIDs)

			For Each rt As Router In Me.Items.ToList
				rt.RefreshStatus()
				rt.CheckForChanges(maxRowVersion)
				rt.IsRefreshing = False
			Next
		End If
	End Sub

	''' <summary>
	''' Validates this instance.
	''' </summary>
	''' <returns></returns>
	Public Overloads Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
		' Errors are appended to a list the caller passes in. The result is True only when
		' that list is empty, including errors it already held.
		If validationErrors Is Nothing Then
			validationErrors = New List(Of ValvivioValidationError)
		End If
		For Each rt As Router In Me.Items
			rt.Validate(validationErrors)
		Next
		Return validationErrors.Count = 0
	End Function

	''' <summary>
	''' Removes the items in the collection.
	''' </summary>
	Friend Shadows Sub DeleteAllItems()
		' Routers move to _removedItems so Save deletes them and RejectChanges restores them.
		' This path skips the role check in Remove.
		For Each rt As Router In Me.Items
			_removedItems.Add(rt)
		Next
		MyBase.ClearItems()
	End Sub

	''' <summary>
	''' Auto refreshes the specified sender.
	''' </summary>
	''' <param name="sender">The sender.</param>
	''' <param name="e">The <see cref="ElapsedEventArgs"/> instance containing the event data.</param>
	Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
		' Elapsed runs on the thread pool and can fire again before the previous refresh ends, so
		' that tick is skipped.
		SyncLock _refreshLock
			If _stillRefreshing Then
				Exit Sub
			Else
				_stillRefreshing = True
			End If
		End SyncLock
		Try
			Refresh(True)
			' RefreshTime is reread on each tick, so a new setting applies from the next interval.
			RefreshTimer.Interval = ApplicationSettings.RefreshTime
		Finally
			_stillRefreshing = False
		End Try
	End Sub

	''' <summary>
	''' Routers the added.
	''' </summary>
	''' <param name="row">The row.</param>
	Private Sub RouterAdded(row As DataRow)
		' Adds only rows whose ParentNumber is this gateway's Number and whose ID is not
		' listed yet.
		If row("ParentNumber") = _parent.Number AndAlso Me.Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid)) Is Nothing Then Me.Add(New Router(row, _parent))
	End Sub

	''' <summary>
	''' Routers the removed.
	''' </summary>
	''' <param name="row">The row.</param>
	Private Sub RouterRemoved(row As DataRow)
		' Object.Equals compares the boxed Guid values.
		Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, row("ID")))
		If index >= 0 Then
			Me.RemoveAt(index)
		End If
	End Sub

	''' <summary>
	''' Removes an item from the collection.
	''' </summary>
	''' <param name="item">The item.</param>
	Public Overloads Function Remove(item As Router) As Boolean
		' Checks run in this order: role first, then null, then membership. An item not in the
		' list returns False and is not recorded.
		If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Hardware") Then
			Throw New Security.SecurityException
		ElseIf item Is Nothing Then
			Throw New ArgumentNullException(Nothing, "Please provide a gateway")
		ElseIf Not MyBase.Contains(item) Then
			Return False
		Else
			' Recorded before removal so Save can delete it and RejectChanges can restore it.
			_removedItems.Add(item)
			Return MyBase.Remove(item)
		End If
	End Function

	''' <summary>
	''' Rejects the saving of a gateway that was deleted.
	''' </summary>
	''' <param name="item">The item.</param>
	Private Sub GatewayRejected(item As Router)
		MyBase.Remove(item)
	End Sub

	''' <summary>
	''' Haves the permissions to save.
	''' </summary>
	''' <param name="rout">The router.</param>
	''' <returns></returns>
	Private Function HavePermissionsToSave(rout As Router, Optional Deleting As Boolean = False)
		' Without Delete-Hardware, the router is rolled back, taken off the pending removals
		' and put back in the list.
		If Deleting AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-Hardware") Then
			rout.RejectChanges()
			rout.SystemLoggingReject()
			_removedItems.Remove(rout)
			Me.Add(rout)
			Return False
		ElseIf Not Deleting AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Gateways") Then
			' Without Edit-Gateways, only new routers pass, and only with Add-Hardware. Others
			' are rolled back, and new ones are dropped from the list.
			If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Hardware") OrElse Not rout.IsNew Then
				rout.RejectChanges()
				rout.SystemLoggingReject()
				If rout.IsNew Then
					MyBase.Remove(rout)
				End If
				Return False
			End If
		End If
		Return True
	End Function

#Region " IDisposable Support "

	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' The timer exists only if it was created, so this avoids building one just to
				' stop it.
				If _refreshTimer IsNot Nothing Then
					_refreshTimer.Stop()
					RemoveHandler RefreshTimer.Elapsed, AddressOf AutoRefresh
				End If
				RemoveHandler DAL.Router.RouterDeleted, AddressOf RouterRemoved
				RemoveHandler DAL.Router.RouterAdded, AddressOf RouterAdded
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

#End Region

End Class
