''' <summary>
''' Represents one access-level entry that pairs a BestDoor with a Group on a Site. It is backed by
''' a DataRow whose BestDoor_ID, Group_ID and Site_ID columns it reads and writes. The door object
''' is resolved lazily from the parent Site's door groups, with one refresh if no match is found.
''' Saving and deleting go through DAL.BestGroupAccessLevel. SystemLogging runs inside the caller's
''' transaction, followed by SystemLoggingAccept or SystemLoggingReject. Equality and hashing use
''' the door and group IDs captured at construction.
''' </summary>
Public Class BestGroupAccessLevel
  Inherits GroupAccessLevel
  Implements IEquatable(Of BestGroupAccessLevel)

#Region "Private Fields"

  Private _bestDoor As BestDoor
  Private _bestDoorID As Guid
  Private _groupID As Guid

#End Region 'Private Fields

#Region "Public Properties"

  Public Property BestDoor() As BestDoor
    Get

      ' BestDoor is not allocated from initial synchronization.
      If _bestDoor Is Nothing Then
        ' Finds the first BestDoorGroup on the parent Site with an assigned door whose ID matches
        ' the row's BestDoor_ID.
        Dim bestDoorGroup As BestDoorGroup = ((CType(MyBase.Parent, Site)).BestDoorGroups.FirstOrDefault(Function(dg) dg.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("BestDoor_ID"))) IsNot Nothing))
        If bestDoorGroup Is Nothing Then
          ' try refrshing the objects
          CType(MyBase.Parent, Site).DoorGroups.Refresh(True, Nothing)
          bestDoorGroup = ((CType(MyBase.Parent, Site)).BestDoorGroups.FirstOrDefault(Function(dg) dg.AssignedDoors.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("BestDoor_ID"))) IsNot Nothing))
        End If
        If bestDoorGroup IsNot Nothing Then
          _bestDoor = bestDoorGroup.AssignedDoors.First(Function(x) Object.Equals(x.ID, _row("BestDoor_ID")))
        Else
          Throw New ArgumentException(Utils.GetResource("BestDoorNotFound"))
        End If
      End If
      Return _bestDoor
    End Get
    Private Set(ByVal value As BestDoor)
      _bestDoor = value
      ' Writes the ID into the row as well, so the cached door and the BestDoor_ID column stay in
      ' step.
      _row("BestDoor_ID") = value.ID
    End Set
  End Property

  Friend ReadOnly Property BestDoorID As Guid
    Get
      ' Reads the column directly, so it follows later row changes, unlike _bestDoorID, which is
      ' fixed in the constructor.
      Return _row.Field(Of Guid)("BestDoor_ID")
    End Get
  End Property

#End Region 'Public Properties

  Public Overrides ReadOnly Property WasModified() As Boolean
    Get
      ' Any row state other than Unchanged counts as modified, including Added, Deleted and
      ' Detached.
      Return _row.RowState <> DataRowState.Unchanged
    End Get
  End Property

#Region "Constructor"

  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
    MyBase.New(row, parent)

    ' These IDs are cached once, and Equals and GetHashCode rely on them.
    Me._bestDoorID = CType(_row("BestDoor_ID"), Guid)
    Me._groupID = CType(_row("Group_ID"), Guid)

  End Sub

  Protected Friend Sub New(ByVal bestDoor As BestDoor, ByVal group As Group, ByVal parent As Site)
    ' Starts from a fresh row supplied by the DAL, so the door, group, time zone and Site_ID must
    ' all be filled in here.
    MyBase.New(DAL.BestGroupAccessLevel.Create(), parent)

    Me.BestDoor = bestDoor
    Me.Group = group
    Me.TimeZone = TimeZone.NotApplicable
    _bestDoorID = bestDoor.ID
    _groupID = group.ID

    _row("Site_ID") = parent.ID
  End Sub

#End Region 'Constructor

