' Wraps one group DataRow and exposes its columns as properties that validate, record the prior
' value in _propertyHistory, write the row, then raise PropertyChanged. Saving runs PreSave, which
' hands the row to DAL.Group.Add, then Save within a DbTransaction. SystemLogging builds a system
' transaction from the recorded history, and AcceptChanges or RejectChanges later commits or
' undoes both that entry and the row. The access template is looked up in the parent Site's
' template list by ID and cached until the row's ID column stops matching. Sorting uses Number and
' equality uses ID.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization

<DataContract>
Public Class Group : Inherits UniqueBase
    Implements IComparable(Of Group)
    Implements IEquatable(Of Group)

    ''' <summary>
    ''' Raised only from RejectChanges, when rejecting leaves the row Detached, so listeners can
    ''' drop a group that was never stored.
    ''' </summary>
    Friend Event GroupRejected(ByVal item As Group)

#Region "Properties"

    ''' <summary>
    ''' Shared args are reused by the setter and by RaisePropertyChangedEvents, so raising the event
    ''' allocates nothing per instance.
    ''' </summary>
    Protected Shared ReadOnly ActiveEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Active")
    ''' <summary>
    ''' Bound to this instance with MemberName set, so Validator.ValidateProperty applies the
    ''' attributes declared on Active.
    ''' </summary>
    Private ActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Active"}
    <Required(ErrorMessageResourceName:="RequiredGroupActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Active", Order:=2)>
    Public Property Active() As Boolean
        Get
            Return CBool(_row.Item("Active"))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, ActiveValidationContext)  'throws exception if invalid
            ' The getter still reads the old row value here, so the history gets the prior value;
            ' this must stay before the row write.
            _propertyHistory.Add("Active", Active, Me)
            _row.Item("Active") = value
            OnPropertyChanged(ActiveEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly IsVisitorEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsVisitor")
    Private IsVisitorValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsVisitor"}
    <Required(ErrorMessageResourceName:="RequiredIsVisitorGroup", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="IsVisitor", Order:=3)>
    Public Property IsVisitor() As Boolean
        Get
            Return CBool(_row.Item("IsVisitor"))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IsVisitorValidationContext) 'throws exception if invalid
            _propertyHistory.Add("IsVisitor", IsVisitor, Me)
            _row.Item("IsVisitor") = value
            OnPropertyChanged(IsVisitorEventArgs)
        End Set
    End Property

    Private _intrusionUser As Integer
    Private _intrusionUsers As System.Collections.ObjectModel.ObservableCollection(Of IntrusionUser)
    Protected Shared ReadOnly IntrusionUserEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IntrusionUser")
    Public Property IntrusionUser As Integer
        Get
            ' A DBNull column reads as 0, and the value is cached in _intrusionUser on every get.
            _intrusionUser = CInt(If(IsDBNull(_row.Item("IntrusionUserNumber")), 0, _row.Item("IntrusionUserNumber")))
            Return _intrusionUser
        End Get
        Set(ByVal value As Integer)
            ' History is keyed by the column name IntrusionUserNumber, not the property name.
            _propertyHistory.Add("IntrusionUserNumber", IntrusionUser, Me)
            _intrusionUser = value

            ' For an Integer, comparing with Nothing means comparing with 0, so setting 0 stores
            ' DBNull and the getter later reads it back as 0.
            If value <> Nothing Then
                _row.Item("IntrusionUserNumber") = _intrusionUser
            Else
                _row.Item("IntrusionUserNumber") = DBNull.Value
            End If
            OnPropertyChanged(IntrusionUserEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly IsEPlexEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsEPlex")
    Private IsEPlexValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsEPlex"}
    <Required(ErrorMessageResourceName:="RequiredIsEPlexGroup", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="IsEPlex", Order:=4)>
    Public Property IsEPlex() As Boolean
        Get
            Return CBool(_row.Item("IsEPlex"))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IsEPlexValidationContext)  'throws exception if invalid
            _propertyHistory.Add("IsEPlex", IsEPlex, Me)
            _row.Item("IsEPlex") = value
            OnPropertyChanged(IsEPlexEventArgs)
        End Set
    End Property


    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(255, ErrorMessageResourceName:="LengthName255", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Name", Order:=0)>
    Public Property Name() As String
        Get
            Return CStr(_row.Item("Name"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)  'throws exception if invalid
            _propertyHistory.Add("Name", Name, Me)
            _row.Item("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly NumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Number")
    Private NumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
    <Required(ErrorMessageResourceName:="RequiredGroupNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(1, 511, ErrorMessageResourceName:="RequiredGroupNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Number", Order:=1)>
    Public Property Number() As UInteger
        Get
            Return CUInt(_row.Item("Number"))
        End Get
        Set(ByVal value As UInteger)
            ' Number has a Range of 1 to 511, so 0 or 512 throws here before any history or row
            ' change.
            Validator.ValidateProperty(value, NumberValidationContext)  'throws exception if invalid
            _propertyHistory.Add("Number", Number, Me)
            _row.Item("Number") = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    Private _accessTemplate As JalvaroAccessTemplate
    Protected Shared ReadOnly AccessTemplateEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AccessTemplate")
    Public Property AccessTemplate As JalvaroAccessTemplate
        Get
            ' Drops the cache if the row's template ID changed some other way, for example through
            ' RejectChanges, so the next step reloads it.
            If _accessTemplate IsNot Nothing AndAlso Not Object.Equals(_accessTemplate.ID, _row.Item("JalvaroAccessTemplate_ID")) Then
                _accessTemplate = Nothing
            End If
            If _accessTemplate Is Nothing AndAlso Not IsDBNull(_row.Item("JalvaroAccessTemplate_ID")) Then
                ' Parent must be a Site. If no template has the ID, this returns Nothing and the
                ' lookup runs again on the next get.
                _accessTemplate = (CType(Parent, Site)).JalvaroAccessTemplates.FirstOrDefault(Function(x) Object.Equals(x.ID, _row.Item("JalvaroAccessTemplate_ID")))
            End If
            Return _accessTemplate
        End Get
        Set(ByVal value As JalvaroAccessTemplate)
            ' Records the previous template object, not its ID, under the column name.
            _propertyHistory.Add("JalvaroAccessTemplate_ID", AccessTemplate, Me)
            If value IsNot Nothing Then
                _row.Item("JalvaroAccessTemplate_ID") = value.ID
            Else
                _row.Item("JalvaroAccessTemplate_ID") = DBNull.Value
            End If
            _accessTemplate = value
            OnPropertyChanged(AccessTemplateEventArgs)
        End Set
    End Property

#End Region

#Region "History"
    Public ReadOnly Property AccessTemplateChanged As Boolean
        Get
            ' A newly added row has no Original version, so it counts as changed whenever any
            ' template is assigned.
            If Not _row.HasVersion(DataRowVersion.Original) Then
                Return Not IsDBNull(_row.Item("JalvaroAccessTemplate_ID"))
            End If
            ' Compares hash codes of the original and current column values; for example, DBNull
            ' in both gives equal hashes, so the result is False.
            Return _row.Item("JalvaroAccessTemplate_ID", DataRowVersion.Original).GetHashCode <> _row.Item("JalvaroAccessTemplate_ID").GetHashCode
        End Get
    End Property

#End Region

#Region "Overrides"

    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim ValidationResult As String = String.Empty
            Select Case propertyName
                ' Both properties go through attribute validation so their messages can be shown;
                ' every other name is left to the base class.
                Case "IsVisitor", "Name" ' treat empty string as error to display red exclamation mark in UI
                    Dim CheckAllDb As New List(Of ValidationResult)
                    Dim ValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                    Try
                        ' Reads the current value through TypeDescriptor and collects failures
                        ' instead of throwing. An ArgumentException from validation is ignored,
                        ' which leaves the list empty.
                        Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), ValidationContext, CheckAllDb)
                    Catch ex As ArgumentException
                    End Try
                    If CheckAllDb.Count > 0 Then
                        Dim stringBuilder As New System.Text.StringBuilder()
                        For Each validationItem As ValidationResult In CheckAllDb
                            ' Each message goes on its own line. An empty result means no error.
                            stringBuilder.AppendLine(validationItem.ErrorMessage)
                        Next
                        ValidationResult = stringBuilder.ToString
                    End If

                Case Else
                    ValidationResult = MyBase.Item(propertyName)
            End Select
            Return ValidationResult
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Any state other than Unchanged counts as modified, including Added, Modified and
            ' Deleted.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region

#Region "Constructor"


    'Constructor for wrapping existing DataRows
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal number As UInteger, ByVal parent As Site)
        ' DAL.Group.Create supplies a fresh row. The assignments below run through the setters, so
        ' they are validated and also written to the history.
        MyBase.New(DAL.Group.Create, parent)
        Me.Number = number
        ' For example, number 7 gives the Group resource text followed by " # 007", because D3
        ' pads the number to three digits.
        Name = String.Format("{0} # {1:D3}", Utils.GetResource("Group"), Me.Number)
        Active = False
        IsVisitor = False
    End Sub

    Protected Friend Sub New(ByVal number As UInteger, ByVal name As String, ByVal parent As Site)
        Me.New(number, parent)
        ' A null or whitespace name keeps the default name set by the other constructor.
        If Not String.IsNullOrWhiteSpace(name) Then
            Me.Name = name
        End If
    End Sub
