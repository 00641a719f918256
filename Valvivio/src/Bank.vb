' Represents one elevator bank of a site, backed by a single DataRow, and manages the bank's ECU
' and floor child lists together with the site's group access levels. Child lists are built
' lazily, either from the parent site's panels or on creation. Their change events, along with the
' bank's own PropertyChanged, set a dirty flag unless a refresh is running. Save validates the
' bank, then writes the row, the children, the access-level floor changes and a history record in
' one transaction; after a commit it accepts changes and reloads from the database. Adding or
' removing particular panel types grows the floor list up to 16 or 40, or shrinks it to 16, and
' records which floors are new or removed so the save can update access levels. Accept, reject,
' refresh and change checks are passed down to both child lists.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

''' <summary>
''' Class used to retrieve, manipulate, and save banks.
''' </summary>
<DataContract()> Public Class Bank
    Inherits UniqueBase
    ''' <summary>
    ''' Set when a bank is built with more than 16 floors, by NonKONEAdded for EC1000 or CA150EVTX
    ''' panels, and by ECU1000AddedFromDB. It is cleared by LastEC1000Removed and ECU1000RemovedDB.
    ''' As a plain auto property it raises no PropertyChanged, so changing it never marks the bank
    ''' modified.
    ''' </summary>
    Public Property hasEC1000 As Boolean


#Region "Events"
    ''' <summary>
    ''' Raised by RejectChanges when the row is detached, either before or after the base reject,
    ''' meaning the bank was never stored and listeners can drop it.
    ''' </summary>
    Friend Event BankRejectedEvent(sender As Bank)
#End Region
#Region "Fields"
    ''' <summary>
    ''' Nothing means the list has not been built yet; the cascades in Refresh, Accept, Reject and
    ''' Save skip a list that is still Nothing.
    ''' </summary>
    Private _ecus As ECUList
    Private _floors As FloorList

    ''' <summary>
    ''' Floors created in memory and not yet saved. LastEC1000Removed drops a new floor from this
    ''' list instead of queuing it in _removedFloors, so a floor is never in both lists.
    ''' AcceptChanges empties both lists.
    ''' </summary>
    Private _newFloors As New List(Of Floor)
    ''' <summary>
    ''' Saved floors taken off by LastEC1000Removed. SaveMembers removes them from the site's access
    ''' levels, and NonKONEAdded puts them back into Floors before it creates any new floors.
    ''' </summary>
    Private _removedFloors As New List(Of Floor)

    ''' <summary>
    ''' Set by ModifiedRowDeletedEventHandler when the DAL reports this ID as deleted. It stops Save
    ''' from treating a detached row as new, and it makes RefreshChildren keep every child ID.
    ''' </summary>
    Protected ModifiedRowDeleted As Boolean
    Private _wasModified As Boolean
    ''' <summary>
    ''' Holds the dirty flag across a BeginRefresh/EndRefresh pair, so the value in place before a
    ''' refresh is restored when it ends.
    ''' </summary>
    Private _tempWasModified As Boolean = _wasModified
    ''' <summary>
    ''' Created once by DeleteBank and written by Delete or SaveMembers. Accept and Reject both
    ''' clear it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built by SaveMembers from the property history. A later save rejects it before building a
    ''' new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _changedChildren As Dictionary(Of String, List(Of Guid))
    ''' <summary>
    ''' Reused by the Name setter, so each assignment checks the Required and StringLength
    ''' attributes on Name without building a new context.
    ''' </summary>
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

    ''' <summary>
    ''' One shared args instance serves both the Name setter and RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
