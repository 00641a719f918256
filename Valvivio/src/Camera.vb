Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.My.Resources

''' <summary>
''' Camera device: property edits are recorded in _propertyHistory and written to the row, and
''' Accept or Reject clears that history.
''' </summary>
Public Class Camera
    Inherits Device

#Region "Non-generated code"

    Friend Event CameraRejectedEvent(sender As Camera)

    ''' <summary>
    ''' Accepted or rejected together with the row, then cleared so it is never applied twice.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Properties"

    Private Property Status As [Enum]

    Private Property TroubleStatus As [Enum]

    Public Shadows ReadOnly Property Parent As VideoDevice
        Get
            Return MyBase.Parent
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredCameraType", ErrorMessageResourceType:=GetType(DataValidation)),
    EnumDataType(GetType(Enums.CameraTypeEnum), ErrorMessageResourceName:="RequiredCameraType", ErrorMessageResourceType:=GetType(DataValidation))>
    Public Shadows Property Type() As Enums.CameraTypeEnum
        Get
            Return CType(_row("Type"), Global.Valvivio.Enums.CameraTypeEnum)
        End Get
        Set(ByVal value As Enums.CameraTypeEnum)
            ' Validation comes first so an invalid value throws before history or the row is
            ' touched. History reads Me.Type before the row is overwritten, so it captures the old
            ' value.
            Validator.ValidateProperty(value, TypeValidationContext)
            _propertyHistory.Add("Type", Me.Type, Me, False, "", True, Nothing)
            _row("Type") = value
            OnPropertyChanged(TypeEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Shared and reused so each change does not allocate new event args.
    ''' </summary>
    Protected Shared ReadOnly TypeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Type")

    ''' <summary>
    ''' An empty string means no error. Otherwise it holds one message per line.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' start with an empty error string
            Dim result As String = String.Empty

            ' handle each property name that we expect from WPF/MVVM
            Select Case propertyName
                Case "Type"
                    Try
                        ' Validate property by populating a list with all the ValidationResults
                        Dim validationResults As New List(Of ValidationResult)

                        ' Populate the ValidationContext since WPF/MVVM does not have the ability to do this
                        Dim context As New ValidationContext(Me, Nothing, Nothing)
                        ' An unknown member name makes TryValidateProperty throw
                        ' ArgumentException, which is caught below and leaves the result empty.
                        context.MemberName = propertyName

                        ' Populate the ValidationResults List if any are invalid
                        Validator.TryValidateProperty(Me.Type, context, validationResults)

                        ' If any errors are found, build a string to display to the user
                        If validationResults.Count > 0 Then
                            Dim sb As New Text.StringBuilder
                            For Each validationResult As ValidationResult In validationResults
                                sb.AppendLine(validationResult.ErrorMessage)
                            Next
                            result = sb.ToString()
                        End If

                    Catch ex As ArgumentException
                        ' Unknown property being validated on Camera ( should not happen )
                    End Try
                    Exit Select

                ' Photo always reports no error and never reaches the base check.
                Case "Photo"

                Case Else
                    result = MyBase.Item(propertyName)
                    Exit Select
            End Select

            Return result

        End Get
    End Property

#End Region

#Region "Constructor"

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentVideoDevice As VideoDevice)
        MyBase.New(row, parentVideoDevice)

        AddHandler DAL.Camera.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Field initializers run after MyBase.New, so Me is usable here. Each context is built once
    ''' per instance and reused by the setters.
    ''' </summary>
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private NumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
    Private TypeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Type"}
    Protected Friend Sub New(ByVal parentVideoDevice As VideoDevice, ByVal cameraNumber As Integer)
        MyBase.New(DAL.Camera.Create, parentVideoDevice, cameraNumber)

        _row("VideoDevice_ID") = parentVideoDevice.ID
        ' The D2 format pads to two digits, so number 3 gives "... # 03". A number such as 123 is
        ' kept in full.
        _row("Name") = $"{Utils.GetResource("Camera")} # {Me.Number:D2}"
        ' Defaults are written straight to the row, so a new camera starts with no history entries
        ' and no validation.
        _row("Type") = Enums.CameraTypeEnum.Analog

        AddHandler DAL.Camera.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

#End Region

#Region "Functions"

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        Return MyBase.Validate(validationErrors)
    End Function

    Friend Overrides Sub PreSave()
        MyBase.PreSave()

        DAL.Camera.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        MyBase.Delete()

        DAL.Camera.Delete(_row)
    End Sub

    ''' <summary>
    ''' Writes the camera row inside the video device's transaction, with its change record.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        Dim type = If(_row.RowState = DataRowState.Detached, Enums.SystemTransactionType.Created, If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated))
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        DAL.Camera.Save(_row, transaction)
        If _propertyHistory.Count > 0 OrElse type = Enums.SystemTransactionType.Deleted Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory, TryCast(Parent.Parent, Site), "", Parent.Name)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Property changes are raised only when this row's stored version is newer. For example,
        ' version 120 against a maximum of 100 raises them, while 90 does not.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        ' A detached row belongs to no table, so it is not handed to the DAL.
        If _row.RowState <> DataRowState.Detached Then
            DAL.Camera.AcceptChanges(_row)
        End If

        _propertyHistory.Clear()

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' An unchanged row skips the base reject and the events, but history and the saved
        ' transaction are still cleared.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            ' Rejecting an Added row detaches it. The event lets the owner drop a camera that was
            ' never saved.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent CameraRejectedEvent(Me)
            ElseIf (_row.RowState = DataRowState.Detached) Then
                RaiseEvent CameraRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        _propertyHistory.Clear()

        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Private Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow)
        ' Every camera receives this shared event, and only the one whose ID matches swaps its
        ' row.
        If Object.Equals(row("ID"), Me.ID) = True Then
            ' This object is the currently dependent object.  The row it is referencing
            ' has been deleted and also set to modified (which is why we have this event).
            ' We need to attach to this modified row before it gets sent to the database EVER!

            ' First remove the old row from it's table.  The parent will want to add the modified row to the table and the
            ' old row needs to be out of the way before we add something.  It would cause an primary key exception
            _row.Table.Rows.Remove(_row)

            ' Now use the passed in row as our row
            _row = row
        End If
    End Sub

    ''' <summary>
    ''' Raised for every property so bindings reread all values after the row is replaced or
    ''' reverted.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(Device.NameEventArgs)
        OnPropertyChanged(Device.NumberEventArgs)
        OnPropertyChanged(Device.PhotoEventArgs)
        OnPropertyChanged(TypeEventArgs)
    End Sub

#End Region

End Class
