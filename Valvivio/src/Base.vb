Imports System.Text
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Runtime.CompilerServices
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Of the members shown here, only ID is a data member. The row itself is not serialized.
''' </summary>
<DataContract>
Public MustInherit Class Base : Implements IEquatable(Of Base), IEquatable(Of Guid), IEquatable(Of DataRow), IDisposable, IDataErrorInfo


#Region " Attributes "

    ' The data row that holds the field information for the
    ' current object.
    Protected _row As DataRow

    ' The parent of the current base object.
    Private _parent As Object

    ' The list of validation errors.
    Protected _validationErrors As List(Of ValvivioValidationError)

    Private _id As Object

#Region " Property History Collection Back "
    ''' <summary>
    ''' Once loaded and/or completed, delete it to save some memory.
    ''' </summary>
    ''' <remarks></remarks>
    Private _pHistory As PropertyHistoryList
    Protected Friend Property _propertyHistory As PropertyHistoryList
        Get
            ' Create history collection object if it is nothing yet.
            If _pHistory Is Nothing Then
                ' The history list is created lazily. After ReleasePropertyHistory, the next
                ' read creates an empty list, so earlier changes can no longer be undone.
                _pHistory = New PropertyHistoryList
            End If

            Return _pHistory
        End Get
        Set(ByVal value As PropertyHistoryList)
            _pHistory = value
        End Set
    End Property

    ''' <summary>
    ''' Release history collection object to save some memory if the user is not planning to undo pass changes ( and not at an undoing point).
    ''' </summary>
    ''' <remarks>
    ''' The main purpose of this method is to ensure that we free up memory in the clients. We should only call it out from the client once
    ''' the user has made no change to the data or is happy with the new data she/he has already modified. It prevents the user from going back 
    ''' to previous changes once this is done.
    ''' </remarks>
    Protected Friend Sub ReleasePropertyHistory()
        ' Properly dispose of each object in history list.
        If _pHistory IsNot Nothing Then
            ' Each entry is disposed before the list is dropped. Entries must not be used
            ' after release.
            For Each p As PropertyHistory In _propertyHistory
                p.Dispose()
            Next

            ' Make history nothing so that clients can call it after disposing
            ' to save memory.
            _propertyHistory = Nothing
        End If
    End Sub
#End Region

#End Region

#Region " Constructor(s) "

    ''' <summary>
    ''' Creates a reference to the cursor/datarow associated with the current object.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal row As DataRow)
        If row Is Nothing Then
            ' A record cannot exist without a row. The ID column, however, is optional.
            Throw New ArgumentNullException(DirectCast(Nothing, String), "The data row is nothing")
        End If
        _row = row
        If _row.Table.Columns.Contains("ID") Then
            ' The identifier is captured once, at construction. Later edits to the row's ID
            ' column do not change ID, Equals or GetHashCode. DBNull and a missing ID column
            ' both leave it Nothing.
            _id = If(IsDBNull(_row("ID")), Nothing, _row("ID"))
        End If
    End Sub

    ''' <summary>
    ''' Creates a reference to the cursor/datarow associated with the current object.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="parent">The parent of the base object.</param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
        If row Is Nothing Then
            Throw New ArgumentNullException(DirectCast(Nothing, String), "The data row is nothing")
        End If
        _row = row
        _parent = parent
        If _row.Table.Columns.Contains("ID") Then
            _id = If(IsDBNull(_row("ID")), Nothing, _row("ID"))
        End If
    End Sub

#End Region

#Region " Abstract Method(s) "
    Protected Friend MustOverride Sub Delete()
    Protected MustOverride Sub RaisePropertyChangedEvents()
    Protected Friend MustOverride Sub CheckForChanges(ByVal maxRowVersion As Long)
#End Region

#Region " Properties "
    <DataMember(Name:="ID", EmitDefaultValue:=False)> _
    Public Property ID() As Guid
        Get
            Dim tempValue As Object = _id
            If tempValue Is Nothing Then
                ' Returning Nothing from a Guid property yields Guid.Empty. Every record
                ' without an identifier therefore reports Guid.Empty.
                Return Nothing
            Else
                ' This cast throws if the ID column holds anything other than a Guid.
                Return CType(tempValue, Guid)
            End If
        End Get
        Private Set(ByVal value As Guid)
        End Set
    End Property

    Public Property Parent() As Object
        Get
            Return _parent
        End Get
        Protected Set(ByVal value As Object)
            _parent = value
        End Set
    End Property

    ''' <summary>
    ''' Returns true if the object row is new.
    ''' </summary>
    ''' <returns>A boolean value.</returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property IsNew() As Boolean
        Get
            ' AndAlso binds tighter than OrElse, so this reads "Added, or Detached without an
            ' Original version". A row that was accepted and then removed from its table keeps
            ' its Original version and is not counted as new.
            Return _row.RowState = DataRowState.Added OrElse _row.RowState = DataRowState.Detached AndAlso Not _row.HasVersion(DataRowVersion.Original)
        End Get
    End Property

    ''' <summary>
    ''' Returns true if the object was modified or is new.
    ''' </summary>
    ''' <returns>A boolean value.</returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property WasModified() As Boolean
        Get
            ' Detached and Deleted rows also count as modified, as does any state other than
            ' Unchanged.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#Region " Row Version "
    ''' <summary>
    ''' Returns the original row version of the record.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Protected ReadOnly Property OriginalRowVersion() As Long
        Get
            ' Check if the row has a version counter
            Dim _originalRowVersion As Long = -1

            If _row.HasVersion(DataRowVersion.Original) Then
                ' Make a copy of the rowVersion in the row.
                ' Note: if not copied, the binary field in the table would get reversed in the datatable
                If Not IsDBNull(_row("RowVersion", DataRowVersion.Original)) Then
                    ' The array is cloned so that the in-place reverse below does not flip the
                    ' bytes stored in the row's Original version. The value is -1 when there
                    ' is no Original version or the stored value is DBNull.
                    ' BitConverter.ToInt64 needs at least 8 bytes.
                    Dim originalRowVersionBytes As Byte() = DirectCast(CType(_row("RowVersion", DataRowVersion.Original), Byte()).Clone, Byte())

                    ' The bytes returned from sql are in reverse order
                    If BitConverter.IsLittleEndian Then
                        Array.Reverse(originalRowVersionBytes)
                    End If
                    ' Example: the stored bytes 00 00 00 00 00 00 01 05 are reversed on a
                    ' little-endian machine, and the result is read as 261.
                    _originalRowVersion = BitConverter.ToInt64(originalRowVersionBytes, 0)
                End If
            End If
            Return _originalRowVersion
        End Get
    End Property
#End Region

#Region " Validation "
    ''' <summary>
    ''' Gets a validation error for the object.
    ''' </summary>
    ''' <value></value>
    ''' <returns>A validation error string.</returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            Dim _error As String = String.Empty
            Dim _validationResults As New List(Of ValidationResult)

            ' Validate the object and only give the first error found to the datagrid. Otherwise
            ' because the ErrorProvider only fetches the first error, it would not display
            ' all the errors.
            System.ComponentModel.DataAnnotations.Validator.TryValidateObject(Me, New ValidationContext(Me, Nothing, Nothing), _validationResults)
            If _validationResults.Count > 0 Then
                ' Give the first error found
                _error = _validationResults.Item(0).ErrorMessage
            End If

            Return _error
        End Get
    End Property

    ''' <summary>
    ''' Gets a validation error for the object.
    ''' </summary>
    ''' <value></value>
    ''' <returns>A validation error string type. That can contains
    ''' multiple validation errors.
    ''' </returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Item(ByVal propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            Dim _error As New StringBuilder

            ' Error messages are transfered into this list object.
            Dim _validationResults As New List(Of ValidationResult)

            ' Check for each property. The property to check is passed through
            ' the argument "propertyName".
            Dim valContext As New ValidationContext(Me, Nothing, Nothing)
            valContext.MemberName = propertyName
            ' An unknown property name throws ArgumentException. It is swallowed here, so the
            ' result is an empty string.
            Try
                ' Attempt to validate the passed property.
                Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me).Find(propertyName, False)
                Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me), Nothing), valContext, _validationResults)
            Catch e As ArgumentException
                ' This exception will be thrown if property is not found 
                ' on the current object.
            End Try

            ' Transfer each validation error message into the string buffer.
            For Each _validationResult In _validationResults
                ' Each message ends with a line break, so a non-empty result always carries a
                ' trailing newline.
                _error.AppendLine(_validationResult.ErrorMessage)
            Next

            Return _error.ToString
        End Get
    End Property
#End Region

#Region " IsRefreshing "

    ' True if the IDataErrorInfo validation indexer is refreshing.
    Friend Property IsRefreshing() As Boolean
        Get
            Return _isRefreshing
        End Get
        Set(ByVal value As Boolean)
            _isRefreshing = value
        End Set
    End Property
    Private _isRefreshing As Boolean

#End Region

#End Region

#Region " Methods "

    ''' <summary>Throws when the object's row has been deleted.</summary>
    Protected Sub MustNotBeDeleted()
        If _row IsNot Nothing AndAlso _row.RowState = DataRowState.Deleted Then Throw New DeletedRowInaccessibleException()
    End Sub

    Public Overridable Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Create an seperate list for validation errors if one is not
        ' provided by the caller
        If validationErrors Is Nothing Then
            ' Only a list created here is kept in _validationErrors. A caller's list is never
            ' stored, so RejectChanges and Dispose do not clear it.
            _validationErrors = New List(Of ValvivioValidationError)
            validationErrors = _validationErrors
        End If

        ' Create the list of validation results.
        Dim _validationResults As New List(Of ValidationResult)
        ' Validate the object and collect all error messages.
        Try
            ' Like Error, this validates only Required attributes on properties and type-level
            ' attributes.
            Validator.TryValidateObject(Me, New ValidationContext(Me, Nothing, Nothing), _validationResults)
        Catch e As ArgumentException
            ' Ignore properties that cannot be validated.
        End Try

        ' Copy all validation error messages into ValvivioValidationError objects.
        For Each _val In _validationResults
            ' Pass the base object as the sender together with the member names.
            validationErrors.Add(New ValvivioValidationError(Me, _val.MemberNames, _val.ErrorMessage))
        Next

        ' Return true if no error is found otherwise return false.
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Rejects all changes made to the base object.
    ''' </summary>
    ''' <remarks>
    ''' It also clears the validation errors thrown by the class if it exists.
    ''' </remarks>
    Public Overridable Sub RejectChanges()
        ' Prevent the row from rejecting changes if the
        ' row is not attached to a data table.
        If _row.RowState <> DataRowState.Detached Then
            _row.RejectChanges()
        End If

        ' Clear validation errors if any exists.
        If _validationErrors IsNot Nothing Then
            _validationErrors.Clear()
        End If
    End Sub

