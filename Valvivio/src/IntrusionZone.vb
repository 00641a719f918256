' Models an intrusion zone on an ICU panel, backed by a data row whose IsActive edits are logged
' in a property history. Save picks a created, deleted or updated transaction type from the row
' state, then writes the row and status row inside the caller's DbTransaction. When history
' exists, Save also writes a system transaction. AcceptChanges and RejectChanges then commit or
' roll back both the row and that system transaction, clearing the history. Bypass and Unbypass
' create comms packages for two panel types only.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public Class IntrusionZone
    Inherits TogglableDevice
    Friend Event ZoneRejected(item As IntrusionZone)
    ''' <summary>
    ''' Holds the system transaction written by the last Save until AcceptChanges or RejectChanges
    ''' settles it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' One shared args instance is reused for every IsActive change notification.
    ''' </summary>
    Protected Shared ReadOnly IsActiveEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsActive")

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ICU)
        MyBase.New(row, parent)
    End Sub
    Protected Friend Sub New(ByVal parent As ICU, ByVal number As Integer)
        MyBase.New(DAL.IntrusionZone.Create, parent, number)
        _row.Item("Panel_ID") = parent.ID
        ' For example, number 3 yields the resource text followed by " # 03", since D2 pads to two
        ' digits.
        _row.Item("Name") = $"{Utils.GetResource("IntrusionZone")} # {number.ToString("D2")}"
        ' On a DMPXR550 panel only zone 1 starts active; zones on any other panel type all start
        ' active.
        Select Case parent.PanelType
            Case Enums.PanelType.DMPXR550
                If (number = 1) Then
                    _row.Item("IsActive") = True
                Else
                    _row.Item("IsActive") = False
                End If
            Case Else
                _row.Item("IsActive") = True
        End Select
    End Sub
    Public Shadows ReadOnly Property Parent As ICU
        Get
            Return DirectCast((MyBase.Parent), ICU)
        End Get
    End Property
    <Required(ErrorMessageResourceName:="RequiredIsActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IsActive As Boolean
        Get
            Return CBool(_row.Item("IsActive"))
        End Get
        Set(ByVal Value As Boolean)
            ' Logs the old value before it is overwritten so Save can include the change in a
            ' system transaction.
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)
            _row.Item("IsActive") = Value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property
#Region " Element specific methods "
#Region " Instance management "

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.IntrusionZone.Add(_row)
    End Sub
    Protected Friend Overrides Sub Delete()
        DAL.IntrusionZone.Delete(Me._row)
        MyBase.Delete()
    End Sub
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        Dim type As Enums.SystemTransactionType = Nothing
        ' A detached row has never been added to the table, so the save counts as a creation.
        If Me._row.RowState = DataRowState.Detached Then
            type = Enums.SystemTransactionType.Created
        ElseIf Me._row.RowState = DataRowState.Deleted Then
            type = Enums.SystemTransactionType.Deleted
        Else
            type = Enums.SystemTransactionType.Updated
        End If
        ' A system transaction left by an earlier, unaccepted save is rejected first so it is not
        ' recorded alongside the new one.
        If Not _savedSystemTransaction Is Nothing Then _savedSystemTransaction.RejectChanges()
        ' PreSave adds the row to the DAL table; deleted or unchanged rows skip it.
        If Not (Me._row.RowState = DataRowState.Deleted OrElse Me._row.RowState = DataRowState.Unchanged) Then Me.PreSave()
        DAL.IntrusionZone.Save(Me._row, transaction)
        Me.SaveStatusRow(transaction)
        ' With an empty history no system transaction is written, so an unedited save leaves none
        ' to settle later.
        If Me._propertyHistory.Count > 0 Then
            Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object) From {Me}, Me._propertyHistory, Me.Parent.Parent, $"Access Control Unit: {Parent.Name}", "")
            Me._savedSystemTransaction.Save(transaction)
        End If
    End Sub
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Change events fire only when this row's original version is newer than the given
        ' maximum.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A detached row was never added to the DAL table, so there is nothing to accept there.
        If Me._row.RowState <> DataRowState.Detached Then
            DAL.IntrusionZone.AcceptChanges(Me._row)
        End If
        Me._propertyHistory.Clear()
        If Not Me._savedSystemTransaction Is Nothing Then
            Me._savedSystemTransaction.AcceptChanges()
            Me._savedSystemTransaction = Nothing
        End If
    End Sub
    Public Overrides Sub RejectChanges()
        If Not Me._row.RowState = DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' If the row is still detached after the base rejection, the zone was never saved, so
            ' listeners get ZoneRejected to discard it rather than a refresh.
            If Me._row.RowState = DataRowState.Detached Then
                RaiseEvent ZoneRejected(Me)
            Else
                Me.RaisePropertyChangedEvents()
            End If
        End If
        Me._propertyHistory.Clear()
        If Not Me._savedSystemTransaction Is Nothing Then
            Me._savedSystemTransaction.RejectChanges()
            Me._savedSystemTransaction = Nothing
        End If
    End Sub
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(IsActiveEventArgs)
    End Sub
#End Region
#Region " Comms "
    Public Function Bypass() As Guid
        ' The package Guid is returned; Guid.Empty means no package was made because the panel
        ' type differs or the database cannot connect.
        If (Me.Parent.PanelType = Enums.PanelType.DSCMaxsys Or Me.Parent.PanelType = Enums.PanelType.DMPXR550) AndAlso DAL.DbExtensions.DatabaseState.CanConnect Then
            Return Comms.CreateByPassZonePackage(Me)
        End If
        Return Guid.Empty
    End Function
    Public Function Unbypass() As Guid
        If (Me.Parent.PanelType = Enums.PanelType.DSCMaxsys Or Me.Parent.PanelType = Enums.PanelType.DMPXR550) AndAlso DAL.DbExtensions.DatabaseState.CanConnect Then
            Return Comms.CreateUnByPassZonePackage(Me)
        End If
        Return Guid.Empty
    End Function
#End Region
#End Region
End Class
