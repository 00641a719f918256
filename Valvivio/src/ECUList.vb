Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Valvivio.HelperClasses
Imports VistaDB.DDA
Imports VistaDB.Provider

#Region "ECUList"

''' <summary>
''' List of ECUs
''' </summary>
Public Class ECUList
	Inherits MTObservableCollection(Of ECU)

#Region "Events"

	Public Event NonKONEAdded(type As Enums.PanelType)
	Public Event LastEC1000Removed()
	Public Event ItemChanged(sender As ECU)

#End Region

#Region "Fields"

	''' <summary>
	''' Contians the max row version from when the collection was populated
	''' </summary>
	Private maxRowVersion As Int64

	''' <summary>
	''' Reference to parent bank (assosiate new ECUs to this bank)
	''' </summary>
	Private parent As Bank

	''' <summary>
	''' Contaions a list of ECUs to be deleted
	''' </summary>
	Private deletedItems As List(Of ECU) = New List(Of ECU)

	''' <summary>
	''' A list of new ECUs to be added
	''' </summary>
	Private addedItems As List(Of ECU) = New List(Of ECU)

	''' <summary>
	''' Contains the list of ECUs to be moved
	''' </summary>
	Private removedItems As New List(Of ECU)

#End Region

#Region "Properties"

#End Region