#End Region
#Region "Properties"
    ''' <summary>
    ''' Gets or sets the name of this bank.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName",
              ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50,
                  ErrorMessageResourceName:="LengthName",
                  ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Name")>
    Public Property Name() As String
        Get
            ' A DBNull column reads as Nothing, so an unnamed row returns Nothing instead of
            ' making CStr fail on DBNull.
            Return CStr(If(IsDBNull(_row("Name")), Nothing, _row("Name")))
        End Get
        Set(ByVal value As String)
            ' Runs before the history and the row are touched, so a rejected value throws and
            ' leaves everything unchanged. For example, a 51-character name fails
            ' StringLength(50), and an empty name fails Required.
            Validator.ValidateProperty(value, Me.NameValidationContext)

            ' The old value is read through the getter before the row is overwritten. SaveMembers
            ' turns any non-empty history into a system transaction.
            _propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)

            _row("Name") = value

            ' PropertyHasChanged receives this event and sets the dirty flag unless a refresh is
            ' running.
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Gets the Site that contains this bank.
    ''' </summary>
    Public Shadows ReadOnly Property Parent() As Site
        Get
            ' A typed view of the base parent. Both constructors pass a Site.
            Return DirectCast(MyBase.Parent, Site)
        End Get
    End Property
    ''' <summary>
    ''' Gets a list of the Floors contained in the Elevator Bank.
    ''' </summary>
    Public ReadOnly Property Floors() As FloorList
        Get

            ' The first access creates the list and wires its events so that adds, removes and
            ' item edits mark the bank modified. The loaded-row constructor reads Floors.Count, so
            ' for loaded banks this runs during construction.
            If _floors Is Nothing Then
                _floors = New FloorList(Me)

                AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _floors.ItemChanged, AddressOf ItemHasChanged

            End If

            Return _floors

        End Get
    End Property
    ''' <summary>
    ''' Gets a list of devices contained in the Elevator Bank.
    ''' </summary>
    Public ReadOnly Property ECUs() As ECUList
        Get

            ' Built only once, and only after the site's Panels are loaded. Until then the
            ' property returns Nothing.
            If _ecus Is Nothing And Not Me.Parent.Panels Is Nothing Then
                ' Keeps the site panels of the five ECU panel types whose Bank equals this bank,
                ' and casts each one to ECU.
                Dim panelList = From e In Me.Parent.Panels Where (e.PanelType = Valvivio.Enums.PanelType.EC1000 OrElse e.PanelType = Valvivio.Enums.PanelType.EC2000 OrElse e.PanelType = Valvivio.Enums.PanelType.CA150EVKX OrElse e.PanelType = Valvivio.Enums.PanelType.CA150EVTX OrElse e.PanelType = Valvivio.Enums.PanelType.Jalvaro) AndAlso CType(e, ECU).Bank = Me Select CType(e, ECU)
                _ecus = New ECUList(Me, panelList)

                ' The same four handlers are wired here, in the new-bank constructor and in
                ' LoadAll. The first two let ECU list changes drive the floor count.
                AddHandler _ecus.NonKONEAdded, AddressOf NonKONEAdded
                AddHandler _ecus.LastEC1000Removed, AddressOf LastEC1000Removed
                AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged

            End If

            Return _ecus

        End Get
    End Property
    ''' <summary>
    ''' Gets the validation error message for an indexed property of the Elevator Bank.
    ''' </summary>
    ''' <param name="propertyName">The name of the property to validate.</param>
    ''' <returns>String containing the validation error message for the specified property.</returns>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' An empty result means the property is valid. For Name, every error message is joined
            ' with line breaks, so an empty name yields the RequiredName resource text followed by
            ' a newline. An ArgumentException is swallowed and leaves the result empty. All other
            ' properties defer to the base class.
            Dim result As String = String.Empty

            Select Case propertyName
                Case "Name"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}

                        Validator.TryValidateProperty(Me.Name, context, results)

                        If results.Count > 0 Then
                            Dim message As New Text.StringBuilder

                            For Each validationresult As ValidationResult In results
                                message.AppendLine(validationresult.ErrorMessage)
                            Next

                            result = message.ToString
                        End If

                    Catch argex As ArgumentException

                    End Try

                Case Else
                    result = MyBase.Item(propertyName)

            End Select

            Return result
        End Get
    End Property
    ''' <summary>
    ''' Gets a value indicating if the Bank has been modified since it was retrieved.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Also set by the child list events, so edits to floors or ECUs count as changes to
            ' the bank.
            Return _wasModified
        End Get
    End Property
    Public ReadOnly Property changedChildren As Dictionary(Of String, List(Of Guid))
        Get
            ' Created with both keys, "ECUs" and "Floors", so the indexer lookups in
            ' RefreshChildren always find an entry. The ID lists are passed to the child lists'
            ' Refresh.
            If _changedChildren Is Nothing Then
                _changedChildren = New Dictionary(Of String, List(Of Guid))

                _changedChildren.Add("ECUs", New List(Of Guid))
                _changedChildren.Add("Floors", New List(Of Guid))
            End If

            Return _changedChildren
        End Get
    End Property

