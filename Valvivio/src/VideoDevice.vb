' Wraps one video device's DataRow and the join row that links it to its parent Site, and exposes
' validated, change-tracked properties plus a camera list that is created on first use. Each
' property setter validates the new value, records the old value in _propertyHistory, writes the
' row and raises PropertyChanged. The PropertyHasChanged handler turns that event into the
' _wasModified flag. Save and Delete write the device row, the join row, an audit transaction
' built from that history, and the cameras in one database transaction. AcceptChanges runs only
' after commit, while RejectChanges rolls everything back. Refresh repopulates the rows from the
' DAL, refreshes the cameras, and re-raises change events when stored rows are newer than the
' loaded ones.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

Public Class VideoDevice
    Inherits UniqueBase

#Region "Properties"
    Private _password As Security.SecureString

    Public Const IntegrationCheckSum As String = "AxrSDe433"
    ''' <summary>
    ''' Filled by the Cameras getter or by the new-device constructor; while it is Nothing, Save,
    ''' Delete, AcceptChanges, RejectChanges and CheckForChanges skip all camera work.
    ''' </summary>
    Private _cameras As CameraList
    ''' <summary>
    ''' Becomes True when a property, the camera collection or a camera item changes outside a
    ''' refresh, and is set directly for new devices; AcceptChanges, RejectChanges and Refresh
    ''' without keepChanges clear it.
    ''' </summary>
    Dim _wasModified As Boolean
#End Region
    ''' <summary>
    ''' Camera IDs passed to the camera list's Refresh; RefreshChildren fills it with every camera
    ''' when this device's modified row was deleted elsewhere.
    ''' </summary>
    Private _changedCameras As List(Of Guid)
    ''' <summary>
    ''' Set by ModifiedRowDeletedEventHandler when the DAL reports this device's row deleted; it
    ''' makes Save re-add the device and join rows instead of updating them, and a successful Save
    ''' clears it.
    ''' </summary>
    Protected ModifiedRowDeleted As Boolean

    ''' <summary>
    ''' Raised by RejectChanges when the row is Detached, either before or after the base class
    ''' rejects its changes.
    ''' </summary>
    Friend Event VideoDeviceRejectedEvent(ByVal sender As VideoDevice) 'is raised when a new video device is rejected so that the UI can close it
    ''' <summary>
    ''' Set by ResizeCameras; after a successful Save it makes the parent Site refresh its
    ''' transaction settings.
    ''' </summary>
    Private _camerasResized As Boolean
    ''' <summary>
    ''' Site-to-device link row, found by the existing-row constructor or created by the new-device
    ''' constructor; it is added and saved with the device when Save adds rows, and deleted by
    ''' DeleteVideoDevice.
    ''' </summary>
    Private _joinRow As DataRow

#Region "Public Properties"
    ''' <summary>
    ''' Shared event-args instances are reused by the setters and by RaisePropertyChangedEvents, so
    ''' no new args object is allocated per change.
    ''' </summary>
    Protected Shared ReadOnly HostEventArgs As New ComponentModel.PropertyChangedEventArgs("Host")

    <Required(ErrorMessageResourceName:="RequiredHost", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthHost", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Host As String
        Get
            Return _row("Host").ToString
        End Get
        Set(ByVal value As String)
            ' Validation runs before history or row are touched, so an invalid value throws a
            ' ValidationException and leaves both unchanged.
            Validator.ValidateProperty(value, HostValidationContext)
            ' The getter still returns the old value here, so the history holds the previous value
            ' that CreateSystemTransaction later records.
            _propertyHistory.Add("Host", Host, Me, False, "", True, Nothing)
            _row("Host") = value
            OnPropertyChanged(HostEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Fixed when the object is built, from the row's Type column or the constructor argument;
    ''' nothing here changes it afterwards.
    ''' </summary>
    Public ReadOnly Property Type As Enums.VideoDeviceManufacturerEnum
        Get
            Return _type
        End Get
    End Property

    Protected Shared ReadOnly NameEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return _row("Name").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly PasswordEventArgs As New ComponentModel.PropertyChangedEventArgs("Password")

    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Password As String
        Get
            ' DBNull maps to Nothing, and the setter maps Nothing back to DBNull, so callers never
            ' see DBNull.
            If IsDBNull(_row("Password")) Then
                Return Nothing
            Else
                Return CType(_row("Password"), String)
            End If
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, PasswordValidationContext)
            _propertyHistory.Add("Password", Password, Me, False, "", True, Nothing)
            If value Is Nothing Then
                _row("Password") = DBNull.Value
            Else
                _row("Password") = value
            End If
            OnPropertyChanged(PasswordEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly PortEventArgs As New ComponentModel.PropertyChangedEventArgs("Port")

    <Required(ErrorMessageResourceName:="RequiredPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
     Range(1, ApplicationSettings.MaxPortNumber, ErrorMessageResourceName:="RequiredPort", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Port As Integer
        Get
            Return CType(_row("Port"), Integer)
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, PortValidationContext)
            _propertyHistory.Add("Port", Port, Me, False, "", True, Nothing)
            _row("Port") = value
            OnPropertyChanged(PortEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly AuthenticationEventArgs As New ComponentModel.PropertyChangedEventArgs("Authentication")

    ''' <summary>
    ''' Nullable and unvalidated; the setter skips Validator, and a null value is stored as DBNull.
    ''' </summary>
    Public Property Authentication As Enums.MilestoneAuthenticationTypeEnum?
        Get
            If IsDBNull(_row("Authentication")) Then
                Return Nothing
            Else
                Return CType(_row("Authentication"), Enums.MilestoneAuthenticationTypeEnum)
            End If
        End Get
        Set(value As Enums.MilestoneAuthenticationTypeEnum?)
            _propertyHistory.Add("Authentication", Authentication, Me, False, "", True, Nothing)
            If value Is Nothing Then
                _row("Authentication") = DBNull.Value
            Else
                _row("Authentication") = value
            End If
            OnPropertyChanged(AuthenticationEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly SettingsEventArgs As New ComponentModel.PropertyChangedEventArgs("Settings")

    ''' <summary>
    ''' Raw bytes with no validation; the getter returns the array held in the row, not a copy made
    ''' here.
    ''' </summary>
    Public Property Settings As Byte()
        Get
            If IsDBNull(_row("Settings")) Then
                Return Nothing
            Else
                Return _row("Settings")
            End If
        End Get
        Set(value As Byte())
            _propertyHistory.Add("Settings", Settings, Me, False, "", True, Nothing)
            If value Is Nothing Then
                _row("Settings") = DBNull.Value
            Else
                _row("Settings") = value
            End If
            OnPropertyChanged(SettingsEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly UserNameEventArgs As New ComponentModel.PropertyChangedEventArgs("UserName")

    <StringLength(50, ErrorMessageResourceName:="LengthUser", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UserName As String
        Get
            ' ToString on DBNull yields an empty string, so a null user name reads as "" rather
            ' than Nothing, unlike Password.
            Return _row("UserName").ToString
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, UserNameValidationContext)
            _propertyHistory.Add("UserName", UserName, Me, False, "", True, Nothing)
            _row("UserName") = value
            OnPropertyChanged(UserNameEventArgs)
        End Set
    End Property
    Public ReadOnly Property Cameras As CameraList
        Get
            ' Handlers are attached only when the list is created here, so repeated reads never
            ' subscribe twice.
            If _cameras Is Nothing Then
                _cameras = New CameraList(Me)
                AddHandler _cameras.CollectionChanged, AddressOf CollectionHasChanged
                AddHandler _cameras.ItemChanged, AddressOf ItemHasChanged
            End If
            Return _cameras
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Returns the error text for one property name, or an empty string when the property is valid
    ''' or has no rules.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName
                Case "Host",
                     "Name",
                     "Password",
                     "Port",
                     "UserName"
                    Try
                        'Look out for the use of the StringLength = 0, then the error will be blank
                        Dim validationErrors As New List(Of ComponentModel.DataAnnotations.ValidationResult)
                        ' Setting MemberName makes the validator apply only that property's
                        ' attributes; the current value is read through TypeDescriptor by name.
                        Dim validationContext As New ComponentModel.DataAnnotations.ValidationContext(Me) With {.MemberName = propertyName}
                        ' TryValidateProperty collects every failure instead of throwing; for
                        ' example, a Name of Nothing yields the RequiredName message.
                        Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), validationContext, validationErrors)
                        If validationErrors.Count > 0 Then
                            Dim errorMessages As New Text.StringBuilder
                            For Each validationError In validationErrors
                                errorMessages.AppendLine(validationError.ErrorMessage)
                            Next
                            ' Each message ends with a line break, so two failures on one property
                            ' appear on two lines.
                            result = errorMessages.ToString
                        End If
                    Catch ex As ArgumentException
                        'this needs to be here so that Item(Nothing) doesn't blow up .
                        Exit Try
                    End Try


                ' This empty branch keeps the result empty and stops these names from reaching the
                ' base indexer.
                Case "Authentication",
                     "Settings"
                    'no validation rules for these but they're required

                Case Else
                    ' Names not handled here, including Nothing, are left to the base class.
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _type As Enums.VideoDeviceManufacturerEnum
    ''' <summary>
    ''' Each context is built once per instance and reused by the matching setter's
    ''' Validator.ValidateProperty call.
    ''' </summary>
    Private HostValidationContext = New ValidationContext(Me) With {.MemberName = "Host"}
    Private NameValidationContext = New ValidationContext(Me) With {.MemberName = "Name"}
    Private PasswordValidationContext = New ValidationContext(Me) With {.MemberName = "Password"}
    Private PortValidationContext = New ValidationContext(Me) With {.MemberName = "Port"}
    Private UserNameValidationContext = New ValidationContext(Me) With {.MemberName = "UserName"}

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    ''' <summary>
    ''' Created on first read, so callers always get a list and never Nothing.
    ''' </summary>
    Public ReadOnly Property changedCameras As List(Of Guid)
        Get
            If _changedCameras Is Nothing Then
                _changedCameras = New List(Of Guid)
            End If
            Return _changedCameras
        End Get
    End Property
#Region "New Site"


    ''' <summary>
    ''' Wraps an existing device row and its join row; _wasModified stays False because nothing has
    ''' changed yet.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)

        MyBase.New(row, parentSite)
        ' Parent is read after the base constructor has run, and the join row is looked up by the
        ' site ID and this device's ID.
        _joinRow = DAL.JoinSiteVideoDevices.Find(CType(Parent, Site).ID, Me.ID)

        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        ' The DAL event is shared by every device instance, so the handler checks the ID before
        ' flagging this one.
        AddHandler DAL.VideoDevice.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        ' The Type column is read into _type so the Type property does not touch the row.
        _type = CType(_row("Type"), Enums.VideoDeviceManufacturerEnum)

    End Sub
    ''' <summary>
    ''' Builds a new device with a fresh device row and join row, default camera count and port
    ''' chosen by manufacturer type.
    ''' </summary>
    Protected Friend Sub New(ByVal parentSite As Site, ByVal type As Enums.VideoDeviceManufacturerEnum)
        MyBase.New(DAL.VideoDevice.Create, parentSite)

        _joinRow = DAL.JoinSiteVideoDevices.Create(CType(Parent, Site).ID, Me.ID)
        ' IsDefined rejects numeric values that are not members of the enum, such as a type cast
        ' from an arbitrary integer.
        If Not [Enum].IsDefined(GetType(Enums.VideoDeviceManufacturerEnum), type) Then
            Throw New ArgumentException(Utils.GetResource("SelectValidManufacturerType"))
        End If

        ' Defaults are 16 cameras on port 80; for example, a type with an empty branch such as
        ' Symelor keeps both, while Siqura_SIP gets 24 cameras on port 22609.
        Dim cameraCount As Integer = 16
        Dim vdPort As Integer = 80

        Select Case type
            Case Enums.VideoDeviceManufacturerEnum.Siqura_SIP
                cameraCount = 24
                vdPort = 22609
            Case Enums.VideoDeviceManufacturerEnum.Milestone_XProtectCorporate
                cameraCount = 48
                ' Only this type gets a default authentication value; every other type leaves the
                ' column at whatever the new row holds.
                _row("Authentication") = Enums.MilestoneAuthenticationTypeEnum.Basic
            Case Enums.VideoDeviceManufacturerEnum.Pelco_D_Client, Enums.VideoDeviceManufacturerEnum.PlaceHolder_Pelco_D_Client, Enums.VideoDeviceManufacturerEnum.Pelco_DMP_Client, Enums.VideoDeviceManufacturerEnum.Pelco_DMP_PS_Client
                vdPort = 2000
            Case Enums.VideoDeviceManufacturerEnum.Arecont_Client
                cameraCount = 48
                vdPort = 38880
            Case Enums.VideoDeviceManufacturerEnum.AxisCameraStation
                vdPort = 17221
            Case Enums.VideoDeviceManufacturerEnum.OSSI_DVS_CV
                'on start up will use current month to set it to 1-4(dep on 4 home or 6 home...)
            Case Enums.VideoDeviceManufacturerEnum.Symelor
            Case Enums.VideoDeviceManufacturerEnum.KECK_Client 'to set cam count
            Case Enums.VideoDeviceManufacturerEnum.Easy_Video 'to set cam count based on camconfig file
            Case Enums.VideoDeviceManufacturerEnum.AvigilonControlCenter_Client
                vdPort = 4242
            Case Enums.VideoDeviceManufacturerEnum.Pelco_VideoXpert_Client
                vdPort = 8000
            Case Enums.VideoDeviceManufacturerEnum.BCT_Enterprise_Network_Go
                vdPort = 8601
            Case Enums.VideoDeviceManufacturerEnum.OMNIALogix
                ' A port below 1 fails the Range rule, so Item("Port") reports an error for this
                ' type until a valid port is entered.
                vdPort = Int32.MinValue
        End Select

        ' Goes through the Name setter, so it is validated and recorded in history; with two
        ' devices already in the site's list the number becomes 3.
        Name = String.Format("{0} # {1}", Utils.GetResource("VideoDevice"), parentSite.VideoDevices.Count + 1)
        ' Type and Port are written straight to the row, which bypasses validation and history.
        _row("Type") = type
        _row("Port") = vdPort
        _type = type
        _cameras = CameraList.Create(Me, cameraCount)
        AddHandler _cameras.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _cameras.ItemChanged, AddressOf ItemHasChanged

        ' This handler is attached after Name is assigned, so that assignment does not set the
        ' flag; the flag is set explicitly below.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged

        AddHandler DAL.VideoDevice.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler

        _wasModified = True
    End Sub
#End Region
    Const MaxNumberOfCameras As Integer = 1024

    ''' <summary>
    ''' Grows by appending cameras numbered from the current count plus one, and shrinks by removing
    ''' from the end. For example, 16 to 20 adds cameras 17 to 20, and 16 to 12 removes list indexes
    ''' 15 down to 12.
    ''' </summary>
    Public Sub ResizeCameras(ByVal number As Integer)
        If number > MaxNumberOfCameras Or number <= 0 Then Throw New ArgumentOutOfRangeException(Nothing, String.Format(Utils.GetResource("ReachedMaxCameras"), MaxNumberOfCameras))
        ' Reading Cameras creates the list if needed before _cameras is used in the loops.
        If number >= Cameras.Count Then
            For idx = _cameras.Count + 1 To number
                _cameras.Add(New Camera(Me, idx))
            Next
        Else
            For idx = _cameras.Count To number + 1 Step -1
                _cameras.Remove(_cameras(idx - 1))
            Next
        End If
        _camerasResized = True
    End Sub

    Public Sub Save()
        ' Validation failures throw before any connection is opened.
        If Not Validate(_validationErrors) Then Throw New ValvivioValidationException(_validationErrors)
        ' While the database is marked unreachable, Save returns without doing anything and
        ' without raising an error.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Dim addRow As Boolean = IsNew OrElse Me.ModifiedRowDeleted
            Dim saveComplete As Boolean = False

            Dim TransactionType As New Enums.SystemTransactionType
            ' The audit transaction type follows the row state: Detached means Created, Deleted
            ' means Deleted, anything else Updated.
            If _row.RowState() = DataRowState.Detached Then
                TransactionType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                TransactionType = Enums.SystemTransactionType.Deleted
            Else
                TransactionType = Enums.SystemTransactionType.Updated
            End If

            If _row.RowState <> DataRowState.Deleted Then PreSave()
            Using cn As DbConnection = DAL.Common.GetNewConnection
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub


                End Try
                Using trn As DbTransaction = cn.BeginTransaction
                    Try
                        ' The device row is saved before its join row, and both use the same
                        ' transaction, so they commit or roll back together.
                        If addRow Then
                            DAL.VideoDevice.Add(_row)
                            DAL.VideoDevice.Save(_row, trn)


                            DAL.JoinSiteVideoDevices.Add(_joinRow)
                            DAL.JoinSiteVideoDevices.Save(_joinRow, trn)
                        Else
                            DAL.VideoDevice.Save(_row, trn)
                        End If
                        ' An audit record from an earlier save that was never accepted is rejected
                        ' before the next one is created.
                        If _savedSystemTransaction IsNot Nothing Then
                            _savedSystemTransaction.RejectChanges()
                        End If
                        ' With no recorded property changes and no pending delete, no audit record
                        ' is written.
                        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then 'need to not create this if we're deleting something.
                            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(TransactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Me.Parent, Site), "", "")
                            _savedSystemTransaction.Save(trn)
                        ElseIf _deletedSystemTransaction IsNot Nothing Then
                            _deletedSystemTransaction.Save(trn)
                        End If

                        ' Cameras are saved in the same transaction, so a camera failure also
                        ' rolls back the device row.
                        If _cameras IsNot Nothing Then _cameras.Save(trn)
                        trn.Commit()
                        saveComplete = True
                    Catch badVersion As DBConcurrencyException
                        trn.Rollback()

                        Throw New ValvivioConcurrencyException

                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        trn.Rollback()
                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using


            End Using
            ' Changes are accepted only after commit; Refresh(False) then reloads the site's rows
            ' and clears _wasModified.
            If saveComplete Then
                AcceptChanges()
                Me.ModifiedRowDeleted = False
                Me.Refresh(False, Nothing)
                If _camerasResized Then CType(Parent, Site).RefreshTransactionSettings()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Marks the device, its join row and cameras deleted, then saves the device row and the audit
    ''' record in one transaction.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Dim saveComplete As Boolean = False

        Dim TransactionType As New Enums.SystemTransactionType
        If _row.RowState() = DataRowState.Detached Then
            TransactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            TransactionType = Enums.SystemTransactionType.Deleted
        Else
            TransactionType = Enums.SystemTransactionType.Updated
        End If

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using cn As DbConnection = DAL.Common.GetNewConnection
                    cn.Open()
                    Using trn As DbTransaction = cn.BeginTransaction
                        Try
                            DeleteVideoDevice()
                            DAL.VideoDevice.Save(_row, trn)

                            If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
                                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(TransactionType, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Me.Parent, Site), "", "")
                                _savedSystemTransaction.Save(trn)
                            ElseIf _deletedSystemTransaction IsNot Nothing Then
                                _deletedSystemTransaction.Save(trn)
                            End If
                            trn.Commit()
                            saveComplete = True
                        Catch badVersion As DBConcurrencyException
                            saveComplete = True 'stops trying to get it to work if it's already deleted
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            trn.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            If saveComplete Then
                AcceptChanges()
                CType(Parent, Site).RefreshTransactionSettings()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Creates the Deleted audit record only once, then marks the join row, the cameras and the
    ''' device row deleted in the DAL without saving them.
    ''' </summary>
    Private Sub DeleteVideoDevice()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, DirectCast(Me.Parent, Site), String.Empty, String.Empty)
        End If

        DAL.JoinSiteVideoDevices.Delete(_joinRow)

        If _cameras IsNot Nothing Then _cameras.Delete()

        DAL.VideoDevice.Delete(_row)
    End Sub
    ''' <summary>
    ''' With saveDelete False, the rows are only marked deleted and the audit record is prepared; a
    ''' later save is left to persist them.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
        If saveDelete Then
            Delete()
        Else
            DeleteVideoDevice()
        End If
    End Sub
    ''' <summary>
    ''' Re-raises this device's change events only when its stored row version is newer than the
    ''' given maximum; cameras are always checked.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        If Me.OriginalRowVersion > maxRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If
        If _cameras IsNot Nothing Then _cameras.CheckForChanges()
    End Sub


    ''' <summary>
    ''' Commits the in-memory state of rows, cameras and audit records after a successful database
    ''' write, and clears the history and the modified flag.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()

        DAL.VideoDevice.AcceptChanges(_row)
        DAL.JoinSiteVideoDevices.AcceptChanges(_joinRow)
        If _cameras IsNot Nothing Then _cameras.AcceptChanges()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub
    ''' <summary>
    ''' A new device whose row is still Detached cannot be rolled back, so the event lets the UI
    ''' close it; otherwise the base class rolls back and the UI is told to reread every property.
    ''' </summary>
    Public Overloads Overrides Sub RejectChanges()
        If _row.RowState() = DataRowState.Detached Then
            RaiseEvent VideoDeviceRejectedEvent(Me)
        Else
            MyBase.RejectChanges()

            If _row.RowState() = DataRowState.Detached Then
                RaiseEvent VideoDeviceRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        If _cameras IsNot Nothing Then _cameras.RejectChanges()

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        _wasModified = False
    End Sub
    ''' <summary>
    ''' With keepChanges and local edits, this device's ID is added to modifiedIDs so Populate keeps
    ''' its local values; for example, passing Nothing yields a list holding only this ID.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim wasModified As Boolean = _wasModified
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            ' The maximum row version is read before repopulating, so CheckForChanges compares
            ' against the version seen before the reload.
            Dim maxRowVersion As Long = DAL.VideoDevice.GetMaxRowVersion(CType(Me.Parent, Site).ID)
            If (keepChanges And Me.WasModified) Then
                If modifiedIDs Is Nothing Then
                    modifiedIDs = New List(Of Guid)
                    modifiedIDs.Add(Me.ID)
                Else
                    If Not modifiedIDs.Contains(Me.ID) Then
                        modifiedIDs.Add(Me.ID)
                    End If
                End If
            End If
            DAL.JoinSiteVideoDevices.Populate(CType(Me.Parent, Site).ID, keepChanges, False)
            DAL.VideoDevice.Populate(CType(Me.Parent, Site).ID, keepChanges, modifiedIDs)

            RefreshChildren(keepChanges)
            CheckForChanges(maxRowVersion)
            If keepChanges Then
                ' Repopulating can raise change events, so the flag captured before the reload is
                ' restored when changes are kept.
                _wasModified = wasModified
            Else
                _wasModified = False
            End If
        End If
    End Sub
    Public Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        ' When this device's modified row was deleted elsewhere, every camera is listed so the
        ' camera refresh keeps their local values too.
        If keepChanges And Me.ModifiedRowDeleted AndAlso ((_cameras IsNot Nothing) And Me.changedCameras.Count = 0) Then
            For Each c In _cameras
                Me.changedCameras.Add(c.ID)
            Next
        End If
        If _cameras IsNot Nothing Then _cameras.Refresh(keepChanges, changedCameras)

    End Sub
    ''' <summary>
    ''' Fills the given list with this device's errors and those of every camera, and returns True
    ''' only when there are none.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            ' When Nothing is passed, errors go into a local list the caller cannot see, and only
            ' the Boolean result reaches the caller.
            validationErrors = New List(Of ValvivioValidationError)
        End If

        MyBase.Validate(validationErrors)

        For Each camera In Cameras
            camera.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0
    End Function
    Public Overrides Function ToString() As String
        Return Name
    End Function
    ''' <summary>
    ''' Only logs the launch attempt with name, type, host and port; nothing else happens here.
    ''' </summary>
    Public Sub Show()
        ErrorManagement.LogInfo(String.Format("Attempted to launch video for {0} ({1}) at {2}:{3}.",
                                              Name, Utils.GetEnumResource(Type.ToString), Host, Port))
    End Sub

#Region "Property Changed and Row Deleted events"
    Private Sub ModifiedRowDeletedEventHandler(ByVal deletedID As Guid)
        ' Every device hears every deletion from the DAL, so only the matching ID sets the flag.
        If Equals(deletedID, Me.ID) Then
            ModifiedRowDeleted = True
        End If
    End Sub
    ''' <summary>
    ''' Raises change notifications for all seven data properties after the base ones, so bound
    ''' views reread values after a refresh or rejection.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(HostEventArgs)
        OnPropertyChanged(PortEventArgs)
        OnPropertyChanged(AuthenticationEventArgs)
        OnPropertyChanged(SettingsEventArgs)
        OnPropertyChanged(UserNameEventArgs)
        OnPropertyChanged(PasswordEventArgs)
    End Sub

    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' LastRefreshed changes and any change during a refresh do not count as user edits.
        If Not Me.IsRefreshing AndAlso e.PropertyName <> "LastRefreshed" Then _wasModified = True
    End Sub

    Private Sub CollectionHasChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
        If Not Me.IsRefreshing Then _wasModified = True
    End Sub

    Private Sub ItemHasChanged(ByVal sender As Object)
        If Not Me.IsRefreshing Then _wasModified = True
    End Sub

#End Region

End Class
