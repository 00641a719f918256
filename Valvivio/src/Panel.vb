' Models a hardware panel as a typed wrapper over a DataRow from the DAL layer, with validation,
' change history and property-change notification for each setting. Setters validate the value,
' record the old one in _propertyHistory, write the row and raise PropertyChanged. Save then
' writes the row and, for ACU and ECU panels not Disabled, queues server package rows for
' password, callback time, reverse-network IP and clock sync in the same transaction.
' AcceptChanges or RejectChanges must follow Save to clear the queued rows, change flags, licenses
' and history. Command methods create Comms packages and return their Guid, and refuse or skip
' panel kinds that do not support them.
Imports Valvivio.DAL
Imports System.Security.Principal
Imports System.ComponentModel.DataAnnotations
Imports System.Text.RegularExpressions
Imports SolusCommunicationLibrary.Enums
Imports System.Runtime.Serialization

''' <summary>
''' For data-contract serialization, this class adds only SerialNumber (Order 0) and Type (Order 1)
''' as members. The KnownType list names the three concrete subclasses so a serializer given a
''' Panel-typed value can write and read any of them.
''' </summary>
<DataContract>
<KnownType(GetType(ACU))>
<KnownType(GetType(ECU))>
<KnownType(GetType(ICU))>
Public MustInherit Class Panel
    Inherits Device

#Region " Events "

    ''' <summary>
    ''' Raised only through PanelRejected, which RejectChanges calls when the row is Detached,
    ''' meaning a new panel that was never saved. A listener can then drop the panel object.
    ''' </summary>
    Friend Event RejectPanelChanges(ByVal sender As Panel)

#End Region

#Region " Fields "

    ''' <summary>
    ''' Row version last processed by CheckForChanges. When it differs from OriginalRowVersion, the
    ''' row has been reloaded since that check.
    ''' </summary>
    Private _currentRowVersion As Long
    Private _panelCommunications As PanelCommunication
    Private _pendingPackages As PendingPackagesList
    Private _pendingPackagesHistory As PackageHistoryList
    ''' <summary>
    ''' Latching flag. It is set by the RowDeleted handler or by the RowWasDeletedInDatabase getter,
    ''' and cleared only in AcceptChanges.
    ''' </summary>
    Private _rowWasDeletedInDatabase As Boolean = False
    ''' <summary>
    ''' Package rows built by Save. They must live until AcceptChanges or RejectChanges, which
    ''' accept or reject them in ServerPackage along with the panel row and then set the field back
    ''' to Nothing.
    ''' </summary>
    Private _commsPanelRow As List(Of DataRow)
    ''' <summary>
    ''' Set by the RegionalTimeZone setter and by the new-panel constructor. While it is set, Save
    ''' adds a clock sync package row.
    ''' </summary>
    Private _regionalTimeZoneChanged As Boolean = False
    ''' <summary>
    ''' Password as of load or the last AcceptChanges. Save copies it into the OldPassword column
    ''' when the password changed, so the saved row holds both the previous and the new value.
    ''' </summary>
    Private _oldPassword As String
    Private _passwordChanged As Boolean = False

    ''' <summary>
    ''' Filled only by RefreshJumperSettings. Until then it stays Nothing and every jumper property
    ''' returns its fallback value.
    ''' </summary>
    Private jumperRow As DataRow

    ''' <summary>
    ''' Reverse-network and enterprise lockout licenses held between ManageLicenses and
    ''' AcceptChanges or RejectChanges. Both methods dispose them and set them to Nothing, so the
    ''' next ManageLicenses claims again through AvailableLicenses.
    ''' </summary>
    Protected _reverseNetworkLicense As AssignableReverseNetworkLicense
    Protected _enterpriseLockoutLicense As AssignableEnterpriseLicense

#End Region

#Region " Constructors & Finalizer"

    ''' <summary>
    ''' Wraps an existing panel row. The communication settings share this panel's _propertyHistory,
    ''' so a Clear in AcceptChanges or RejectChanges also drops their entries.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
        'Get the related PanelCommunication
        _panelCommunications = New PanelCommunication(row, Me)
        _panelCommunications._propertyHistory = _propertyHistory

        ' Cloned snapshot of the loaded password. Save later writes it to OldPassword when
        ' Password has been set.
        _oldPassword = _row("Password").ToString.Clone
        _panelType = _row("Type")

        ' Starts equal to OriginalRowVersion, so CheckForChanges does nothing until the row is
        ' reloaded with a new version.
        _currentRowVersion = OriginalRowVersion

        ' Subscribes to a Shared event, which holds a reference to this instance. Dispose removes
        ' the handler; without that, the panel stays reachable for the life of the process.
        AddHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted
    End Sub

    ''' <summary>
    ''' Builds a new panel on a fresh row from DAL.Panel.Create and fills every column the getters
    ''' read without a DBNull check. The boolean settings, SupervisionMode and CallbackTime are read
    ''' that way, so leaving one of them empty would make its getter fail.
    ''' </summary>
    Protected Sub New(ByVal parent As Site, ByVal type As Valvivio.Enums.PanelType)
        MyBase.New(DAL.Panel.Create(), parent, 0)

        ' Set values in the row to those from the argument
        _row("Type") = type
        ' Set before PanelCommunication.Create receives the row.
        _row("Site_ID") = parent.ID

        ' New panels take the machine's local time zone. Setting _regionalTimeZoneChanged makes
        ' the first Save queue a clock sync package.
        _row("RegionalTimeZone") = TimeZoneInfo.Local.Id
        _regionalTimeZoneChanged = True

        ' KC panels start with an empty password and a WeigandFormats value in ReaderJumpers.
        ' Every other type gets the same fixed default in Password, OldPassword and _oldPassword,
        ' and zero jumpers.
        If type = Valvivio.Enums.PanelType.KC2A OrElse type = Valvivio.Enums.PanelType.KC4A OrElse type = Valvivio.Enums.PanelType.KC8A Then
            _row("Password") = String.Empty
            _oldPassword = String.Empty
            _row("OldPassword") = String.Empty
            _row("ReaderJumpers") = CType(8, SolusCommunicationLibrary.Enums.WeigandFormats)
        Else
            _row("Password") = "VALVIVIO"
            _oldPassword = "VALVIVIO"
            _row("OldPassword") = "VALVIVIO"
            _row("ReaderJumpers") = 0
        End If
        _row("IOCBComms") = False
        _row("CardCountdown") = False
        _row("LockdownLED") = False
        _row("ReaderLED") = True
        _row("ExtendedEntryRelay") = False
        _row("CardLockoutSkip") = False
        _row("SupervisionMode") = 0
        ' 60 lies inside the 10 to 240 range declared on CallbackTime.
        _row("CallbackTime") = 60
        _row("Deleted") = False
        _row("ExtendedMemory") = False

        ' Set the property backing fields
        _panelType = type

        _panelCommunications = PanelCommunication.Create(_row, Me)
        _panelCommunications._propertyHistory = _propertyHistory

        ' -1 marks that no database version has been processed yet; CheckForChanges compares
        ' OriginalRowVersion against it.
        _currentRowVersion = -1

        AddHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' True once the row is known to be deleted in the database. That is detected either through
    ''' the PanelDeletedFromDatabase event or because the live row has its Deleted column set.
    ''' </summary>
    Protected ReadOnly Property RowWasDeletedInDatabase As Boolean
        Get
            If Not _rowWasDeletedInDatabase Then
                ' Detached and Deleted rows are excluded, because reading a column of a Deleted
                ' row throws. Once true, the result stays cached until AcceptChanges.
                If Not _row.RowState = DataRowState.Detached _
                And Not _row.RowState = DataRowState.Deleted _
                AndAlso _row("Deleted") Then
                    _rowWasDeletedInDatabase = True
                End If
            End If
            Return _rowWasDeletedInDatabase
        End Get
    End Property

    ''' <summary>
    ''' Set only by the constructors. The property's setter is empty, so assigning PanelType has no
    ''' effect; a deserializer that sets it through the setter leaves the field unchanged.
    ''' </summary>
    Private _panelType As Valvivio.Enums.PanelType
    <DataMember(Order:=1, Name:="Type")>
    Public Property PanelType As Valvivio.Enums.PanelType
        Get
            Return _panelType
        End Get
        Private Set(ByVal value As Valvivio.Enums.PanelType)
        End Set
    End Property

    <StringLength(10, ErrorMessageResourceName:="LengthFirmwareVersion", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FirmwareVersion As String
        Get
            ' Deleted rows and DBNull both read as an empty string, so callers never get DBNull.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("FirmwareVersion")), String.Empty, _row("FirmwareVersion"))
        End Get
        Set(ByVal value As String)
            ' Applies the StringLength(10) attribute, so an 11-character version throws
            ' ValidationException before the row changes. No history entry is recorded for this
            ' property.
            Validator.ValidateProperty(value, FirmwareVersionValidationContext)

            _row("FirmwareVersion") = value
            OnPropertyChanged(FirmwareVersionEventArgs)
        End Set
    End Property

    Public ReadOnly Property OldPassword As String
        Get
            ' Holds the password as it was before the last saved change; Save fills this column
            ' from _oldPassword.
            Return If(Not _row.RowState = DataRowState.Deleted AndAlso (Not IsDBNull(_row("OldPassword"))), _row("OldPassword"), String.Empty)
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredDevicePassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Password As String
        Get
            ' Deleted rows and DBNull read as an empty string.
            Return If(Not _row.RowState = DataRowState.Deleted AndAlso (Not IsDBNull(_row("Password"))), _row("Password"), String.Empty)
        End Get
        Set(ByVal value As String)
            Try
                ' Applies the Required attribute first. For KC panels, the value must then match
                ' the KCDevicePattern regex resource. For other types, only the length is checked:
                ' "12345678" passes and "123456789" (9 characters) fails.
                Validator.ValidateProperty(value, PasswordValidationContext)

                If PanelType = Enums.PanelType.KC2A OrElse PanelType = Enums.PanelType.KC4A Or PanelType = Enums.PanelType.KC8A Then
                    Dim KCDevicePattern As String = GetDataRegexResource("KCDevicePattern")
                    Dim kcRegex As Regex = New Regex(KCDevicePattern)
                    If Not kcRegex.IsMatch(value) Then
                        Throw New ValidationException(GetDataValidationResource("InvalidKCDeviceAddress"))
                    End If
                ElseIf value.Length > 8 Then
                    Throw New ValidationException(GetDataValidationResource("LengthPanelPassword"))
                End If

            Catch ex As ArgumentNullException
                Throw New ValidationException(GetDataValidationResource("RequiredDevicePassword"))
            End Try

            ' The old value is recorded before the row is overwritten. Unlike the other
            ' properties, this entry passes True as the fourth argument and False as the last.
            _propertyHistory.Add("Password", Password, Me, True, String.Empty, False)

            _row("Password") = value

            ' Tells Save to copy _oldPassword into the OldPassword column; AcceptChanges clears
            ' the flag.
            _passwordChanged = True

            OnPropertyChanged(PasswordEventArgs)
        End Set
    End Property

    Public Property RegionalTimeZone As TimeZoneInfo
        Get
            Dim timeZone As TimeZoneInfo
            Try
                ' Resolves the stored Id through the system time-zone list. An Id unknown on this
                ' machine, a DBNull value or a deleted row all yield Nothing instead of an
                ' exception.
                timeZone = If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("RegionalTimeZone")), _
                                      TimeZoneInfo.FindSystemTimeZoneById(_row("RegionalTimeZone")), Nothing)
            Catch ex As Exception
                timeZone = Nothing
            End Try

            Return timeZone
        End Get

        Set(ByVal value As TimeZoneInfo)
            Try
                ' History keeps a TimeZoneInfo when the stored Id still resolves. If it does not,
                ' the raw column value is recorded instead.
                _propertyHistory.Add("RegionalTimeZone", _
                                     TimeZoneInfo.FindSystemTimeZoneById(_row("RegionalTimeZone")), _
                                     Me, False, "", True)
            Catch ex As Exception
                _propertyHistory.Add("RegionalTimeZone", _row("RegionalTimeZone"), Me, False, "", True)
            End Try

            ' Only the Id string is stored. The flag makes the next Save queue a clock sync
            ' package for an enabled ACU or ECU.
            _row("RegionalTimeZone") = value.Id
            _regionalTimeZoneChanged = True

            OnPropertyChanged(RegionalTimeZoneEventArgs)
        End Set
    End Property

    <DataMember(Name:="SerialNumber", Order:=0)>
    Public Property SerialNumber As String
        Get
            ' Deleted rows and DBNull read as an empty string.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("SerialNumber")), String.Empty, _row("SerialNumber"))
        End Get
        Set(ByVal value As String)
            'Checks the Data Annotations
            Validator.ValidateProperty(value, SerialNumberValidationContext)

            ' The user wants all letters changed to uppercase
            If Not String.IsNullOrWhiteSpace(value) Then value = value.ToUpper()

            ' If the serial number is of a certain type, check that it is valid.
            If Not PanelType = Enums.PanelType.DSCPC1616 _
            AndAlso Not PanelType = Enums.PanelType.DSCPC1832 _
            AndAlso Not PanelType = Enums.PanelType.DSCPC1864 _
            AndAlso Not PanelType = Enums.PanelType.DSCMaxsys _
            AndAlso Not PanelType = Enums.PanelType.DMPXR550 _
            AndAlso Not PanelType = Enums.PanelType.Jalvaro _
            AndAlso Not PanelType = Enums.PanelType.KC8A AndAlso Not PanelType = Enums.PanelType.KC4A AndAlso Not PanelType = Enums.PanelType.KC2A Then
                ' DSC, DMP and Jalvaro types skip all format checks and may keep a blank serial.
                ' KC types are checked as MAC addresses below.
                If String.IsNullOrWhiteSpace(value) OrElse String.IsNullOrEmpty(value) Then
                    Throw New ArgumentNullException(Nothing, GetResource("ProvideSerialNumber"))
                Else

                    ' Any other panel type must be non-blank, must match the SerialNumberPattern
                    ' resource and must start with the letter assigned to its type. Because of the
                    ' ToUpper above, "abc1234" becomes "ABC1234", and for a CA8000 that value
                    ' passes the letter test because 'A' is required.
                    Dim SerialNumberPattern As String = GetDataRegexResource("SerialNumberPattern")
                    Dim serialNumberRegex As Regex = New Regex(SerialNumberPattern)
                    If Not serialNumberRegex.IsMatch(value) Then
                        Throw New ArgumentException(GetResource("SerialNumberInvalidFormat"))
                    End If

                    ' A panel type not listed below leaves requiredSNL at its default Char value.
                    ' The first-letter test then fails for any serial that does not start with
                    ' that character.
                    Dim requiredSNL As Char
                    Select Case PanelType
                        Case Enums.PanelType.CA8000
                            requiredSNL = "A"c
                        Case Enums.PanelType.CA4000
                            requiredSNL = "B"c
                        Case Enums.PanelType.CA200
                            requiredSNL = "C"c
                        Case Enums.PanelType.CA100
                            requiredSNL = "D"c
                        Case Enums.PanelType.EC1000
                            requiredSNL = "E"c
                        Case Enums.PanelType.EC2000
                            requiredSNL = "F"c
                        Case Enums.PanelType.CA8WLS
                            requiredSNL = "G"c
                        Case Enums.PanelType.CA150WLN
                            requiredSNL = "H"c
                        Case Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                            requiredSNL = "I"c
                    End Select

                    ' value(0) is safe here because the blank case has already thrown.
                    If value(0) <> requiredSNL Then
                        Throw New ArgumentException(GetResource("SerialNumberInvalid"))
                    End If
                End If

            ElseIf PanelType = Enums.PanelType.KC8A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC2A Then

                ' MAC address		(00:41:56:50:01:05)
                Dim SerialNumberPattern As String = GetDataRegexResource("MACAddressPattern")
                Dim macRegex As Regex = New Regex(SerialNumberPattern)
                If Not macRegex.IsMatch(value) Then
                    Throw New ArgumentException(GetResource("MACAddressInvalidFormat"))
                End If

            End If

            ' The duplicate check runs only for non-blank values, so several DSC, DMP or Jalvaro
            ' panels may all keep an empty serial. ID is passed so the panel's own stored serial
            ' does not count as a clash.
            If Not String.IsNullOrWhiteSpace(value) Then
                If DAL.Panel.SerialNumberExists(value, ID) Then
                    'KCs need to have a different error message. Since they use MAC address of last hardcard Validated.
                    Throw If(PanelType = Enums.PanelType.KC8A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC2A,
                                     New ArgumentException(GetResource("MACAddressExists")),
                                     New ArgumentException(GetResource("SerialNumberExists")))
                End If
            End If

            ' The old serial is recorded only after every check has passed. A rejected value
            ' therefore leaves no history entry and no row change.
            _propertyHistory.Add("SerialNumber", SerialNumber, Me, False, "", True)

            _row("SerialNumber") = value

            OnPropertyChanged(SerialNumberEventArgs)
        End Set
    End Property

#Region " Status "

    ''' <summary>
    ''' Built once per instance with this panel as the object being validated.
    ''' </summary>
    Private StatusValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}
    Public Overrides Property Status As Object
        Get
            ' StatusRow belongs to the base class and may be missing, Deleted or Detached. Each of
            ' these reads as Disabled instead of throwing.
            If Not _row.RowState = DataRowState.Deleted AndAlso Not StatusRow Is Nothing AndAlso Not StatusRow.RowState = DataRowState.Deleted AndAlso Not StatusRow.RowState = DataRowState.Detached Then
                Return CType(StatusRow("Status"), Valvivio.Enums.PanelStatus)
            Else
                Return Valvivio.Enums.PanelStatus.Disabled
            End If
        End Get

        Set(ByVal value As Object)
            ' Unlike SetPanelStatus, this setter records history and marks the panel modified. The
            ' panel must be marked modified, or Save would skip it because of its WasModified
            ' check.
            _propertyHistory.Add("Status", Status, Me, False, "", True)

            ' This setter does not check StatusRow the way the getter does.
            StatusRow("Status") = value

            'Mark the panel and the item as changed
            UserChangedStatus()
            OnPropertyChanged(StatusEventArgs)
        End Set
    End Property


    Public ReadOnly Property Communication As PanelCommunication
        Get
            Return _panelCommunications
        End Get
    End Property

    ''' <summary>
    ''' Created lazily on first access and kept for the panel's lifetime.
    ''' </summary>
    Public ReadOnly Property Packages As PendingPackagesList
        Get
            If _pendingPackages Is Nothing Then _pendingPackages = New PendingPackagesList(Me)

            Return _pendingPackages
        End Get
    End Property

    ''' <summary>
    ''' Created lazily. Dispose disposes this list, but not the one returned by Packages.
    ''' </summary>
    Public ReadOnly Property HistoryPackages As PackageHistoryList
        Get
            If _pendingPackagesHistory Is Nothing Then _pendingPackagesHistory = New PackageHistoryList(Me)

            Return _pendingPackagesHistory
        End Get
    End Property
