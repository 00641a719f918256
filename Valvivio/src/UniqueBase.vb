' Base for row-backed entities that adds audit fields (last update time and user), a security
' level, a refresh time and change notification. Values are read from and written to the _row held
' by Base, and PreSave stamps the audit columns before a save. The default indexer returns
' DataAnnotations validation messages for its own three properties and defers all other names to
' Base. Change notifications go through MTDispatchHelper.BeginInvoke, and Dispose releases the
' per-instance validation contexts.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<DataContract()>
Public MustInherit Class UniqueBase
    Inherits Base
    Implements INotifyPropertyChanged
    Private _lastUpdateBy As ValvivioPrincipal
    ''' <summary>
    ''' Set to Now by the single-argument constructor; the two-argument constructor leaves it
    ''' Nothing.
    ''' </summary>
    Private _lastRefreshed As Date? = Nothing

    Public Property LastRefreshed As Date?
        Get
            Return _lastRefreshed
        End Get
        Friend Set(value As Date?)
            _lastRefreshed = value
            OnPropertyChanged(LastRefreshedEventArgs)
        End Set
    End Property

    Public ReadOnly Property LastUpdate As Date
        Get
            If _row("LastUpdate") IsNot DBNull.Value Then
                ' The column holds UTC, and ConvertDateFromUTCDate turns it back into the form
                ' that PreSave converted from.
                Return ConvertDateFromUTCDate(CDate(_row("LastUpdate")))
            End If
            ' Nothing here yields the default Date value, not a null.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LastUpdateBy As ValvivioPrincipal
        Get
            ' Looked up once and cached; later changes to the column are not read again.
            If _lastUpdateBy Is Nothing AndAlso Not IsDBNull(_row("LastUpdateBy")) Then
                _lastUpdateBy = DAL.ValvivioPrincipal.GetPrincipal(_row("LastUpdateBy"))
            End If
            Return _lastUpdateBy
        End Get
    End Property

    ''' <summary>
    ''' The range is inclusive, so 0 and 10 pass and 11 fails.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredSecurityLevel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(0, 10, ErrorMessageResourceName:="RequiredSecurityLevel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property SecurityLevel As Integer
        Get
            ' A DBNull column reads as 0, the same value PreSave writes into an empty column.
            Return If(_row("SecurityLevel") Is DBNull.Value, 0, _row("SecurityLevel"))
        End Get
        Set(value As Integer)
            ' Validating first means an out-of-range value throws ValidationException before any
            ' history is recorded or the row is changed.
            Validator.ValidateProperty(value, SecurityLevelValidationContext)
            ' The old value is recorded before it is overwritten.
            _propertyHistory.Add("SecurityLevel", SecurityLevel, Me)
            _row("SecurityLevel") = value
            OnPropertyChanged(SecurityLevelEventArgs)
        End Set
    End Property


    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim str As String = String.Empty
            Select Case propertyName
                ' For these names the result is the validation messages for the current value, one
                ' per line, or an empty string when the value is valid.
                Case "LastUpdate", "LastUpdateBy", "SecurityLevel"
                    Dim validationResults As New List(Of ValidationResult)
                    Dim context As New ValidationContext(Me, Nothing, Nothing) With {
                       .MemberName = propertyName
                   }
                    Try
                        ' An ArgumentException is swallowed, leaving no messages, so the property
                        ' reads as valid.
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, validationResults)
                    Catch ex As ArgumentException
                        'Just ignore for now
                    End Try

                    If validationResults.Count > 0 Then
                        Dim sb As New Text.StringBuilder
                        For Each validationResult In validationResults
                            sb.AppendLine(validationResult.ErrorMessage)
                        Next
                        str = sb.ToString
                    End If
                Case Else
                    str = MyBase.Item(propertyName)
            End Select
            Return str
        End Get
    End Property

    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        _lastRefreshed = Now()
    End Sub
    Protected Friend Sub New(row As DataRow, parent As Object)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Created once per instance and reused by the SecurityLevel setter; ReleaseValidation sets
    ''' them to Nothing.
    ''' </summary>
    Private LastUpdateValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LastUpdate"}
    Private LastUpdateByValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LastUpdateBy"}
    Private SecurityLevelValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SecurityLevel"}
#Region "PreSave"
    Friend Overridable Sub PreSave()
        ' Only added or modified rows get stamped. Unchanged rows keep their stored audit values,
        ' and a deleted row can be neither read nor written.
        If _row.RowState <> DataRowState.Unchanged AndAlso _row.RowState <> DataRowState.Deleted Then
            If _row("SecurityLevel") Is DBNull.Value Then
                _row("SecurityLevel") = 0
            End If
            ' The current thread principal must be a ValvivioPrincipal, or this cast throws.
            _row("LastUpdateBy") = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
            _row("LastUpdate") = ConvertDateToUTCDate(Now)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Raises both notifications in one call, for when the underlying values change all at once.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(SecurityLevelEventArgs)
        OnPropertyChanged(LastRefreshedEventArgs)
    End Sub

#Region "Notify Property Changes"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Created lazily on first use and then shared by every instance.
    ''' </summary>
    Private Shared _securityLevelEventArgs As PropertyChangedEventArgs
    Private Shared _lastRefreshedEventArgs As PropertyChangedEventArgs

    Protected Shared ReadOnly Property SecurityLevelEventArgs As PropertyChangedEventArgs
        Get
            If _securityLevelEventArgs Is Nothing Then
                _securityLevelEventArgs = New PropertyChangedEventArgs("SecurityLevel")
            End If
            Return _securityLevelEventArgs
        End Get
    End Property

    Protected Shared ReadOnly Property LastRefreshedEventArgs As PropertyChangedEventArgs
        Get
            If _lastRefreshedEventArgs Is Nothing Then
                _lastRefreshedEventArgs = New PropertyChangedEventArgs("LastRefreshed")
            End If
            Return _lastRefreshedEventArgs
        End Get
    End Property

    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' The event is passed to MTDispatchHelper.BeginInvoke instead of being raised inline, and
        ' the lambda captures e.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub
#End Region
    Protected Sub ReleaseValidation()
        LastUpdateValidationContext = Nothing
        LastUpdateByValidationContext = Nothing
        SecurityLevelValidationContext = Nothing
    End Sub

#Region "Dispose"
    ' IDisposable
    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        ' The validation contexts are released only on the first dispose with disposing set, while
        ' the base Dispose runs on every call.
        If Not Me.disposedValue Then
            If disposing Then
                ReleaseValidation()
            End If
        End If
        MyBase.Dispose(disposing)
        disposedValue = True
    End Sub
#End Region
End Class
