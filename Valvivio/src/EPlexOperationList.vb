' Keeps an observable collection of EPlexOperation objects in step with row-change events from the
' DAL. The parameterless constructor tracks all operations; the Gateway constructor tracks one
' gateway's operations and stores it in _parent. Refresh, Delete and Dispose later use _parent to
' pick the matching DAL source. Each row event is routed by its action to an add, remove or status
' update. Dispose must be called to detach from the shared DAL event.
Imports System.ComponentModel

Public Class EPlexOperationList
	Inherits HelperClasses.MTObservableCollection(Of EPlexOperation)
	Implements IDisposable

#Region " Properties "

	''' <summary>
	''' Nothing for the all-operations list, otherwise the Gateway passed to the constructor; TypeOf
	''' checks on it select the DAL calls.
	''' </summary>
	Private _parent As Object

#End Region

#Region " Event Handlers "

	Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

	Protected Shared ReadOnly TotalPendingEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TotalPending")

	''' <summary>
	''' Raised after the operation's own Status has already been refreshed.
	''' </summary>
	Public Event StatusChanged(Operation As EPlexOperation)

#End Region

#Region " Constructors "

	Public Sub New()
		MyBase.New(DAL.EPlexOperation.GetOperations)
		AddHandler DAL.EPlexOperation.OperationChanged, AddressOf OperationChanged
	End Sub

	Public Sub New(gate As Gateway)
		MyBase.New(DAL.GatewayEPlexOperation.GetOperations(gate))
		_parent = gate
		AddHandler DAL.GatewayEPlexOperation.OperationChanged, AddressOf OperationChanged
	End Sub

#End Region

#Region " Table Changed Events "

	Private Sub OperationAdded(row As DataRow)
		' Deduplicates by TransactionDeviceID: a row with ID 42 that arrives as Add and then as
		' Commit is added on the first event, and the second finds it at an index other than -1
		' and skips it.
		If Items.ToList.FindIndex(Function(x) x.ID = row("TransactionDeviceID")) = -1 Then
			Dim operation As New EPlexOperation(row)
			If operation IsNot Nothing Then
				Me.Add(operation)
			End If
		End If
	End Sub

	Private Sub OperationRemoved(row As DataRow)
		Dim operation As EPlexOperation = Items.FirstOrDefault(Function(x) x.ID = row("TransactionDeviceID"))
		If operation IsNot Nothing Then
			Me.Remove(operation)
		End If
	End Sub

	''' <summary>
	''' Rows that are Detached or Deleted are ignored entirely, as are actions other than Delete,
	''' Change, Commit and Add.
	''' </summary>
	Private Sub OperationChanged(e As DataRowChangeEventArgs)
		If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted Then
			Select Case e.Action
				Case DataRowAction.Delete
					OperationRemoved(e.Row)
				Case DataRowAction.Change
					OperationChanged(e.Row)
				Case DataRowAction.Commit, DataRowAction.Add
					OperationAdded(e.Row)
			End Select
		End If
	End Sub

	Private Sub OperationChanged(row As DataRow)
		Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.ID = row("TransactionDeviceID"))
		If index >= 0 And index < Items.Count Then
			Dim operation As EPlexOperation = Items(index)
			' Only a real status difference triggers updates, so repeated Change events with the
			' same status raise nothing.
			If Not operation.Status = DirectCast(row("TransactionStatusID"), Enums.EPlexOperation) Then
				operation.StatusChanged()
				RaiseEvent StatusChanged(operation)
			End If
		End If
	End Sub

#End Region

#Region " Funcationality "

	''' <summary>
	''' Does not modify Items directly; it asks the DAL source matching this list to repopulate.
	''' </summary>
	Public Sub Refresh()
		If TypeOf _parent Is Gateway Then
			DAL.GatewayEPlexOperation.OperationsPopulate(CType(_parent, Gateway).ID, True)
		Else
			DAL.EPlexOperation.OperationsPopulate(True)
		End If
	End Sub

	Public Sub Delete()
		If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
			Throw New Security.SecurityException
		Else
			Try
				If TypeOf _parent Is Gateway Then
					DAL.GatewayEPlexOperation.Delete(CType(_parent, Gateway))
				Else
					DAL.EPlexOperation.Delete()
				End If
				' The system transaction is saved only if the DAL delete did not throw.
				Dim sysTran As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Delete E-Plex Operations", New List(Of Object)({Me}), Nothing, "", Nothing)
				sysTran.Save()
			Catch ex As Exception
				' Any failure is logged as the exception text followed by its stack trace and is
				' not rethrown, so callers see no error.
				ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
			End Try
		End If
	End Sub

#End Region

#Region " IDisposable Support "

	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				' Detaches from the same DAL event that the constructor chose based on _parent.
				If TypeOf _parent Is Gateway Then
					RemoveHandler DAL.GatewayEPlexOperation.OperationChanged, AddressOf OperationChanged
				Else
					RemoveHandler DAL.EPlexOperation.OperationChanged, AddressOf OperationChanged
				End If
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
