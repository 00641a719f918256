' Wraps one E-Plex operation log row as a read-only object whose ID and Status are copied from the
' row when it is built. Other fields are read from the row on each access, and the door and
' gateway are looked up lazily and cached. The owning list calls StatusChanged after the row's
' status column changes, which refreshes the copied status and queues a Status notification. Every
' save or change-tracking hook throws, and equality uses only the ID.
Imports System.ComponentModel

Public Class EPlexOperation
	Inherits Base
	Implements INotifyPropertyChanged, IEquatable(Of EPlexOperation)

#Region " Fields "

	Private _status As Enums.EPlexOperationStatus
	Private _door As EPlexDoor
	Private _gate As Gateway

#End Region

#Region " Properties "

	Public ReadOnly Property ID As Long
		Get
			Return _id
		End Get
	End Property
	Private ReadOnly _id As Long

	Public ReadOnly Property DateCreated As DateTime
		Get
			If Not _row.RowState = DataRowState.Detached AndAlso Not IsDBNull(_row("TransactionDateTime")) Then
				Return Utils.ConvertDateFromUTCDate(DirectCast(_row("TransactionDateTime"), DateTime))
			End If
			' A detached row or a null column gives Nothing, which for DateTime is the default
			' DateTime.MinValue, not a null.
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Type As Enums.EPlexOperation
		Get
			If Not _row.RowState = DataRowState.Detached AndAlso Not IsDBNull(_row("OperationID")) Then
				Return CType(_row("OperationID"), Enums.EPlexOperation)
			End If
			' Nothing converts to the enum's zero value here.
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property Status As Enums.EPlexOperationStatus
		Get
			Return _status
		End Get
	End Property

	Public ReadOnly Property Door As EPlexDoor
		Get
			' The door is cached once it is found; a miss leaves _door Nothing, so the search runs
			' again on the next read.
			If Me._door Is Nothing AndAlso Not IsDBNull(Me._row("EPlexDoor_ID")) Then
				' Scans every door group of every site of the current principal, skipping groups
				' with no assigned doors, for a door whose ID equals the row's EPlexDoor_ID Guid.
				' The CType throws if the principal is not a ValvivioPrincipal.
				Me._door = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.SelectMany(Function(s) s.DoorGroups, Function(s, dg) New With {.s = s, .dg = dg}).Where(Function(a) a.dg.AssignedDoors IsNot Nothing).SelectMany(Function(a) a.dg.AssignedDoors, Function(a, e) New With {.a = a, .e = e}).Where(Function(a) a.e.ID = CType(Me._row("EPlexDoor_ID"), Guid)).Select(Function(a) a.e).FirstOrDefault()
			End If
			Return _door
		End Get
	End Property

	Public ReadOnly Property Gateway As Gateway
		Get
			If _gate Is Nothing Then
				' The match uses Equals against the boxed Gateway_ID value; as with Door, a miss
				' is not cached and is retried on the next read.
				_gate = ApplicationSettings.Gateways.FirstOrDefault(Function(x) x.ID.Equals(_row("Gateway_ID")))
			End If
			Return _gate
		End Get
	End Property


#End Region

#Region " Property Changed Events "

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
	Protected Shared ReadOnly DateCreatedEventArgs As New PropertyChangedEventArgs("DateCreated")

	Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
		' Hands the raise to MTDispatchHelper.BeginInvoke instead of raising the event inline.
		MTDispatchHelper.BeginInvoke(New Action(Sub() RaiseEvent PropertyChanged(Me, e)))
	End Sub

#End Region

#Region " Constructors "
	''' <summary>
	''' Initializes a new instance of the <see cref="EPlexOperation"/> class.
	''' </summary>
	''' <param name="row">The row.</param>
	Protected Friend Sub New(row As DataRow)
		MyBase.New(row)
		' TransactionDeviceID is the identity used by Equals and by the list's add, remove and
		' change lookups.
		_id = _row("TransactionDeviceID")
		' Status is a snapshot; it changes only when StatusChanged is called.
		_status = CType(_row("TransactionStatusID"), Enums.EPlexOperationStatus)
	End Sub

#End Region

#Region " Saving "

	''' <summary>
	''' Saves this instance.
	''' </summary>
	''' <exception cref="NotImplementedException">Will not implement as this is a record from system logging</exception>
	Public Sub Save()
		Throw New NotImplementedException()
	End Sub

	''' <summary>
	''' Deletion is also unsupported for these records.
	''' </summary>
	Protected Friend Overrides Sub Delete()
		Throw New NotImplementedException()
	End Sub

	''' <summary>
	''' Checks for changes.
	''' </summary>
	''' <param name="maxRowVersion">The maximum row version.</param>
	''' <exception cref="NotImplementedException">Will not implement as this is a record from system logging</exception>
	Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
		Throw New NotImplementedException()
	End Sub

	''' <summary>
	''' Raises the property changed events.
	''' </summary>
	''' <exception cref="NotImplementedException">Will not implement as this is a record from system logging</exception>
	Protected Overrides Sub RaisePropertyChangedEvents()
		Throw New NotImplementedException()
	End Sub

#End Region

	''' <summary>
	''' Re-reads TransactionStatusID from the shared row and then raises the Status notification;
	''' EPlexOperationList calls this when it sees a changed status.
	''' </summary>
	Protected Friend Sub StatusChanged()
		_status = CType(_row("TransactionStatusID"), Enums.EPlexOperationStatus)
		OnPropertyChanged(StatusEventArgs)
	End Sub

#Region " Overrides "

	Public Overloads Function Equals(other As EPlexOperation) As Boolean Implements IEquatable(Of EPlexOperation).Equals
		If other Is Nothing Then Return False
		Return Me.ID = other.ID
	End Function

	''' <summary>
	''' Any Base that is not an EPlexOperation compares unequal, even with a matching ID.
	''' </summary>
	Public Overrides Function Equals(other As Base) As Boolean
		Dim opt As EPlexOperation = TryCast(other, EPlexOperation)
		If opt IsNot Nothing Then
			Return Me.ID = opt.ID
		Else
			Return False
		End If
	End Function

#End Region

End Class
