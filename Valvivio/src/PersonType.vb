' Wraps one DataRow that describes a person type and exposes its columns as validated,
' change-tracked properties that raise change notifications. Each setter validates the value,
' records the old value in the property history, writes the row and notifies listeners. Saving
' runs in stages: PreSave or Delete queues the row into a shared list, SystemLogging writes an
' audit transaction inside the caller's DbTransaction, and then SystemLoggingAccept or
' SystemLoggingReject settles that transaction and clears the history. Each instance also listens
' to a shared DAL event that can replace its row, and it unsubscribes when disposed.
#Region " Imports "

Imports System.Runtime.Serialization
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel

#End Region

<DataContract()>
Public Class PersonType
    Inherits UniqueBase
    Implements IComparable
    ''' <summary>
    ''' Raised by RejectChanges when the row ends up Detached after rejecting, so listeners can drop
    ''' this item.
    ''' </summary>
    Friend Event PersonTypeRejected(ByVal item As PersonType)

#Region " Private data "

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Set by every EPlexPersonType assignment, even one that writes the same value, and cleared
    ''' only by RejectChanges and AcceptChanges.
    ''' </summary>
    Private _ePlexTypeChanged As Boolean 'Keeps track of whether the type was changed on an ePlex terminal
#End Region

#Region " Validation Contexts "

    ''' <summary>
    ''' One context per property, reused by its setter; MemberName picks which attributes Validator
    ''' checks.
    ''' </summary>
    Private IsVisitorValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsVisitor"}
    Private EPlexPersonTypeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EPlexPersonType"}
    Private NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

#End Region

#Region " Property Changed Event Args "

    Protected Shared ReadOnly IsVisitorEventArgs As New PropertyChangedEventArgs("IsVisitor")
    Protected Shared ReadOnly EPlexPersonTypeEventArgs As New PropertyChangedEventArgs("EPlexPersonType")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")

#End Region

#Region " Properties "

    <Required(ErrorMessageResourceName:="RequiredIsVisitor", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IsVisitor As Boolean
        Get
            ' The value is read straight from the row on every get, so there is no cached copy to
            ' keep in sync.
            Return CBool(_row("IsVisitor"))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IsVisitorValidationContext)
            ' The getter runs before the row is written, so the history receives the old value;
            ' swapping these two lines would record the new one instead.
            _propertyHistory.Add("IsVisitor", IsVisitor, Me)
            _row("IsVisitor") = value
            OnPropertyChanged(IsVisitorEventArgs)
        End Set
    End Property

    Public Property EPlexPersonType As Enums.EPlexPersonTypes
        Get
            ' The stored integer is converted to the enum on return, so undefined numbers pass
            ' through unchecked.
            Return CInt(_row("EPlexPersonType"))
        End Get
        Set(ByVal value As Enums.EPlexPersonTypes)
            Validator.ValidateProperty(value, EPlexPersonTypeValidationContext)
            _propertyHistory.Add("EPlexPersonType", EPlexPersonType, Me)
            _row("EPlexPersonType") = value
            _ePlexTypeChanged = True
            OnPropertyChanged(EPlexPersonTypeEventArgs)
        End Set
    End Property

    <DataMember(name:="Name")>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Overloads Property Name As String
        Get
            ' The two built-in types always show a localized resource name, whatever the Name
            ' column holds.
            If ID = DAL.PersonType.EmployeeID Then Return GetResource("Employee")
            If ID = DAL.PersonType.VisitorID Then Return GetResource("Visitor")
            Return If(Not IsDBNull(_row("Name")), _row("Name"), String.Empty)
        End Get
        Set(ByVal value As String)
            ' The check runs before validation and history, so a rejected edit leaves no history
            ' entry behind.
            If ID = DAL.PersonType.EmployeeID OrElse ID = DAL.PersonType.VisitorID Then
                'The name of these types cannot be changed
                Throw New ArgumentException("This person type cannot be edited")
            End If
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim msg As String = String.Empty 'Don't return nothing to user
            ' Only these three names are validated here; any other property name is answered by
            ' the base class.
            If propertyName = "IsVisitor" OrElse propertyName = "Name" OrElse propertyName = "EPlexPersonType" Then
                Dim valuesErrorList As New List(Of ValidationResult)
                Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                Try
                    ' The current value is fetched by name through TypeDescriptor. An
                    ' ArgumentException is swallowed, which leaves the list empty and the message
                    ' empty.
                    Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, valuesErrorList)
                Catch ex As ArgumentException
                End Try  'Validate value of property

                If valuesErrorList.Count > 0 Then
                    Dim errorMessages As New Text.StringBuilder

                    For Each result As ValidationResult In valuesErrorList
                        errorMessages.AppendLine(result.ErrorMessage)
                    Next

                    ' Each message ends with a line break, so two failures give two lines.
                    msg = errorMessages.ToString
                End If
            Else
                msg = MyBase.Item(propertyName)
            End If

            Return msg
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' True for Added, Modified, Deleted and Detached rows alike.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Public ReadOnly Property EPlexTypeChanged As Boolean
        Get
            Return _ePlexTypeChanged
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        AddHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
    End Sub

    Protected Friend Sub New(Optional ByVal isVisitor As Boolean = False)
        MyBase.New(DAL.PersonType.Create())
        ' The default name numbers the type from the count of existing types: with three types it
        ' ends in "# 2". Setting it through the property also records it in the history.
        Name = String.Format("{0} # {1}", GetResource("PersonType"), ApplicationSettings.PersonTypes.Count - 1)
        ' Written to the row directly, bypassing the setters, so neither value enters the property
        ' history.
        _row("IsVisitor") = isVisitor
        _row("EPlexPersonType") = Enums.EPlexPersonTypes.NotUsed
        AddHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
    End Sub

