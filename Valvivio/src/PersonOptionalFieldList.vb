Imports System.ComponentModel

''' <summary>
''' A person's values of the common optional fields, or of one site's optional fields. Every field
''' has a value: a missing one is created empty and saved only when it is set.
''' </summary>
Public Class PersonOptionalFieldList
    Inherits HelperClasses.MTObservableCollection(Of PersonOptionalField)
    Implements IDisposable

    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

    Private ReadOnly _person As Person
    Private ReadOnly _site As Site
    ''' <summary>Rows of a person outside the shared cache live in this table.</summary>
    Private ReadOnly _workingTable As DataTable

    Protected Friend Sub New(ByVal person As Person)
        MyBase.New(If(person.IsNew, Enumerable.Empty(Of PersonOptionalField)(), DAL.PersonOptionalFields.GetOptionalFieldValues(person)))
        _person = person
        _workingTable = If(Items.Count > 0 AndAlso Items(0).directTable IsNot Nothing, Items(0).directTable, DAL.PersonOptionalFields.GetTableCopy())
        Complete()
    End Sub

    Protected Friend Sub New(ByVal person As Person, ByVal site As Site)
        MyBase.New(If(person.IsNew, Enumerable.Empty(Of PersonOptionalField)(), DAL.PersonOptionalFieldsSite.GetOptionalFieldValues(person, site)))
        _person = person
        _site = site
        _workingTable = If(Items.Count > 0 AndAlso Items(0).directTable IsNot Nothing, Items(0).directTable, DAL.PersonOptionalFieldsSite.GetTableCopy())
        Complete()
    End Sub

    Private ReadOnly Property Fields As IEnumerable(Of OptionalField)
        Get
            Return If(_site Is Nothing, ApplicationSettings.CommonOptionalFields, _site.OptionalFields)
        End Get
    End Property

    ''' <summary>
    ''' Adds an empty value for each field that has none, and hooks every value.
    ''' </summary>
    Private Sub Complete(Optional hookLoaded As Boolean = True)
        If hookLoaded Then
            For Each item In Items
                AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
            Next
        End If
        If Fields Is Nothing Then Return
        For Each field In Fields.ToList
            If Not Items.Any(Function(x) Object.Equals(x.OptionalField, field)) Then Create(field)
        Next
    End Sub

    ''' <summary>
    ''' Adds an empty value of the given field.
    ''' </summary>
    ''' <summary>
    ''' The value of the given field, or Nothing when the person has none.
    ''' </summary>
    Public Function GetPersonOptionalField(ByVal field As OptionalField) As PersonOptionalField
        Return Items.FirstOrDefault(Function(x) Object.Equals(x.OptionalField, field))
    End Function

    Public Function Create(ByVal field As OptionalField) As PersonOptionalField
        Dim item = If(_site Is Nothing, New PersonOptionalField(_person, field, _workingTable), New PersonOptionalField(_person, field, _site, _workingTable))
        AddHandler item.PropertyChanged, AddressOf ItemPropertyChanged
        Items.Add(item)
        Return item
    End Function

    Private Sub ItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each item In Items
            item.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item In Items
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

    Friend Sub Refresh(ByVal keepChanges As Boolean)
        If _person.IsNew Then Return
        Dim maxRowVersion As Long = If(_site Is Nothing, DAL.PersonOptionalFields.GetMaxRowVersion(_person.ID), DAL.PersonOptionalFieldsSite.GetMaxRowVersion(_person.ID))
        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
        Complete(False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each item In Items
            RemoveHandler item.PropertyChanged, AddressOf ItemPropertyChanged
        Next
    End Sub

    ''' <summary>
    ''' Writes (or clears) the chosen common and site optional fields of many people in one
    ''' transaction, as PersonList.BulkUpdate does for person properties. A failure is logged and
    ''' gives False; on success the principal's people are refreshed.
    ''' </summary>
    Public Shared Function BulkUpdate(settings As OptionalFieldsBulkUpdateSettings) As Boolean
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
            Throw New Security.SecurityException
        End If

        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If

        Dim result As Boolean = False

        Using conn As Data.Common.DbConnection = DAL.Common.GetNewConnection()
            conn.Open()

            Using trans As Data.Common.DbTransaction = conn.BeginTransaction
                Try
                    DAL.PersonOptionalFields.BulkUpdate(settings, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID, trans)
                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()
                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                End Try
            End Using
        End Using

        If result Then
            CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh()
        End If

        Return result
    End Function

End Class