#End Region

#Region "Methods"
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        ' Runs the base PreSave first, then passes the row to DAL.Group.Add.
        DAL.Group.Add(_row)
    End Sub
    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        PreSave()
        ' Adds only changed rows, and only once, so repeated calls do not queue the same row
        ' twice.
        If _row.RowState <> DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then
            rowsToSave.Add(_row)
        End If
    End Sub
    Protected Friend Overrides Sub Delete()
        DAL.Group.Delete(_row)
    End Sub

    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        ' A deleted row skips PreSave, so DAL.Group.Add is never called for it, but it still goes
        ' to DAL.Group.Save to carry out the delete.
        If _row.RowState <> DataRowState.Deleted Then
            PreSave()
        End If

        DAL.Group.Save(_row, transaction)
    End Sub

    Friend Sub AcceptChanges()
        DAL.Group.AcceptChanges(_row)
        ' After the commit, the recorded old values no longer describe pending edits, so they are
        ' cleared.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            ' Finalizes the log entry written by SystemLogging in the same save.
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

#Region "Logging"

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Friend Sub SystemLogging(ByVal transaction As DbTransaction)
        Dim whatHappened As Enums.SystemTransactionType = Nothing
        ' The row state decides the logged action: Detached means Created, Deleted means Deleted,
        ' and anything else means Updated.
        If _row.RowState = DataRowState.Detached Then
            whatHappened = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            whatHappened = Enums.SystemTransactionType.Deleted
        Else
            whatHappened = Enums.SystemTransactionType.Updated
        End If
        ' With no recorded history, no entry is written and nothing is kept for AcceptChanges or
        ' RejectChanges to finalize.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(whatHappened, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site))
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

