' Represents one link between a reader and a group at a site, kept in a DataRow held by the base
' class. A row is either loaded from storage or created through DAL.DoorGroupAccessLevel.Create,
' and saves and deletes pass that row to the same DAL. Auditing takes two steps: SystemLogging
' writes a system transaction inside the caller's database transaction when property history
' exists. SystemLoggingAccept or SystemLoggingReject then settles or discards that pending record
' and clears the history. Equality rests on the reader and group IDs captured at construction.
Imports System.Data.SqlTypes
Imports System.Runtime.Serialization
Imports Valvivio.Enums

<DataContract()>
Public Class DoorGroupAccessLevel
  Inherits GroupAccessLevel
  Implements IEquatable(Of DoorGroupAccessLevel)

#Region "Fields"

  Private _reader As Reader
  Private _readerID As Guid
  Private _groupID As Guid
  Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Constructors"

  Protected Friend Sub New(row As DataRow, parent As Site)
    MyBase.New(row, parent)
    ' Equality and hashing use these cached IDs, not later values read from the row.
    _readerID = CType(_row("Reader_ID"), Guid)
    _groupID = CType(_row("Group_ID"), Guid)
  End Sub

  Protected Friend Sub New(reader As Reader, group As Group, parent As Site)
    MyBase.New(DAL.DoorGroupAccessLevel.Create, parent)
    ' The Reader setter also writes Reader_ID into the new row.
    Me.Reader = reader
    Me.Group = group
    Me.TimeZone = parent.DefaultTimeZone
    _readerID = reader.ID
    _groupID = group.ID
    _row("Site_ID") = parent.ID
  End Sub

#End Region

#Region "Properties"

  <DataMember(Name:="Reader")>
  Public Property Reader As Reader
      Get
        ' The reader is resolved lazily by finding the site's ACU panel whose readers include the
        ' row's Reader_ID.
        If _reader Is Nothing Then
          '
          ' Try querying from a cached ACU
          '
          Dim acuPanel = CType(Parent, Site).Panels.OfType(Of ACU).FirstOrDefault(Function(candidate) candidate.Readers.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Reader_ID"))) IsNot Nothing)
          '
          ' If that doesn't work, force a cache refresh and try again
          '
          If acuPanel Is Nothing Then
            ' Only one forced refresh is tried, and an ArgumentException follows if the second
            ' search also fails.
            CType(Parent, Site).Panels.Refresh(True, True)
            acuPanel = CType(Parent, Site).Panels.OfType(Of ACU).FirstOrDefault(Function(candidate) candidate.Readers.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Reader_ID"))) IsNot Nothing)
          End If
          '
          ' Save the reader if we found it
          '
          If acuPanel IsNot Nothing Then
            ' First cannot come up empty here, because the panel was chosen for holding a matching
            ' reader.
            _reader = acuPanel.Readers.First(Function(x) Object.Equals(x.ID, _row("Reader_ID")))
          Else
            Throw New ArgumentException(GetResource("ReadersACUNotFound"))
          End If
        End If
        Return _reader
      End Get
      Private Set(value As Reader)
        _reader = value
        _row("Reader_ID") = value.ID
      End Set
  End Property

  Friend ReadOnly Property ReaderID As Guid
    Get
      ' This reads the row's current value, not the cached _readerID.
      Return _row.Field(Of Guid)("Reader_ID")
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Handles resource level delete functionality
  ''' </summary>
  Protected Friend Overrides Sub Delete()
    DAL.DoorGroupAccessLevel.Delete(_row)
  End Sub

  ''' <summary>
  ''' Handles PanelStoredConfiguration calling through to DAL
  ''' </summary>
  Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
    Delete()
    ' The caller gets the row back so it can process all collected deletions together.
    rowsToDelete.Add(_row)
  End Sub


  Friend Sub Save(transaction As DbTransaction)
      ' The row is wrapped in an array because the DAL save takes a set of rows.
      DAL.DoorGroupAccessLevel.Save({_row}, transaction)
  End Sub

  Friend Sub SystemLogging(transaction As DbTransaction)
    Dim operation As SystemTransactionType = Nothing
    ' A detached row was never added to a table, and an added row was never saved, so logging
    ' either records a creation.
    If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
      operation = SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      operation = SystemTransactionType.Deleted
    Else
      operation = SystemTransactionType.Updated
    End If

    ' With no recorded history nothing is logged, so accept or reject later only clears the
    ' history.
    If _propertyHistory.Count > 0 Then
      ' The description joins the names, for example "Staff - Front Door", and reading Reader may
      ' trigger the panel lookup.
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(operation, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site), "", Group.Name & " - " & Reader.Name)
      _savedSystemTransaction.Save(transaction)
    End If
  End Sub

  Friend Sub SystemLoggingAccept()
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      ' This call follows a committed transaction, so the pending audit record is kept.
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Friend Sub SystemLoggingReject()
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      ' This call follows a rolled-back transaction, so the pending audit record is discarded.
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

#End Region

#Region "IEquatable"

  Public Overloads Function Equals(other As DoorGroupAccessLevel) As Boolean Implements IEquatable(Of DoorGroupAccessLevel).Equals
    If other Is Nothing Then
      Return False
    End If
    ' Two instances with the same reader and group are equal even if their rows are different
    ' objects.
    Return (_readerID.Equals(other._readerID) AndAlso _groupID.Equals(other._groupID))
  End Function

  Public Overrides Function Equals(other As Base) As Boolean
    Return TypeOf other Is DoorGroupAccessLevel AndAlso Equals(CType(other, DoorGroupAccessLevel))
  End Function

  Public Overrides Function Equals(other As Guid) As Boolean
    ' An access level has no single ID of its own, so it never equals a Guid.
    Return False
  End Function

  Public Overrides Function Equals(other As Object) As Boolean
    Return TypeOf other Is DoorGroupAccessLevel AndAlso Equals(CType(other, DoorGroupAccessLevel))
  End Function

  Public Overrides Function GetHashCode() As Integer
    ' A row without a default version hashes to 0; otherwise the two IDs are combined with XOR.
    Return If(_row.HasVersion(DataRowVersion.[Default]), _readerID.GetHashCode() Xor _groupID.GetHashCode(), 0)
  End Function

  Public Overloads Shared Operator =(base1 As DoorGroupAccessLevel, base2 As DoorGroupAccessLevel) As Boolean
    Return base1.Equals(base2)
  End Operator

  Public Overloads Shared Operator <>(base1 As DoorGroupAccessLevel, base2 As DoorGroupAccessLevel) As Boolean
    Return Not base1.Equals(base2)
  End Operator

#End Region

End Class
