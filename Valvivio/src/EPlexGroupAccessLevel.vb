Imports System.Data.Common
Imports Valvivio.DAL

''' <summary>
''' EPlex Access Levels for volunteer access.
''' </summary>
Public Class EPlexGroupAccessLevel
    Inherits GroupAccessLevel
    Implements IEquatable(Of EPlexGroupAccessLevel)

#Region "Fields"

    Private _ePlexDoor As EPlexDoor
    Private _ePlexDoorID As Guid
    Private _groupID As Guid
    Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Properties"

    Public Overloads Property EPlexDoor As EPlexDoor
        Get
            ' The door is resolved lazily from the door ID stored in the row, by searching the
            ' site's door groups for one that has it assigned.
            If _ePlexDoor Is Nothing Then
                'Find the door group that holds the door
                'If it is not found, refresh the door groups of the site and try again.

                Dim dg = (From j As DoorGroup In CType(Parent, Site).DoorGroups
                          Where (From i As EPlexDoor In j.AssignedDoors Where i.ID = _row("EPlexDoor_ID")).FirstOrDefault IsNot Nothing).FirstOrDefault
                If dg Is Nothing Then
                    ' The site's door groups are refreshed once, then the search is retried. If
                    ' the door is still not found, an ArgumentException is thrown.
                    CType(Parent, Site).DoorGroups.Refresh(True, Nothing)
                    dg = (From j As DoorGroup In CType(Parent, Site).DoorGroups
                          Where (From i As EPlexDoor In j.AssignedDoors Where i.ID = _row("EPlexDoor_ID")).FirstOrDefault IsNot Nothing).FirstOrDefault
                End If

                If dg IsNot Nothing Then
                    _ePlexDoor = (From i As EPlexDoor In dg.AssignedDoors Where i.ID = _row("EPlexDoor_ID")).First
                Else
                    Throw New ArgumentException(Utils.GetResource("EPlexDoorNotFound"))
                End If
            End If
            Return _ePlexDoor
        End Get
        Private Set(door As EPlexDoor)
            _ePlexDoor = door
            ' The door ID is kept in the row so it is written out on Save.
            _row("EPlexDoor_ID") = door.ID
        End Set
    End Property

    'ID coming from the database for this EPlex Access Level
    Friend ReadOnly Property EPlexDoorID As Guid
        Get
            Return _row.Field(Of Guid)("EPlexDoor_ID")
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region

#Region "Constructor"
    Protected Friend Sub New(ByVal row As DataRow, parent As Site)
        MyBase.New(row, parent)
        ' The IDs are cached so Equals and GetHashCode do not depend on reading the row.
        _ePlexDoorID = _row("EPlexDoor_ID")
        _groupID = _row("Group_ID")
    End Sub

    ''' <summary>
    ''' Creates a new item and inserts it into the DataTable.
    ''' </summary>
    Protected Friend Sub New(ePlexDoor As EPlexDoor, group As Group, parent As Site)
        MyBase.New(DAL.EPlexGroupAccessLevel.Create(), parent)

        Me.EPlexDoor = ePlexDoor
        Me.Group = group
        ' New access levels start with the NotApplicable timezone.
        Me.TimeZone = TimeZone.NotApplicable

        _ePlexDoorID = ePlexDoor.ID
        _groupID = group.ID

        _row("Site_ID") = parent.ID
    End Sub

#End Region

    Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
        Delete()
        ' The caller collects the rows and saves them in one batch.
        rowsToDelete.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.EPlexGroupAccessLevel.Delete(_row)
    End Sub

    Friend Overloads Sub Save(transaction As DbTransaction)
        DAL.EPlexGroupAccessLevel.Save({_row}, transaction)
    End Sub

    Friend Sub SystemLogging(transaction As DbTransaction)
        Dim transactionType As Enums.SystemTransactionType = Nothing
        ' A detached or newly added row has not yet been saved, so it is logged as Created.
        If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' An audit record is written only when properties have changed. Its description is "group
        ' - door".
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, CType(Parent, Site), "", Group.Name & " - " & EPlexDoor.Name)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Call this after a successful save to commit the audit record along with the row.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' This discards the audit record that is pending from SystemLogging.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

#Region "Equality Functions"

    ''' <summary>
    ''' Test for equality by comparing the ePlex Door ID and Group first
    ''' </summary>
    Public Overloads Function Equals(other As EPlexGroupAccessLevel) As Boolean Implements IEquatable(Of EPlexGroupAccessLevel).Equals
        ' Two instances for the same door and group are equal even if they are different objects.
        If other Is Nothing Then Return False
        Return _ePlexDoorID = other._ePlexDoorID AndAlso _groupID = other._groupID
    End Function

    ''' <summary>
    ''' Test for equality with another item by comparing the ePlex Door ID and Group.
    ''' </summary>
    Public Overrides Function Equals(other As Base) As Boolean
        If TypeOf other IsNot EPlexGroupAccessLevel Then Return False
        Return Equals(CType(other, EPlexGroupAccessLevel))
    End Function

    ''' <summary>
    ''' You are never able to compare an EPlexGroupAccessLevel with a guid.
    ''' </summary>
    Public Overrides Function Equals(other As Guid) As Boolean
        ' An access level has no single identifying Guid.
        Return False
    End Function

    ''' <summary>
    ''' Test for equality by comparing the ePlex Door ID and Group first
    ''' </summary>
    Public Overrides Function Equals(other As Object) As Boolean
        If TypeOf other IsNot EPlexGroupAccessLevel Then Return False
        Return Equals(CType(other, EPlexGroupAccessLevel))
    End Function

    ''' <summary>
    ''' Hash code created by combining the hash codes of the guids.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' When the row has no default version, for example after deletion, the hash becomes 0, so
        ' remove the item from hashed collections before deleting it.
        If Not _row.HasVersion(DataRowVersion.Default) Then Return 0
        ' XOR of the two cached IDs, which matches Equals.
        Return _ePlexDoorID.GetHashCode Xor _groupID.GetHashCode
    End Function

    ''' <summary>
    ''' Returns true if both operands have the same ePlex Door ID and Group (as opposed to a reference to the same object).
    ''' </summary>
    Public Shared Operator =(base1 As EPlexGroupAccessLevel, base2 As EPlexGroupAccessLevel) As Boolean
        ' The left operand must not be Nothing.
        Return base1.Equals(base2)
    End Operator
    ''' <summary>
    ''' Returns true if the operands do not have the same ePlex Door ID and Group (as opposed to a reference to the same object).
    ''' </summary>
    Public Shared Operator <>(base1 As EPlexGroupAccessLevel, base2 As EPlexGroupAccessLevel) As Boolean
        Return Not base1.Equals(base2)
    End Operator

#End Region

End Class