#Region "Construction"

	''' <summary>
	''' Used for serialization
	''' </summary>
	Protected Friend Sub New()
	End Sub

	''' <summary>
	''' Creates a list of the assosiated ECUs
	''' </summary>
	Protected Friend Sub New(bank As Bank)
		MyBase.New(DAL.ECU.GetECUs(bank))
		Me.parent = bank

		For Each ecu In Me.Items
			'Automatically deal with changes / additions to database
			AddHandler ecu.ItemChanged, AddressOf Me.ItemWasChanged
			' Loaded ECUs get the same handlers as added ones, so edits to them and to their
			' communication settings bubble up as ItemChanged.
			AddHandler ecu.PropertyChanged, AddressOf Me.ItemHasChanged
			AddHandler ecu.Communication.PropertyChanged, AddressOf Me.ItemHasChanged
		Next
	End Sub

	''' <summary>
	''' Creates a list of the given ECUs
	''' </summary>
	Protected Friend Sub New(ByVal bank As Bank, newECUs As IEnumerable(Of ECU))
		MyBase.New(newECUs)
		Me.parent = bank

		For Each ecu In Me.Items
			'Automatically deal with changes / additions to database
			AddHandler ecu.ItemChanged, AddressOf Me.ItemWasChanged
			AddHandler ecu.PropertyChanged, AddressOf Me.ItemHasChanged
			AddHandler ecu.Communication.PropertyChanged, AddressOf Me.ItemHasChanged
		Next
	End Sub


#End Region

#Region "Public Methods"

	''' <summary>
	''' Creates an ECU
	''' </summary>
	''' <returns>The ECU created or Nothing</returns>
	Public Function Create(parentSite As Site, ByVal bank As Bank, type As Enums.PanelType) As ECU
		Dim item As New ECU(parentSite, bank, type)

		'Add to collection
		Me.Add(item)
		' The parent is re-pointed to the given bank, so later EcuRemoved calls report to that
		' bank.
		Me.parent = bank
		Return item
	End Function


	''' <summary>
	''' Adds the specified item into the list
	''' </summary>
	''' <param name="item">The ECU to add</param>
	Public Shadows Sub Add(item As ECU)
		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If MyBase.Contains(item) Then Throw New ArgumentException("This elevator control unit already exists")

		'Update the lists
		Dim index = Me.deletedItems.IndexOf(item)
		If index >= 0 Then
			Me.deletedItems.RemoveAt(index)
		Else
			Me.addedItems.Add(item)
		End If

		'Add the event handlers
		AddHandler item.PropertyChanged, AddressOf Me.ItemHasChanged
		AddHandler item.Communication.PropertyChanged, AddressOf Me.ItemHasChanged

		'Add to collection
		MyBase.Add(item)

		'fire notice of non kone added
		'if its not the kone remote panel 
		If item.PanelType <> Enums.PanelType.CA150EVKX Then RaiseEvent NonKONEAdded(item.PanelType)

	End Sub

	''' <summary>
	''' Marks the item as "deleted" - it is only truely deleted when save is called
	''' </summary>
	''' <param name="item">The item to be deleted</param>
	''' <returns>True if completed successfully</returns>
	Public Shadows Function Remove(item As ECU) As Boolean
		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If Not Me.Contains(item) Then Return False

		'Update the lists
		Dim index = Me.addedItems.IndexOf(item)
		If index >= 0 Then
			Me.addedItems.RemoveAt(index)
		Else
			Me.deletedItems.Add(item)
		End If

		Dim returnValue = MyBase.Remove(item)
		If returnValue Then
			' CA150EVTX counts as an EC1000 here. The event fires only after a successful remove
			' leaves neither type in the list.
			If item.PanelType = Enums.PanelType.EC1000 OrElse item.PanelType = Enums.PanelType.CA150EVTX Then
				If Me.Items.FirstOrDefault(Function(x) x.PanelType = Enums.PanelType.EC1000 OrElse x.PanelType = Enums.PanelType.CA150EVTX) Is Nothing Then
					RaiseEvent LastEC1000Removed()
				End If
			End If
		End If

		Return returnValue
	End Function

	''' <summary>
	''' Removes the ECu from the bank - to be saved in the site table
	''' </summary>
	Friend Function RemoveFromBank(item As ECU) As Boolean

		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If Not Me.Contains(item) Then Return False

		'Update the lists
		Dim index = Me.addedItems.IndexOf(item)
		If index >= 0 Then
			Me.addedItems.RemoveAt(index)
		Else
			Dim index2 = Me.deletedItems.IndexOf(item)
			If index2 >= 0 Then Me.deletedItems.RemoveAt(index2)
		End If

		' A moved ECU goes to removedItems instead of deletedItems, so Save never deletes it from
		' the database. RejectChanges restores it only if its Bank is still this bank.
		Me.removedItems.Add(item)

		Dim returnValue = MyBase.Remove(item)
		If returnValue Then
			If item.PanelType = Enums.PanelType.EC1000 OrElse item.PanelType = Enums.PanelType.CA150EVTX Then
				If Me.Items.FirstOrDefault(Function(x) x.PanelType = Enums.PanelType.EC1000 OrElse x.PanelType = Enums.PanelType.CA150EVTX) Is Nothing Then RaiseEvent LastEC1000Removed()
			End If
		End If

		Return returnValue

	End Function

	Friend Sub AddToBank(item As ECU)

		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If MyBase.Contains(item) Then Return

		'If deleted, remove from deleted list
		Dim index = Me.deletedItems.IndexOf(item)
		If index >= 0 Then
			Me.deletedItems.RemoveAt(index)
		Else
			Dim addedIndex = Me.addedItems.IndexOf(item)
			If addedIndex >= 0 Then Me.addedItems.RemoveAt(addedIndex)
		End If

		If Me.removedItems.Contains(item) Then Me.removedItems.Remove(item)

		'If a Re-insert or a new add then add it to added items
		If item.IsNew Then Me.addedItems.Add(item)

		'if this is the first of a non KONE Bank or if this is a KONE Panel bank - raise event to hide or show the kone add 
		If Me.Items.FirstOrDefault(Function(x) x.PanelType <> Enums.PanelType.CA150EVKX) Is Nothing Then RaiseEvent NonKONEAdded(item.PanelType)

		'Add to collection
		MyBase.Add(item)

	End Sub

	''' <summary>
	''' Removes ECUs from database - USE FOR INTERACTION WITH BACKBONE ONLY
	''' </summary>
	''' <param name="item">The ECU to remove from the database</param>
	''' <returns>True if removed successfully</returns>
	''' <remarks>All the changes to the database are commited withing this and cannot be undone.</remarks>
	Protected Friend Function EcuRemoved(item As ECU) As Boolean
		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If Not Me.Contains(item) Then Return False

		'Remove event handlers
		RemoveHandler item.PropertyChanged, AddressOf Me.ItemHasChanged
		RemoveHandler item.Communication.PropertyChanged, AddressOf Me.ItemHasChanged
		RemoveHandler item.ItemChanged, AddressOf Me.ItemWasChanged

		Dim returnValue = MyBase.Remove(item)
		If item.PanelType = Enums.PanelType.EC1000 OrElse item.PanelType = Enums.PanelType.CA150EVTX Then
			Me.parent.ECU1000RemovedDB()
		End If

		Return returnValue
	End Function

	''' <summary>
	''' Adds ECUs from database - USE FOR INTERACTION WITH BACKBONE ONLY
	''' </summary>
	''' <param name="item">The ECU to add to the database</param>
	''' <remarks>All the changes to the database are commited withing this and cannot be undone.</remarks>
	Protected Friend Sub EcuAdded(item As ECU)
		If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an elevator control unit")
		If Me.Contains(item) Then Throw New ArgumentException("This elevator control unit already exists")

		'Add the handler
		AddHandler item.PropertyChanged, AddressOf Me.ItemHasChanged

		'Add to collection
		MyBase.Add(item)

		' Every panel type except EC2000 is reported to the bank as an EC1000 add.
		If item.PanelType <> Enums.PanelType.EC2000 Then Me.parent.ECU1000AddedFromDB()
	End Sub

	''' <summary>
	''' Marks the ECus and all dependencies for deletion
	''' </summary>
	Friend Sub Delete()
		'Loop though all the ECU and mark for deletion
		For Each ecu In Me.Items
			Dim id As Guid = ecu.ID
			Dim delPan = parent.Parent.Panels.ToList.FindIndex(Function(x) Equals(x.ID, id))

			' Panels of the parent's parent with the same ID are removed along with the ECU.
			If delPan >= 0 Then parent.Parent.Panels.RemoveAt(delPan)
			Me.deletedItems.Add(ecu)
		Next

		'Clear the list
		Me.Clear()
	End Sub

	Friend Sub Save(transaction As DbTransaction)
		'Delete all items that are maked for deletion
		For Each ecu In Me.deletedItems
			'Mark for deletion
			ecu.Delete()

			'Save in transaction
			Try
				ecu.Save(transaction)
			Catch ex As ItemAlreadyDeleted
				'do nothing - already deleted
			End Try
		Next

		'Save all the changes
		For Each ecu In Me.Items
			ecu.Save(transaction)
		Next
	End Sub
	''' <summary>
	''' Accepts the changes
	''' </summary>
	Friend Sub AcceptChanges()
		'Clear out deleted and added items
		For Each del In Me.deletedItems
			del.AcceptChanges()
		Next
		'if is a kone add/remove call to check kone visible in application 
		If Me.deletedItems.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.CA150EVKX) IsNot Nothing AndAlso Valvivio.ApplicationSettings.AppSettings IsNot Nothing Then
			If ApplicationSettings.AppSettings.KONEVisible Then
				Call ApplicationSettings.AppSettings.CheckKONEVisibility()

			End If
		End If
		For Each i In Me.Items
			i.AcceptChanges()
		Next
		Me.addedItems.Clear()
		Me.deletedItems.Clear()
	End Sub

	''' <summary>
	''' Rejects the changes
	''' </summary>
	Friend Sub RejectChanges()
		'Clear out deleted and added items
		For Each i In Me.addedItems.ToArray
			i.RejectChanges()
			MyBase.Remove(i)

			If i.PanelType = Enums.PanelType.EC1000 OrElse i.PanelType = Enums.PanelType.CA150EVTX Then
				If Me.Items.FirstOrDefault(Function(x) x.PanelType = Enums.PanelType.EC1000 OrElse x.PanelType = Enums.PanelType.CA150EVTX) Is Nothing Then
					RaiseEvent LastEC1000Removed()
				End If
			End If
		Next

		For Each i In Me.deletedItems.ToArray
			i.RejectChanges()
			' InsertItem goes past the shadowed Add, so restored items are not tracked again as
			' added and no duplicate check runs.
			Me.InsertItem(Me.Items.Count, i)
			If i.PanelType <> Enums.PanelType.CA150EVKX Then RaiseEvent NonKONEAdded(i.PanelType)
		Next

		For Each i In Me.removedItems
			i.RejectChanges()

			If i.Bank Is Me.parent Then
				Me.InsertItem(Me.Items.Count, i)
				If i.PanelType <> Enums.PanelType.CA150EVKX Then RaiseEvent NonKONEAdded(i.PanelType)
			End If
		Next

		'Accept other changes
		For Each i In Me.Items
			i.RejectChanges()
		Next
		Me.addedItems.Clear()
		Me.deletedItems.Clear()
		Me.removedItems.Clear()

	End Sub

	''' <summary>
	''' Refresh the list from the database
	''' </summary>
	Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
		' The row version is read before the refresh, and each ECU then checks for rows newer than
		' that value.
		Me.maxRowVersion = DAL.ECU.GetMaxRowVersion(Me.parent.ID)
		DAL.ECU.RefreshBankPanels(Me.parent.ID, keepChanges, modifiedIDs)
		Me.CheckForChanges()
	End Sub