#End Region

#End Region

#Region " IItem Properties "

    Public ReadOnly Property ExtendedMemory As Boolean
        Get
            ' No DBNull check; the new-panel constructor always fills this column.
            Return _row("ExtendedMemory")
        End Get
    End Property


#End Region

#Region " IPanel Properties "

    ''' <summary>
    ''' Per-property error text in the IDataErrorInfo style; an empty string means no error. The
    ''' listed properties first go through their data annotations. SerialNumber then gets the format
    ''' and uniqueness checks again. ReaderJumpers is limited for KC panels, and every other name is
    ''' passed to the base class.
    ''' </summary>
    Public Overrides Default ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim errorMessage As String = String.Empty
            Dim requiredSNL As Char

            Select Case propertyName
                Case "PanelType",
                    "Status",
                    "SerialNumber",
                    "FirmwareVersion",
                    "LastPolled",
                    "Password",
                    "OldPassword",
                    "Communication"

#Region " Data Annotations "
                    ' An ArgumentException from TypeDescriptor or the validator is ignored,
                    ' leaving errorMessage empty for that property.
                    Try
                        'Reset the errors list
                        Dim validationErrors As New List(Of ValidationResult)
                        Dim vc As New ValidationContext(Me, Nothing, Nothing)
                        vc.MemberName = propertyName

                        ' Now, validate the user against the built-in data annotations validators
                        Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, validationErrors)

                        'If there are any messages, add them to the return string
                        If validationErrors.Count > 0 Then
                            Dim errorString As New Text.StringBuilder
                            For Each e As ValidationResult In validationErrors
                                errorString.AppendLine(e.ErrorMessage)
                            Next
                            errorMessage = errorString.ToString()
                        End If
                    Catch ex As ArgumentException

                    End Try