#Region " Equal Methods "
    Public Overridable Overloads Function Equals(ByVal other As Base) As Boolean Implements IEquatable(Of Base).Equals

        If other Is Nothing Then
            Return False
        Else
            ' Records are compared by identifier only. Two records that both have Guid.Empty
            ' compare equal, even when they wrap different rows.
            Return Equals(ID, other.ID)
        End If
    End Function

    Public Overridable Overloads Function Equals(ByVal other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Equals(ID, other)
    End Function

    Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        ElseIf Not TypeOf obj Is Base Then
            Return False
        Else
            Return Equals(DirectCast(obj, Base))
        End If
    End Function

    Public Overloads Function Equals(ByVal other As DataRow) As Boolean Implements IEquatable(Of DataRow).Equals
        If other Is Nothing Then
            Return False
        Else
            ' Unlike the other overloads, this one compares by row reference, not by
            ' identifier.
            Return _row Is other
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from the same fixed identifier as Equals. It therefore stays stable
        ' while the record sits in a hash-based collection.
        Return ID.GetHashCode()
    End Function
#End Region

#Region " Base operators overload "
    ''' <summary>
    ''' Compares a base1 to another base2 to see if they are equal.
    ''' </summary>
    ''' <param name="base1">The base to compare.</param>
    ''' <param name="base2">The base to compare to.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Operator =(ByVal base1 As Base, ByVal base2 As Base) As Boolean
        ' Two Nothing references are equal. Otherwise the comparison goes through the
        ' overridable Equals(Base), so subclasses that override it change this operator too.
        If base1 Is Nothing AndAlso base2 Is Nothing Then
            Return True
        ElseIf base1 IsNot Nothing AndAlso base2 Is Nothing Then
            Return False
        ElseIf base1 Is Nothing AndAlso base2 IsNot Nothing Then
            Return False
        Else
            Return base1.Equals(base2)
        End If
    End Operator

    ''' <summary>
    ''' Compares a base1 to another base2 to see if they are NOT equal.
    ''' </summary>
    ''' <param name="base1">The base to compare.</param>
    ''' <param name="base2">The base to compare to.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Operator <>(ByVal base1 As Base, ByVal base2 As Base) As Boolean
        If base1 Is Nothing AndAlso base2 Is Nothing Then
            Return False
        ElseIf base1 IsNot Nothing AndAlso base2 Is Nothing Then
            Return True
        ElseIf base1 Is Nothing AndAlso base2 IsNot Nothing Then
            Return True
        ElseIf base1 IsNot Nothing AndAlso base2 IsNot Nothing Then
            Return Not base1.Equals(base2)
        Else
            Return Not (If(base1 IsNot Nothing, base1.Equals(base2), False))
        End If
    End Operator
#End Region

#End Region

#Region " Disposable Pattern Implementation "

    ''' <summary>
    ''' Track whether Dispose has been called.
    ''' </summary>
    ''' <remarks></remarks>
    Protected disposedValue As Boolean

    ''' <summary>
    ''' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Free up memory if currently used by this object.
                ReleasePropertyHistory()

                ' Release reference to the row.
                If _row IsNot Nothing Then
                    ' Detach it from the collection or reject all pending changes.
                    If _row.Table.Rows.IndexOf(_row) = -1 Then
                        _row.CancelEdit()
                    Else
                        _row.Table.Rows.Remove(_row)
                    End If

                    ' Clear all the validation errors attached to this object.
                    If _validationErrors IsNot Nothing Then
                        _validationErrors.Clear()
                        _validationErrors = Nothing
                    End If
                End If
            End If
        End If
        ' This is set on every call, so a second Dispose does nothing.
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Take it off the GC list since we disposed all referenced objects.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