#End Region
#Region "Constructor"
    ''' <summary>
    ''' Instantiates a new object of type Bank based on existing data.
    ''' </summary>
    ''' <param name="row">DataRow containing the data for the new object.</param>
    ''' <param name="parent">Site object to which the new object belongs.</param>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        ' Constructor for a stored row: it wires change tracking and infers hasEC1000 from the
        ' floor count.
        MyBase.New(row, parent)

        AddHandler Me.PropertyChanged, AddressOf PropertyHasChanged

        ' The DAL event is shared, so every bank instance subscribes and the handler filters by
        ' ID.
        AddHandler DAL.Bank.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler

        ' Reading Floors builds the floor list. For example, 17 or more floors set the flag, while
        ' 16 leaves it False.
        If Floors.Count > 16 Then
            hasEC1000 = True
        End If
    End Sub
    ''' <summary>
    ''' Instantiates a new object of type Bank.
    ''' </summary>
    ''' <param name="parent">Object of type Site to which the new Bank belongs.</param>
    Protected Friend Sub New(ByVal parent As Site, ByVal numberOfFloors As Integer)
        ' The new row stays detached until SaveMembers calls DAL.Bank.Add, because isNewBank is
        ' True for it.
        MyBase.New(DAL.Bank.Create, parent)

        Me.Name = String.Format("{0} # {1}", Utils.GetResource("ElevatorBank"), (parent.Banks.Count + 1))

        _row("Site_ID") = parent.ID

        ' A new bank starts with an empty ECU list instead of one filtered from the site's panels.
        _ecus = New ECUList(Me)

        If numberOfFloors > 16 Then
            hasEC1000 = True
        End If

        ' Every created floor is queued in _newFloors, so the first save adds all of them to the
        ' site's group access levels.
        _floors = FloorList.Create(Me, numberOfFloors)

        ' Creates this bank's group access levels before its floors are queued.
        parent.ElevatorGroupAccessLevels.CreateGroupAccessLevels(Me)

        For Each floor As Floor In _floors
            _newFloors.Add(floor)
        Next

        _wasModified = True

        AddHandler _ecus.NonKONEAdded, AddressOf NonKONEAdded
        AddHandler _ecus.LastEC1000Removed, AddressOf LastEC1000Removed
        AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged

        AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _floors.ItemChanged, AddressOf ItemHasChanged

        AddHandler Me.PropertyChanged, AddressOf PropertyHasChanged

        AddHandler DAL.Bank.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler

    End Sub
#End Region

    ''' <summary>
    ''' Asks the database on every call; the result is not cached.
    ''' </summary>
    Public Function IsDeleted() As Boolean
        Return DAL.Bank.BankHasBeenDeleted(Me.ID)
    End Function
    ''' <summary>
    ''' Validates the object's properties.
    ''' </summary>
    ''' <param name="validationErrors">List of objects of type ValvivioValidationError containing the failures encountered.</param>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        ' The caller's list is cleared and reused, so it holds only this call's errors. In
        ' MoveECUToNewBank, the OrElse chain and this clearing mean the thrown list holds the
        ' errors of the first bank that fails.
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' An unmodified bank validates as True without checking the base class or its children.
        ' Child edits reach this check because their events set the flag.
        If Me._wasModified Then

            MyBase.Validate(validationErrors)

            For Each e As ECU In Me.ECUs
                e.Validate(validationErrors)
            Next

            For Each f As Floor In Me.Floors
                f.Validate(validationErrors)
            Next

        End If

        Return validationErrors.Count = 0

    End Function

    ''' <summary>
    ''' Saves the data associated with this object to the Elevator Bank table in the database.
    ''' </summary>
    Public Sub Save(Optional ByVal trans As DbTransaction = Nothing)

        ' Does nothing when the bank is unmodified. The deletion check and validation both run
        ' before any write.
        If _wasModified Then
            If DAL.Bank.BankHasBeenDeleted(Me.ID) Then
                Throw New ItemAlreadyDeleted()
            End If

            If _validationErrors Is Nothing Then
                _validationErrors = New List(Of ValvivioValidationError)
            End If

            ' Errors stay on the object in _validationErrors, and the exception carries the same
            ' list.
            If Not Me.Validate(_validationErrors) Then
                Throw New ValvivioValidationException(_validationErrors)
            End If

            ' True only for a detached row that was not deleted elsewhere. Such a row is added to
            ' the DAL table before it is saved.
            Dim isNewBank = (_row.RowState = DataRowState.Detached And Not Me.ModifiedRowDeleted)

            Dim saveSucceeded As Boolean = False

            MyBase.PreSave()

            ' With no transaction from the caller, Save owns the connection, the commit and the
            ' bookkeeping after the commit. When CanConnect is False, nothing is written, no
            ' exception is thrown and the bank stays modified.
            If trans Is Nothing Then

                If DAL.DbExtensions.DatabaseState.CanConnect Then
                    Try

                        Using cnn As DbConnection = DAL.Common.GetNewConnection()
                            cnn.Open()

                            Using trn = cnn.BeginTransaction
                                Try
                                    Me.SaveMembers(trn, isNewBank)

                                    trn.Commit()
                                    saveSucceeded = True
                                Catch argEx As NoLicensesAvailableException
                                    trn.Rollback()
                                    Throw argEx
                                Catch argEx As DBConcurrencyException
                                    trn.Rollback()
                                    Throw New ValvivioConcurrencyException()

                                Catch argEx As ItemAlreadyDeleted
                                    trn.Rollback()
                                    Throw argEx

                                Catch argEx As SqlClient.SqlException
                                    trn.Rollback()

                                    ' These three SQL Server error numbers are reported as
                                    ' concurrency conflicts without logging. Any other SQL error
                                    ' is logged and wrapped in the generic save error.
                                    If argEx.Number = 2627 Or argEx.Number = 2601 Or argEx.Number = 547 Then
                                        Throw New ValvivioConcurrencyException()
                                    Else
                                        ErrorManagement.LogError(argEx.ToString)

                                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), argEx)
                                    End If

                                Catch ex As Exception
                                    ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                                    trn.Rollback()
                                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                                End Try

                            End Using
                        End Using
                    Catch argEx As SqlClient.SqlException
                        ErrorManagement.LogError(argEx.ToString)

                        DAL.DbExtensions.DatabaseState.CanConnect = False

                        Exit Sub
                    End Try
                End If

                If saveSucceeded Then
                    ' IsNew still holds its pre-save value here, because AcceptChanges runs after
                    ' this check.
                    If Me.ECUs.FirstOrDefault(Function(e) e.IsNew AndAlso e.PanelType = Enums.PanelType.CA150EVKX) IsNot Nothing _
                        AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso
                        Not ApplicationSettings.AppSettings.KONEVisible Then

                        ApplicationSettings.AppSettings.CheckKONEVisibility()

                    End If

                    ' Changes are accepted before Refresh, so the reload starts from unchanged
                    ' rows. Refresh restores the dirty flag from its snapshot, so the flag is
                    ' cleared once more at the end.
                    Me.AcceptChanges()

                    Me.Refresh()

                    Me.Parent.RefreshElevatorGroupAccessLevels()

                    _wasModified = False

                End If
            Else
                ' With a caller's transaction, only the members are written. Committing,
                ' accepting, refreshing and clearing the flag are left to the caller, as
                ' MoveECUToNewBank does.
                saveSucceeded = Me.SaveMembers(trans, isNewBank)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes this Bank.
    ''' </summary>
    ''' <remarks>This method is not intended to be used outside of the framework.</remarks>
    Protected Friend Overrides Sub Delete()
        ' DeleteBank marks the rows deleted in memory. The transaction then writes the deletion
        ' history entry before the bank row. A DBConcurrencyException is treated like a completed
        ' delete, and the in-memory deletion is then accepted.
        Dim update As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                DeleteBank()

                Using cnn As DbConnection = DAL.Common.GetNewConnection()
                    cnn.Open()

                    Using trn = cnn.BeginTransaction
                        Try
                            _deletedSystemTransaction.Save(trn)
                            DAL.Bank.Save(Me._row, trn)

                            trn.Commit()
                            update = True
                        Catch ex As DBConcurrencyException
                            update = True

                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            trn.Rollback()

                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                End Using
            Catch argEx As SqlClient.SqlException
                ErrorManagement.LogError(argEx.ToString)

                DAL.DbExtensions.DatabaseState.CanConnect = False

                ' If the connection fails after DeleteBank, the in-memory deletion stays pending
                ' and is not accepted.
                Exit Sub
            End Try
        End If

        If update Then
            ' Checks visibility only while the setting is on, the opposite of the condition in
            ' Save.
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.KONEVisible Then
                ApplicationSettings.AppSettings.CheckKONEVisibility()
            End If

            Me.AcceptChanges()

            Me.Parent.RefreshElevatorGroupAccessLevels()
        End If
    End Sub
    ''' <summary>
    ''' Delete(False) only marks the deletion in memory. Delete(True) also writes it in its own
    ''' transaction.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
        If saveDelete Then
            Delete()
            Return
        End If

        DeleteBank()
    End Sub

    ''' <summary>
    ''' The history entry is created only once, so repeated calls reuse it. Children are marked
    ''' deleted before the bank row. Clearing the flag makes Save a no-op until something marks the
    ''' bank modified again.
    ''' </summary>
    Private Sub DeleteBank()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Valvivio.Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Me.Parent, String.Empty, String.Empty)
        End If

        If _floors IsNot Nothing Then _floors.Delete()
        If _ecus IsNot Nothing Then _ecus.Delete()

        DAL.Bank.Delete(_row)

        _wasModified = False
    End Sub

    ''' <summary>
    ''' Fills this object with data from the database.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Prevents re-entry while a refresh is already running. The site's elevator-panel refresh
        ' bracket wraps the whole method, even when the database is unreachable.
        If IsRefreshing Then Return

        Me.Parent.BeginRefreshElevatorPanels()

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Me.BeginRefresh()

            ' Read before Populate. CheckForChanges raises property events only if the bank's
            ' OriginalRowVersion is greater than this value; for example, 105 against 100 raises
            ' them, but 100 against 100 does not.
            Dim maxRowVersion As Long = DAL.Bank.GetMaxRowVersion(Me.Parent.ID)

            ' When local edits must be kept, this bank's ID is added to modifiedIDs, with no
            ' duplicates, and passed to Populate.
            If keepChanges And Me.WasModified Then
                If modifiedIDs Is Nothing Then
                    modifiedIDs = New List(Of Guid)

                    modifiedIDs.Add(Me.ID)
                Else
                    If Not modifiedIDs.Contains(Me.ID) Then
                        modifiedIDs.Add(Me.ID)
                    End If
                End If
            End If

            ' Populates by site ID, not by bank ID.
            DAL.Bank.Populate(Me.Parent.ID, keepChanges, modifiedIDs)

            RefreshChildren(keepChanges)

            CheckForChanges(maxRowVersion)

            Me.EndRefresh()
        End If

        Me.Parent.EndRefreshElevatorPanels()
    End Sub

    ''' <summary>
    ''' Refreshes the child lists and each ECU's own children inside the refresh snapshot of the
    ''' dirty flag.
    ''' </summary>
    Public Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Me.BeginRefresh()

            ' If this row was deleted elsewhere while edited, the first such refresh records every
            ' current child ID. The lists are filled only while empty, so later refreshes reuse
            ' the same IDs.
            If keepChanges And Me.ModifiedRowDeleted Then
                If Not Me._ecus Is Nothing And Me.changedChildren("ECUs").Count = 0 Then
                    For Each e As ECU In _ecus
                        changedChildren("ECUs").Add(e.ID)
                    Next
                End If

                If Not Me._floors Is Nothing And Me.changedChildren("Floors").Count = 0 Then

                    For Each f As Floor In _floors
                        changedChildren("Floors").Add(f.ID)
                    Next

                End If
            End If

            If Not Me._ecus Is Nothing Then
                Me._ecus.Refresh(keepChanges, changedChildren("ECUs"))

                For Each e As ECU In Me._ecus
                    e.RefreshChildren(keepChanges)
                Next
            End If

            If Not Me._floors Is Nothing Then
                Me._floors.Refresh(keepChanges, changedChildren("Floors"))
            End If

            Me.EndRefresh()
        End If

    End Sub

    ''' <summary>
    ''' An eager form of the ECUs and Floors getters with the same handler wiring. It also loads the
    ''' site's group access levels. Lists that already exist are not rebuilt.
    ''' </summary>
    Public Sub LoadAll()

        If Me._ecus Is Nothing And Not Me.Parent.Panels Is Nothing Then
            Dim panelList = From e In Me.Parent.Panels Where (e.PanelType = Valvivio.Enums.PanelType.EC1000 OrElse e.PanelType = Valvivio.Enums.PanelType.EC2000 OrElse e.PanelType = Valvivio.Enums.PanelType.CA150EVKX OrElse e.PanelType = Valvivio.Enums.PanelType.CA150EVTX OrElse e.PanelType = Valvivio.Enums.PanelType.Jalvaro) AndAlso CType(e, ECU).Bank = Me Select CType(e, ECU)
            _ecus = New ECUList(Me, panelList)

            AddHandler _ecus.NonKONEAdded, AddressOf NonKONEAdded
            AddHandler _ecus.LastEC1000Removed, AddressOf LastEC1000Removed
            AddHandler _ecus.CollectionChanged, AddressOf CollectionHasChanged
            AddHandler _ecus.ItemChanged, AddressOf ItemHasChanged
        End If

        If _floors Is Nothing Then
            _floors = New FloorList(Me)

            AddHandler _floors.CollectionChanged, AddressOf CollectionHasChanged
            AddHandler _floors.ItemChanged, AddressOf ItemHasChanged
        End If

        Me.Parent.LoadElevatorGroupAccessLevels()
    End Sub

    ''' <summary>
    ''' Also passes the check down to both child lists when they exist.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If Me.OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If

        If Me._ecus IsNot Nothing Then
            Me._ecus.CheckForChanges()
        End If

        If Me._floors IsNot Nothing Then
            Me._floors.CheckForChanges()
        End If
    End Sub

    ''' <summary>
    ''' A row that was never stored raises BankRejectedEvent without a base reject. Otherwise, if
    ''' the base reject leaves the row detached, the event is raised; if not, property events make
    ''' bindings read the restored values. Children, access levels, history and both transactions
    ''' are then reverted, and the flag is cleared.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent BankRejectedEvent(Me)
        Else

            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then
                RaiseEvent BankRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        If Me._ecus IsNot Nothing Then
            Me._ecus.RejectChanges()
        End If

        If Me._floors IsNot Nothing Then
            Me._floors.RejectChanges()
        End If

        Me.Parent.RejectChangesElevatorGroupAccessLevels(Me)

        _propertyHistory.Clear()

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()

            _savedSystemTransaction = Nothing
        End If

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()

            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub
    ''' <summary>A shallow copy of the bank (same row and ID), as the bank choices of a dialog list it.</summary>
    Public Function Clone() As Bank
        ' MemberwiseClone shares _row, the child lists and the history with the original, so an
        ' edit through the clone changes the same data.
        Return DirectCast(MemberwiseClone(), Bank)
    End Function

    ''' <summary>
    ''' Moves an ECU between banks and saves both banks in one shared transaction. Moving an ECU to
    ''' its own bank does nothing. If CanAssignToBank returns False, nothing changes and nothing is
    ''' thrown; the transaction is disposed without a commit.
    ''' </summary>
    Public Shared Sub MoveECUToNewBank(ByVal ecuToMove As ECU, ByVal newBank As Bank)


        Dim originalBank As Bank = ecuToMove.Bank
        If newBank = originalBank Then Return

        Dim validationErrors As New List(Of ValvivioValidationError)

        If Not originalBank.Validate(validationErrors) OrElse Not newBank.Validate(validationErrors) OrElse Not ecuToMove.Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        If originalBank.IsDeleted() Or newBank.IsDeleted() Or ecuToMove.IsDeleted() Then
            Throw New ItemAlreadyDeleted()
        End If

        Dim saveSucceeded As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using cnn As DbConnection = DAL.Common.GetNewConnection()
                    cnn.Open()

                    Using trn = cnn.BeginTransaction
                        Try
                            If ecuToMove.CanAssignToBank(newBank) Then
                                ' Removing the ECU from the old list and adding it to the new one
                                ' fires collection events that mark both banks modified, so
                                ' Save(trn) writes both.
                                originalBank.ECUs.RemoveFromBank(ecuToMove)
                                ecuToMove.ChangeBank(newBank)
                                newBank.ECUs.Add(ecuToMove)

                                newBank.Save(trn)
                                originalBank.Save(trn)

                                trn.Commit()
                                saveSucceeded = True
                            End If
                        Catch argEx As DBConcurrencyException
                            ' Every failure path rolls back, rejects both banks and puts the ECU
                            ' back in the original bank's list and reference before it throws. An
                            ' ItemAlreadyDeleted is also reported as a concurrency conflict.
                            trn.Rollback()

                            originalBank.RejectChanges()
                            newBank.RejectChanges()

                            originalBank.ECUs.AddToBank(ecuToMove)
                            ecuToMove.ChangeBank(originalBank)

                            Throw New ValvivioConcurrencyException()

                        Catch argEx As ItemAlreadyDeleted
                            trn.Rollback()

                            originalBank.RejectChanges()
                            newBank.RejectChanges()

                            originalBank.ECUs.AddToBank(ecuToMove)
                            ecuToMove.ChangeBank(originalBank)

                            Throw New ValvivioConcurrencyException()

                        Catch argEx As SqlClient.SqlException

                            trn.Rollback()

                            originalBank.RejectChanges()
                            newBank.RejectChanges()

                            originalBank.ECUs.AddToBank(ecuToMove)
                            ecuToMove.ChangeBank(originalBank)

                            If argEx.Number = 2627 Or argEx.Number = 2601 Or argEx.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            Else
                                ErrorManagement.LogError(argEx.ToString)

                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), argEx)
                            End If

                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))

                            trn.Rollback()

                            originalBank.RejectChanges()
                            newBank.RejectChanges()

                            originalBank.ECUs.AddToBank(ecuToMove)
                            ecuToMove.ChangeBank(originalBank)

                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try

                    End Using
                End Using
            Catch argEx As SqlClient.SqlException
                ErrorManagement.LogError(argEx.ToString)

                DAL.DbExtensions.DatabaseState.CanConnect = False

                Exit Sub
            End Try
        End If

        ' Because Save was given a transaction, the commit bookkeeping happens here. Both flags
        ' are cleared after Refresh, because Refresh restores the flag from its snapshot.
        If saveSucceeded Then
            originalBank.AcceptChanges()
            newBank.AcceptChanges()

            originalBank.Refresh(False)
            newBank.Refresh(False)

            newBank.Parent.ElevatorGroupAccessLevels.Refresh(False)

            originalBank._wasModified = False
            newBank._wasModified = False
        End If
    End Sub
    ''' <summary>
    ''' Refresh and RefreshChildren each wrap their work in this pair. EndRefresh puts back the
    ''' value saved here.
    ''' </summary>
    Friend Sub BeginRefresh()
        _tempWasModified = _wasModified
    End Sub

    Friend Sub EndRefresh()
        _wasModified = _tempWasModified
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
#Region "Friend Methods"
    ''' <summary>
    ''' Accepts the row first, then the floors, the ECUs and the site's access levels. It then drops
    ''' the new and removed floor lists, the history and both pending transactions.
    ''' </summary>
    Friend Sub AcceptChanges()

        DAL.Bank.AcceptChanges(_row)
        If _floors IsNot Nothing Then
            _floors.AcceptChanges()
        End If

        If _ecus IsNot Nothing Then
            _ecus.AcceptChanges()
        End If

        Me.Parent.AcceptChangesElevatorGroupAccessLevels(Me)

        _newFloors.Clear()
        _removedFloors.Clear()

        _propertyHistory.Clear()

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()

            _savedSystemTransaction = Nothing
        End If

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()

            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub
