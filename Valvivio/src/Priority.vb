' Priority is an editable record of a Site, backed by a DataRow from DAL.Priority, with validated
' BulkClearing, Name and Number and an optional Sound. Each setter records the old value in
' _propertyHistory, writes the row and raises PropertyChanged. Save writes a system transaction
' describing the change, then the row, inside the same DbTransaction. AcceptChanges or
' RejectChanges then commits or rolls back both the row and those pending transactions. Both
' constructors subscribe to DAL.Priority.ModifiedRowDeletedEvent, so an instance swaps in a
' replacement row when the ID matches.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports Valvivio.Enums

Public Class Priority
    Inherits UniqueBase

#Region "Fields"

    Private _sound As Sound
    ''' <summary>
    ''' Created once by Delete and saved in place of a normal audit entry. AcceptChanges and
    ''' RejectChanges clear it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit entry written by the latest Save. A repeated Save rolls it back, and AcceptChanges or
    ''' RejectChanges clears it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region 'Fields

#Region "Properties"

    Protected Shared ReadOnly BulkClearingEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("BulkClearing")
    Protected Shared ReadOnly NameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly NumberEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Number")
    Protected Shared ReadOnly SoundEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Sound")

    Dim BulkClearingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BulkClearing"}
    Dim NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Dim NumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}

    ''' <summary>
    ''' Returns/Sets the BulkClearing for this priority
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredBulkClearing", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BulkClearing As Boolean
        Get
            Return _row("BulkClearing")
        End Get
        Set(ByVal value As Boolean)
            ' Validation comes before the history entry, so a rejected value leaves no trace in
            ' the history or the row.
            Validator.ValidateProperty(value, BulkClearingValidationContext)
            _propertyHistory.Add("BulkClearing", BulkClearing, Me, False, "", True, Nothing)
            _row("BulkClearing") = value
            OnPropertyChanged(BulkClearingEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns/Sets the Name of the priority
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return _row("Name").ToString
        End Get
        Set(ByVal value As String)
            ' A Nothing value, or one longer than 50 characters, throws ValidationException here.
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns/Sets the Number of the priority
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     Range(0, 999, ErrorMessageResourceName:="PriorityNumberRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Number As Integer
        Get
            Return _row("Number")
        End Get
        Set(ByVal value As Integer)
            ' The Range rule accepts 0 to 999 inclusive. For example, 1000 throws and the row
            ' keeps its old Number.
            Validator.ValidateProperty(value, NumberValidationContext)
            _propertyHistory.Add("Number", Number, Me, False, "", True, Nothing)
            _row("Number") = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns/Sets the Sound for this priority
    ''' </summary>
    Public Property Sound As Sound
        Get
            ' A DBNull Sound_ID means no sound, so the getter returns Nothing without a lookup.
            ' Otherwise First throws InvalidOperationException if the site has no sound with that
            ' ID.
            If _sound Is Nothing AndAlso _
                    Not IsDBNull(_row("Sound_ID")) Then
                _sound = CType(Parent, Site).Sounds.First(
                    Function(x) Object.Equals(x.ID, _row("Sound_ID"))
                )
            End If

            Return _sound
        End Get
        Set(ByVal value As Sound)
            ' No validation applies to Sound, so any sound or Nothing is accepted.
            _propertyHistory.Add("Sound", Sound, Me, False, "", True, Nothing)
            _sound = value
            ' Nothing is stored as DBNull, which matches the getter's no-sound case.
            If _sound Is Nothing Then
                _row("Sound_ID") = DBNull.Value
            Else
                _row("Sound_ID") = _sound.ID
            End If
            OnPropertyChanged(SoundEventArgs)
        End Set
    End Property

    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorStr As String = String.Empty
            Select Case propertyName
                Case "BulkClearing", "Name", "Number"
                    Try
                        Dim errors As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
                        Dim context = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' The current value is fetched by name and checked against that property's
                        ' attributes. Each message becomes one line of the returned string, so an
                        ' over-long name yields a single line.
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, errors)
                        If errors.Count > 0 Then
                            Dim sb = New Text.StringBuilder
                            For Each notValid As System.ComponentModel.DataAnnotations.ValidationResult In errors
                                sb.AppendLine(notValid.ErrorMessage)
                            Next
                            errorStr = sb.ToString()
                        End If
                    Catch ex As ArgumentException
                        'just means you didn't pass in a property name in the previous call
                        'purely defensive coding ... this should never NOT have a property name
                    End Try
                ' Sound has no validation rules, so it reports an empty string instead of
                ' deferring to the base class.
                Case "Sound"
                Case Else : errorStr = MyBase.Item(propertyName)
            End Select
            Return errorStr
        End Get
    End Property

    ''' <summary>
    ''' Returns if this object was modified
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return Not _row.RowState = DataRowState.Unchanged
        End Get
    End Property

#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Instantiated a priority object that connects to a prior created row from the DB
    ''' </summary>
    ''' <param name="row">The table row representative of this object</param>
    ''' <param name="parentSite">The parent site for this priority</param>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
        MyBase.New(row, parentSite)
        Parent = parentSite
        Parent = parentSite
        ' The DAL event is shared by all instances, and the handler filters by ID so that each
        ' priority reacts only to its own row.
        AddHandler DAL.Priority.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Instantiated a new priority
    ''' </summary>
    ''' <param name="parentSite">The parent site of this priority</param>
    Protected Friend Sub New(ByVal parentSite As Site)
        ' The row comes fresh from DAL.Priority.Create. Save records it as Created while its state
        ' is Detached.
        MyBase.New(DAL.Priority.Create, parentSite)
        _row("Site_ID") = parentSite.ID
        ' Defaults come from the current count: with 3 existing priorities, the new one gets a
        ' name ending in # 4 and Number 4. Name goes through the validated setter and is recorded
        ' in history. Number and BulkClearing are written straight to the row, bypassing both
        ' validation and history.
        Name = $"{Utils.GetResource("Priority")} # {parentSite.Priorities.Count + 1}"
        _row("Number") = parentSite.Priorities.Count + 1
        _row("BulkClearing") = False
        AddHandler DAL.Priority.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        ' Save calls this for every row that is not being deleted.
        DAL.Priority.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The guard makes repeated Delete calls reuse a single deleted-transaction record.
        If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)(New Object() {Me}), Nothing, Parent, String.Empty, String.Empty)
        DAL.Priority.Delete(_row)
    End Sub

    Friend Overloads Sub Save(transaction As DbTransaction)
        ' The type is read from the row state before PreSave runs, so a row that is still Detached
        ' is recorded as Created.
        Dim transactionType As SystemTransactionType = Nothing
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If
        ' A repeated Save first rolls back the audit entry from the previous attempt, so only one
        ' entry remains.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        ' A pending delete writes its own transaction. Otherwise an audit entry is written only
        ' when property changes were recorded, so an unchanged priority saves no transaction.
        If _deletedSystemTransaction Is Nothing Then
            If _propertyHistory.Count > 0 Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Parent, "", "")
                _savedSystemTransaction.Save(transaction)
            End If
        Else
            _deletedSystemTransaction.Save(transaction)
        End If
        ' Deleted rows skip PreSave and go straight to DAL.Priority.Save, within the same
        ' transaction as the audit record.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.Priority.Save(_row, transaction)
    End Sub

    Friend Overloads Sub AcceptChanges()
        ' Commits the row, clears the history, and commits and drops both pending transactions, so
        ' the next edit starts fresh.
        DAL.Priority.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            ' Detected change
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' Rolling back a priority that was never saved leaves it Detached. Instead of
            ' refreshing bindings, it raises PriorityRejectedEvent so listeners can drop it.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent PriorityRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        ' The history and pending transactions are undone even when the row itself had no changes.
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gets if this priority is assigned to the doors
    ''' </summary>
    Public Function IsAssigned() As Boolean
        ' Delegates to DAL.Priority using this priority's ID.
        Return DAL.Priority.IsAssigned(ID)
    End Function

    ''' <summary>
    ''' Returns a string representation of this object.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Handles the ModifiedRowDeleted event passing back the deleted row and this objects ID
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        ' Every instance receives this event, but only the one whose ID matches removes its
        ' current row from its table. It then adopts the row passed in, so later reads and saves
        ' use that row.
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

    ''' <summary>
    ''' Raises a notification for each property so that bound views re-read every value from the
    ''' row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(BulkClearingEventArgs)
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(SoundEventArgs)
    End Sub

#End Region 'Methods

#Region "Events"

    ''' <summary>
    ''' Raised only by RejectChanges, when a newly created priority is rolled back to Detached.
    ''' </summary>
    Friend Event PriorityRejectedEvent(ByVal item As Priority)

#End Region 'Events

End Class
