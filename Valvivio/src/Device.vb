' Device wraps two DataRows: the device's own row (_row), which holds Name, Location and Number,
' and a DeviceStatus row looked up by ID, which holds the live status columns. The status getters
' read the status row and keep each value they return in a private field. RefreshStatus reloads
' the status data and compares the new values against those fields, so it raises PropertyChanged
' only for values that differ. The status row is persisted on its own through SaveStatusRow, which
' is meant to run after the device row has been saved; Delete, AcceptChanges and RejectChanges
' also act on it. Photos live in a lazily built image list and are saved immediately, in their own
' transaction, whenever Photo is set.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization

' Device base class (DataRow based)
<DataContract>
Public MustInherit Class Device
    Inherits UniqueBase
    Implements IComparable, IComparable(Of Device)

#Region " Attributes "

    ''' <summary>
    ''' Shared event args are reused for every notification instead of allocating one per raise;
    ''' each name must match the property name exactly, because bindings refresh by that string.
    ''' </summary>
    Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly NumberEventArgs As New PropertyChangedEventArgs("Number")
    Protected Shared ReadOnly PhotoEventArgs As New PropertyChangedEventArgs("Photo")

    Protected Shared ReadOnly StatusEventArgs As New PropertyChangedEventArgs("Status")
    Protected Shared ReadOnly TroubleStatusEventArgs As New PropertyChangedEventArgs("TroubleStatus")
    Protected Shared ReadOnly BatteryStatusEventArgs As New PropertyChangedEventArgs("BatteryStatus")
    Protected Shared ReadOnly BatteryVoltageEventArgs As New PropertyChangedEventArgs("BatteryVoltage")
    Protected Shared ReadOnly SignalStrengthEventArgs As New PropertyChangedEventArgs("SignalStrength")
    Protected Shared ReadOnly SignalStrengthDecibelsEventArgs As New PropertyChangedEventArgs("SignalStrengthDecibels")
    Protected Shared ReadOnly NetworkStatusEventArgs As New PropertyChangedEventArgs("NetworkStatus")
    Protected Shared ReadOnly DirtyEventArgs As New PropertyChangedEventArgs("Dirty")
    Protected Shared ReadOnly InServiceEventArgs As New PropertyChangedEventArgs("InService")

    ''' <summary>
    ''' Built on first use by the photos property, so devices that never touch photos do no image
    ''' work.
    ''' </summary>
    Private _photos As ValvivioImageList 'Photos array
    ''' <summary>
    ''' These fields hold the value last returned by the matching getter, and RefreshStatus compares
    ''' against them; a value never read through its getter stays at the type default, so a non-zero
    ''' column raises a change on the first refresh.
    ''' </summary>
    Private _status As Int32 'Status (as in a device type specific value stored in DeviceStatus table), not boolean
    Private _troubleStatus As Int32 'Trouble status
    Private _batteryStatus As Int32 'Battery status
    Private _batteryVoltage As Double 'Battery voltage
    Private _signalStrength As Int32 'Signal strength (very good, good, unacceptable)
    Private _signalStrengthDecibels As Int32 'Signal strength actual measured dbs
    Private _networkStatus As Int32 'Network status
    Private _dirty As Boolean 'Indicates status (passed to front end only)
    Private _inService As Boolean
    ''' <summary>
    ''' Set by the numbering constructor for new devices, or loaded lazily by StatusRow for existing
    ''' ones.
    ''' </summary>
    Private _statusRow As DataRow 'Device status

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Used for devices loaded from existing rows; no status row is created here, because StatusRow
    ''' fetches it by ID on first access.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As Object)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Used for new devices: the number is written straight into the row because the Number setter
    ''' is empty, and a status row keyed by this device's ID is created and added to the
    ''' DeviceStatus table so the status getters work before the first save.
    ''' </summary>
    Protected Sub New(row As DataRow, parent As Object, number As Int32)
        MyBase.New(row, parent)
        Me.Parent = parent

        _row!Number = number

        'New status row
        _statusRow = DAL.DeviceStatus.Create(ID)
        DAL.DeviceStatus.Add(_statusRow) 'Add to DataTable

    End Sub

#End Region

#Region " Methods "

    Friend Overrides Sub PreSave()
        MyBase.PreSave()
    End Sub

    ''' <summary>
    ''' Persists status rows changes to database after complex object has been persisted
    ''' _statusRow is a refence to the DeviceStatus row in the DeviceStatus datatable
    ''' </summary>
    ''' <param name="transaction"></param>
    Protected Friend Sub SaveStatusRow(transaction As DbTransaction)

        ' Without a status row (never created or never loaded) there is nothing to persist.
        If _statusRow IsNot Nothing Then

            Dim isDeleted = False

            'Check if status row is deleted
            'Note It is deleted and gone if _statusRow.RowState = DetachedState
            If _statusRow.RowState = DataRowState.Deleted Then
                isDeleted = True
            ElseIf _statusRow.RowState <> DataRowState.Detached Then
                If _statusRow.Table.Columns.Contains("Deleted") Then
                    ' The DBNull test runs first so that a null flag is simply treated as not
                    ' deleted.
                    If (Not IsDBNull(_statusRow("Deleted"))) AndAlso _statusRow("Deleted") = True Then
                        isDeleted = True
                    End If
                End If
            End If

            If isDeleted Then

                If _statusRow IsNot Nothing Then
                    'Delete
                    If _statusRow.RowState <> DataRowState.Deleted Then DAL.DeviceStatus.Delete(_statusRow)
                    DAL.DeviceStatus.Save(_statusRow, transaction)
                End If

            Else

                Select Case _statusRow.RowState

                    ' Detached and new rows are passed to the DeviceStatus table before saving;
                    ' Unchanged rows match no case, so nothing is written for them.
                    Case DataRowState.Detached, DataRowState.Added
                        DAL.DeviceStatus.Add(_statusRow)
                        DAL.DeviceStatus.Save(_statusRow, transaction)

                    Case DataRowState.Modified
                        DAL.DeviceStatus.Save(_statusRow, transaction)

                End Select

            End If

        End If

    End Sub

    ''' <summary>
    ''' Only the status row is marked deleted here; the database sees the change the next time
    ''' SaveStatusRow runs.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _statusRow IsNot Nothing Then
            _statusRow.Delete()
        End If
    End Sub

    ''' <summary>
    ''' Detached rows are skipped because they have no table state to accept.
    ''' </summary>
    Friend Overridable Sub AcceptChanges()
        If _statusRow IsNot Nothing AndAlso _statusRow.RowState <> DataRowState.Detached Then
            DAL.DeviceStatus.AcceptChanges(_statusRow)
        End If
    End Sub

    ''' <summary>
    ''' The base rollback runs first, then any pending status edits are discarded, so both rows
    ''' return to their last accepted values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _statusRow IsNot Nothing AndAlso _statusRow.RowState <> DataRowState.Detached Then
            _statusRow.RejectChanges()
        End If
    End Sub

    ''' <summary>
    ''' Refresh device status info
    ''' </summary>
    Public Overridable Sub RefreshStatus()

        ' Populate reloads this ID's status data; the checks below then compare the fresh column
        ' values with the fields cached by the getters.
        DAL.DeviceStatus.Populate(ID)

        'Detect changes
        'Case Panel, ACU, ICU, ECU because DataChanged does not fire the TracableModel.RefreshModel properly
        Select Case Me.GetType

            ' Types are matched exactly by GetType, so subclasses of these types fall to Case
            ' Else. Panel has no branch of its own in the inner Select, so for Panel wasModified
            ' stays False and Status is always raised.
            Case GetType(Panel), GetType(ACU), GetType(ECU), GetType(ICU)

                Dim wasModified As Boolean = False

                Select Case Me.GetType()

                    Case GetType(ACU)
                        wasModified = DirectCast(CObj(Me), ACU).WasModified

                    Case GetType(ECU)
                        wasModified = DirectCast(CObj(Me), ECU).WasModified

                    Case GetType(ICU)
                        wasModified = DirectCast(CObj(Me), ICU).WasModified

                    Case Else
                        wasModified = False

                End Select

                If Not wasModified Then
                    OnPropertyChanged(StatusEventArgs)
                End If

            Case Else

                ' Null columns never raise a change; the comparisons below follow the same rule.
                If StatusRow("Status") IsNot DBNull.Value AndAlso StatusRow("Status") <> _status Then
                    OnPropertyChanged(StatusEventArgs)
                End If

        End Select

        If StatusRow("TroubleStatus") IsNot DBNull.Value AndAlso StatusRow("TroubleStatus") <> _troubleStatus Then
            OnPropertyChanged(TroubleStatusEventArgs)
        End If

        If StatusRow("BatteryStatus") IsNot DBNull.Value AndAlso StatusRow("BatteryStatus") <> _batteryStatus Then
            OnPropertyChanged(BatteryStatusEventArgs)
        End If

        ' Unlike the other columns, a voltage that turns null also raises a change when the cache
        ' is non-zero, because the getter resets the cache to 0 for null. Example: cache 12.5 and
        ' column null raises; cache 0 and column null does not.
        If (Not IsDBNull(StatusRow("BatteryVoltage")) AndAlso StatusRow("BatteryVoltage") <> _batteryVoltage) OrElse
            (IsDBNull(StatusRow("BatteryVoltage")) AndAlso _batteryVoltage <> Nothing) Then
            OnPropertyChanged(BatteryVoltageEventArgs)
        End If

        If StatusRow("SignalStrength") IsNot DBNull.Value AndAlso StatusRow("SignalStrength") <> _signalStrength Then
            OnPropertyChanged(SignalStrengthEventArgs)
        End If

        If StatusRow("SignalStrengthDecibels") IsNot DBNull.Value AndAlso StatusRow("SignalStrengthDecibels") <> _signalStrengthDecibels Then
            OnPropertyChanged(SignalStrengthDecibelsEventArgs)
        End If

        If StatusRow("NetworkStatus") IsNot DBNull.Value AndAlso StatusRow("NetworkStatus") <> _networkStatus Then
            OnPropertyChanged(NetworkStatusEventArgs)
        End If

        If StatusRow("Dirty") IsNot DBNull.Value AndAlso StatusRow("Dirty") <> _dirty Then
            OnPropertyChanged(DirtyEventArgs)
        End If

        If StatusRow("InService") IsNot DBNull.Value AndAlso StatusRow("InService") <> _inService Then
            OnPropertyChanged(InServiceEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Maps a numeric device type code to the DAL table that stores its name and reports the
    ''' matching enum through deviceTypeEnum. If the database is unreachable or the code is not
    ''' listed, it returns an empty string and leaves deviceTypeEnum unchanged (its default is -1).
    ''' Example: code 8 reads DAL.Door and sets Door.
    ''' </summary>
    Public Shared Function GetName(deviceType As Int32, id As Guid, connection As DbConnection, Optional ByRef deviceTypeEnum As Enums.DeviceType = -1) As String

        Dim deviceName = String.Empty

        'Check if connection is available
        If DAL.DbExtensions.DatabaseState.CanConnect Then

            'Check types
            Select Case deviceType

                ' Several codes share one lookup table and one enum value; a code added here must
                ' also be given a DAL lookup.
                Case 1, 21, 22 '(ReaderIn, ReaderInOut, Reader)
                    deviceName = DAL.Reader.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.Reader

                Case 2, 8
                    deviceName = DAL.Door.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.Door

                Case 3
                    deviceName = DAL.Input.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.Input

                Case 6
                    deviceName = DAL.Panel.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.Panel

                Case 10
                    deviceName = DAL.AuxiliaryOutput.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.AuxiliaryOutput

                Case 15
                    deviceName = DAL.IOCB.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.IOCB

                Case 12, 13, 14, 16, 17
                    deviceName = DAL.Floor.GetName(id, connection)
                    deviceTypeEnum = Enums.DeviceType.Floor

            End Select

        End If

        Return deviceName

    End Function

    ''' <summary>
    ''' Status is announced only when a status row is already held; the other four properties read
    ''' only the device row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        If _statusRow IsNot Nothing Then OnPropertyChanged(StatusEventArgs)
        OnPropertyChanged(LocationEventArgs)
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(PhotoEventArgs)
    End Sub

    ''' <summary>
    ''' Save photo and fire property change
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SavePhoto()

        ' This flag decides afterwards whether the photo edits are accepted or rolled back. It
        ' stays False when CanConnect is False, so in that case the edit is discarded.
        Dim saved As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try

                Using connection As DbConnection = DAL.Common.GetNewConnection()

                    connection.Open()
                    Using transaction = connection.BeginTransaction

                        Try

                            'Save
                            photos.Save(transaction)
                            ' Commit runs only after photos.Save succeeds; any exception inside
                            ' rolls back the transaction and leaves saved False.
                            transaction.Commit()
                            saved = True

                        Catch ex As Exception
                            'Something went wrong
                            ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                        End Try

                    End Using

                End Using

            Catch ex As SqlClient.SqlException

                'Log error
                ErrorManagement.LogError(ex.ToString())
                ' Only exceptions from outside the inner Try, such as opening the connection,
                ' reach this handler. It marks the database unreachable for every caller, and Exit
                ' Sub skips both accept and reject, so the photo change stays pending in memory.
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub

            End Try
        End If

        ' After a successful save the list is accepted and reloaded without the modified flag;
        ' after a failure the in-memory edits are discarded.
        If saved Then

            'Successfull save
            _photos.AcceptChanges()

            'Refresh photo and clear modified flag
            _photos.Refresh(False)

        Else

            'Save to database failed

            'Rollback
            _photos.RejectChanges()

        End If

    End Sub

    Public Function CompareTo(other As Device) As Integer Implements IComparable(Of Device).CompareTo

        ' Equal devices return 0; otherwise the order follows Number. Two distinct devices
        ' with the same Number each compare as 0 against the other.
        If Me = other Then
            Return 0
        ElseIf Me.Number < other.Number Then
            Return -1
        Else
            ' After the less-than test this returns 0 for equal numbers or 1. Example: 5 against 3
            ' returns 1.
            Return Me.Number.CompareTo(other.Number)
        End If

    End Function

    ''' <summary>
    ''' Lists and combo boxes show the device name; a deleted device shows an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function


    ''' <summary>
    ''' Unlike the generic overload, this one has no identity check and compares Number only; any
    ''' object that is not a Device, including Nothing, gives -1.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo

        If TypeOf obj Is Device Then
            Return Me.Number.CompareTo(DirectCast(obj, Device).Number)
        Else
            Return -1
        End If

    End Function

#End Region

#Region "Virtual properties"

    ''' <summary>
    ''' The list is not built for a deleted device row, so this returns Nothing when the list was
    ''' never created; Photo checks for that.
    ''' </summary>
    Private ReadOnly Property photos As ValvivioImageList
        Get
            If _row.RowState <> DataRowState.Deleted AndAlso _photos Is Nothing Then
                _photos = New ValvivioImageList(Me)
            End If
            Return _photos
        End Get
    End Property

    ''' <summary>
    ''' The status row is fetched by ID on first access and then kept, even after the device row is
    ''' deleted. It is Nothing when the device row is deleted and the row was never loaded.
    ''' </summary>
    Protected ReadOnly Property StatusRow As DataRow
        Get
            'Note This nested DataRow is not deleted for panels with
            'status row details

            If Me._row.RowState <> DataRowState.Deleted Then 'Check if the outer row (device row) is deleted
                If _statusRow Is Nothing Then
                    _statusRow = Valvivio.DAL.DeviceStatus.GetStatus(Me.ID)
                End If
            End If

            Return _statusRow

        End Get
    End Property

    ''' <summary>
    ''' Device location
    ''' </summary>
    ''' <value></value>
    <StringLength(255, ErrorMessageResourceName:="LengthLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Location As String
        Get

            ' The getter assigns to the property name, which VB uses as its return value. ToString
            ' turns a DBNull column into an empty string.
            If _row.RowState = DataRowState.Deleted Then
                Location = String.Empty
            Else
                Location = _row("Location").ToString()
            End If

        End Get
        Set(ByVal value As String)

            ' Validation throws before anything changes, and the history entry reads the old value
            ' through Me.Location, so it has to run before the row is overwritten.
            Validator.ValidateProperty(value, LocationValidationContext)

            _propertyHistory.Add("Location", Me.Location, Me, False, "", True, Nothing)
            _row("Location") = value
            OnPropertyChanged(LocationEventArgs)

        End Set
    End Property

    ''' <summary>
    ''' Built once per instance in a field initializer, where Me may already be used; the setter
    ''' reuses it on every call.
    ''' </summary>
    Private LocationValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Location"}

    ''' <summary>
    ''' Device Name
    ''' </summary>
    ''' <value></value>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    DataMember(Name:="Name", Order:=0)>
    Public Overridable Property Name As String
        Get
            ' Any failure while reading the column returns an empty string instead of throwing
            ' into bindings or ToString.
            Try
                Name = If(_row.RowState <> DataRowState.Deleted, _row("Name").ToString(), String.Empty)
            Catch ex As Exception
                Name = String.Empty
            End Try
        End Get
        Set(value As String)

            Validator.ValidateProperty(value, NameValidationContext)

            _propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)

        End Set
    End Property

    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}

    ''' <summary>
    ''' Device number
    ''' </summary>
    ''' <value></value>
    <Required(ErrorMessageResourceName:="RequiredNumber", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    DataMember(Name:="Number", Order:=1, EmitDefaultValue:=False)>
    Public Property Number As Integer
        Get
            ' A deleted row reads as 0. The setter is empty, so Number can only be set by the
            ' constructor, which writes the row directly.
            Return If(_row.RowState <> DataRowState.Deleted, _row("Number"), 0)
        End Get
        Private Set(value As Integer)

        End Set
    End Property

    Private NumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}

    ''' <summary>
    ''' Status
    ''' </summary>
    ''' <value></value>
    Public Overridable Property Status As Object
        Get

            ' The status row must be present and neither deleted nor detached. The raw integer is
            ' cached for RefreshStatus and then cast to an enum chosen by the exact runtime type,
            ' returned as Object so that bindings receive that enum. Example: for a Reader, the
            ' value 2 becomes TimeZoneMode 2.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso StatusRow.RowState <> DataRowState.Detached Then

                _status = StatusRow("Status")

                Select Case Me.GetType

                    Case GetType(IntrusionPartition)
                        Status = CType(StatusRow("Status"), Enums.IntrusionPartitionStatus)

                    Case GetType(IntrusionZone)
                        Status = CType(StatusRow("Status"), Enums.IntrusionZoneStatus)

                    Case GetType(Reader)
                        _status = StatusRow("Status")
                        Status = CType(StatusRow("Status"), Enums.TimeZoneMode)

                    Case GetType(Gateway)
                        Status = CType(StatusRow("Status"), Enums.GatewayBusy)

                    Case Else
                        Status = CType(StatusRow("Status"), Enums.DeviceStatus)

                End Select

            Else
                ' Returned whenever the status row is missing, deleted or detached, or the device
                ' row is deleted.
                Status = Enums.DeviceStatus.Unknown
            End If

        End Get
        Set(value As Object)

            ' The raw value is written with no validation or history entry; the row becomes
            ' Modified, so the next SaveStatusRow saves it.
            StatusRow("Status") = value
            OnPropertyChanged(StatusEventArgs)

        End Set
    End Property

    Protected StatusValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}

    ''' <summary>
    ''' Trouble status
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property TroubleStatus As Enums.TroubleStatus
        Get

            ' Unlike Status, this check does not exclude a detached status row.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _troubleStatus = StatusRow("TroubleStatus")
                Return StatusRow("TroubleStatus")
            Else
                Return Enums.TroubleStatus.Normal
            End If

        End Get
    End Property

    Protected TroubleStatusValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TroubleStatus"}
    Protected ActiveCardCountsValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DefaultArmedStatus"}
    Protected InactiveCardCountValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TroubleStatus"}

    Public ReadOnly Property BatteryStatus As Enums.BatteryStatus
        Get

            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _batteryStatus = StatusRow("BatteryStatus")
                Return StatusRow("BatteryStatus")
            Else
                Return Enums.BatteryStatus.Unknown
            End If

        End Get
    End Property

    Protected BatteryStatusValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BatteryStatus"}

    Public ReadOnly Property BatteryVoltage As Double
        Get

            ' A null column returns 0 and resets the cache, which is what the null branch in
            ' RefreshStatus relies on.
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso (Not IsDBNull(StatusRow("BatteryVoltage"))) Then
                _batteryVoltage = StatusRow("BatteryVoltage")
                Return StatusRow("BatteryVoltage")
            Else
                _batteryVoltage = Nothing
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Signal strength (0 to 5)
    ''' </summary>
    <Obsolete("This property is no longer used. 
                Its here for backwards compatibility. 
                Please use SignalStrengthDecibels.")>
    Public ReadOnly Property SignalStrength As Enums.SignalStrength
        Get
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _signalStrength = StatusRow("SignalStrength")
                Return StatusRow("SignalStrength")
            Else
                Return Enums.SignalStrength.Unknown
            End If

        End Get
    End Property

    ''' <summary>
    ''' Signal strength (dBm)
    ''' </summary>
    Public ReadOnly Property SignalStrengthDecibels As Enums.SignalStrengthDecibels
        Get
            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(StatusRow("SignalStrengthDecibels")) Then
                _signalStrengthDecibels = StatusRow("SignalStrengthDecibels")
                ' Bands in dBm: -1 to -65 is VeryGood, -66 to -75 is Good, below -75 is
                ' Unacceptable, and 0 or above is Unknown. Example: -70 is Good; 0 is Unknown.
                If StatusRow("SignalStrengthDecibels") <= -1 AndAlso StatusRow("SignalStrengthDecibels") >= -65 Then
                    Return Enums.SignalStrengthDecibels.VeryGood
                ElseIf StatusRow("SignalStrengthDecibels") < -65 AndAlso StatusRow("SignalStrengthDecibels") >= -75 Then
                    Return Enums.SignalStrengthDecibels.Good
                ElseIf StatusRow("SignalStrengthDecibels") < -75 Then
                    Return Enums.SignalStrengthDecibels.Unacceptable
                Else
                    Return Enums.SignalStrengthDecibels.Unknown
                End If
            Else
                Return Enums.SignalStrengthDecibels.Unknown
            End If

        End Get
    End Property

    Protected SignalStrengthValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SignalStrength"}
    Protected LockDownStatusValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LockDownStatus"}


    Public ReadOnly Property NetworkStatus As Enums.NetworkStatus
        Get

            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _networkStatus = StatusRow("NetworkStatus")
                Return StatusRow("NetworkStatus")
            Else
                Return Enums.NetworkStatus.Unknown
            End If

        End Get
    End Property

    ''' <summary>
    ''' Photos per device -- Renamed to Photo
    ''' </summary>
    ''' <value></value>
    Public Property Photo As ValvivioImage
        Get

            ' Only the first image is exposed; an empty or missing list gives Nothing.
            If photos IsNot Nothing AndAlso photos.Count <> 0 Then
                Return photos(0)
            Else
                Return Nothing
            End If

        End Get
        Set(value As ValvivioImage)

            If photos IsNot Nothing Then

                ' With an empty list the value is added. Otherwise the first image is removed and
                ' the value, if not Nothing, is added, so assigning Nothing clears the first
                ' photo. Each assignment is saved to the database at once.
                If value IsNot Nothing AndAlso photos.Count = 0 Then
                    photos.Add(value)
                Else
                    If photos.Count > 0 Then photos.Remove(photos(0))
                    If value Is Nothing = False Then photos.Add(value)
                End If

                SavePhoto()
                OnPropertyChanged(PhotoEventArgs)
            End If

        End Set
    End Property


