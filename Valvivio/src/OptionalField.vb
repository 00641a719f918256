' Wraps one DataRow describing an optional field that is either global or site-specific, and sends
' every data operation to DAL.CommonOptionalField or DAL.SiteOptionalField depending on that
' scope. Property setters validate the value, record the old value in _propertyHistory, write the
' row and raise change notifications. Save classifies the row as created, deleted or updated, adds
' it through PreSave, saves it inside the caller's DbTransaction, then saves a system transaction
' built from the history or from a pending deletion. AcceptChanges or RejectChanges must follow to
' commit or roll back both the row and those system transactions.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization

<DataContract>
Public Class OptionalField
    Inherits UniqueBase
    Implements IComparable(Of OptionalField)

#Region "Property Change Event Args"
    Protected Shared ReadOnly IsGlobalEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsGlobal")
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly ValueTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ValueType")
#End Region

#Region "Backing Fields"
    ''' <summary>
    ''' Cache of the Type last resolved from the row's "Type" text; when the text matches none of
    ''' the three cases, the getter returns whatever was cached before, which is Nothing for an
    ''' object built from an existing row.
    ''' </summary>
    Private _valueType As Type
    ''' <summary>
    ''' Set only in the constructors and never changed, so the DAL chosen for save, delete and
    ''' accept stays fixed for the object's life.
    ''' </summary>
    Private _isGlobal As Boolean
    ''' <summary>
    ''' Created by the first Delete call; Save saves it instead of a history transaction, and
    ''' AcceptChanges or RejectChanges settles and clears it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built and saved by Save from the property history, then held until AcceptChanges or
    ''' RejectChanges settles and clears it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by RejectChanges when rolling back leaves the row Detached, meaning the field was
    ''' never saved.
    ''' </summary>
    Friend Delegate Sub OptionalFieldRejectedEventHandler(item As OptionalField)
    Friend Event OptionalFieldRejected As OptionalFieldRejectedEventHandler
#End Region

#Region "Public Properties"

    Public ReadOnly Property IsGlobal As Boolean
        Get
            Return Me._isGlobal
        End Get
    End Property

    ''' <summary>
    ''' Validator.ValidateProperty in the setter throws before the history or the row is touched, so
    ''' a blank name or one over 50 characters leaves the object unchanged.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Name", Order:=0)>
    Public Property Name As String
        Get
            ' A DBNull column reads as an empty string here.
            Return Me._row("Name").ToString()
        End Get
        Set
            'check that value is valid
            Validator.ValidateProperty(value, Me.NameValidationContext)
            'add to the changes to the collection
            Me._propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
            'set the field
            Me._row("Name") = value
            'Notify that the property has changed
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Stored in the "Type" column as the short type name, for example GetType(Double) is written
    ''' as "Double" and read back as GetType(Double).
    ''' </summary>
    Public Property ValueType As Type
        Get
            Select Case Me._row("Type")
                Case "String"
                    Me._valueType = GetType(String)
                Case "Double"
                    Me._valueType = GetType(Double)
                Case "DateTime"
                    Me._valueType = GetType(DateTime)
            End Select
            Return Me._valueType
        End Get
        Set
            ' Nothing is treated as String rather than rejected.
            If value Is Nothing Then value = GetType(String)

            ' Anything other than String, Double or DateTime, such as GetType(Integer), throws
            ' before a history entry is recorded.
            If value IsNot GetType(String) And value IsNot GetType(Double) And value IsNot GetType(DateTime) Then
                Throw New ArgumentException(Utils.GetResource("OptionalFieldTypeInvalid"))
            End If

            'add to the changes to the collection
            Me._propertyHistory.Add("ValueType", Me.ValueType, Me, False, "", True, Nothing)
            'set the field
            Me._row("Type") = value.Name
            'Notify that the property has changed
            OnPropertyChanged(ValueTypeEventArgs)
        End Set
    End Property

#End Region