#End Region
#Region "Event Handlers"
    ''' <summary>
    ''' EC1000 and CA150EVTX grow the bank to 40 floors if it lacks such a panel. Previously removed
    ''' floors are restored first, then floors numbered from Count+1 up to 40 are created. For
    ''' example, 16 floors with none removed gives 24 new floors numbered 17 to 40. AdditionalFloors
    ''' receives the whole _newFloors list.
    ''' </summary>
    Private Sub NonKONEAdded(ByVal type As Enums.PanelType)

        Select Case type
            Case Enums.PanelType.EC1000, Enums.PanelType.CA150EVTX
                If Not hasEC1000() AndAlso Floors.Count < 40 Then
                    hasEC1000 = True
                    If _removedFloors.Count = 0 Then
                        For i = Floors.Count + 1 To 40
                            Dim floor As New Floor(Me, i)
                            Floors.Add(floor)
                            _newFloors.Add(floor)
                        Next
                    Else
                        For Each f As Floor In _removedFloors.ToList
                            Floors.Add(f)
                            _removedFloors.Remove(f)
                        Next
                        For i = Floors.Count + 1 To 40
                            Dim floor As New Floor(Me, i)
                            Floors.Add(floor)
                            _newFloors.Add(floor)
                        Next
                    End If
                    Me.Parent.ElevatorGroupAccessLevels.AdditionalFloors(_newFloors)
                End If
            ' EC2000 grows a bank below 16 floors. For example, 10 floors gives new floors 11 to
            ' 16. If removed floors exist, it only restores them and creates none. At exactly 16
            ' floors nothing happens.
            Case Enums.PanelType.EC2000
                If Floors.Count < 16 Then
                    If _removedFloors.Count = 0 Then
                        For i = Floors.Count + 1 To 16
                            Dim floor As New Floor(Me, i)
                            Floors.Add(floor)
                            _newFloors.Add(floor)
                        Next
                    Else
                        For Each f As Floor In _removedFloors.ToList
                            Floors.Add(f)
                            _removedFloors.Remove(f)
                        Next
                    End If
                    Me.Parent.ElevatorGroupAccessLevels.AdditionalFloors(_newFloors)
                ElseIf Floors.Count > 16 Then

                    ' Above 16 floors, the bank shrinks to 16 if no EC1000 or CA150EVTX panel
                    ' remains.
                    Dim ec1000Test = ECUs.FirstOrDefault(Function(x) x.PanelType = Valvivio.Enums.PanelType.EC1000 OrElse x.PanelType = Valvivio.Enums.PanelType.CA150EVTX)

                    If ec1000Test Is Nothing Then LastEC1000Removed()

                End If
        End Select
    End Sub

    ''' <summary>
    ''' Collects the floors at indices 16 to 39 first and removes them afterwards, so removals don't
    ''' shift the indices being read. For example, 40 floors lose 24, and 25 floors lose 9. Unsaved
    ''' floors simply disappear, while saved ones are queued for access-level removal.
    ''' </summary>
    Private Sub LastEC1000Removed()
        hasEC1000 = False
        If Floors.Count > 16 Then

            Dim removeFloors As New List(Of Floor)

            For i As Integer = 16 To 39
                If Floors.Count <= i Then Exit For
                removeFloors.Add(Floors(i))
            Next

            For Each f As Floor In removeFloors
                Floors.Remove(f)
                If _newFloors.Contains(f) Then
                    _newFloors.Remove(f)
                Else
                    _removedFloors.Add(f)
                End If
            Next
            Me.Parent.ElevatorGroupAccessLevels.RemovalOfFloors(_removedFloors)
        End If
    End Sub

    ''' <summary>
    ''' Variants driven by database data: they change only the flag and never add or remove floors.
    ''' </summary>
    Friend Sub ECU1000AddedFromDB()
        hasEC1000 = True
    End Sub

    Friend Sub ECU1000RemovedDB()
        ' test to see if there are any more ECU1000 panels in this bank
        ' if not then reset HasEc1000 to false for the bank
        Dim panels = ECUs
        Dim result = panels.FirstOrDefault(Function(ecu) ecu.PanelType = Enums.PanelType.EC1000 OrElse ecu.PanelType = Enums.PanelType.CA150EVTX)

        If result Is Nothing Then hasEC1000 = False
    End Sub


