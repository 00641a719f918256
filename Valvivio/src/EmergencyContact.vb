Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public Class EmergencyContact
    Inherits Base
    Implements INotifyPropertyChanged

    Protected ModifiedRowDeleted As Boolean

    Friend Event EmergencyContactRejectedEvent(ByVal sender As EmergencyContact)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each context names its property so that only that property's attributes are checked.
    ''' </summary>
    Private DetailsValidationContext As New ValidationContext(Me) With {.MemberName = NameOf(Details)}
    Private NumberValidationContext As New ValidationContext(Me) With {.MemberName = NameOf(Number)}

    ''' <summary>
    ''' These arguments are shared by all instances.
    ''' </summary>
    Protected Shared ReadOnly DetailsEventArgs As New PropertyChangedEventArgs(NameOf(Details))
    Protected Shared ReadOnly NumberEventArgs As New PropertyChangedEventArgs(NameOf(Number))

    ''' <summary>
    ''' Ordering number of the contact
    ''' </summary>
    ''' <returns></returns>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:=NameOf(My.Resources.DataValidation.RequiredEmergencyContactNumber))>
    <Range(1, Integer.MaxValue, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:=NameOf(My.Resources.DataValidation.RequiredEmergencyContactNumber))>
    Public Property Number As Integer
        Get
            Return CInt(_row.Item(NameOf(Number)))
        End Get
        Set(value As Integer)
            ' Validation runs before the write, so a value outside 1 to Integer.MaxValue
            ' throws a ValidationException and leaves the row untouched.
            Validator.ValidateProperty(value, NumberValidationContext)
            _row.Item(NameOf(Number)) = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Details of the contact
    ''' </summary>
    ''' <returns></returns>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:=NameOf(My.Resources.DataValidation.RequiredEmergencyContact))>
    <StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:=NameOf(My.Resources.DataValidation.LengthEmergencyContact))>
    Public Property Details As String
        Get
            ' A DBNull value reads as an empty string.
            Return _row.Item(NameOf(Details)).ToString
        End Get
        Set(value As String)
            ' Nothing, empty or whitespace text, or more than 255 characters, throws before
            ' the row is written.
            Validator.ValidateProperty(value, DetailsValidationContext)
            _row.Item(NameOf(Details)) = value
            OnPropertyChanged(DetailsEventArgs)
        End Set
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentResponseInstruction As ResponseInstruction)
        MyBase.New(row, parentResponseInstruction)
    End Sub

    ''' <summary>
    ''' Create a new contact. 
    ''' </summary>
    ''' <param name="parentResponseInstruction"></param>
    Public Sub New(ByVal parentResponseInstruction As ResponseInstruction, Optional ByVal newDetails As String = Nothing)
        MyBase.New(DAL.EmergencyContact.Create)

        ' The new contact is numbered after the existing ones, e.g. three contacts gives 4. It
        ' is not added to the parent's collection here.
        Number = parentResponseInstruction.EmergencyContacts.Count + 1
        ' Without details, the Details rule is only checked when Details is later set.
        If newDetails IsNot Nothing Then
            Details = newDetails
        End If
        _row.Item("ResponseInstruction_ID") = parentResponseInstruction.ID
    End Sub

    ''' <summary>
    ''' Add, update, or mark for deletion the database row related to this object. 
    ''' </summary>
    ''' <param name="transaction">Transaction to perform the save under</param>
    ''' <remarks>A DBConcurrencyException will be thrown if an update or delete collides 
    ''' with another user's change to the data since this object was last refreshed.</remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Deleted rows skip Add and go straight to Save.
        If _row.RowState <> DataRowState.Deleted Then
            DAL.EmergencyContact.Add(_row)
        End If
        DAL.EmergencyContact.Save(_row, transaction)
    End Sub

    ''' <summary>
    ''' Delete the database row related to this object
    ''' </summary>
    ''' <remarks>A DBConcurrencyException will be thrown if an update or delete collides 
    ''' with another user's change to the data since this object was last refreshed.</remarks>
    Protected Friend Overrides Sub Delete()
        DAL.EmergencyContact.Delete(_row)
    End Sub

    Friend Sub AcceptChanges()
        DAL.EmergencyContact.AcceptChanges(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' Notices are raised again only when the row's version is newer than maxRowVersion,
        ' e.g. 42 against 40.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Reject any changes to this object since AcceptChanges was called
    ''' </summary>
    ''' <remarks>This only rejects changes to this object. It does not reject changes to any child objects.</remarks>
    Public Overrides Sub RejectChanges()
        ' Unchanged rows have nothing to undo, so no notices are raised.
        If _row.RowState = DataRowState.Unchanged Then
            Return
        End If

        'Can't roll back changes if they have already been deleted
        If _row.RowState = DataRowState.Detached Then
            ' A detached row has nothing to roll back, so owners are told to drop the contact.
            RaiseEvent EmergencyContactRejectedEvent(Me)
            Return
        End If

        MyBase.RejectChanges()

        'If the row was a delete then it should now be unchanged
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent EmergencyContactRejectedEvent(Me)
        Else
            RaisePropertyChangedEvents()
        End If

    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(DetailsEventArgs)
    End Sub

    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' Every change notice goes through the program's dispatcher rather than being raised
        ' directly by the caller.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub
End Class