#Region "Errors"
    ''' <summary>
    ''' Returns validation text for a property: attribute errors first, one per line; if there are
    ''' none, the custom checks run; unknown property names go to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorMessage As String = String.Empty

            Select Case propertyName
                Case "IsGlobal", "Name", "ValueType"
                    'declare a collection for the validation results
                    Dim validationResults = New List(Of ValidationResult)
                    'Get a context for validation 
                    Dim validationContext As New ValidationContext(Me) With {.MemberName = propertyName}
                    Try
                        ' Reads the current value through TypeDescriptor and checks it against the
                        ' property's attributes; IsGlobal carries none, so it yields no results.
                        System.ComponentModel.DataAnnotations.Validator.TryValidateProperty(System.ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), validationContext, validationResults)
                    Catch ex As ArgumentException
                        'this will occur if the property doesnt exist on the class
                    End Try
                    If validationResults.Count > 0 Then
                        'add the error messages to the string
                        Dim errorsBuilder As New System.Text.StringBuilder
                        For Each vr In validationResults
                            errorsBuilder.AppendLine(vr.ErrorMessage)
                        Next
                        errorMessage = errorsBuilder.ToString()
                    End If
                    ' Attribute errors end the check, so the custom messages below appear only
                    ' when the attributes pass.
                    If Not String.IsNullOrEmpty(errorMessage) Then Return errorMessage

                    Select Case propertyName
                        Case "ValueType"
                            ' Reached mainly when the row's "Type" text matches no known type and
                            ' the getter returns the cached value instead.
                            If Me.ValueType IsNot GetType(String) And Me.ValueType IsNot GetType(Double) And Me.ValueType IsNot GetType(DateTime) Then Return Utils.GetResource("OptionalFieldTypeInvalid")
                        Case "Name"
                            If String.IsNullOrEmpty(Me.Name) Or String.IsNullOrWhiteSpace(Me.Name) Then Return Utils.GetResource("ProvideOptionalFieldName")
                    End Select

                Case Else
                    Return MyBase.Item(propertyName)
            End Select
            ' An empty string here means no error.
            Return errorMessage

        End Get
    End Property
#End Region

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Added, Modified, Deleted and Detached all count as modified.
            Return Me._row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

    Private IsGlobalValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsGlobal"}
    ''' <summary>
    ''' Built once per instance and reused by the Name setter for every assignment.
    ''' </summary>
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private ValueTypeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValueType"}

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)

        ' Scope is read from the row once; later changes to the column are not seen by IsGlobal.
        Me._isGlobal = CBool(Me._row("IsGlobal"))

        ' Both removal events are handled regardless of scope, because ModifiedRowDeleted filters
        ' by ID.
        AddHandler DAL.CommonOptionalField.ModifiedOptionalFieldRemoved, AddressOf Me.ModifiedRowDeleted
        AddHandler DAL.SiteOptionalField.ModifiedSiteOptionalFieldRemoved, AddressOf Me.ModifiedRowDeleted

    End Sub

    ''' <summary>
    ''' Creates a row from the DAL that matches the scope; Save sees it as Detached and records a
    ''' Created transaction.
    ''' </summary>
    Protected Friend Sub New(ByVal name As String, ByVal isGlobal As Boolean)

        'create a new row to be inserted
        MyBase.New(If(isGlobal, DAL.CommonOptionalField.Create(), DAL.SiteOptionalField.Create()))
        Me._valueType = GetType(String)
        ' Goes through the setter, so an invalid name throws from the constructor and the name
        ' lands in the history.
        Me.Name = name
        ' Written straight to the row, bypassing the ValueType setter, so no history entry is made
        ' for the default type.
        Me._row("Type") = Me._valueType.Name
        Me._row("IsGlobal") = isGlobal
        Me._isGlobal = isGlobal

        AddHandler DAL.CommonOptionalField.ModifiedOptionalFieldRemoved, AddressOf Me.ModifiedRowDeleted
        AddHandler DAL.SiteOptionalField.ModifiedSiteOptionalFieldRemoved, AddressOf Me.ModifiedRowDeleted

    End Sub

