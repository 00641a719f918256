' Declares the state and data-bound properties of the transaction settings: the wrapped row's
' Active and Name columns, lazily loaded child parts, per-column validation and the
' change-tracking fields used by the lifecycle methods. Scalar setters validate through data
' annotations, record the old value in the property history, write the row and then raise
' PropertyChanged. Child getters create or load their part on first read and hook it to the change
' handlers, so a child's edits count toward WasModified once that child has been loaded or
' created. ChangedSettings holds one list of child IDs per child kind, under the keys that the
' refresh and accept logic index.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Threading

Partial Public Class TransactionSettings
    Inherits UniqueBase

    ''' <summary>
    ''' A shared cache of details strings for all instances, loaded for the current thread's
    ''' principal.
    ''' </summary>
    Private Shared _detailsList As ObservableCollection(Of String)
    Private _loggingFilter As LoggingFilter
    Private _responseInstruction As ResponseInstruction
    Private _actions As EventActionList
    Private _deviceTransactions As DeviceTransactionList
    Private _escalations As EscalationList
    Private _viewFilters As ViewFilterList
    ''' <summary>
    ''' Set by the change handlers and by the new-instance constructor; cleared by AcceptChanges,
    ''' RejectChanges and any refresh without keepChanges.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Created on the first read of ChangedSettings; read directly only where Nothing is allowed.
    ''' </summary>
    Private _changedSettings As Dictionary(Of String, List(Of Guid))

    ''' <summary>
    ''' True only while children are refreshed, so their change events do not set _wasModified.
    ''' </summary>
    Private Refreshing As Boolean

    ''' <summary>
    ''' Set when a DAL delete event has replaced this object's row.
    ''' </summary>
    Protected ModifiedRowDeleted As Boolean
    Friend Event TransactionSettingsRejectedEvent(sender As TransactionSettings)

    ''' <summary>
    ''' Built by Delete(False) and written by the next Save; AcceptChanges and RejectChanges clear
    ''' it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ' This is used if we are saving in chunks and build up to a SystemTransactionMessage in a LocalService 
    Private _savedSystemTransaction As SystemTransaction = Nothing

#Region " Properties "

    <Required(ErrorMessageResourceName:="RequiredTransactionSettingsActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Active As Boolean
        Get
            ' CBool cannot convert DBNull, so the column must hold a value; the new-instance
            ' constructor sets it to True.
            Return CBool(_row("Active"))
        End Get
        Set(ByVal value As Boolean)
            ' Validation runs before anything is recorded, so a rejected value leaves both the row
            ' and the history untouched.
            Validator.ValidateProperty(value, ActiveValidationContext)

            ' The history receives the value read before the write, and Save builds the audit
            ' record from it.
            _propertyHistory.Add("Active", Active, Me, False, "", True, Nothing)
            _row("Active") = value
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Built once per instance with Me as the validated object and reused by the setter.
    ''' </summary>
    Private ActiveValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Active"}
    Protected Shared ReadOnly ActiveEventArgs As New PropertyChangedEventArgs("Active")


    Public Shared ReadOnly Property DetailsList As ObservableCollection(Of String)
        Get
            ' An empty collection is treated like an unloaded one, so it is fetched again on every
            ' read until it has items.
            If _detailsList Is Nothing OrElse _detailsList.Count = 0 Then
                _detailsList = DAL.EmergencyContact.GetDetails(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal))
            End If
            Return _detailsList
        End Get
    End Property

    Public Property LoggingFilter As LoggingFilter
        Get
            ' Loaded from the DAL on first read; if the DAL returns Nothing, no handlers are
            ' attached and the next read tries again.
            If _loggingFilter Is Nothing Then
                _loggingFilter = DAL.LoggingFilter.GetLoggingFilter(Me)
                If _loggingFilter IsNot Nothing Then
                    AddHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
                    AddHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged
                End If
            End If
            Return _loggingFilter
        End Get
        Set(ByVal value As LoggingFilter)
            ' Assigning here moves the change handlers from the old filter to the new one.
            If _loggingFilter IsNot Nothing Then
                RemoveHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
                RemoveHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged
            End If
            _loggingFilter = value
            If _loggingFilter IsNot Nothing Then
                AddHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
                AddHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged
            End If
            ' Raised even when the same filter is assigned again.
            OnPropertyChanged(LoggingFilterEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly LoggingFilterEventArgs As New PropertyChangedEventArgs("LoggingFilter")

    ''' <summary>
    ''' Gets or sets the setting name
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            ' ToString on a DBNull column value gives an empty string.
            Return _row("Name").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)

            ' As with Active, the old name is recorded before the new one is written.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")

    Public ReadOnly Property ResponseInstruction As ResponseInstruction
        Get
            If _responseInstruction Is Nothing Then
                ' Loaded on first read and hooked up so its edits mark the settings modified.
                _responseInstruction = DAL.ResponseInstruction.GetResponseInstruction(Me)

                AddHandler _responseInstruction.PropertyChanged, AddressOf PropertyHasChanged
                AddHandler _responseInstruction.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _responseInstruction
        End Get
    End Property

    Public ReadOnly Property Actions As EventActionList
        Get
            If _actions Is Nothing Then
                ' Created on first read with this object as owner; edits, additions and removals
                ' then mark the settings modified.
                _actions = New EventActionList(Me)
                AddHandler _actions.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _actions.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _actions
        End Get
    End Property

    Public ReadOnly Property DeviceTransactions As DeviceTransactionList
        Get
            If _deviceTransactions Is Nothing Then
                ' Only additions and removals are tracked here, because no item-change handler is
                ' attached for device transactions.
                _deviceTransactions = New DeviceTransactionList(Me)
                AddHandler _deviceTransactions.CollectionChanged, AddressOf CollectionHasChanged
            End If
            Return _deviceTransactions
        End Get
    End Property

    Public ReadOnly Property Escalations As EscalationList
        Get
            If _escalations Is Nothing Then
                ' Escalations also report changes in their own child collections.
                _escalations = New EscalationList(Me)
                AddHandler _escalations.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _escalations.ChildCollectionChanged, AddressOf ChildCollectionHasChanged
                AddHandler _escalations.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _escalations
        End Get
    End Property

    Public ReadOnly Property ViewFilters As ViewFilterList
        Get
            If _viewFilters Is Nothing Then
                _viewFilters = New ViewFilterList(Me)
                AddHandler _viewFilters.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _viewFilters.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _viewFilters
        End Get
    End Property

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns per-column error text for bindings, where an empty string means valid.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim errorMessage As String = String.Empty

            ' Apply the same set of validation rules as on the setters
            Select Case propertyName
                Case "Active", "Name"
                    ' An ArgumentException from validation is swallowed, so the column then
                    ' reports no error.
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' Reads the property through reflection and checks it against the same
                        ' attributes as its setter, collecting every message instead of throwing;
                        ' several messages are joined one per line.
                        Validator.TryValidateProperty(Me.GetType().GetProperty(propertyName).GetValue(Me, Nothing), context, results)

                        If results.Count > 0 Then
                            Dim sb As New Text.StringBuilder
                            For Each msg As ValidationResult In results
                                sb.AppendLine(msg.ErrorMessage)
                            Next
                            errorMessage = sb.ToString
                        End If
                    Catch ex As ArgumentException

                    End Try

                ' The logging filter never reports an error at this level.
                Case "LoggingFilter"
                    ' Do nothing

                Case Else
                    ' Any other name is left to the base class.
                    errorMessage = MyBase.Item(propertyName)
            End Select

            Return errorMessage
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Reports the local flag, which is fed by the row and by every loaded child.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Lazily creates one ID list per child kind. AcceptChanges and RefreshChildren index these six
    ''' keys directly, so a missing key would throw KeyNotFoundException there.
    ''' </summary>
    Public ReadOnly Property ChangedSettings As Dictionary(Of String, List(Of Guid))
        Get
            If _changedSettings Is Nothing Then
                _changedSettings = New Dictionary(Of String, List(Of Guid))
                _changedSettings.Add("DeviceTransactions", New List(Of Guid))
                _changedSettings.Add("LoggingFilter", New List(Of Guid))
                _changedSettings.Add("ResponseInstruction", New List(Of Guid))
                _changedSettings.Add("Actions", New List(Of Guid))
                _changedSettings.Add("Escalations", New List(Of Guid))
                _changedSettings.Add("ViewFilters", New List(Of Guid))
            End If
            Return _changedSettings
        End Get
    End Property

End Class
