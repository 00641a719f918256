' Wraps a contact data row tied to a response instruction and a person, and keeps the contact's
' optional-field list in step with that person. When no person is held, it is looked up in the
' current principal's People by the row's Person_ID. While a person is attached, the contact
' listens to that person's common and per-site field collections and passes removed person fields
' on to its own optional-field list. Save, Delete, AcceptChanges, RejectChanges, RefreshChildren
' and CheckForChanges work on the contact row first and then cascade to the optional-field list,
' but only if that list has already been created.
Imports System.ComponentModel
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations
Imports System.Threading

Public Class Contact
    Inherits Base
    Implements INotifyPropertyChanged

    Friend Event ContactRejectedEvent(sender As Contact)
    Friend Event ContactOptionalFieldsChanged(sender As Object)

    Private _optionalFields As ContactOptionalFieldList

    ''' <summary>
    ''' Shared and reused for every Person change notification, so no new event args are allocated
    ''' per raise.
    ''' </summary>
    Protected Shared ReadOnly PersonEventArgs As New PropertyChangedEventArgs("Person")
    Private _person As Person
    Private _changedFields As List(Of Guid)

    <System.ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredContactPerson")>
    Public Property Person As Person
        Get
            ' The lookup runs on first read when the row-based constructor got Nothing; if no
            ' person matches Person_ID, the field stays Nothing and the search repeats on every
            ' later read.
            If _person Is Nothing Then
                Dim cp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
                ' Object.Equals is used so a DBNull Person_ID simply matches nothing instead of
                ' failing a typed comparison.
                _person = cp.People.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Person_ID")))
                If _person IsNot Nothing Then
                    AttachPersonHandlers()
                End If
            End If
            Return _person
        End Get
        Set(value As Person)
            'need to invoke RequiredAttribute to make sure that the value isn't nothing
            Validator.ValidateProperty(value, PersonValidationContext)
            ' Handlers are unhooked from the previous person before switching, so edits to that
            ' person's fields no longer reach this contact's optional-field list.
            If _person IsNot Nothing Then
                RemoveHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
                For Each ide As PersonSettingsBySite In _person.LoadedEnrolledSites
                    If ide.SiteFields IsNot Nothing Then
                        RemoveHandler ide.SiteFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
                    End If
                Next
            End If
            _person = value
            ' The row is updated after the field, so a value that fails validation above leaves
            ' both unchanged.
            _row("Person_ID") = _person.ID
            AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
            For Each ens As PersonSettingsBySite In _person.EnrolledSites
                If ens.SiteFields IsNot Nothing Then
                    AddHandler ens.SiteFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
                End If
            Next
            ' Raised inline here, unlike RaisePropertyChangedEvents, which goes through
            ' OnPropertyChanged and MTDispatchHelper.
            RaiseEvent PropertyChanged(Me, PersonEventArgs)
        End Set
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

    ''' <summary>
    ''' Created on first access and used by RefreshChildren as the default ID list when the caller
    ''' passes none.
    ''' </summary>
    Public ReadOnly Property changedFields As List(Of Guid)
        Get
            If _changedFields Is Nothing Then
                _changedFields = New List(Of Guid)
            End If
            Return _changedFields
        End Get
    End Property

    ''' <summary>
    ''' Created on first access with the contact as owner; its change event is forwarded through
    ''' ContactOptionalFieldsChanged.
    ''' </summary>
    Public ReadOnly Property OptionalFields As ContactOptionalFieldList
        Get
            If _optionalFields Is Nothing Then
                _optionalFields = New ContactOptionalFieldList(Me)
                AddHandler _optionalFields.ContactOptionalFieldsChanged, AddressOf ContactOptFieldsChanged
            End If
            Return _optionalFields
        End Get
    End Property

    ''' <summary>
    ''' MemberName "Person" makes Validator.ValidateProperty check the Required attribute on the
    ''' Person property against the proposed value.
    ''' </summary>
    Private PersonValidationContext As ValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Person"}

