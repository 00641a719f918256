' Wraps one DataRow of the DAL ResponseInstruction table and exposes its Map, Instruction and
' Location together with its contact and emergency-contact lists. Each setter validates where
' attributes apply, records the old value in the property history, writes the row and then queues
' a PropertyChanged notification. Save, Delete, AcceptChanges, RejectChanges, Refresh and Validate
' act on the row first or last and then cascade to whichever child lists have been created. Save
' also turns the property history into a system transaction inside the same DbTransaction, and a
' later AcceptChanges or RejectChanges must settle it and clear the history. Events from the child
' lists are passed upward as ItemChanged.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums
Imports Valvivio.DAL.DbExtensions

Public Class ResponseInstruction
    Inherits Base
    Implements INotifyPropertyChanged

#Region "Constructor"
    ''' <summary>
    ''' Wraps an existing row and does not create the child lists, which the Contacts and
    ''' EmergencyContacts getters build on first use.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings)

        ' The DAL event is shared, so every instance receives every deleted-row notification, and
        ' the handler filters them by ID.
        AddHandler DAL.ResponseInstruction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Builds a new row through the DAL, links it to the parent by TransactionSettings_ID and
    ''' creates both lists eagerly with handlers attached, so the lazy getters never rebuild them.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.ResponseInstruction.Create, parentTransactionSettings)

        _row("TransactionSettings_ID") = parentTransactionSettings.ID
        _contacts = New ContactList(Me)
        AddHandler _contacts.ContactsChanged, AddressOf ItemHasChanged
        AddHandler _contacts.ItemChanged, AddressOf ItemHasChanged
        _emergencyContacts = New EmergencyContactList(Me)
        AddHandler _emergencyContacts.ItemChanged, AddressOf ItemHasChanged
        AddHandler _emergencyContacts.EmergencyContactsChanged, AddressOf ItemHasChanged

        AddHandler DAL.ResponseInstruction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Raised by RejectChanges only when the item is new, so the owner can discard an instance that
    ''' was never saved.
    ''' </summary>
    Friend Event ResponseInstructionRejectedEvent(ByVal sender As ResponseInstruction)

#End Region

#Region "Event Handlers"

    Public Event ItemChanged(ByVal sender As Object)

#End Region

#Region "Fields"

    Private _map As Map
    Private _contacts As ContactList
    Private _emergencyContacts As EmergencyContactList
    ''' <summary>
    ''' Set by Refresh from the DAL before repopulating and then passed to CheckForChanges.
    ''' </summary>
    Private maxRowVersion As Long
    ''' <summary>
    ''' Holds the system transaction built by the last Save until AcceptChanges or RejectChanges
    ''' settles it. A second Save rejects it first.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    'The validation context for the Instruction field so it doesn't have to be allocated each time.
    Private InstructionValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me) With
                                                {.MemberName = "Instruction"}

    'The validation context for the Location field so it doesn't have to be allocated each time.
    Private LocationValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me) With
                                                        {.MemberName = "Location"}

#End Region