#End Region

#Region "Friend Methods"

	''' <summary>
	''' Finds out if any panels in the db have been updated since last refresh
	''' </summary>
	Friend Sub CheckForChanges()
		For Each ecu In Me.Items
			'Tell it to check itsself after the given row version
			ecu.CheckForChanges(Me.maxRowVersion)
		Next
	End Sub

#End Region

#Region "Private Methods"

	''' <summary>
	''' Property names are matched as substrings, so any name containing "Status" is ignored here,
	''' including LockDownStatus and BatteryStatus, and "J3" also skips any longer name that
	''' contains it. Only the remaining changes reach ItemChanged.
	''' </summary>
	Private Sub ItemHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		If Not e.PropertyName.Contains("Status") And _
			Not e.PropertyName.Contains("ActiveCardCount") And _
			Not e.PropertyName.Contains("InactiveCardCount") And
			Not e.PropertyName.Contains("LastPolled") And _
			Not e.PropertyName.Contains("CommsErrorCount") And _
			Not e.PropertyName.Contains("FirmwareVersion") And _
			Not e.PropertyName.Contains("J18") And _
			Not e.PropertyName.Contains("J16") And _
			Not e.PropertyName.Contains("J3") And _
			Not e.PropertyName.Contains("PanelTime") And _
			Not e.PropertyName.Contains("JumpersLastUpdated") AndAlso
																Not e.PropertyName.Contains("LastRefreshed") AndAlso
																Not e.PropertyName.Contains("SignalStrength") AndAlso
																Not e.PropertyName.Contains("LockDownStatus") AndAlso
																Not e.PropertyName.Contains("NetworkStatus") AndAlso
																Not e.PropertyName.Contains("Dirty") AndAlso
																Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso
																Not e.PropertyName.Contains("BatteryStatus") AndAlso
																Not e.PropertyName.Contains("BatteryVoltage") Then

			'check for communication changes
			If sender.GetType Is GetType(PanelCommunication) Then
				' A communication change is reported as a change of the ECU that owns it, read
				' through the late-bound parent member.
				RaiseEvent ItemChanged(sender.parent)
				Return
			End If

			'Check for bank changes
			If e.PropertyName = "Bank" AndAlso DirectCast(sender, ECU).Bank IsNot Me.parent Then
				Dim ecu As ECU = DirectCast(sender, ECU)
				Me.Remove(ecu)
				If Me.addedItems.Contains(ecu) Then Me.addedItems.Remove(ecu)
				If Me.deletedItems.Contains(ecu) Then Me.deletedItems.Remove(ecu)
				RemoveHandler ecu.PropertyChanged, AddressOf Me.ItemHasChanged
				RemoveHandler ecu.Communication.PropertyChanged, AddressOf Me.ItemHasChanged
			End If
			RaiseEvent ItemChanged(sender)
		End If
	End Sub

	Private Sub ItemWasChanged(sender As Object)
		RaiseEvent ItemChanged(sender)
	End Sub

#End Region


End Class

#End Region