#End Region

                    ' Runs only when the annotations passed. Each later check overwrites
                    ' errorMessage, so the last failing check decides the text. For an empty
                    ' serial on a CA8000, ProvideSerialNumber is replaced by
                    ' SerialNumberInvalidFormat, and the letter test is skipped because the value
                    ' is empty.
                    If String.IsNullOrEmpty(errorMessage) Then
                        Select Case propertyName
                            ' additional validation for SerialNumber
                            Case "SerialNumber"
                                ' If the serial number is of a certain type, check that it is valid.
                                If Not PanelType = Enums.PanelType.DSCPC1616 _
                                AndAlso Not PanelType = Enums.PanelType.DSCPC1832 _
                                AndAlso Not PanelType = Enums.PanelType.DSCPC1864 _
                                AndAlso Not PanelType = Enums.PanelType.DSCMaxsys _
                                AndAlso Not PanelType = Enums.PanelType.DMPXR550 _
                                AndAlso Not PanelType = Enums.PanelType.Jalvaro _
                                AndAlso Not PanelType = Enums.PanelType.KC8A AndAlso Not PanelType = Enums.PanelType.KC4A AndAlso Not PanelType = Enums.PanelType.KC2A Then
                                    If String.IsNullOrWhiteSpace(SerialNumber) OrElse String.IsNullOrEmpty(SerialNumber) Then
                                        errorMessage = GetResource("ProvideSerialNumber")
                                    End If

                                    ' Three letters followed by four digits: "ABC1234" matches,
                                    ' while "AB12345" and "ABCD123" do not.
                                    Dim SerialNumberPattern As String = "^[a-zA-Z]{3}\d{4}$"
                                    Dim serialNumberRegex As Regex = New Regex(SerialNumberPattern)
                                    If Not serialNumberRegex.IsMatch(SerialNumber) Then
                                        errorMessage = GetResource("SerialNumberInvalidFormat")
                                    End If

                                    Select Case PanelType
                                        Case Enums.PanelType.CA8000
                                            requiredSNL = "A"c
                                        Case Enums.PanelType.CA4000
                                            requiredSNL = "B"c
                                        Case Enums.PanelType.CA200
                                            requiredSNL = "C"c
                                        Case Enums.PanelType.CA100
                                            requiredSNL = "D"c
                                        Case Enums.PanelType.EC1000
                                            requiredSNL = "E"c
                                        Case Enums.PanelType.EC2000
                                            requiredSNL = "F"c
                                        Case Enums.PanelType.CA8WLS
                                            requiredSNL = "G"c
                                        Case Enums.PanelType.CA150WLN
                                            requiredSNL = "H"c
                                        Case Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX
                                            requiredSNL = "I"c
                                    End Select

                                    ' A type not covered by the Select leaves requiredSNL at its
                                    ' default Char. No serial matching the pattern above starts
                                    ' with that character, so such panels always get
                                    ' SerialNumberInvalid.
                                    If Not String.IsNullOrEmpty(SerialNumber) AndAlso SerialNumber(0) <> requiredSNL Then
                                        errorMessage = GetResource("SerialNumberInvalid")
                                    End If

                                ElseIf PanelType = Enums.PanelType.KC8A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC2A Then

                                    ' MAC address		(00:41:56:50:01:05)
                                    Dim SerialNumberPattern As String = "^([0-9A-Fa-f]{2}[:-]){5}([0-9A-Fa-f]{2})$"
                                    Dim macRegex As Regex = New Regex(SerialNumberPattern)
                                    If Not macRegex.IsMatch(SerialNumber) Then
                                        errorMessage = GetResource("MACAddressInvalidFormat")
                                    End If

                                End If

                                ' A duplicate is reported with the SerialNumberExists text for
                                ' every panel type.
                                If Not String.IsNullOrWhiteSpace(SerialNumber) Then
                                    If DAL.Panel.SerialNumberExists(SerialNumber, ID) Then
                                        errorMessage = GetResource("SerialNumberExists")
                                    End If
                                End If
                        End Select
                    End If

                Case "ReaderJumpers"
                    ' Each set bit of the 32-bit BitArray made from the value is one selected
                    ' format. For example, 31 (binary 11111) has five set bits and fails, while 15
                    ' (binary 1111) has four and passes.
                    If PanelType = Enums.PanelType.KC2A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC8A Then
                        'limited the selected reader formats of weigand and kc as only 4 functional readers are available (function defined according to each panel type)
                        If (From x As Boolean In New BitArray({Convert.ToInt32(ReaderJumpers)}).Cast(Of Boolean)() Where x).Count > 4 Then
                            errorMessage = GetResource("Only4ReaderFormatsCanBeAssigned")
                        End If
                    End If

                Case Else
                    errorMessage = MyBase.Item(propertyName)
            End Select

            Return errorMessage
        End Get

    End Property

    Public Property ReaderJumpers As Object
        Get
            ' The returned boxed enum type depends on the panel type. KC panels read the column as
            ' WeigandFormats and the others as ReaderJumpers, so callers must not assume one enum.
            If PanelType = Enums.PanelType.KC2A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC8A Then
                Return CType(_row("ReaderJumpers"), WeigandFormats)
            Else
                Return CType(_row("ReaderJumpers"), Valvivio.Enums.ReaderJumpers)
            End If
        End Get
        Set(ByVal value As Object)
            _propertyHistory.Add("ReaderJumpers", ReaderJumpers, Me, False, "", True)

            ' The value is stored as given; this setter applies no per-type conversion or
            ' validation. The four-format limit is only reported by the Item indexer.
            _row("ReaderJumpers") = value
            OnPropertyChanged(ReaderJumpersEventArgs)
        End Set
    End Property

    Public Property IOCBComms As Boolean
        Get
            Return _row("IOCBComms")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IOCBComms", IOCBComms, Me, False, "", True)

            _row("IOCBComms") = value
            OnPropertyChanged(IOCBCommsEventArgs)
        End Set
    End Property

    Public Property CardCountdown As Boolean
        Get
            Return _row("CardCountdown")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("CardCountdown", CardCountdown, Me, False, "", True)

            _row("CardCountdown") = value
            OnPropertyChanged(CardCountdownEventArgs)
        End Set
    End Property

    Public Property LockdownLED As Boolean
        Get
            Return _row("LockdownLED")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("LockdownLED", LockdownLED, Me, False, "", True)

            _row("LockdownLED") = value
            OnPropertyChanged(LockdownLEDEventArgs)
        End Set
    End Property

    Public Property ReaderLED As Boolean
        Get
            Return _row("ReaderLED")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("ReaderLED", ReaderLED, Me, False, "", True)

            _row("ReaderLED") = value
            OnPropertyChanged(ReaderLEDEventArgs)
        End Set
    End Property

    Public Property ExtendedEntryRelay As Boolean
        Get
            Return _row("ExtendedEntryRelay")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("ExtendedEntryRelay", ExtendedEntryRelay, Me, False, "", True)

            _row("ExtendedEntryRelay") = value
            OnPropertyChanged(ExtendedEntryRelayEventArgs)
        End Set
    End Property

    Public Property CardLockoutSkip As Boolean
        Get
            Return _row("CardLockoutSkip")
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("CardLockoutSkip", CardLockoutSkip, Me, False, "", True)

            _row("CardLockoutSkip") = value
            OnPropertyChanged(CardLockoutSkipEventArgs)
        End Set
    End Property

    Public Property SupervisionMode As Valvivio.Enums.SupervisionMode
        Get
            Return _row("SupervisionMode")
        End Get
        Set(ByVal value As Valvivio.Enums.SupervisionMode)
            _propertyHistory.Add("SupervisionMode", SupervisionMode, Me, False, "", True)

            _row("SupervisionMode") = value
            OnPropertyChanged(SupervisionModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The setter does not call the validator. The 10 to 240 range is checked only where data
    ''' annotations are evaluated.
    ''' </summary>
    <Range(10, 240, ErrorMessageResourceName:="RequiredCallbackTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CallbackTime As Integer
        Get
            Return _row("CallbackTime")
        End Get
        Set(ByVal value As Integer)
            _propertyHistory.Add("CallbackTime", CallbackTime, Me, False, "", True)

            _row("CallbackTime") = value
            OnPropertyChanged(CallbackTimeEventArgs)
        End Set
    End Property

    Public ReadOnly Property J18 As String
        Get
            ' The jumper properties below read jumperRow, which RefreshJumperSettings fills.
            ' Before that first call they return empty strings, MinValue or Invalid.
            Return If(Not (jumperRow Is Nothing), jumperRow("J18"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property J16 As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("J16"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property J3 As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("J3"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property IOCBTest As String
        Get
            Dim returnString As String

            If Not (jumperRow Is Nothing) Then
                Dim tempString As String = Nothing

                ' Builds four lines, one per card. Position n of the IOCBTest column holding "P"
                ' means card n passed. For example, "PPFP" gives Passed, Passed, Failed, Passed. A
                ' DBNull column or a shorter string gives Failed for the missing positions,
                ' because Mid returns an empty string there.
                For cardNum As Integer = 1 To 4
                    tempString &= String.Format("{0} {1} - {2}",
                        GetResource("IOCBCard"),
                        cardNum,
                        If(Mid(If(Not IsDBNull(jumperRow("IOCBTest")), jumperRow("IOCBTest"), String.Empty), cardNum, 1) = "P", GetResource("Passed"), GetResource("Failed"))) & _
                        If(cardNum < 4, Environment.NewLine, String.Empty)
                Next
                returnString = tempString
            Else
                returnString = String.Empty
            End If

            Return returnString
        End Get
    End Property

    Public ReadOnly Property DIPSwitch As Boolean
        Get
            ' Defaults to True, unlike the other jumper values, which default to empty or minimum
            ' values.
            Return If(Not (jumperRow Is Nothing), jumperRow("DIPSwitch"), True)
        End Get
    End Property

    Public ReadOnly Property PanelTime As Date
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("PanelTime"), Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property JumpersLastUpdated As Date
        Get
            If jumperRow Is Nothing Then Return Date.MinValue
            ' LastUpdate is stored as UTC and converted for display. This getter has no DBNull
            ' check.
            Return ConvertDateFromUTCDate(jumperRow("LastUpdate"))
        End Get
    End Property

    Public ReadOnly Property PCBBoardID As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("PCBBoardID"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property ModelType As Valvivio.Enums.ModelTypes
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("ModelType"), Valvivio.Enums.ModelTypes.Invalid)
        End Get
    End Property

    Public ReadOnly Property PCBBoardRevision As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("PCBBoardRevision"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property FPGACodeRevision As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("FPGACodeRevision"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property MasterName As String
        Get
            Return If(Not (jumperRow Is Nothing), jumperRow("Master"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property IsHoliday As Boolean
        Get
            ' IsHoliday is the only jumper value checked for DBNull; it falls back to False.
            Return If(((Not (jumperRow Is Nothing)) AndAlso (Not IsDBNull(jumperRow("IsHoliday")))), jumperRow("IsHoliday"), False)
        End Get
    End Property

    Public ReadOnly Property ActiveCardCount As Integer
        Get
            ' The count comes from the status row's DefaultArmedStatus column, and the inactive
            ' count from TroubleStatus. Both read as 0 when StatusRow is missing or Deleted.
            Return If(Not StatusRow Is Nothing AndAlso Not StatusRow.RowState = DataRowState.Deleted, _
                              StatusRow("DefaultArmedStatus"), 0)
        End Get
    End Property

    Public ReadOnly Property InactiveCardCount As Integer
        Get
            Return If(Not StatusRow Is Nothing AndAlso Not StatusRow.RowState = DataRowState.Deleted, _
                              StatusRow("TroubleStatus"), 0)
        End Get
    End Property

#End Region

#Region " IPanelCurrentStatus "

#Region " ReaderDiagnostics "

    'Pending packages add a diagnostic row for every reader fromat selected.
    'This is the same as the weigand and kc formats listed for a Reader
    Public ReadOnly Property ReaderDiagnostics
        Get
            ' Intrusion panels (ICU) are refused; every other panel asks ReaderDiag for its
            ' alarms.
            If TypeOf Me Is ICU Then
                Throw New InvalidOperationException("You cannot retrieve reader diagonostics from an intrusion panel")
            Else
                Return ReaderDiag.GetReaderDiagAlarms(Me)
            End If
        End Get
    End Property


#End Region

    Public ReadOnly Property LastPolled As Date?
        Get
            ' A DBNull value returns Date.MinValue instead of Nothing, so callers test for
            ' MinValue. StatusRow must exist here, as this getter does not check for Nothing.
            Return If(Not IsDBNull(StatusRow("LastPolled")), ConvertDateFromUTCDate(DirectCast(StatusRow("LastPolled"), Date)), Date.MinValue)
        End Get
    End Property

    Public ReadOnly Property CommsErrorCount As Integer?
        Get
            ' DBNull maps to Nothing. Any stored value is returned as is.
            Return If(IsDBNull(StatusRow("CommsErrorCount")), Nothing, StatusRow("CommsErrorCount"))
        End Get
    End Property

    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            ' Three outcomes: Unknown when the row is deleted or StatusRow is missing;
            ' NotLockedDown when ArmedStatus is DBNull; otherwise the stored ArmedStatus as
            ' LockDownStatus.
            Return If(Not _row.RowState = DataRowState.Deleted AndAlso Not StatusRow Is Nothing, _
                     If(Not IsDBNull(StatusRow("ArmedStatus")), CType(StatusRow("ArmedStatus"), Enums.LockDownStatus), Enums.LockDownStatus.NotLockedDown), _
                     Enums.LockDownStatus.Unknown)
        End Get
    End Property

#End Region

#Region " Property Change Event "

    ''' <summary>
    ''' Shared argument objects are reused for every notification, so raising a change allocates
    ''' nothing. The IPanel group below is created per instance instead.
    ''' </summary>
    Protected Shared ReadOnly PasswordEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Password")
    Protected Shared ReadOnly RegionalTimeZoneEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RegionalTimeZone")
    Protected Shared ReadOnly SerialNumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SerialNumber")
    Protected Shared ReadOnly ReaderJumpersEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ReaderJumpers")
    Protected Shared ReadOnly ExtendedEntryRelayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ExtendedEntryRelay")
    Protected Shared ReadOnly IOCBCommsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IOCBComms")
    Protected Shared ReadOnly ReaderLEDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ReaderLED")
    Protected Shared ReadOnly LockdownLEDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LockdownLED")
    Protected Shared ReadOnly CardCountdownEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardCountdown")
    Protected Shared ReadOnly CardLockoutSkipEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardLockoutSkip")
    Protected Shared ReadOnly SupervisionModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SupervisionMode")
    Protected Shared ReadOnly CallbackTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CallbackTime")


    Protected Shared ReadOnly ActiveCardCountsEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ActiveCardCount")
    Protected Shared ReadOnly InactiveCardCountArgs As New System.ComponentModel.PropertyChangedEventArgs("InactiveCardCount")
    Protected Shared ReadOnly LastPolledEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LastPolled")
    Protected Shared ReadOnly CommsErrorCountEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CommsErrorCount")
    Protected Shared ReadOnly FirmwareVersionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FirmwareVersion")
    Protected Shared ReadOnly LockdownStatusEventArgs As New System.ComponentModel.PropertyChangedEventArgs("LockDownStatus")

    Protected Shared ReadOnly ExtendedMemoryEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ExtendedMemory")
    Protected Shared ReadOnly IsNewArgs As New System.ComponentModel.PropertyChangedEventArgs("IsNew")

#Region " IPanel "
    Protected ReadOnly StatusEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Status")

    Protected ReadOnly J18EventArgs As New System.ComponentModel.PropertyChangedEventArgs("J18")
    Protected ReadOnly J16EventArgs As New System.ComponentModel.PropertyChangedEventArgs("J16")
    Protected ReadOnly J3EventArgs As New System.ComponentModel.PropertyChangedEventArgs("J3")
    Protected ReadOnly IOCBTestEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IOCBTest")
    Protected ReadOnly DIPSwitchEventArgs As New System.ComponentModel.PropertyChangedEventArgs("DIPSwitch")
    Protected ReadOnly PanelTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PanelTime")
    Protected ReadOnly JumpersLastUpdatedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("JumpersLastUpdated")
    Protected ReadOnly PCBBoardIDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PCBBoardID")
    Protected ReadOnly PCBBoardRevisionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PCBBoardRevision")
    Protected ReadOnly FPGACodeRevisionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FPGACodeRevision")
    Protected ReadOnly MasterEventArgs As New System.ComponentModel.PropertyChangedEventArgs("MasterName")
    Protected ReadOnly ModelTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ModelType")
    Protected ReadOnly IsHolidayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsHoliday")

#End Region

#End Region

#Region " Validation Contexts "

    ''' <summary>
    ''' Each validation context is built once per instance with this panel and a fixed MemberName,
    ''' then reused by the matching setter's ValidateProperty call.
    ''' </summary>
    Private FirmwareVersionValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FirmwareVersion"}
    Private OldPasswordValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OldPassword"}
    Private PasswordValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Password"}
    Private SerialNumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SerialNumber"}

#End Region

#Region " Methods "

    Public MustOverride Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)

    Public MustOverride Sub PanelUpload(ByVal type As Valvivio.Enums.UploadType)

    Public MustOverride Function SyncClock() As Guid

#Region " DB Methods "

    ''' <summary>
    ''' Asks the database directly, so the answer can differ from this object's row state.
    ''' </summary>
    Public Function IsDeleted() As Boolean
        Return DAL.Panel.PanelHasBeenDeleted(Me.ID)
    End Function

    Public Overloads Function SelectiveUpdate() As Object
        Throw New NotImplementedException("SelectiveUpdate is not yet implemented")
    End Function

    Public Overloads Function Update() As Object
        Throw New NotImplementedException("Update is not yet implemented")
    End Function

    ''' <summary>
    ''' Writes the panel, its status row and any queued server packages inside the caller's
    ''' transaction. It runs only when WasModified is true, and throws ItemAlreadyDeleted for an
    ''' existing panel removed from the database since it was loaded.
    ''' </summary>
    Protected Overloads Sub Save(ByVal wasChanged As Boolean, transaction As DbTransaction)
        ' Only save this panel if the item base class has been modified
        If Me.WasModified Then

            If Not IsNew AndAlso DAL.Panel.PanelHasBeenDeleted(Me.ID) Then Throw New ItemAlreadyDeleted

            ' A change made outside the row's columns (wasChanged) would leave the row Unchanged.
            ' SetModified makes sure DAL.Panel.Save writes it anyway.
            If _row.RowState = DataRowState.Unchanged AndAlso wasChanged Then _row.SetModified()

            ' If the panel wasn't deleted then save the panel
            If Not _row.RowState = DataRowState.Deleted Then
                ' The base class and the communication settings prepare their data before the row
                ' is handed to DAL.Panel.Add.
                MyBase.PreSave()
                Me.Communication.PreSave()

                DAL.Panel.Add(_row)
            End If

            ' Packages are queued only for rows with pending changes, on enabled ACU or ECU
            ' panels. The password package rows come first. Callback time is added unless a
            ' CYVORIA license is active, reverse-network IP rows are added for ReverseNetwork
            ' communication, and a clock sync row is added after a time-zone change.
            If Not _row.RowState = DataRowState.Deleted And Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Unchanged Then
                If (TypeOf Me Is ACU Or TypeOf Me Is ECU) AndAlso Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then
                    _commsPanelRow = Comms.CreateNewPanelPasswordPackageRow(Me)
                    If Not SoftwareRegistration.IsCYVORIALicense Then
                        _commsPanelRow.Add(Comms.CreateCallbackTimePackageRow(Me))
                    End If

                    If Me.Communication.Type = Enums.PanelCommunicationType.ReverseNetwork Then
                        For Each row In Comms.CreateRNIPChangePackageRows(Me)
                            _commsPanelRow.Add(row)
                        Next
                    End If

                    If _regionalTimeZoneChanged Then
                        If TypeOf Me Is ICU Then
                            _commsPanelRow.Add(Comms.CreateDSCClockSyncPackageRow(DirectCast(Me, ICU)))
                        Else
                            _commsPanelRow.Add(Comms.CreateSyncClockrow(Me))
                        End If
                    End If
                End If
            End If

            ' Copies the password as it was at load or the last accept into OldPassword. The saved
            ' row then carries both the previous and the new password; AcceptChanges moves
            ' _oldPassword forward afterwards.
            If _passwordChanged AndAlso Not _row.RowState = DataRowState.Deleted Then
                _row("OldPassword") = _oldPassword
            End If

            ' Each queued package row is added and saved in the same transaction, before the panel
            ' row itself is saved.
            If Not _commsPanelRow Is Nothing Then
                For Each row In _commsPanelRow
                    ' Add Comms Panel
                    ServerPackage.Add(row)
                    ServerPackage.Save(row, transaction)
                Next

            End If

            DAL.Panel.Save(_row, transaction)

            ' Check the connection count and create a health problem if neccessary.
            HealthProblems.CheckPanelConnectionCount()

            ' The status row is written last, after the connection-count health check.
            SaveStatusRow(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Called after a successful Save. It commits the row and the queued package rows, moves
    ''' _oldPassword to the saved password, and clears the change flags, the deletion latch and the
    ''' history. It then accepts and disposes both licenses, so the next ManageLicenses claims them
    ''' again.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        DAL.Panel.AcceptChanges(_row)

        If Not _commsPanelRow Is Nothing Then
            For Each row In _commsPanelRow
                ServerPackage.AcceptChanges(row)
            Next
        End If

        _passwordChanged = False
        _regionalTimeZoneChanged = False

        ' A Detached or Deleted row has no readable Password, so _oldPassword keeps its previous
        ' value in those states.
        If _row.RowState <> DataRowState.Detached AndAlso Not _row.RowState = DataRowState.Deleted Then
            _oldPassword = _row("Password")
        End If

        _commsPanelRow = Nothing

        ' the status is no longer rejected
        _rowWasDeletedInDatabase = False

        If Not _reverseNetworkLicense Is Nothing Then
            _reverseNetworkLicense.AcceptChanges()
            _reverseNetworkLicense.Dispose()
            _reverseNetworkLicense = Nothing
        End If

        If Not _enterpriseLockoutLicense Is Nothing Then
            _enterpriseLockoutLicense.AcceptChanges()
            _enterpriseLockoutLicense.Dispose()
            _enterpriseLockoutLicense = Nothing
        End If

        _propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Undoes every in-memory change, including those of the communication settings and the queued
    ''' package rows. The licenses are disposed without being accepted.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If Not _panelCommunications Is Nothing Then _panelCommunications.RejectChanges()

        If Not _commsPanelRow Is Nothing Then
            For Each row In _commsPanelRow
                ServerPackage.RejectChanges(row)
            Next
        End If

        _passwordChanged = False
        _regionalTimeZoneChanged = False

        _propertyHistory.Clear()

        _commsPanelRow = Nothing

        If Not _reverseNetworkLicense Is Nothing Then
            _reverseNetworkLicense.Dispose()
            _reverseNetworkLicense = Nothing
        End If

        If Not _enterpriseLockoutLicense Is Nothing Then
            _enterpriseLockoutLicense.Dispose()
            _enterpriseLockoutLicense = Nothing
        End If

        ' A Detached row here means a new panel that was never saved, so owners are told through
        ' RejectPanelChanges. Any other panel re-raises its property events so bindings show the
        ' restored values.
        If _row.RowState = DataRowState.Detached Then
            PanelRejected()
        Else
            RaisePropertyChangedEvents()
        End If
    End Sub

    Protected Sub PanelRejected()
        RaiseEvent RejectPanelChanges(Me)
    End Sub

    <Obsolete>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        CheckForChanges()
    End Sub
    ''' <summary>
    ''' Runs only when the row version has moved since the last check. The communication settings
    ''' receive the previous version before _currentRowVersion is updated, so they compare against
    ''' the same baseline as the panel.
    ''' </summary>
    Protected Friend Overloads Sub CheckForChanges()
        If OriginalRowVersion <> _currentRowVersion Then
            _panelCommunications.CheckForChanges(_currentRowVersion)
            _currentRowVersion = OriginalRowVersion
            Me.RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the editable settings plus ExtendedMemory and IsNew. Status, card counts, polling
    ''' and jumper values are raised by RefreshStatus, the Status setter and RefreshJumperSettings
    ''' instead.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(FirmwareVersionEventArgs)
        OnPropertyChanged(PasswordEventArgs)
        OnPropertyChanged(RegionalTimeZoneEventArgs)
        OnPropertyChanged(SerialNumberEventArgs)
        OnPropertyChanged(ReaderJumpersEventArgs)
        OnPropertyChanged(ExtendedEntryRelayEventArgs)
        OnPropertyChanged(ReaderLEDEventArgs)
        OnPropertyChanged(LockdownLEDEventArgs)
        OnPropertyChanged(CardCountdownEventArgs)
        OnPropertyChanged(CardLockoutSkipEventArgs)
        OnPropertyChanged(IOCBCommsEventArgs)
        OnPropertyChanged(SupervisionModeEventArgs)

        OnPropertyChanged(ExtendedMemoryEventArgs)

        OnPropertyChanged(CallbackTimeEventArgs)
        OnPropertyChanged(IsNewArgs)
    End Sub

    Public Overridable Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        RefreshPanel(keepChanges)
    End Sub

    ''' <summary>
    ''' Reloads the panel through the DAL, then calls CheckForChanges, which raises events only if
    ''' the reload changed the row version.
    ''' </summary>
    Protected Sub RefreshPanel(Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        DAL.Panel.RefreshPanel(ID, keepChanges, wasModified)
        CheckForChanges()
    End Sub

    ''' <summary>
    ''' The row is deleted before the base Delete. The connection count is checked afterwards, so it
    ''' reflects the removal.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.Panel.Delete(_row)
        MyBase.Delete()
        ' Check the connection count and create a health problem if neccessary.
        HealthProblems.CheckPanelConnectionCount()
    End Sub

    Public Shared Function IsPanelAMaster(panelID As Guid)
        Return DAL.Panel.IsPanelAMasterCheck(panelID)
    End Function

#End Region

#Region " Other "

    ''' <summary>
    ''' Fills the list with this panel's errors and returns True when there are none. If Nothing is
    ''' passed, a local list is used and only the Boolean reports the outcome. An unmodified panel
    ''' is not checked and returns True.
    ''' </summary>
    Public Overloads Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        'clear the current validation list
        If Not validationErrors Is Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' Only check for errors if the item is new or modified
        If Me.WasModified Then
            MyBase.Validate(validationErrors)
            Me.Communication.Validate(validationErrors)
            Dim tempString As String
            ' Of the indexer-only checks, only SerialNumber and ReaderJumpers are added here, with
            ' each message tagged to its property name.
            tempString = Item("SerialNumber")
            If Not String.IsNullOrEmpty(tempString) Then validationErrors.Add(New ValvivioValidationError(Me, {"SerialNumber"}, tempString))
            tempString = Item("ReaderJumpers")
            If Not String.IsNullOrEmpty(tempString) Then validationErrors.Add(New ValvivioValidationError(Me, {"ReaderJumpers"}, tempString))
        End If

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the status without recording history or marking the panel modified. On its own, the
    ''' change is therefore not written by Save, which checks WasModified.
    ''' </summary>
    Public Sub SetPanelStatus(ByVal newStatus As Enums.PanelStatus)
        StatusRow("Status") = newStatus
        OnPropertyChanged(StatusEventArgs)
    End Sub

#End Region

    ' Command Methods go here

    Public Function RefreshCardCount() As Guid

        ' Each command below creates a Comms package and returns its Guid. A panel kind that
        ' cannot run the command either throws or returns Guid.Empty, as each method shows.
        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot Refresh Card Count from an intrusion panel")
        Else
            Return Comms.CreatePanelCardCountPackage(Me)
        End If

    End Function

    Public Function RefreshTimeZoneStatus() As Guid

        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot Refresh Schedule Status from an intrusion panel")
        Else
            Return Comms.CreateTimeZoneStatusPackage(Me)
        End If

    End Function

    Public Function StartReaderDiagonostics() As Guid
        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot retrieve reader diagnostics from an intrusion panel")
        Else
            If PanelType = Enums.PanelType.Jalvaro Then
                Throw New ArgumentException("You cannot retrieve reader diagnostics from a Jalvaro panel")
            Else
                Return Comms.CreateReaderDiagPackage(Me, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Requires the Master role on a ValvivioPrincipal. If the current principal is of another
    ''' type, TryCast yields Nothing and the call fails before the role test.
    ''' </summary>
    Public Sub DeletePanelServerPackages()
        ' make sure the user is a member of the required role
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New System.Security.SecurityException

        Try
            Comms.DeleteServerPackages(Me)
            ' The transaction is recorded only if deletion succeeds. Any exception is logged and
            ' passed on to the caller.
            Dim newTransaction As New SystemTransaction(Enums.SystemTransactionType.Attempt,
                                                        "Delete Pending Packages",
                                                        New List(Of Object)({Me}),
                                                        Me.Parent)
            newTransaction.Save()

        Catch ex As Exception
            LogError((ex.ToString & Environment.NewLine & ex.StackTrace & Environment.NewLine))
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the package Guid and records an Armed system transaction each time a package is
    ''' created.
    ''' </summary>
    Public Function ToggleTimeZones(ByVal TZsToToggle As List(Of Integer)) As Guid
        Dim retVal As Guid = Guid.Empty

        ' ICU and Jalvaro panels get Guid.Empty with no package and no system transaction, so
        ' callers must treat Empty as not sent.
        If TypeOf Me Is ICU OrElse PanelType = Enums.PanelType.Jalvaro Then Return retVal

        retVal = Comms.CreateTimeZoneTogglePackage(Me, TZsToToggle)
        Dim newTransaction As New SystemTransaction(Enums.SystemTransactionType.Armed,
                                                        "Toggle Schedule Attempted",
                                                        New List(Of Object)({Me}),
                                                        Me.Parent)
        newTransaction.Save()

        Return retVal
    End Function

    Public Sub DeleteReaderDiagnostics()
        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot delete reader diagnostics from an intrusion panel")
        Else
            If PanelType = Enums.PanelType.Jalvaro Then
                Throw New ArgumentException("You cannot delete reader diagnostics from a Jalvaro panel")
            Else
                ReaderDiag.Delete(Me.ID)
            End If
        End If
    End Sub

    Public Function FullPersonUpload() As Guid
        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot upload people to an intrusion panel")
        Else
            If PanelType = Enums.PanelType.Jalvaro Then
                Throw New ArgumentException("You cannot upload people to a Jalvaro panel")
            Else
                Return Comms.CreatePeopleAllPanelPackage(Me)
            End If
        End If
    End Function

    Public Function RetrieveJumpersJumperSettings() As Guid
        If TypeOf Me Is ICU Then
            Throw New InvalidOperationException("You cannot retrieve Jumper Settings from an intrusion panel")
        Else
            If PanelType = Enums.PanelType.Jalvaro Then
                Throw New ArgumentException("You cannot retrieve Jumper Settings from a Jalvaro panel")
            Else
                Return Comms.CreateJumperSettingsPackage(Me)
            End If
        End If
    End Function

    Public Sub RefreshJumperSettings()
        ' Does nothing for ICU panels or when the database cannot be reached, so the jumper
        ' properties keep their previous values.
        If TypeOf Me Is ICU OrElse Not DbExtensions.DatabaseState.CanConnect Then Exit Sub

        ' Replaces jumperRow, then raises a change for every property that reads it.
        jumperRow = DAL.Panel.RefreshJumperSettings(Me)

        OnPropertyChanged(J18EventArgs)
        OnPropertyChanged(J16EventArgs)
        OnPropertyChanged(J3EventArgs)
        OnPropertyChanged(IOCBTestEventArgs)
        OnPropertyChanged(DIPSwitchEventArgs)
        OnPropertyChanged(PanelTimeEventArgs)
        OnPropertyChanged(JumpersLastUpdatedEventArgs)
        OnPropertyChanged(PCBBoardIDEventArgs)
        OnPropertyChanged(PCBBoardRevisionEventArgs)
        OnPropertyChanged(FPGACodeRevisionEventArgs)
        OnPropertyChanged(MasterEventArgs)
        OnPropertyChanged(ModelTypeEventArgs)
        OnPropertyChanged(IsHolidayEventArgs)
    End Sub

    ''' <summary>
    ''' Requires the Master role. ICU and Jalvaro panels return Guid.Empty with no package.
    ''' </summary>
    Public Function ViewMemory(Bank As Integer, MemLoc As Integer) As Guid
        ' make sure the user is a member of the required role
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New System.Security.SecurityException
        If TypeOf Me Is ICU OrElse PanelType = Enums.PanelType.Jalvaro Then
            Return Guid.Empty
        Else
            Return Comms.CreateMemoryViewerPackage(Me, Bank, MemLoc)
        End If
    End Function

    Public Function DisasterRecovery(Options As Byte) As Guid
        ' make sure the user is a member of the required role
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New System.Security.SecurityException

        ' ICU panels are not excluded here, unlike most other commands; only Jalvaro is refused.
        If PanelType = Enums.PanelType.Jalvaro Then
            Throw New ArgumentException("You cannot do a disaster recovery a Jalvaro panel")
        Else
            Return Comms.CreateDisasterRecoveryPackage(Me, Options)
        End If
    End Function

    Public Function ResetTransactionPointer() As Guid
        ' make sure the user is a member of the required role
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New System.Security.SecurityException

        If PanelType = Enums.PanelType.Jalvaro Then
            Throw New ArgumentException("You cannot reset transaction pointer a Jalvaro panel")
        Else
            Return Comms.CreateResetTransactionPointerPackage(Me)
        End If
    End Function

    Public Function DeleteTransactionsFromPanel() As Guid
        ' make sure the user is a member of the required role
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New System.Security.SecurityException
        ' only Kc panel can delete transactions

        If PanelType = Enums.PanelType.KC2A OrElse PanelType = Enums.PanelType.KC4A OrElse PanelType = Enums.PanelType.KC8A Then
            Return Comms.CreateDeleteTransactionsFromPanelPackage(Me)
        Else
            Throw New ArgumentException("Transaction can only be deleted from KC panels")
        End If

    End Function

#Region " Commands "
    ''' <summary>
    ''' Refreshes the CCU and Elevator status
    ''' </summary>
    Public Overrides Sub RefreshStatus()
        'refresh the alarms and statuses
        MyBase.RefreshStatus()
        ' Card counts and lockdown status are raised only for ACU and ECU panels. Polling, error
        ' count and firmware are raised for every panel.
        If TypeOf Me Is ACU Or TypeOf Me Is ECU Then
            OnPropertyChanged(ActiveCardCountsEventArgs)
            OnPropertyChanged(InactiveCardCountArgs)
            OnPropertyChanged(LockdownStatusEventArgs)
        End If
        OnPropertyChanged(LastPolledEventArgs)
        OnPropertyChanged(CommsErrorCountEventArgs)
        OnPropertyChanged(FirmwareVersionEventArgs)

    End Sub

    Public Function RefreshLockDownStatus() As Guid
        If TypeOf Me Is ICU OrElse PanelType = Enums.PanelType.Jalvaro Then
            Return Guid.Empty
        Else
            Return Comms.CreateLockDownStatusPackage(Me)
        End If
    End Function

    Public Function RefreshReaderStatus() As Guid
        If TypeOf Me Is ICU OrElse PanelType = Enums.PanelType.Jalvaro Then
            Return Guid.Empty
        Else
            ' The View-DoorStatus role is checked only after the type test, so ICU and Jalvaro
            ' panels return Guid.Empty without it.
            If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-DoorStatus") Then Throw New Security.SecurityException
            Return Comms.CreateReaderStatusModePackage(Me)
        End If
    End Function

    Public Function ChangeLockDownState(ByVal newState As Enums.LockDownStatus) As Guid
        ' The CanLockdown role is checked before anything else. Only NotLockedDown and LockedDown
        ' create a package and a Lockdown transaction; any other state returns Guid.Empty.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanLockdown") Then Throw New Security.SecurityException
        If TypeOf Me Is ICU OrElse PanelType = Enums.PanelType.Jalvaro Then
            Return Guid.Empty
        Else
            Dim packageID As Guid = Guid.Empty

            If newState = Enums.LockDownStatus.NotLockedDown Then
                packageID = Comms.CreateLockDownPackage(Me, Enums.PackageType.LockdownOff)

                Dim newTransaction As New SystemTransaction(Enums.SystemTransactionType.Lockdown,
                                                            "Disable Lockdown Attempted",
                                                            New List(Of Object)({Me}),
                                                            Me.Parent)
                newTransaction.Save()
            ElseIf newState = Enums.LockDownStatus.LockedDown Then
                packageID = Comms.CreateLockDownPackage(Me, Enums.PackageType.LockdownOn)

                Dim newTransaction As New SystemTransaction(Enums.SystemTransactionType.Lockdown,
                                                            "Enable Lockdown Attempted",
                                                            New List(Of Object)({Me}),
                                                            Me.Parent)
                newTransaction.Save()
            End If

            Return packageID
        End If
    End Function

    ''' <summary>
    ''' Changes the status on the panel and in memory
    ''' </summary>
    ''' <param name="status">the new status</param>
    ''' <remarks>Not intended to be used by the UI</remarks>
    Public Sub ChangeStatusDirect(ByVal status As Enums.PanelStatus)
        ' Skipped only for an ICU panel asked for DisasterRecovery. Every other case requires
        ' Edit-Hardware and writes the database first. The in-memory status row is updated
        ' afterwards only if it exists and is live, so no history is recorded and the panel is not
        ' marked modified.
        If Not TypeOf Me Is ICU OrElse Not status = Enums.PanelStatus.DisasterRecovery Then
            If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Hardware") Then Throw New Security.SecurityException
            DAL.Panel.ChangeStatusDirect(ID, status)

            If Not Me.StatusRow Is Nothing AndAlso Not Me.StatusRow.RowState = DataRowState.Deleted AndAlso Not Me.StatusRow.RowState = DataRowState.Detached Then
                Me.StatusRow("Status") = status
                OnPropertyChanged(StatusEventArgs)
            End If
        End If
    End Sub

#End Region

#End Region

#Region " Handlers "

    ''' <summary>
    ''' Handler for the Shared PanelDeletedFromDatabase event, which every live panel receives. The
    ''' ID comparison keeps the flag on the matching panel only.
    ''' </summary>
    Private Sub RowDeleted(ByVal panelID As Guid)
        ' If this row was deleted in the DB, set this object to it is marked the same
        If Me.ID.Equals(panelID) Then _rowWasDeletedInDatabase = True
    End Sub

#End Region

#Region " Locking/Unlocking "

#Region " Licensing "
    ''' <summary>
    ''' Figures out how many reverse network licenses are needed when a panel is saved
    ''' </summary>
    ''' <param name="transaction">The transaction object, if any</param>
    ''' <remarks>This is to be used even if there is no transaction</remarks>
    Protected Sub ManageLicenses(ByVal transaction As DbTransaction)
        ' Nothing happens for deleted rows. A reverse-network panel claims a license, or re-saves
        ' the claim it already holds; any other panel releases one. When enterprise lockout is
        ' enabled, a lockout license is claimed or re-saved as well.
        If Not _row.RowState = DataRowState.Deleted Then
            If Communication.Type = Enums.PanelCommunicationType.ReverseNetwork Then
                ' The panel is a RN Panel and should have an RNLicense
                If _reverseNetworkLicense Is Nothing OrElse _reverseNetworkLicense.Unclaimed Then
                    ' The license needs to be claimed
                    _reverseNetworkLicense = AvailableLicenses.ClaimReverseNetworkLicense(Me, transaction)
                Else
                    ' The license is already claimed, just save it
                    _reverseNetworkLicense.Claim(transaction)
                End If
            Else
                ' The panel is not a RN Panel and should release it's license if it has one
                If _reverseNetworkLicense Is Nothing OrElse _reverseNetworkLicense.Unclaimed Then
                    ' With no held license, or an unclaimed one, AvailableLicenses performs the
                    ' release and the field takes whatever it returns.
                    _reverseNetworkLicense = AvailableLicenses.ReleaseReverseNetwork(Me, transaction)
                Else
                    _reverseNetworkLicense.Release(transaction)
                End If
            End If

            If SoftwareRegistration.EnterpriseLockoutEnabled Then
                ' Claim the license
                If _enterpriseLockoutLicense Is Nothing Then
                    _enterpriseLockoutLicense = AvailableLicenses.ClaimEnterpriseLockoutLicense(Me, transaction)
                Else
                    _enterpriseLockoutLicense.Claim(transaction)
                End If
            End If
        End If
    End Sub

#End Region

#Region " For Use by Alarms "

    ''' <summary>
    ''' Updates relavant properties when the UI changes the status
    ''' </summary>
    ''' <remarks>Needed for when item is changed outside of in memory status</remarks>
    Private Sub UserChangedStatus()
        ' The matching subclass's _wasModified flag is set, so the panel counts as modified for
        ' Save and Validate. Only the ECU branch also raises its item-changed event.
        If TypeOf Me Is ACU Then
            Dim tempPanel As ACU = DirectCast(Me, ACU)

            tempPanel._wasModified = True

        ElseIf TypeOf Me Is ECU Then
            Dim tempPanel As ECU = DirectCast(Me, ECU)

            tempPanel._wasModified = True
            tempPanel.RaiseItemChangedEvent()

        ElseIf TypeOf Me Is ICU Then
            Dim tempPanel As ICU = DirectCast(Me, ICU)

            tempPanel._wasModified = True
        End If
    End Sub

#End Region

#End Region

#Region " Dispose "

    ''' <summary>
    ''' Unsubscribes from the Shared deletion event and disposes the history list only on the first
    ''' call with disposing True. The base Dispose is still called every time, and disposedValue is
    ''' set afterwards.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then    ' Ensure that multiple calls to Dispose do not cause an error
            If disposing Then
                RemoveHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf RowDeleted

                If Not _pendingPackagesHistory Is Nothing Then
                    _pendingPackagesHistory.Dispose()
                    _pendingPackagesHistory = Nothing
                End If
            End If
        End If

        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub

#End Region

End Class