#Region "Transaction Methods"

    ''' <summary>
    ''' Call after the database transaction commits: it accepts the row in its DAL, clears the
    ''' history and settles any pending system transactions.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Me._isGlobal Then
            DAL.CommonOptionalField.AcceptChanges(Me._row)
        Else
            DAL.SiteOptionalField.AcceptChanges(Me._row)
        End If
        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.AcceptChanges()
            Me._savedSystemTransaction = Nothing
        End If

        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.AcceptChanges()
            Me._deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds the row to the table of the DAL that matches its scope.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        If Me.IsGlobal Then
            DAL.CommonOptionalField.Add(Me._row)
        Else
            DAL.SiteOptionalField.Add(Me._row)
        End If
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        'Perform the save
        Dim systemTransaction As Enums.SystemTransactionType = Nothing
        ' The state is read before PreSave adds the row, because adding it changes a Detached
        ' state; a new field is recorded as Created.
        If Me._row.RowState = DataRowState.Detached Then
            systemTransaction = Enums.SystemTransactionType.Created
        ElseIf Me._row.RowState = DataRowState.Deleted Then
            systemTransaction = Enums.SystemTransactionType.Deleted
        Else
            systemTransaction = Enums.SystemTransactionType.Updated
        End If

        ' A deleted row is already in its table, so it skips PreSave.
        If Me._row.RowState <> DataRowState.Deleted Then Me.PreSave()

        If Me.IsGlobal Then
            DAL.CommonOptionalField.Save(Me._row, transaction)
        Else
            DAL.SiteOptionalField.Save(Me._row, transaction)
        End If
        ' A pending deletion takes precedence over the history; with no deletion and an empty
        ' history, no system transaction is saved.
        If (Me._deletedSystemTransaction Is Nothing) AndAlso Me._propertyHistory.Count > 0 Then
            Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransaction, New List(Of Object) From {Me}, Me._propertyHistory, Nothing, "", "")
            Me._savedSystemTransaction.Save(transaction)
        Else
            If Me._deletedSystemTransaction IsNot Nothing Then
                Me._deletedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Created only once, so repeated Delete calls before a save do not duplicate the deletion
        ' record; the CType throws if Parent is neither Nothing nor a Site.
        If Me._deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, CType(Me.Parent, Site), String.Empty, String.Empty)
        End If

        If Me.IsGlobal Then
            DAL.CommonOptionalField.Delete(Me._row)
        Else
            DAL.SiteOptionalField.Delete(Me._row)
        End If
    End Sub

    ''' <summary>
    ''' Raises change notifications when the row's original version is newer than maxRowVersion; new
    ''' rows are skipped.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' If the row is new, don't check for changes
            If Not Me.IsNew Then
                'if the row has changed since the last version we need for this changeset
                If Me.OriginalRowVersion > maxRowVersion Then
                    RaisePropertyChangedEvents()
                End If
            End If
            'catch the exception where the version cannot be found (this is caused because we need to update the Site record before we get the updated record from the server. If the optional field does not existed when the site was updated, we wont be able to get the original version
        Catch ex As VersionNotFoundException

        End Try
    End Sub

    Public Overrides Sub RejectChanges()
        If Me._row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' Detached after the base reject means the row was added but never saved.
            If Me._row.RowState = DataRowState.Detached Then
                'this record did not previously exist in the database (as far as we know), and therefor cannot exist now
                RaiseEvent OptionalFieldRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        ' History and system transactions are cleared even when the row itself was unchanged.
        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.RejectChanges()
            Me._savedSystemTransaction = Nothing
        End If

        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.RejectChanges()
            Me._deletedSystemTransaction = Nothing
        End If

    End Sub

#End Region

#Region "Utilities"
    Public Function IsAssigned() As Boolean
        ' Asks the DAL whether any person uses this field, matched by ID.
        Return DAL.PersonOptionalFields.IsAssigned(Me.ID)
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' When a DAL reports a removed row with this ID, this object drops its own row from its table
    ''' and adopts the reported row instead.
    ''' </summary>
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' The shared Object.Equals compares boxed IDs by value, not by reference.
        If Equals(r("ID"), Me.ID) Then
            Me._row.Table.Rows.Remove(Me._row)
            Me._row = r
        End If
    End Sub
#End Region

    ''' <summary>
    ''' IsGlobal is left out because it never changes after construction.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(ValueTypeEventArgs)
    End Sub

    Public Function CompareTo(other As OptionalField) As Integer Implements IComparable(Of OptionalField).CompareTo
        ' Equal IDs give 0; otherwise Comparer.Default orders the IDs, which must be comparable to
        ' each other, and a Nothing argument throws.
        Return If(Equals(Me.ID, other.ID), 0, System.Collections.Comparer.Default.Compare(Me.ID, other.ID))
    End Function
End Class