#End Region

    Private Sub ModifiedRowDeletedEventHandler(ByVal deletedID As Guid)
        ' Object.Equals compares the two boxed Guid values by value.
        If Object.Equals(deletedID, Me.ID) Then
            Me.ModifiedRowDeleted = True
        End If
    End Sub

    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Ignores LastRefreshed, so updating a refresh timestamp does not make the bank dirty.
        If Not IsRefreshing AndAlso e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If
    End Sub 'PropertyHasChanged
    Private Sub ItemHasChanged(ByVal sender As Object)
        If Not Me.IsRefreshing Then
            Me._wasModified = True
        End If
    End Sub

    Private Sub CollectionHasChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Not Me.IsRefreshing Then
            _wasModified = True
        End If
    End Sub


    ''' <summary>
    ''' Adds Name to the base class's property notifications, so bindings reread it after a refresh
    ''' or reject.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        Me.OnPropertyChanged(NameEventArgs)
    End Sub
    ''' <summary>
    ''' Picks the history type from the row state before DAL.Bank.Add changes it. It writes the bank
    ''' row, the ECUs and the floors, then the access-level floor removals and additions, and
    ''' finally one history record. A pending deletion record takes precedence over a
    ''' property-history record. The result is always True, and failures surface as exceptions.
    ''' </summary>
    Private Function SaveMembers(ByVal transaction As DbTransaction, ByVal isNewBank As Boolean) As Boolean
        Dim type As Valvivio.Enums.SystemTransactionType = Nothing

        If _row.RowState = DataRowState.Detached Then
            type = Valvivio.Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = Valvivio.Enums.SystemTransactionType.Deleted
        Else
            type = Valvivio.Enums.SystemTransactionType.Updated
        End If

        If isNewBank Then
            DAL.Bank.Add(_row)
        End If

        DAL.Bank.Save(_row, transaction)

        If _ecus IsNot Nothing Then
            _ecus.Save(transaction)
        End If

        If _floors IsNot Nothing Then
            _floors.Save(transaction)
        End If

        If _removedFloors.Count > 0 Then
            Me.Parent.ElevatorGroupAccessLevels.RemoveFloors(transaction, _removedFloors)
        End If

        If _newFloors.Count > 0 Then
            Me.Parent.ElevatorGroupAccessLevels.AddFloors(Me, transaction)
        End If

        If _savedSystemTransaction IsNot Nothing Then
            ' Any history record built by an earlier save is rejected before a new one is created.
            _savedSystemTransaction.RejectChanges()
        End If

        If _deletedSystemTransaction Is Nothing AndAlso Me._propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), Me._propertyHistory, Me.Parent, "", "")

            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If

        Return True

    End Function

End Class