#Region "Protected Friend Methods"

#Region "Save/Delete"

  Protected Friend Overrides Sub Delete()
    DAL.BestGroupAccessLevel.Delete(_row)
  End Sub

  Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
    Delete()
    ' The row is handed to the caller's list after the DAL delete step has run on it.
    rowsToDelete.Add(_row)
  End Sub

  Friend Sub Save(transaction As DbTransaction)
    ' Saves only this entry's row, within the caller's transaction.
    DAL.BestGroupAccessLevel.Save({_row}, transaction)
  End Sub

#End Region 'Save/Delete

#Region "System Logging"

  Private _savedSystemTransaction As SystemTransaction = Nothing

  Friend Sub SystemLogging(ByVal transaction As DbTransaction)

    Dim type As Enums.SystemTransactionType = New Enums.SystemTransactionType()

    ' The row state picks the log type, so this must run before the row changes are accepted. A
    ' row not yet in a table or not yet saved is logged as Created, and an unchanged row as
    ' Updated.
    If (_row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added) Then
      type = Enums.SystemTransactionType.Created
    ElseIf (_row.RowState = DataRowState.Deleted) Then
      type = Enums.SystemTransactionType.Deleted
    Else
      type = Enums.SystemTransactionType.Updated
    End If

    ' A log entry is written only when property history exists. Its text joins the two names, for
    ' example "Group A - Door 1", and reading BestDoor here may trigger the lookup above.
    If (_propertyHistory.Count > 0) Then
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object) From {Me}, _propertyHistory, CType(Parent, Site), "", Group.Name + " - " + BestDoor.Name)
      _savedSystemTransaction.Save(transaction)
    End If
  End Sub

  Friend Sub SystemLoggingAccept()
    ' History is cleared even when nothing was logged, so the next save starts empty.
    _propertyHistory.Clear()

    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Friend Sub SystemLoggingReject()
    _propertyHistory.Clear()

    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

#End Region 'System Logging

#End Region 'Protected Friend Methods

#Region "IEquatable"

  Public Overloads Function Equals(other As BestGroupAccessLevel) As Boolean Implements IEquatable(Of BestGroupAccessLevel).Equals
    If other Is Nothing Then Return False

    Return Object.Equals(_bestDoorID, other._bestDoorID) _
      AndAlso Object.Equals(_groupID, other._groupID)
  End Function

  Public Overrides Overloads Function Equals(other As Base) As Boolean
    ' Only another BestGroupAccessLevel can compare equal.
    If TypeOf other Is BestGroupAccessLevel Then
      Return Equals(CType(other, BestGroupAccessLevel))
    End If
    Return False
  End Function

  Public Overrides Overloads Function Equals(other As Guid) As Boolean
    ' Identity here is a door/group ID pair, so a single Guid never matches.
    Return False
  End Function

  Public Overrides Overloads Function Equals(other As Object) As Boolean
    If TypeOf other Is BestGroupAccessLevel Then
      Return Equals(CType(other, BestGroupAccessLevel))
    End If
    Return False
  End Function

  Public Overrides Function GetHashCode() As Integer

    ' A row without a default version, such as a deleted one, hashes to 0.
    If Not _row.HasVersion(DataRowVersion.Default) Then
      Return 0
    End If

    ' Combines the same two IDs that Equals compares, so equal entries hash alike.
    Return _bestDoorID.GetHashCode() Xor _groupID.GetHashCode()
  End Function

  Public Shared Operator =(base1 As BestGroupAccessLevel, base2 As BestGroupAccessLevel) As Boolean
    ' Both operators delegate to the typed Equals on the left operand.
    Return base1.Equals(base2)
  End Operator

  Public Shared Operator <>(base1 As BestGroupAccessLevel, base2 As BestGroupAccessLevel) As Boolean
    Return Not base1.Equals(base2)
  End Operator

#End Region 'IEquatable

End Class