#End Region

    Public Overrides Sub RejectChanges()
        'Push all value back to original value
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' If the row is Detached after rejecting, the group has no stored row to fall back to,
            ' so it announces its removal instead of refreshing bindings.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent GroupRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        ' Clears the history and undoes any pending log entry even when the row was already
        ' Unchanged.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' Refreshes bindings only for stored rows whose original version is newer than
            ' maxRowVersion. The exception is ignored for rows that lack that version.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As System.Data.VersionNotFoundException
        End Try
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Return MyBase.Validate(validationErrors)
    End Function

    Public Overrides Function ToString() As String
        ' The display text is simply the Name column.
        Return Name
    End Function
#End Region

    Public Function GetGroupAccessLevels() As DataSet
        ' Passes this group's ID to the data layer and returns its DataSet unchanged.
        Return DAL.Group.GetGroupAccessLevels(Me.ID)
    End Function

#Region "IComparable, IEquatable Implementation"

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Raises every column-backed property so bindings re-read the row after a reject or an
        ' outside refresh.
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ActiveEventArgs)
        OnPropertyChanged(IntrusionUserEventArgs)
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IsVisitorEventArgs)
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(IsEPlexEventArgs)
        OnPropertyChanged(AccessTemplateEventArgs)
    End Sub

    Public Function CompareTo(ByVal other As Group) As Integer Implements IComparable(Of Group).CompareTo
        ' Groups that are not equal but share a Number get 1 both ways. For example, two distinct
        ' groups both numbered 5 each sort after the other.
        If Me = other Then
            Return 0
        Else
            If Me.Number < other.Number Then
                Return -1
            Else
                Return 1
            End If
        End If
    End Function

    Public Overloads Function Equals(ByVal other As Group) As Boolean Implements IEquatable(Of Group).Equals
        If other Is Nothing Then Return False
        ' Equality uses only ID, so two instances that wrap rows with the same ID are equal
        ' whatever their other values.
        If Me.ID = other.ID Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Dispose"
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The contexts are released only on the first Dispose(True), while the base Dispose runs
        ' on every call.
        If Not Me.disposedValue Then
            If disposing Then
                Me.ActiveValidationContext = Nothing
                Me.NameValidationContext = Nothing
                Me.NumberValidationContext = Nothing
                Me.IsVisitorValidationContext = Nothing
                Me.IsEPlexValidationContext = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub
#End Region

End Class