#Region "Constructors"

    ''' <summary>
    ''' Builds a new row through DAL.Contact.Create, attaches the person's field handlers and
    ''' creates the optional-field list right away.
    ''' </summary>
    Public Sub New(parentResponseInstruction As ResponseInstruction, person As Person)
        MyBase.New(DAL.Contact.Create(), parentResponseInstruction)
        _person = person
        _row("Person_ID") = _person.ID
        AttachPersonHandlers()
        _optionalFields = New ContactOptionalFieldList(Me)
        AddHandler _optionalFields.ContactOptionalFieldsChanged, AddressOf ContactOptFieldsChanged
    End Sub

    ''' <summary>
    ''' Wraps an existing row; the optional-field list is left to be created on demand by
    ''' OptionalFields.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parentResponseInstruction As ResponseInstruction, person As Person)
        MyBase.New(row, parentResponseInstruction)
        _person = person
        If _person IsNot Nothing Then
            AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
            For Each pss As PersonSettingsBySite In _person.EnrolledSites
                If pss.SiteFields IsNot Nothing Then
                    AddHandler pss.SiteFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
                End If
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' For a live row, the contact row is written before its optional fields. For a deleted row,
    ''' the optional fields are saved first and the contact row last.
    ''' </summary>
    Public Sub Save(transaction As DbTransaction)
        If _row.RowState <> DataRowState.Deleted Then
            'Save the Contact Row to the database
            DAL.Contact.Add(_row)
            DAL.Contact.Save(_row, transaction)
            'Next, save the _optionalFields
            If _optionalFields IsNot Nothing Then
                _optionalFields.Save(transaction)
            End If
        Else
            'Delete the optional fields
            If _optionalFields IsNot Nothing Then
                _optionalFields.Save(transaction)
            End If
            'Delete the contact record from the database
            DAL.Contact.Save(_row, transaction)
        End If
    End Sub

    ''' <summary>
    ''' Optional fields are deleted before the contact row, matching the order Save uses for deleted
    ''' rows.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _optionalFields IsNot Nothing Then
            _optionalFields.Delete()
        End If
        DAL.Contact.Delete(_row)
    End Sub

    Friend Sub AcceptChanges()
        DAL.Contact.AcceptChanges(_row)
        If _optionalFields IsNot Nothing Then
            _optionalFields.AcceptChanges()
        End If
    End Sub

    Friend Sub RefreshChildren(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If _optionalFields IsNot Nothing Then
            ' With no IDs given, the contact's own changedFields list is used; for example,
            ' RefreshChildren() calls Refresh(False, changedFields).
            _optionalFields.Refresh(keepChanges, If(modifiedIDs, changedFields))
        End If
    End Sub

    Protected Friend Overloads Sub CheckForChanges()
        RaisePropertyChangedEvents()
        If _optionalFields IsNot Nothing Then
            _optionalFields.CheckForChanges()
        End If
    End Sub

    ''' <summary>
    ''' An Unchanged row skips the row logic. A Detached row only raises ContactRejectedEvent. Any
    ''' other row is rejected, then raises ContactRejectedEvent if it ends up Detached, or a Person
    ''' change otherwise. The optional fields are rejected in every case.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()
                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent ContactRejectedEvent(Me)
                Else
                    RaisePropertyChangedEvents()
                End If
            Else
                RaiseEvent ContactRejectedEvent(Me)
            End If
        End If
        If _optionalFields IsNot Nothing Then
            _optionalFields.RejectChanges()
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(PersonEventArgs)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    End Sub

    Private Sub ContactOptFieldsChanged(sender As Object)
        RaiseEvent ContactOptionalFieldsChanged(sender)
    End Sub

    Private Sub PersonOptionalFieldsCollectionHasChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Only Remove actions matter, and only once the optional-field list exists; entries whose
        ' OptionalField is Nothing are skipped.
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove AndAlso _optionalFields IsNot Nothing Then
            For Each o As PersonOptionalField In e.OldItems
                If o.OptionalField IsNot Nothing Then
                    _optionalFields.PersonOptionalFieldRemoved(o.OptionalField.ID)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hooks the common collection and each enrolled site's SiteFields; sites without SiteFields
    ''' are skipped.
    ''' </summary>
    Private Sub AttachPersonHandlers()
        AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
        For Each pss As PersonSettingsBySite In _person.EnrolledSites
            If pss.SiteFields IsNot Nothing Then
                AddHandler pss.SiteFields.CollectionChanged, AddressOf PersonOptionalFieldsCollectionHasChanged
            End If
        Next
    End Sub

    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is raised through MTDispatchHelper.BeginInvoke rather than inline on the
        ' calling thread.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