#End Region

#Region " Methods "

    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.PersonType.Add(_row)

        ' Rows with no pending change are not queued, and a row already in the list is not added
        ' again.
        If _row.RowState <> DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then
            rowsToSave.Add(_row)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.PersonType.Delete(_row)
    End Sub

    ''' <summary>Marks the row deleted and adds it to those the list saves.</summary>
    Friend Overloads Sub Delete(ByVal rowsToSave As List(Of DataRow))
        Delete()
        ' The duplicate check matters because PreSave may have queued the same row already.
        If Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
    End Sub

    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' A Detached row cannot be shown again, so it is reported through the event; otherwise
            ' the reverted values are pushed out to bindings.
            If _row.RowState = DataRowState.Detached Then RaiseEvent PersonTypeRejected(Me) Else RaisePropertyChangedEvents()
        End If
        ' Cleared even when the row was unchanged.
        _ePlexTypeChanged = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' Notifies only when another save has a higher version than the one this row holds. If
            ' no original version is available, the exception is ignored and nothing is raised.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
        Catch ex As VersionNotFoundException
            'DO NOTHING
        End Try
    End Sub

    Public Function IsAssigned() As Boolean
        Return DAL.PersonType.IsAssigned(ID)
    End Function

    ''' <summary>
    ''' Return the name as the text to display for the item.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' Falls back to the base text when Name is empty.
        Return If(String.IsNullOrEmpty(Name), MyBase.ToString, Name)
    End Function

    ''' <summary>
    ''' Compare one PersonType to another by comparing the .ToString method of each.
    ''' </summary>
    ''' <param name="obj">
    ''' The object to be compared with this instance.
    ''' </param>
    ''' <returns>
    ''' A signed number indicating the relative values of this instance and obj.
    ''' Less than zero   This instance is less than obj.
    ''' Zero This instance is equal to obj.
    ''' Greater than zero This instance is greater than obj.
    ''' </returns>
    ''' <remarks></remarks>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' A null argument sorts before any person type.
        If obj Is Nothing Then Return 1
        Dim objAsPersonType = TryCast(obj, PersonType)
        ' Orders by Name with culture-aware String.CompareTo, so "Contractor" comes before
        ' "Visitor". Non-PersonType arguments throw.
        If objAsPersonType IsNot Nothing Then Return Name.CompareTo(objAsPersonType.Name) Else Throw New ArgumentException("Object is not a PersonType")
    End Function

#End Region

#Region " System Transaction Methods and Events "

    ''' <summary>
    ''' Method used to create the system transaction
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overloads Sub SystemLogging(ByVal transaction As DbTransaction)
        Dim type As New Enums.SystemTransactionType
        ' A row not yet in a table is logged as created, a Deleted row as deleted, and any other
        ' state as updated.
        If _row.RowState = DataRowState.Detached Then
            type = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = Enums.SystemTransactionType.Deleted
        Else
            type = Enums.SystemTransactionType.Updated
        End If

        ' Any audit transaction from an earlier attempt is undone first, so retrying a save does
        ' not leave two entries.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges() 'Undo the save transaction

        ' With no delete transaction and an empty history, nothing is logged.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then 'Make sure the user is still delete/edit
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory) 'Log all other property changes (if any)
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Overloads Sub SystemLoggingAccept()
        ' Called after the save succeeds. The next edit then starts a fresh history.
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    Friend Overloads Sub SystemLoggingReject()
        ' The history is cleared here too, so the failed attempt's recorded old values are dropped
        ' along with its transactions.
        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    Friend Sub AcceptChanges()
        ' Only the ePlex flag is reset; row state and history are handled elsewhere.
        _ePlexTypeChanged = False
    End Sub

#End Region

#Region " Data Event Handlers "

    Private Overloads Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' Every live instance receives this shared event, so the ID comparison picks out the one
        ' that owns the affected row.
        If Object.Equals(r("ID"), ID) Then
            ' The current row must be removed from its table before _row is reassigned, because
            ' afterwards _row points at the replacement.
            _row.Table.Rows.Remove(_row)
            _row = r 'Hijack row
        End If
    End Sub

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Raises Name, IsVisitor and EPlexPersonType after the base events so bindings reread every
    ''' column.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IsVisitorEventArgs)
        OnPropertyChanged(EPlexPersonTypeEventArgs)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' The event is reached through the type rather than an instance, so without this
                ' line the subscription would keep the object alive and reacting to row swaps.
                RemoveHandler DAL.PersonType.ModifiedPersonTypeRemoved, AddressOf ModifiedRowDeleted
            End If
        End If
        MyBase.Dispose(disposing)
        disposedValue = True
    End Sub

#End Region

End Class
