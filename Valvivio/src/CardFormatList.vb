' Holds card formats as an observable collection in one of two modes. With no parent it is the
' global list, loaded from DAL.CardFormat. With a BestDoorGroup parent it holds that group's
' assignments, loaded from the join table. Add and Remove only record pending rows in
' addedCardFormatRows and deletedCardFormatRows. Save writes those rows, and for groups also audit
' system transactions, inside one DbTransaction. AcceptChanges then clears the pending state, or
' RejectChanges restores the collection. DAL row events and a timer-driven Refresh keep the items
' in step with rows changed elsewhere, and role checks use the current thread principal.
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Security

Imports Valvivio.Enums
Imports Valvivio.HelperClasses
Imports Valvivio.HelperClasses.MTObservableCollection(Of Valvivio.CardFormat)

Public Class CardFormatList
  Inherits MTObservableCollection(Of CardFormat)

  ''' <summary>
  ''' Assignment limits enforced by Add for a G-series group; the V-series limit below works the
  ''' same way.
  ''' </summary>
  Private Const MaxGSeriesCardFormats As Integer = 2
  Private Const MaxVSeriesCardFormats As Integer = 8

  ''' <summary>
  ''' Each format added since the last accept, mapped to its backing row: the format's own row in
  ''' global mode, or a found or newly created join row in group mode.
  ''' </summary>
  Private addedCardFormatRows As New Dictionary(Of CardFormat, DataRow)
  ''' <summary>
  ''' Each format removed since the last accept, mapped to the row to delete; in group mode this is
  ''' the join row.
  ''' </summary>
  Private deletedCardFormatRows As New Dictionary(Of CardFormat, DataRow)
  Private _parent As BestDoorGroup = Nothing
  Private deletedItems As New List(Of CardFormat)
  ''' <summary>
  ''' Audit entries saved during the current Save, accepted or rejected together with the list.
  ''' </summary>
  Private _systemTransactions As New SystemTransactionList

  ''' <summary>
  ''' Unassigned and Assigned audit entries, each created once per pending batch and reused by a
  ''' retried Save until AcceptChanges or RejectChanges sets it to Nothing.
  ''' </summary>
  Private _deletedSystemTransaction As SystemTransaction
  Private _addedSystemTransaction As SystemTransaction

  Private _refreshTimer As Timers.Timer
  ''' <summary>
  ''' Creates the timer on first access, with the interval from ApplicationSettings.RefreshTime and
  ''' AutoRefresh as its handler; both constructors start it.
  ''' </summary>
  Private ReadOnly Property RefreshTimer As Timers.Timer
    Get
      If _refreshTimer Is Nothing Then
        _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
        AddHandler _refreshTimer.Elapsed, New Timers.ElapsedEventHandler(AddressOf AutoRefresh)
      End If

      Return _refreshTimer
    End Get
  End Property

  ''' <summary>
  ''' True if any item reports edits or any add or remove is pending; the loop stops at the first
  ''' modified item.
  ''' </summary>
  Public ReadOnly Property WasModified As Boolean
    Get
      Dim modifiedCardFormatFound As Boolean = False
      For Each cf In Items
        If cf.WasModified Then
          modifiedCardFormatFound = True
          Exit For
        End If
      Next

      If Not modifiedCardFormatFound Then
        modifiedCardFormatFound = addedCardFormatRows.Count > 0 Or deletedCardFormatRows.Count > 0
      End If

      Return modifiedCardFormatFound
    End Get
  End Property

  Public ReadOnly Property Parent As BestDoorGroup
    Get
      Return _parent
    End Get
  End Property

  ''' <summary>
  ''' Global mode: subscribes to DAL add and remove events so formats created or deleted elsewhere
  ''' show up here, and hooks each item's rejection event so the item leaves the collection when
  ''' rejected.
  ''' </summary>
  Protected Friend Sub New()
    MyBase.New(DAL.CardFormat.GetCardFormats())
    AddHandler ValviVio.DAL.CardFormat.CardFormatRemoved, AddressOf CardFormatRemoved
    AddHandler ValviVio.DAL.CardFormat.CardFormatAdded, AddressOf CardFormatAdded

    RefreshTimer.Start()

    For Each cf As CardFormat In Items
      AddHandler cf.CardFormatRejected, AddressOf CardFormatRejected
    Next
  End Sub

  ''' <summary>
  ''' Group mode: loads only the formats joined to this group and follows join-row events, which the
  ''' handlers filter by group ID.
  ''' </summary>
  Protected Friend Sub New(ByVal bestDoorGroup As BestDoorGroup)
    MyBase.New(DAL.JoinBestDoorGroupCardFormats.GetBestDoorGroupCardFormats(bestDoorGroup))
    _parent = bestDoorGroup

    AddHandler ValviVio.DAL.JoinBestDoorGroupCardFormats.BestDoorGroupCardFormatRemoved, AddressOf BestDoorGroupCardFormatRemoved
    AddHandler ValviVio.DAL.JoinBestDoorGroupCardFormats.BestDoorGroupCardFormatAdded, AddressOf BestDoorGroupCardFormatAdded

    For Each cf As CardFormat In Items
      AddHandler cf.CardFormatRejected, AddressOf CardFormatRejected
    Next

    RefreshTimer.Start()
  End Sub

  ''' <summary>
  ''' Does nothing when the database is marked unreachable. A failed open is logged and sets
  ''' CanConnect to False, then returns without throwing.
  ''' </summary>
  Public Sub Save()
    If DAL.DbExtensions.DatabaseState.CanConnect Then
      Dim validationErrors As New List(Of ValvivioValidationError)
      If Not Validate(validationErrors) Then
        Throw New ValvivioValidationException(validationErrors)
      End If

      Dim saved As Boolean = False
      Using conn As DbConnection = DAL.Common.GetNewConnection()
        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DAL.DbExtensions.DatabaseState.CanConnect = False
          Return
        End Try
        Using tran As DbTransaction = conn.BeginTransaction
          Try
            ' Save(tran) does all the writes and does not commit. On any exception the transaction
            ' rolls back and the pending dictionaries stay filled, so the user can save again or
            ' call RejectChanges.
            Save(tran)
            tran.Commit()
            saved = True
          Catch ex As DBConcurrencyException
            tran.Rollback()
            Throw New ValvivioConcurrencyException()
          Catch ex As InvalidOperationException
            tran.Rollback()
            Throw ex
          Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            tran.Rollback()
            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
          End Try
        End Using
      End Using
      ' Set only after Commit, so a failed save never accepts changes or refreshes.
      If saved Then
        AcceptChanges()
        Refresh()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Writes pending changes into a caller's transaction without committing or accepting them; the
  ''' caller does both. Requires a ValvivioPrincipal, with Master for the global list or
  ''' Edit-Hardware for a group list.
  ''' </summary>
  Friend Sub Save(ByVal transaction As DbTransaction)
    If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
      Throw New SecurityException()
    End If

    If _parent Is Nothing Then
      If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then
        Throw New SecurityException()
      End If
    Else
      If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware") Then
        Throw New SecurityException()
      End If
    End If

    Dim validationErrors As New List(Of ValvivioValidationError)
    If Not Validate(validationErrors) Then
      Throw New ValvivioValidationException(validationErrors)
    End If

    ' The added-assignment transaction is kept until AcceptChanges, so on a retried save its
    ' pending changes are rejected before it is queued again.
    If Not _addedSystemTransaction Is Nothing Then
      _addedSystemTransaction.RejectChanges()
    End If

    ' Audit entries are re-collected on each attempt, so a retried save does not accept entries
    ' from an earlier attempt twice.
    _systemTransactions.Clear()

    Dim cardFormatList As New List(Of CardFormat)
    ' Deletions are written before additions. In group mode an Unassigned audit entry naming the
    ' group and every removed format is saved, then the join rows are deleted and saved as one
    ' batch. In global mode each format is marked deleted and saved on its own.
    If deletedCardFormatRows.Count > 0 Then
      If Not _parent Is Nothing Then
        Dim description As New Text.StringBuilder
        description.Append($"Best Door Group ({Parent}) was unassigned card format(s):{Environment.NewLine}")
        For Each kvp In deletedCardFormatRows
          cardFormatList.Add(kvp.Key)
          description.AppendLine($"{kvp.Key.ToString}")
        Next

        If _deletedSystemTransaction Is Nothing Then
          Dim associatedObjects As New List(Of Object)
          associatedObjects.Add(_parent)
          associatedObjects.AddRange(cardFormatList)
          _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Unassigned, associatedObjects, Nothing, _parent.Parent, description.ToString, "")
        End If
        _deletedSystemTransaction.Save(transaction)
        ' The list is reused by the additions block below, so it is emptied here.
        cardFormatList.Clear()
      End If

      For Each cardFormat In deletedCardFormatRows.Keys
        If Not _parent Is Nothing Then
          DAL.JoinBestDoorGroupCardFormats.Delete(deletedCardFormatRows(cardFormat))
        Else
          cardFormat.Delete()
          cardFormat.Save(transaction)
        End If
      Next
      If Not _parent Is Nothing Then
        DAL.JoinBestDoorGroupCardFormats.Save(deletedCardFormatRows.Values.ToArray, transaction)
      End If
    End If

    ' Mirrors the deletion block with an Assigned audit entry. Each pending join row goes to the
    ' DAL Add before the batch save.
    If addedCardFormatRows.Count > 0 Then
      If Not _parent Is Nothing Then
        Dim desc As New Text.StringBuilder
        desc.Append($"Best Door Group ({Parent}) was assigned card format(s):{Environment.NewLine}")

        For Each cf As CardFormat In addedCardFormatRows.Keys
          cardFormatList.Add(cf)
          desc.AppendLine($"{cf.ToString}")
        Next

        If _addedSystemTransaction Is Nothing Then
          Dim associatedObjects As New List(Of Object)
          associatedObjects.Add(_parent)
          associatedObjects.AddRange(cardFormatList)
          _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Assigned, associatedObjects, Nothing, _parent.Parent, desc.ToString, "")
        End If
        cardFormatList.Clear()
        _addedSystemTransaction.Save(transaction)
        ' Queued so that AcceptChanges or RejectChanges on _systemTransactions covers this entry
        ' as well.
        _systemTransactions.Add(_addedSystemTransaction)
      End If

      For Each kvp In addedCardFormatRows
        If Not _parent Is Nothing Then
          DAL.JoinBestDoorGroupCardFormats.Add(kvp.Value)
        End If
      Next
      If Not _parent Is Nothing Then
        DAL.JoinBestDoorGroupCardFormats.Save(addedCardFormatRows.Values.ToArray, transaction)
      End If
    End If

    ' In global mode every item is saved, which also writes field edits on formats that were
    ' neither added nor removed.
    If _parent Is Nothing Then
      For Each cf In Items
        cf.Save(transaction)
      Next
    End If
  End Sub

  ''' <summary>
  ''' Call only after a commit. Global mode accepts each format and unhooks the rejection handler
  ''' from newly added ones. Group mode accepts the join rows and raises row-added events for the
  ''' additions, before the dictionaries are cleared.
  ''' </summary>
  Friend Sub AcceptChanges()
    If _parent Is Nothing Then
      For Each kvp As KeyValuePair(Of CardFormat, DataRow) In deletedCardFormatRows
        kvp.Key.AcceptChanges()
      Next

      For Each kvp As KeyValuePair(Of CardFormat, DataRow) In addedCardFormatRows
        kvp.Key.AcceptChanges()
        RemoveHandler kvp.Key.CardFormatRejected, AddressOf CardFormatRejected
      Next

      For Each cf In Items
        cf.AcceptChanges()
      Next
    Else

      If deletedCardFormatRows.Count > 0 Then
        DAL.JoinBestDoorGroupCardFormats.AcceptChanges(deletedCardFormatRows.Values.ToArray)
      End If

      If addedCardFormatRows.Count > 0 Then
        DAL.JoinBestDoorGroupCardFormats.AcceptChanges(addedCardFormatRows.Values.ToArray)
        DAL.JoinBestDoorGroupCardFormats.RaiseEventsForRowsAdded(addedCardFormatRows.Values.ToArray)
      End If

    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If
    ' This entry was accepted through _systemTransactions, so only the reference is dropped here.
    _addedSystemTransaction = Nothing

    If Not _systemTransactions Is Nothing Then
      _systemTransactions.AcceptChanges()
      _systemTransactions.Clear()
    End If

    addedCardFormatRows.Clear()
    deletedCardFormatRows.Clear()
  End Sub

  ''' <summary>
  ''' Undoes pending work: added formats leave the collection and removed ones return. The global
  ''' list rejects each format itself, while a group rejects its join rows. Audit entries are
  ''' rejected, and all pending state is cleared.
  ''' </summary>
  Public Sub RejectChanges()
    For Each cf In addedCardFormatRows.Keys
      If _parent Is Nothing Then
        cf.RejectChanges()
      Else
        ' A row no longer in its table throws RowNotInTableException here; it is ignored so the
        ' remaining entries are still undone.
        Try
          addedCardFormatRows(cf).RejectChanges()
        Catch ex As RowNotInTableException
        End Try
      End If
      MyBase.Remove(cf)
    Next

    For Each cf In deletedCardFormatRows.Keys
      If _parent Is Nothing Then
        cf.RejectChanges()
      Else
        deletedCardFormatRows(cf).RejectChanges()
      End If
      MyBase.Add(cf)
    Next

    If _parent Is Nothing Then
      ' Works on a snapshot, because the CardFormatRejected handler removes items from the
      ' collection.
      For Each cf In Items.ToArray
        cf.RejectChanges()
      Next
    End If

    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If

    If Not _systemTransactions Is Nothing Then
      _systemTransactions.RejectChanges()
      _systemTransactions.Clear()
    End If
    _addedSystemTransaction = Nothing

    addedCardFormatRows.Clear()
    deletedCardFormatRows.Clear()
  End Sub

  ''' <summary>
  ''' With keepChanges, which the timer uses, the IDs of modified formats are collected and their
  ''' edits applied before Populate re-reads the database. Each item then runs CheckForChanges.
  ''' Group mode repopulates only this group's join rows.
  ''' </summary>
  Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
    If _parent Is Nothing Then
      Dim changedCardFormatIDs As New List(Of Guid)

      If keepChanges Then
        For Each cf In Items
          If cf.WasModified Then
            changedCardFormatIDs.Add(cf.ID)
            cf.ApplyUserChanges()
          End If
        Next
      End If

      DAL.CardFormat.Populate(keepChanges, changedCardFormatIDs)
      For Each item As CardFormat In Items
        item.CheckForChanges()
      Next
    Else
      DAL.JoinBestDoorGroupCardFormats.Populate(_parent.ID, keepChanges, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Only the global list validates, and only modified formats, so a group list always returns
  ''' True. Errors go into the caller's list; passing Nothing uses a throwaway list, so only the
  ''' Boolean result is seen.
  ''' </summary>
  Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
    If validationErrors Is Nothing Then
      validationErrors = New List(Of ValvivioValidationError)
    End If

    If _parent Is Nothing Then
      For Each cf As CardFormat In Items
        If cf.WasModified Then
          cf.Validate(validationErrors)
        End If
      Next
    End If

    Return validationErrors.Count = 0
  End Function

  ''' <summary>
  ''' Master only. Builds the choice table from the default Wiegand formats and inserts a
  ''' magnetic-stripe row at index 0 with ID Guid.Empty.
  ''' </summary>
  Public Shared Function GetCardFormatOptions() As DataTable

    If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
      Throw New SecurityException()
    End If

    If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") Then
      Throw New SecurityException()
    End If

    Dim dt As DataTable = DAL.DefaultWiegandCardFormats.GetDefaultWeigandCardFormats()

    If dt IsNot Nothing Then

      Dim ABAFormat As DataRow = dt.NewRow
      ABAFormat("ID") = Guid.Empty
      ABAFormat("Name") = GetEnumResource("MagneticStripeFormat")
      ABAFormat("Valvivio_Enum") = -1 ' -1 is ABA, 0 is Custom Wiegand
      dt.Rows.InsertAt(ABAFormat, 0)


      For Each row As Object In dt.Rows
        ' DBNull counts as -1. Only positive values get a localized enum name, so the inserted row
        ' (-1) and a Custom Wiegand row (0) keep their names.
        Dim enumVal As Integer = If(IsDBNull(row("Valvivio_Enum")), -1, row("Valvivio_Enum"))

        If enumVal > 0 Then
          Dim cardFormatEnum As CredentialType = CType(enumVal, CredentialType)
          Dim resource As String = cardFormatEnum.ToString
          row("Name") = GetEnumResource(resource)
        End If
      Next
    End If

    Return dt
  End Function

  ''' <summary>
  ''' Group mode only. Deletes the join row of every current assignment in the DataTable at once and
  ''' records it for Save, but the items stay in the collection.
  ''' </summary>
  Friend Sub DeleteAllItems()
    If Not _parent Is Nothing Then
      If TypeOf _parent Is BestDoorGroup Then
        For Each cf As CardFormat In Items
          Dim row = DAL.JoinBestDoorGroupCardFormats.Find(_parent.ID, cf.ID)
          If Not row Is Nothing Then
            DAL.JoinBestDoorGroupCardFormats.Delete(row)
            deletedCardFormatRows.Add(cf, row)
          End If
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Runs on a timer thread. It keeps unsaved edits and re-reads the interval each tick, so a
  ''' changed RefreshTime applies from the next tick.
  ''' </summary>
  Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)
    Refresh(True)
    RefreshTimer.Interval = ApplicationSettings.RefreshTime
  End Sub

  Private Sub CardFormatAdded(row As DataRow, e As EventArgs)
    MyBase.Add(New CardFormat(row))
  End Sub

  ''' <summary>
  ''' Matches by ID; an ID not in the collection is ignored.
  ''' </summary>
  Private Sub CardFormatRemoved(sender As Guid, e As EventArgs)
    Dim index = Items.ToList.FindIndex(Function(x) Equals(x.ID, sender))
    If index >= 0 Then
      Me.RemoveAt(index)
    End If
  End Sub

  ''' <summary>
  ''' Ignores events for other groups. A format not in the collection may be pending deletion; since
  ''' its row is already gone, that pending entry is dropped. Otherwise any pending add is dropped
  ''' and the format is removed.
  ''' </summary>
  Private Sub BestDoorGroupCardFormatRemoved(parent_ID As Guid, cardFormat_ID As Guid)
    If Not _parent Is Nothing AndAlso Equals(_parent.ID, parent_ID) Then
      Dim cf As CardFormat = Items.FirstOrDefault(Function(x) Equals(x.ID, cardFormat_ID))
      If cf Is Nothing Then
        cf = deletedCardFormatRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, cardFormat_ID))
        If cf IsNot Nothing AndAlso deletedCardFormatRows.ContainsKey(cf) Then
          deletedCardFormatRows.Remove(cf)
        End If
      Else
        If addedCardFormatRows.ContainsKey(cf) Then
          addedCardFormatRows.Remove(cf)
        End If
        MyBase.Remove(cf)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Looks the ID up in ApplicationSettings.CardFormats, so the item is the same instance as in
  ''' that list. Any pending add or delete is cancelled, rejecting its row unless Detached, and the
  ''' format is added if absent; unknown IDs are ignored.
  ''' </summary>
  Private Sub BestDoorGroupCardFormatAdded(parent_ID As Guid, cardFormat_ID As Guid)
    If Not _parent Is Nothing AndAlso Equals(_parent.ID, parent_ID) AndAlso TypeOf _parent Is BestDoorGroup Then
      Dim cf As CardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(cf_) Equals(cf_.ID, cardFormat_ID))

      If Not cf Is Nothing Then
        If addedCardFormatRows.ContainsKey(cf) Then
          If addedCardFormatRows(cf).RowState <> DataRowState.Detached Then
            addedCardFormatRows(cf).RejectChanges()
          End If
          addedCardFormatRows.Remove(cf)
        ElseIf deletedCardFormatRows.ContainsKey(cf) Then
          If deletedCardFormatRows(cf).RowState <> DataRowState.Detached Then
            deletedCardFormatRows(cf).RejectChanges()
          End If
          deletedCardFormatRows.Remove(cf)
        End If

        If Not Items.Contains(cf) Then
          MyBase.Add(cf)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Rejects null and duplicates. In group mode it also checks the DAL credential query and the
  ''' per-series limits, and any other lock type is not supported. Example: a G-series group holding
  ''' 2 formats has Items.Count 2 &gt;= 2, so a third throws.
  ''' </summary>
  Public Overloads Sub Add(ByVal item As CardFormat)
    If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a card format")
    If Contains(item) Then Throw New ArgumentException("This card format already exists")

    If Not _parent Is Nothing Then
      Dim dt As DataTable = DAL.JoinBestDoorGroupCardFormats.NumCredentialsAccessToDoorGroupsDT(_parent.Parent, _parent, New List(Of CardFormat)(New CardFormat() {item}))

      'Only the first card format can be checked
      If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
        Throw New ArgumentOutOfRangeException(String.Empty, GetDataValidationResource("Best5000MaxCardFormats"))
      End If

      If _parent.LockType = DoorGroupType.BestDoorGroupGSeries Then
        If item.FormatType = CardFormatTypes.Wiegand Then
          Throw New ArgumentException(GetDataValidationResource("InvalidGSeriesCardFormat"))
        ElseIf Items.Count >= MaxGSeriesCardFormats Then
          Throw New ArgumentException(String.Format(GetDataValidationResource("BestMaxAssignedCardFormats"), GetResource("GSeries"), MaxGSeriesCardFormats.ToString))
        End If
      ElseIf _parent.LockType = DoorGroupType.BestDoorGroupVSeries Then
        If Items.Count >= MaxVSeriesCardFormats Then
          Throw New ArgumentException(String.Format(GetDataValidationResource("BestMaxAssignedCardFormats"), GetResource("VSeries"), MaxVSeriesCardFormats.ToString))
        End If
      Else
        Throw New NotImplementedException()
      End If
    End If

    ' Re-adding a format whose removal is pending cancels the removal instead of recording an add,
    ' so Save writes neither.
    If deletedCardFormatRows.ContainsKey(item) Then
      deletedCardFormatRows.Remove(item)
    Else
      Dim row As DataRow
      If _parent Is Nothing Then
        row = DAL.CardFormat.Find(item.ID)
      Else
        row = DAL.JoinBestDoorGroupCardFormats.Find(_parent.ID, item.ID)
        If row Is Nothing Then
          ' Creates the join row if the group has no row for this format.
          row = DAL.JoinBestDoorGroupCardFormats.Create(_parent.ID, item.ID)
        End If
      End If
      addedCardFormatRows.Add(item, row)
    End If

    MyBase.Add(item)
  End Sub

  Public Function Create() As CardFormat
    Return Create(CardFormatTypes.MagneticStripe, Guid.Empty)
  End Function

  ''' <summary>
  ''' Global list only. A Wiegand format needs a non-empty default ID and a magnetic-stripe format
  ''' needs Guid.Empty. Requires Master or Administrator; the new format goes through Add, so it is
  ''' pending until Save.
  ''' </summary>
  Public Function Create(ByVal formatType As CardFormatTypes, defaultWiegandTypeID As Guid) As CardFormat
    If Not _parent Is Nothing Then
      Throw New InvalidOperationException("Cannot create a card format through a door group")
    End If

    If formatType = CardFormatTypes.Wiegand And Equals(defaultWiegandTypeID, Guid.Empty) Then
      Throw New ArgumentException("Wiegnad card formats are created based on default standards already defined. Please provide the ID of the default Wiegand format to create the card format from.")
    End If

    If formatType = CardFormatTypes.MagneticStripe And Not Equals(defaultWiegandTypeID, Guid.Empty) Then
      Throw New ArgumentException("ABA card formats are not created based on a default Wiegand type. No defaulatWiegandTypeID should be provided.")
    End If

    If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
      Throw New SecurityException()
    End If

    If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
      Throw New SecurityException()
    End If

    Dim cf As New ValviVio.CardFormat(formatType, defaultWiegandTypeID)
    Me.Add(cf)

    Return cf
  End Function

  ''' <summary>
  ''' Same principal checks as Save, except the global list also admits Administrator. Removing a
  ''' pending add only cancels it. Otherwise the backing row, if found and not already recorded, is
  ''' queued for deletion. Returns False when the item is not in the collection.
  ''' </summary>
  Public Overloads Function Remove(ByVal item As CardFormat) As Boolean
    If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
      Throw New SecurityException()
    End If

    If _parent Is Nothing Then
      If Not Threading.Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
        Throw New SecurityException()
      End If
    Else
      If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware") Then
        Throw New SecurityException()
      End If
    End If

    If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a card format")
    ' A format still assigned to a door group cannot be removed from the global list.
    If _parent Is Nothing AndAlso item.IsAssigned Then
      Throw New InvalidOperationException(GetResource("AssignedCardFormatCannotBeDeleted"))
    End If

    If Contains(item) Then
      If addedCardFormatRows.ContainsKey(item) Then
        addedCardFormatRows.Remove(item)
      Else
        If Not deletedCardFormatRows.ContainsKey(item) Then
          Dim row As DataRow
          If _parent Is Nothing Then
            row = DAL.CardFormat.Find(item.ID)
          Else
            row = DAL.JoinBestDoorGroupCardFormats.Find(_parent.ID, item.ID)
          End If
          ' With no row found, the item still leaves the collection but no deletion is recorded.
          If Not row Is Nothing Then
            deletedCardFormatRows.Add(item, row)
          End If
        End If
      End If
      Return MyBase.Remove(item)
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Unhooks itself first, then drops the rejected format from the collection.
  ''' </summary>
  Private Sub CardFormatRejected(ByVal item As CardFormat, e As EventArgs)
    RemoveHandler item.CardFormatRejected, AddressOf CardFormatRejected
    MyBase.Remove(item)
  End Sub

End Class