#Region "Properties"

    Public Property Map As Map
        Get
            ' The map is looked up only while nothing is cached, Map_ID is not null and the owning
            ' Site has a Maps list. A failed match leaves the field Nothing, so the lookup runs
            ' again on the next read.
            If _map Is Nothing AndAlso Not IsDBNull(_row("Map_ID")) AndAlso CType(CType(Parent, TransactionSettings).Parent, Site).Maps IsNot Nothing Then
                _map = CType(CType(Parent, TransactionSettings).Parent, Site).Maps.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Map_ID")))
            End If

            Return _map
        End Get
        Set(ByVal value As Map)
            ' Reading Map here records the previous value, which may first trigger the lazy
            ' lookup.
            _propertyHistory.Add("Map",
                                 Map,
                                 Me)

            _map = value
            ' Clearing the map stores DBNull rather than an empty ID.
            If _map Is Nothing Then
                _row("Map_ID") = DBNull.Value
            Else
                _row("Map_ID") = _map.ID
            End If

            OnPropertyChanged(MapEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' These shared event args are reused by every instance and every notification instead of being
    ''' allocated per change.
    ''' </summary>
    Protected Shared ReadOnly MapEventArgs As New PropertyChangedEventArgs("Map")

    Public Property Instruction As String
        Get
            ' A null column yields an empty string here, because DBNull converts to String.Empty.
            Return _row("Instruction").ToString
        End Get
        Set(ByVal value As String)
            ' Checks any validation attributes on Instruction and throws before the history or row
            ' is touched, so a rejected value leaves no trace.
            Validator.ValidateProperty(value, InstructionValidationContext)

            _propertyHistory.Add("Instruction",
                                 Instruction,
                                 Me)

            _row("Instruction") = value
            OnPropertyChanged(InstructionEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly InstructionEventArgs As New PropertyChangedEventArgs("Instruction")

    ''' <summary>
    ''' For example, a 256-character Location makes the setter's ValidateProperty throw, with the
    ''' message taken from the resources, and the row is left unchanged.
    ''' </summary>
    <StringLength(255, ErrorMessageResourceName:="LengthLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Location As String
        Get
            Return _row("Location").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, LocationValidationContext)

            _propertyHistory.Add("Location",
                                 Location,
                                 Me)

            _row("Location") = value
            OnPropertyChanged(LocationEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")


    ''' <summary>
    ''' The change handlers are attached wherever the list is created, here or in the constructor.
    ''' </summary>
    Public ReadOnly Property Contacts As ContactList
        Get
            If _contacts Is Nothing Then
                _contacts = New ContactList(Me)
                AddHandler _contacts.ContactsChanged, AddressOf ItemHasChanged
                AddHandler _contacts.ItemChanged, AddressOf ItemHasChanged
            End If

            Return _contacts
        End Get
    End Property

    Public ReadOnly Property EmergencyContacts As EmergencyContactList
        Get

            If _emergencyContacts Is Nothing Then
                _emergencyContacts = New EmergencyContactList(Me)

                AddHandler _emergencyContacts.ItemChanged, AddressOf ItemHasChanged
                AddHandler _emergencyContacts.EmergencyContactsChanged, AddressOf ItemHasChanged
            End If

            Return _emergencyContacts
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Reading current values of a deleted DataRow throws in ADO.NET, so deleted items report an
    ''' empty string for every property.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            'Don't attempt to retrieve the property if the item is deleted.
            If _row.RowState <> DataRowState.Deleted Then
                Return MyBase.Item(propertyName)
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Recursively performs validation on this item
    ''' </summary>
    ''' <param name="validationErrors">List to add any validation errors to</param>
    ''' <returns>Empty List if validation passes</returns>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        ' Errors accumulate in the caller's list, so a list that already holds entries makes the
        ' result False even if this item is valid.
        MyBase.Validate(validationErrors)

        If _contacts IsNot Nothing Then
            _contacts.Validate(validationErrors)
        End If

        If _emergencyContacts IsNot Nothing Then
            _emergencyContacts.Validate(validationErrors)
        End If

        Return validationErrors.Count = 0
    End Function

    Friend Sub Save(ByVal transaction As DbTransaction)

        ' A detached row has never been added to a table and counts as Created. A deleted row
        ' counts as Deleted, and any other state counts as Updated.
        Dim savedSystemTransactionType As SystemTransactionType = Nothing

        If _row.RowState = DataRowState.Detached Then
            savedSystemTransactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            savedSystemTransactionType = SystemTransactionType.Deleted
        Else
            savedSystemTransactionType = SystemTransactionType.Updated
        End If

        If _row.RowState <> DataRowState.Deleted Then

            ''Save the parent row.
            DAL.ResponseInstruction.Add(_row)
            ' The parent row is added and written before the child lists are saved in the same
            ' transaction.
            DAL.ResponseInstruction.Save(_row, transaction)

            If _contacts IsNot Nothing Then
                _contacts.Save(transaction)
            End If

            If _emergencyContacts IsNot Nothing Then
                _emergencyContacts.Save(transaction)
            End If

        Else
            ' For a deleted row only the row is written, because Delete has already marked the
            ' child lists.
            DAL.ResponseInstruction.Save(_row, transaction)
        End If

        ' A transaction left from an earlier Save that was never accepted is rejected, so only one
        ' pending system transaction exists.
        If _savedSystemTransaction IsNot Nothing Then
            'We want to reject the changes to the system transactions because they 
            'will be reloaded when the system transaction save event is triggered.
            _savedSystemTransaction.RejectChanges()
        End If

        ' A system transaction is written only when properties changed. It is built from every
        ' edit since the last AcceptChanges or RejectChanges, with the site and the parent's name
        ' attached.
        If _propertyHistory.Count > 0 Then

            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(savedSystemTransactionType,
                                                                            New List(Of Object)({Me}),
                                                                            _propertyHistory,
                                                                            Parent.Parent,
                                                                            "",
                                                                            Parent.Name)

            _savedSystemTransaction.Save(transaction)
        End If

    End Sub

    ''' <summary>
    ''' Children are deleted before the row itself.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _contacts IsNot Nothing Then
            _contacts.Delete()
        End If

        If _emergencyContacts IsNot Nothing Then
            _emergencyContacts.Delete()
        End If

        DAL.ResponseInstruction.Delete(_row)
    End Sub

    ''' <summary>
    ''' Accepts the row and both lists, then empties the history and commits and releases the
    ''' pending system transaction, so the next Save starts fresh.
    ''' </summary>
    Friend Sub AcceptChanges()

        DAL.ResponseInstruction.AcceptChanges(_row)

        If _emergencyContacts IsNot Nothing Then
            _emergencyContacts.AcceptChanges()
        End If

        If _contacts IsNot Nothing Then
            _contacts.AcceptChanges()
        End If

        'Remove all the property changes once the changes have been accepted
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resets the object back to its initial state
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Without a database connection Refresh does nothing. Otherwise the maximum row version is
        ' read before repopulating so that CheckForChanges can compare against it.
        If DatabaseState.CanConnect Then
            maxRowVersion = DAL.ResponseInstruction.GetMaxRowVersion(CType(Parent, TransactionSettings).ID)

            DAL.ResponseInstruction.Populate(CType(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)

            If _emergencyContacts IsNot Nothing Then
                _emergencyContacts.Refresh()
            End If

            If _contacts IsNot Nothing Then
                _contacts.Refresh()
            End If

            CheckForChanges(maxRowVersion)
        End If

    End Sub
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' For example, an OriginalRowVersion of 120 against a maximum of 100 fires all three
        ' property notifications, while 100 or less fires none. The child lists are checked either
        ' way.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If

        If _emergencyContacts IsNot Nothing Then
            _emergencyContacts.CheckForChanges()
        End If

        If _contacts IsNot Nothing Then
            _contacts.CheckForChanges()
        End If

    End Sub

    Public Overrides Sub RejectChanges()
        ' Rows that are detached or unchanged have nothing to roll back and raise no
        ' notifications.
        If (_row.RowState <> DataRowState.Detached) And (_row.RowState <> DataRowState.Unchanged) Then
            MyBase.RejectChanges()

            RaisePropertyChangedEvents()
        End If

        If _emergencyContacts IsNot Nothing Then
            _emergencyContacts.RejectChanges()
        End If

        If _contacts IsNot Nothing Then
            _contacts.RejectChanges()
        End If

        ' A new item that is rejected is announced so its owner can remove it.
        If IsNew Then
            RaiseEvent ResponseInstructionRejectedEvent(Me)
        End If

        'Remove all the property changes once the changes have been rejected
        _propertyHistory.Clear()

        ' Rejects and drops any system transaction from an unaccepted Save, matching the cleared
        ' history.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Only the instance whose ID matches removes its current row from its table and adopts the
    ''' supplied row in its place.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow)
        If Object.Equals(row("ID"), Me.ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If

    End Sub
    ''' <summary>
    ''' Clearing the cached map forces the next read to resolve it again from Map_ID.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()

        'Set the parent to Nothing in case it made it into cache before it was deleted.
        _map = Nothing
        OnPropertyChanged(MapEventArgs)

        OnPropertyChanged(InstructionEventArgs)
        OnPropertyChanged(LocationEventArgs)
    End Sub
    ''' <summary>
    ''' The original sender is passed on, so listeners see which list or item changed.
    ''' </summary>
    Private Sub ItemHasChanged(ByVal sender As Object)
        'Pass the event up to the parent to let him decide what to do
        RaiseEvent ItemChanged(sender)

    End Sub
#End Region

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is handed to MTDispatchHelper.BeginInvoke instead of being raised directly, so
        ' listeners run when the helper invokes it, not necessarily before the setter returns.
        MTDispatchHelper.BeginInvoke(
            Sub()
                RaiseEvent PropertyChanged(Me, e)
            End Sub)
    End Sub
#End Region

End Class