#End Region

#Region "Overrides of UniqueBase methods"

    ''' <summary>
    ''' Override indexer. Since so many classes (Products, Devices, Users)
    ''' access the indexer directly for validation, and this
    ''' request won't generally have the benefit of call order protection,
    ''' it's on this overridden implementation to be sure that all needed
    ''' error & complex object information is available
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get

            ' Listed properties are validated against their attributes by reading the current
            ' value through TypeDescriptor, and several messages are joined with line breaks.
            ' Example: an empty Name returns the Required message. An ArgumentException gives an
            ' empty result, and all other names go to the base indexer.
            Dim validationError As String = String.Empty

            Select Case propertyName

                Case "Photo", "TroubleStatus", "Status", "Number", "Name", "Location"
                    'This is a saveable property that causes persistance
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim vc As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, results)
                        If results.Count > 0 Then
                            Dim sb As New Text.StringBuilder
                            For Each result As ValidationResult In results
                                sb.AppendLine(result.ErrorMessage)
                            Next
                            validationError = sb.ToString()
                        End If
                    Catch ex As ArgumentException
                        'do nothing
                    End Try

                Case Else
                    'Let the base implementation validate
                    validationError = MyBase.Item(propertyName)

            End Select

            'Return results
            Return validationError

        End Get
    End Property

    ''' <summary>
    ''' Nothing converts to False, so a missing or deleted status row reads as not dirty.
    ''' </summary>
    Public ReadOnly Property Dirty As Boolean
        Get

            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _dirty = StatusRow("Dirty")
                Return StatusRow("Dirty")
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' As with Dirty, a missing or deleted status row reads as False.
    ''' </summary>
    Public ReadOnly Property InService As Boolean
        Get

            If _row.RowState <> DataRowState.Deleted AndAlso StatusRow IsNot Nothing AndAlso StatusRow.RowState <> DataRowState.Deleted Then
                _inService = StatusRow("InService")
                Return StatusRow("InService")
            Else
                Return Nothing
            End If

        End Get
    End Property


#End Region

End Class
