' Wraps one wireless lock's door record held in a DataRow, exposing its columns as typed
' properties that validate against their data-annotation attributes, record the old value in the
' property history and raise PropertyChanged, which in turn marks the door modified. The creating
' constructor fills a new row with defaults, a random unused ZAC and group access levels. PreSave,
' Delete, AcceptChanges and RejectChanges then carry the row, the lazily built P3 range and the
' group access level rows through the save cycle; Delete stores the removed access level rows so a
' later AcceptChanges can accept them. The command methods check the current principal's role,
' pass the command to EPlexIntegration and save a SystemTransaction that records the attempt.
' Validation, ZAC assignment and lockdown changes throw ValidationException, SecurityException or
' InvalidEnumArgumentException when their rules are not met.
Imports EPLEXTools.EPlexCommand
Imports Symelor.Wireless.BLayer.WirelessTools

Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Security
Imports System.Security.Principal
Imports System.Threading


''' <summary>
''' Represents a EPlexDoor.
''' </summary>
Public Class EPlexDoor
    Inherits TogglableDevice
    Implements IDoor

    Public Event ItemChanged(sender As Object)
    ''' <summary>
    ''' Raised by MyGatewayChanged, with this door as the argument.
    ''' </summary>
    Public Event GatewayChanged(epd As EPlexDoor)

#Region "Fields"
    ''' <summary>
    ''' Pending transaction tied to the save cycle: AcceptChanges accepts it and RejectChanges
    ''' rejects it, and both then drop the reference so it is handled once.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Backs WasModified. OnPropertyChanged sets it for configuration edits, and so does the
    ''' creating constructor. AcceptChanges and RejectChanges clear it as their last step.
    ''' </summary>
    Private _wasModified As Boolean


    ''' <summary>
    ''' Group access level rows that Delete removed through the door group's parent. They are kept
    ''' here so AcceptChanges can accept those deletions after the save, and they stay Nothing
    ''' unless Delete ran.
    ''' </summary>
    Private _egalRows As List(Of DataRow)
    ''' <summary>
    ''' Built on the first read of P3Range and Nothing before that, which is why Delete,
    ''' AcceptChanges and RejectChanges test it before use.
    ''' </summary>
    Private _p3Range As GroupRange
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only to be called by the DoorGroup class when the Data is retrieved from the DB
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(row As DataRow, parent As DoorGroup)
        MyBase.New(row, parent)

        ' Initialize validation contexts once for performance (reference the same validation contexts below)
        LockModelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LockModel"}
        IsWirelessValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsWireless"}
        UnlockTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UnlockTime"}
        DoorHeldOpenTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DoorHeldOpenTime"}
        BuzzerVolumeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BuzzerVolume"}
        TamperCountValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TamperCount"}
        ShuntTimerValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ShuntTimer"}
        ManualPassageDurationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ManualPassageDuration"}
        FunctionTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FunctionType"}
        Present3ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Present3Mode"}

    End Sub

    ''' <summary>
    ''' Creates a New EPlexDoor for the specified DoorGroup
    ''' </summary>
    ''' <param name="parent"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(parent As DoorGroup, type As Enums.EPlexLocks)
        ' DAL.EPlexDoor.Create supplies the empty row that the writes below fill; the trailing 0
        ' is passed to the base constructor unchanged.
        MyBase.New(DAL.EPlexDoor.Create(), parent, 0)

        '' Initialize validation contexts once for performance (reference the same validation contexts below)
        LockModelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LockModel"}
        IsWirelessValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsWireless"}
        UnlockTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UnlockTime"}
        DoorHeldOpenTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DoorHeldOpenTime"}
        BuzzerVolumeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BuzzerVolume"}
        TamperCountValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TamperCount"}
        ShuntTimerValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ShuntTimer"}
        ManualPassageDurationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ManualPassageDuration"}
        FunctionTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FunctionType"}
        Present3ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Present3Mode"}

        ' These writes go straight to the row, so the defaults skip validation, history and
        ' events. Each lies inside its property's Range; DoorHeldOpenTime 10 sits exactly at the
        ' bottom of 10 to 65535. The name counts the group's doors: with three already assigned,
        ' the new door gets number 4.
        Me._row.Item("Name") = String.Format("{0} # {1}", Utils.GetResource("EPlexDoor"), parent.AssignedDoors.Count() + 1)
        Me._row.Item("DoorGroup_ID") = parent.ID
        Me._row.Item("LockModel") = type
        Me._row.Item("IsWireless") = True
        Me._row.Item("UnlockTime") = 5
        Me._row.Item("DoorHeldOpenTime") = 10
        Me._row.Item("BuzzerVolume") = 1
        Me._row.Item("TamperCount") = 6
        Me._row.Item("ShuntTimer") = 5
        Me._row.Item("ManualPassageDuration") = 4

        ' The three listed deadlatch models default to DeadlatchLock, and every other model
        ' defaults to EntryLock.
        Select Case type
            Case Enums.EPlexLocks.EPlex7701, Enums.EPlexLocks.EPlex7901, Enums.EPlexLocks.EPlex3600
                Me._row.Item("FunctionType") = Enums.FunctionType.DeadlatchLock
            Case Else
                Me._row.Item("FunctionType") = Enums.FunctionType.EntryLock

        End Select

        ' Present3 starts as NotUsed, so the P3 range is not required and Validate skips it until
        ' Present3Mode is changed.
        Me._row.Item("P3Capability") = Enums.EPlexPresent3Modes.NotUsed

        ' The ZAC is drawn after the other columns are filled and before the access levels are
        ' built, so CreateGroupAccessLevels receives a door with a complete row.
        Me.GenerateZAC()

        ' Group access levels for the new door are created through the door group's parent, the
        ' same object that Delete and RejectChanges later use to remove or revert them.
        parent.Parent.EPlexGroupAccessLevels.CreateGroupAccessLevels(Me)

        Me.Status = Enums.DeviceStatus.Normal

        ' Set last, so a new door reports WasModified whatever IsRefreshing was when the ZAC event
        ' fired during construction.
        Me._wasModified = True
    End Sub
#End Region

    ''' <summary>
    ''' Forces an unchanged row to Modified so the save writes it and its RowVersion moves on. The
    ''' base PreSave runs next, and then the row is queued with DAL.EPlexDoor.Add.
    ''' </summary>
    Protected Overrides Sub PreSave()
        ' Make sure the row gets updated so the RowVersion gets updated
        If Me._row.RowState = DataRowState.Unchanged Then
            Me._row.SetModified()
        End If

        MyBase.PreSave()

        DAL.EPlexDoor.Add(Me._row)
    End Sub

    ''' <summary>
    ''' Access level rows are removed first and kept in _egalRows for AcceptChanges. The P3 range is
    ''' deleted only if it was ever built, then this door's row is deleted, and the base Delete runs
    ''' last.
    ''' </summary>
    Protected Friend Overrides Sub Delete()

        ' Delete the EPlexGroupAccessLevels that should be deleted here (after SaveChanges) because all Events will have been deleted (foreign key) -> We would get a ForeignKeyException
        Me._egalRows = Me.Parent.Parent.DeleteEPlexGroupAccessLevels(Me)

        ' Delete the P3 Range
        If Me._p3Range IsNot Nothing Then Me._p3Range.Delete()

        DAL.EPlexDoor.Delete(Me._row)

        MyBase.Delete()

    End Sub

    ''' <summary>
    ''' Raises every property event when this row's original version is newer than the given
    ''' maximum. For example, original 120 against a maximum of 100 raises them, while 100 against
    ''' 100 does nothing. The events go through OnPropertyChanged and can set _wasModified unless
    ''' IsRefreshing.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)

        If Me.OriginalRowVersion > maxRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If

    End Sub

    ''' <summary>
    ''' The base accept runs first, then this row, the P3 range and any access level rows collected
    ''' by Delete. History is cleared, any pending transaction is accepted, and the modified flag is
    ''' reset.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()

        ' A detached row, for example one removed by a save, has nothing to accept in the DAL.
        If Me._row.RowState <> DataRowState.Detached Then DAL.EPlexDoor.AcceptChanges(Me._row)
        If Me._p3Range IsNot Nothing Then Me._p3Range.AcceptChanges()

        ' Take care of EPlexGroupAccessLevels
        If Me._egalRows IsNot Nothing Then Me.Parent.Parent.AcceptChangesEPlexGroupAccessLevels(Me._egalRows)

        ' Cleared only after every accept, so the history holds nothing from before the save.
        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.AcceptChanges()
            Me._savedSystemTransaction = Nothing
        End If

        Me._wasModified = False
    End Sub

    ''' <summary>
    ''' Reverts the base, the P3 range, the history, any pending transaction and the access levels.
    ''' It then raises every property event and finally clears the modified flag.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()

        ' The range is reverted before IsRequired is re-derived. Present3Mode now reads the
        ' restored column, and reading P3Range builds the range if it was never read, so it
        ' matches the mode again.
        If Me._p3Range IsNot Nothing Then Me._p3Range.RejectChanges()

        '6950 SHould make sure to clear the P3Range IsRequired flag when rejecting changes
        If Me.Present3Mode = Enums.EPlexPresent3Modes.NotUsed Then
            Me.P3Range.IsRequired = False
        Else
            Me.P3Range.IsRequired = True
        End If

        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.RejectChanges()
            Me._savedSystemTransaction = Nothing
        End If

        ' Take care of EPlexGroupAccessLevels
        Me.Parent.Parent.RejectChangesEPlexGroupAccessLevels(Me)

        ' Raised so bound views reread the restored values. These events pass through
        ' OnPropertyChanged, which may set _wasModified, and that is why the flag is cleared only
        ' after this call.
        Me.RaisePropertyChangedEvents()

        Me._wasModified = False
    End Sub

    ''' <summary>
    ''' Raises the base events and then one per property of this class. LockDownStatus is not
    ''' included; it is raised from RefreshStatus.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        Me.OnPropertyChanged(EPlexDoor.LockModelEventArgs)
        Me.OnPropertyChanged(EPlexDoor.IsWirelessEventArgs)
        Me.OnPropertyChanged(EPlexDoor.UnlockTimeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.DoorHeldOpenTimeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.BuzzerVolumeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.TamperCountEventArgs)
        Me.OnPropertyChanged(EPlexDoor.ShuntTimerEventArgs)
        Me.OnPropertyChanged(EPlexDoor.ManualPassageDurationEventArgs)
        Me.OnPropertyChanged(EPlexDoor.FunctionTypeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.AVRBootVersionEventArgs)
        Me.OnPropertyChanged(EPlexDoor.AVRVersionEventArgs)
        Me.OnPropertyChanged(EPlexDoor.EmberVersionEventArgs)
        Me.OnPropertyChanged(EPlexDoor.FirmwareVersionEventArgs)
        Me.OnPropertyChanged(EPlexDoor.BootVersionEventArgs)
        Me.OnPropertyChanged(EPlexDoor.ZACEventArgs)
        Me.OnPropertyChanged(EPlexDoor.MACAddressEventArgs)
        Me.OnPropertyChanged(EPlexDoor.GatewayEventArgs)
        Me.OnPropertyChanged(EPlexDoor.Present3ModeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.P3RangeEventArgs)
        Me.OnPropertyChanged(EPlexDoor.BatteriesLastChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Creates a unique ZAC Number
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GenerateZAC()
        ' Get random generator with a seed initialized with UTC Ticks so consecutive calls to GenerateZAC return different numbers
        ' Use Mod to deal with long number, uses the maximum integer value
        Dim r = New Random((DateTime.UtcNow.Ticks Mod Integer.MaxValue))
        ' The seed is Ticks mod Int32.MaxValue, a Long between 0 and 2147483646, so it converts to
        ' Integer without overflow.
        Dim valFound = False
        Dim val As Integer

        ' Loop until an unique value has been found
        Do Until valFound
            ' Next returns 0 <= randome integer number at random less than maxValue
            ' So 99999998 is the max => 8 digits
            val = r.Next(1, 99999999)
            ' Each candidate is checked against the database through ZACAvailable, with this door
            ' passed in. The loop repeats until a candidate is reported available.
            valFound = DAL.EPlexDoor.ZACAvailable(val, Me)
        Loop

        ' Only the row and the ZAC event change here; no history entry is recorded. The event
        ' marks the door modified unless IsRefreshing.
        Me._row.Item("ZAC") = val
        Me.OnPropertyChanged(EPlexDoor.ZACEventArgs)
    End Sub
    ''' <summary>
    ''' LockDownStatus value seen at the last read of the LockDownStatus property; RefreshStatus
    ''' compares the status row against it.
    ''' </summary>
    Private _lockDownStatus As Integer

    Public Const MaxCredentialsPerLock As Integer = 2998
    Public Const MaxCredntialsPer7900Lock As Integer = 9998
    ''' <summary>
    ''' ZAC used by Set7900DefaultZAC and Set7900DefaultZACDirect. FormatZAC shows it as "10 80 10
    ''' 80", and the IsWireless setter compares against that text.
    ''' </summary>
    Private Const Default7900ZAC As Integer = 10801080

#Region "Validation Contexts"
    ' Initialize validation contexts once for performance (reference the same validation contexts below)
    Private LockModelValidationContext, IsWirelessValidationContext, UnlockTimeValidationContext, DoorHeldOpenTimeValidationContext,
            BuzzerVolumeValidationContext, TamperCountValidationContext, ShuntTimerValidationContext, ManualPassageDurationValidationContext,
            FunctionTypeValidationContext, Present3ModeValidationContext As Object
#End Region

#Region "Properties"
    <Required(ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.EPlexLocks), ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property LockModel As Enums.EPlexLocks
        Get
            ' Each setting's getter returns 0 for a deleted row or a DBNull column instead of
            ' throwing. A value of 0 may not be a defined member of the enum.
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("LockModel")),
                      Me._row.Item("LockModel"),
                      0)
        End Get
        Set(value As Enums.EPlexLocks)
            ' ValidateProperty throws ValidationException when the value breaks the Required or
            ' EnumDataType attribute. It throws before any history entry or row change, so a
            ' rejected value leaves the door untouched.
            Validator.ValidateProperty(value, LockModelValidationContext)

            ' The old value is read through the getter before the row is overwritten, so the
            ' history entry holds the value being replaced.
            Me._propertyHistory.Add("LockModel",
                                    Me.LockModel, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("LockModel") = value

            Me.OnPropertyChanged(EPlexDoor.LockModelEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Raised by RefreshStatus when the status row's lockdown value differs from the last one read.
    ''' </summary>
    Protected Shared ReadOnly LockDownStatusEventArgs As New PropertyChangedEventArgs("LockDownStatus")

    Protected Shared ReadOnly LockModelEventArgs As New PropertyChangedEventArgs("LockModel")

    <Required(ErrorMessageResourceName:="RequiredWireless", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IsWireless As Boolean
        Get
            ' 0 converts to False, so a deleted row or DBNull reads as not wireless.
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("IsWireless")),
                      Me._row.Item("IsWireless"),
                      0)
        End Get
        Set(value As Boolean)
            Validator.ValidateProperty(value, IsWirelessValidationContext)

            Me._propertyHistory.Add("IsWireless",
                                    Me.IsWireless, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("IsWireless") = value

            ' The row is already updated when this runs. Turning wireless off while the ZAC equals
            ' the default (stored 10801080, shown "10 80 10 80") draws a fresh random ZAC; any
            ' other ZAC is kept.
            If value = False AndAlso Me.ZAC = Me.FormatZAC(Default7900ZAC) Then GenerateZAC()

            Me.OnPropertyChanged(EPlexDoor.IsWirelessEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly IsWirelessEventArgs As New PropertyChangedEventArgs("IsWireless")

    <Required(ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(2, 20, ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property UnlockTime As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("UnlockTime")),
                      Me._row.Item("UnlockTime"),
                      0)

        End Get
        Set(value As Integer)
            ' Range(2, 20): setting 1 or 25 throws, and the row keeps its old value.
            Validator.ValidateProperty(value, UnlockTimeValidationContext)

            Me._propertyHistory.Add("UnlockTime",
                                    Me.UnlockTime, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("UnlockTime") = value

            Me.OnPropertyChanged(EPlexDoor.UnlockTimeEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly UnlockTimeEventArgs As New PropertyChangedEventArgs("UnlockTime")

    <Required(ErrorMessageResourceName:="RequiredEPlexDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(10, 65535, ErrorMessageResourceName:="RequiredEPlexDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property DoorHeldOpenTime As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("DoorHeldOpenTime")),
                      Me._row.Item("DoorHeldOpenTime"),
                      0)

        End Get
        Set(value As Integer)
            ' The lower bound 10 equals the default given to new doors.
            Validator.ValidateProperty(value, DoorHeldOpenTimeValidationContext)

            Me._propertyHistory.Add("DoorHeldOpenTime",
                                    Me.DoorHeldOpenTime, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("DoorHeldOpenTime") = value

            Me.OnPropertyChanged(EPlexDoor.DoorHeldOpenTimeEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly DoorHeldOpenTimeEventArgs As New PropertyChangedEventArgs("DoorHeldOpenTime")

    <Required(ErrorMessageResourceName:="RequiredBuzzerVolume", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(0, 3, ErrorMessageResourceName:="RequiredBuzzerVolume", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BuzzerVolume As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("BuzzerVolume")),
                      Me._row.Item("BuzzerVolume"),
                      0)

        End Get
        Set(value As Integer)
            ' Range(0, 3); new doors start at 1.
            Validator.ValidateProperty(value, BuzzerVolumeValidationContext)

            Me._propertyHistory.Add("BuzzerVolume",
                                    Me.BuzzerVolume, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("BuzzerVolume") = value

            Me.OnPropertyChanged(EPlexDoor.BuzzerVolumeEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly BuzzerVolumeEventArgs As New PropertyChangedEventArgs("BuzzerVolume")

    <Required(ErrorMessageResourceName:="RequiredTamperCount", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(3, 9, ErrorMessageResourceName:="RequiredTamperCount", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TamperCount As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("TamperCount")),
                      Me._row.Item("TamperCount"),
                      0)

        End Get
        Set(value As Integer)
            ' Range(3, 9); new doors start at 6.
            Validator.ValidateProperty(value, TamperCountValidationContext)

            Me._propertyHistory.Add("TamperCount",
                                    Me.TamperCount, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("TamperCount") = value

            Me.OnPropertyChanged(EPlexDoor.TamperCountEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly TamperCountEventArgs As New PropertyChangedEventArgs("TamperCount")

    <Required(ErrorMessageResourceName:="RequiredShuntTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(0, 90, ErrorMessageResourceName:="RequiredShuntTimer", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ShuntTimer As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("ShuntTimer")),
                      Me._row.Item("ShuntTimer"),
                      0)

        End Get
        Set(value As Integer)
            ' Range(0, 90); new doors start at 5.
            Validator.ValidateProperty(value, ShuntTimerValidationContext)

            Me._propertyHistory.Add("ShuntTimer",
                                    Me.ShuntTimer, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("ShuntTimer") = value

            Me.OnPropertyChanged(EPlexDoor.ShuntTimerEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly ShuntTimerEventArgs As New PropertyChangedEventArgs("ShuntTimer")

    <Required(ErrorMessageResourceName:="RequiredManualPassageDuration", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(0, 24, ErrorMessageResourceName:="RequiredManualPassageDuration", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ManualPassageDuration As Integer
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("ManualPassageDuration")),
                      Me._row.Item("ManualPassageDuration"),
                      0)

        End Get
        Set(value As Integer)
            ' Range(0, 24); new doors start at 4.
            Validator.ValidateProperty(value, ManualPassageDurationValidationContext)

            Me._propertyHistory.Add("ManualPassageDuration",
                                    Me.ManualPassageDuration, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            Me._row.Item("ManualPassageDuration") = value

            Me.OnPropertyChanged(EPlexDoor.ManualPassageDurationEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly ManualPassageDurationEventArgs As New PropertyChangedEventArgs("ManualPassageDuration")

    <Required(ErrorMessageResourceName:="RequiredFunctionType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.FunctionType), ErrorMessageResourceName:="RequiredFunctionType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FunctionType As Enums.FunctionType
        Get
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("FunctionType")),
                      Me._row.Item("FunctionType"),
                      0)

        End Get
        Set(value As Enums.FunctionType)
            ' EnumDataType rejects any value that is not a defined member of FunctionType.
            Validator.ValidateProperty(value, FunctionTypeValidationContext)

            Me._propertyHistory.Add("FunctionType",
                                        Me.FunctionType, Me,
                                        False,
                                        "",
                                        True,
                                        Nothing)

            Me._row.Item("FunctionType") = value

            Me.OnPropertyChanged(EPlexDoor.FunctionTypeEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly FunctionTypeEventArgs As New PropertyChangedEventArgs("FunctionType")

    Public ReadOnly Property ZAC As String
        Get
            ' Reads the stored integer and returns it as grouped text. The row state is not
            ' checked here, unlike the settings above.
            Return FormatZAC(CInt(Me._row.Item("ZAC")))
        End Get
    End Property
    Protected Shared ReadOnly ZACEventArgs As New PropertyChangedEventArgs("ZAC")
    Public ReadOnly Property AVRBootVersion As String
        Get
            ' The version properties turn DBNull into an empty string and do not check RowState.
            ' Their change events are listed in OnPropertyChanged as not marking the door
            ' modified.
            Return If(IsDBNull(Me._row.Item("AVRBootVersion")),
                      String.Empty,
                      Me._row.Item("AVRBootVersion"))
        End Get
    End Property
    Protected Shared ReadOnly AVRBootVersionEventArgs As New PropertyChangedEventArgs("AVRBootVersion")
    Public ReadOnly Property AVRVersion As String
        Get
            Return If(IsDBNull(Me._row.Item("AVRVersion")),
                      String.Empty,
                      Me._row.Item("AVRVersion"))
        End Get
    End Property
    Protected Shared ReadOnly AVRVersionEventArgs As New PropertyChangedEventArgs("AVRVersion")
    Public ReadOnly Property EmberVersion As String
        Get
            Return If(IsDBNull(Me._row.Item("EmberVersion")),
                      String.Empty,
                      Me._row.Item("EmberVersion"))
        End Get
    End Property
    Protected Shared ReadOnly EmberVersionEventArgs As New PropertyChangedEventArgs("EmberVersion")
    Public ReadOnly Property FirmwareVersion As String
        Get
            Return If(IsDBNull(Me._row.Item("FirmwareVersion")),
                      String.Empty,
                      Me._row.Item("FirmwareVersion"))
        End Get
    End Property
    Protected Shared ReadOnly FirmwareVersionEventArgs As New PropertyChangedEventArgs("FirmwareVersion")
    Public ReadOnly Property BootVersion As String
        Get
            Return If(IsDBNull(Me._row.Item("BootVersion")),
                      String.Empty,
                      Me._row.Item("BootVersion"))
        End Get
    End Property
    Protected Shared ReadOnly BootVersionEventArgs As New PropertyChangedEventArgs("BootVersion")

    ''' <summary>
    ''' Overridden to return the type-specific Parent
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Overloads ReadOnly Property Parent As DoorGroup
        Get
            ' Narrows the base parent to DoorGroup. Parent.Parent, used throughout for access
            ' levels, holidays and transactions, is that group's own parent.
            Return CType(MyBase.Parent, DoorGroup)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' For the listed names, returns the validation messages for that property's current value, one
    ''' per line, or an empty string when it passes. Every other name is answered by the base
    ''' indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            ' Security: this object by itself will not expose data in a security breach, so we don't need to test for 
            ' the object read permission here.
            Select Case propertyName
                Case "LockModel",
                     "Type",
                     "UnlockTime",
                     "DoorHeldOpenTime",
                     "BuzzerVolume",
                     "TamperCount",
                     "ShuntTimer",
                     "ManualPassageDuration",
                     "FunctionType"
                    Try
                        Dim validationResults As New List(Of ValidationResult)
                        Dim validationContext As New ValidationContext(Me, Nothing, Nothing)
                        validationContext.MemberName = propertyName
                        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
                        ' When no descriptor matches the name, Nothing is validated. An
                        ' ArgumentException raised by Validator for a name the type lacks is
                        ' swallowed below, which leaves the result empty.
                        Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me), Nothing), validationContext, validationResults)
                        If validationResults.Count > 0 Then
                            Dim errorMessages As New StringBuilder
                            For Each validationResult As ValidationResult In validationResults
                                errorMessages.AppendLine(validationResult.ErrorMessage)
                            Next
                            result = errorMessages.ToString
                        End If
                    Catch ex As ArgumentException
                        ' Validator throws an ArgumentException if there isn't a property with the value passed in.
                        ' We don't care if this exception happens - it just denotes that the validation message couldn't
                        ' be found but there aren't any errors either.
                    End Try
                    Exit Select
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Formats the ZAC, padded to eight digits, into 'xx xx xx xx' (Groups of two charaters separated by spaces)
    ''' </summary>
    ''' <param name="ZAC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FormatZAC(ZAC As Integer) As String
        ' Pads to eight digits, appends a space after each pair and trims the trailing one. For
        ' example, 1234 becomes "00001234", then "00 00 12 34 ", then "00 00 12 34". A number
        ' longer than eight digits is not cut.
        Return Regex.Replace(ZAC.ToString.PadLeft(8, "0"c), "(.{2})", "$1 ").TrimEnd(" "c)
    End Function

    Public ReadOnly Property Gateway As Gateway
        Get
            If IsDBNull(Me._row.Item("Gateway_ID")) Then
                Return Nothing
            Else
                ' Looks up the gateway among ApplicationSettings.Gateways. If Gateway_ID is set
                ' but no loaded gateway matches, First throws InvalidOperationException.
                Return ApplicationSettings.Gateways.First(Function(x) Object.Equals(x.ID, Me._row.Item("Gateway_ID")))
            End If

        End Get
    End Property
    Protected Shared ReadOnly GatewayEventArgs As New PropertyChangedEventArgs("Gateway")

    Public ReadOnly Property HasGateway As Boolean
        Get
            ' Checks the column alone, without the gateway lookup, so it cannot throw for an
            ' unmatched ID.
            Return Not IsDBNull(Me._row.Item("Gateway_ID"))
        End Get
    End Property


    Friend ReadOnly Property DeviceID As Integer
        Get
            ' Nothing converted to Integer is 0, so a DBNull column reads as 0.
            Return If(IsDBNull(Me._row.Item("Device_ID")), Nothing, Me._row.Item("Device_ID"))
        End Get
    End Property

    Friend ReadOnly Property DHSPDevID As Integer
        Get
            ' As with DeviceID, DBNull reads as 0.
            Return If(IsDBNull(Me._row.Item("DHSPDevID")), Nothing, Me._row.Item("DHSPDevID"))
        End Get
    End Property

    Public ReadOnly Property MACAddress As String
        Get
            ' Empty string for a deleted row or a missing address.
            Return If(Me._row.RowState = DataRowState.Deleted OrElse
                      Me._row.Item("MACAddress") Is DBNull.Value,
                      String.Empty,
                      Me._row.Item("MACAddress"))
        End Get
    End Property

    Protected Shared ReadOnly MACAddressEventArgs As New PropertyChangedEventArgs("MACAddress")
    <Required(ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(Enums.EPlexPresent3Modes), ErrorMessageResourceName:="RequiredPresent3Mode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Present3Mode As Enums.EPlexPresent3Modes
        Get
            ' Unlike the other settings, a deleted row or DBNull reads as NotUsed rather than 0.
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("P3Capability")),
                      Me._row.Item("P3Capability"),
                      Enums.EPlexPresent3Modes.NotUsed)

        End Get
        Set(value As Enums.EPlexPresent3Modes)
            Validator.ValidateProperty(value, Present3ModeValidationContext)

            ' NotUsed releases the range: it is no longer required, its values are cleared, and
            ' its events are raised so views show the empty range. Any other mode makes the range
            ' required, and Validate then checks it.
            If value = Enums.EPlexPresent3Modes.NotUsed Then
                Me.P3Range.IsRequired = False
                Me.P3Range.Clear()
                Me.P3Range.RaisePropertyChangedEvents()
            Else
                Me.P3Range.IsRequired = True
            End If

            Me._row.Item("P3Capability") = value

            Me.OnPropertyChanged(EPlexDoor.Present3ModeEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly Present3ModeEventArgs As New PropertyChangedEventArgs("Present3Mode")

    Public ReadOnly Property P3Range As GroupRange
        Get
            ' Checked before the range is built or returned.
            Me.MustNotBeDeleted()

            If Me._p3Range Is Nothing Then

                ' Built once. The handler is attached only inside this branch, so range changes
                ' are forwarded through a single subscription.
                Me._p3Range = New GroupRange(Me)

                ' 6950 Only false when not used. If we not used, then we've already set the clear flag to nothing
                If Me.Present3Mode <> Enums.EPlexPresent3Modes.NotUsed Then
                    Me._p3Range.IsRequired = True
                End If

                AddHandler Me._p3Range.PropertyChanged, AddressOf Me.P3GroupRangePropertyWasChanged
            End If

            Return Me._p3Range
        End Get

    End Property
    Protected Shared ReadOnly P3RangeEventArgs As New PropertyChangedEventArgs("P3Range")

    Public Property BatteriesLastChanged As DateTime?
        Get
            ' Returns Nothing for a deleted row or DBNull.
            Return If(Me._row.RowState <> DataRowState.Deleted AndAlso
                      Not IsDBNull(Me._row.Item("BatteriesLastChanged")),
                      Me._row.Item("BatteriesLastChanged"),
                      Nothing)

        End Get
        Set(value As DateTime?)

            Me._propertyHistory.Add("BatteriesLastChanged",
                                    Me.BatteriesLastChanged, Me,
                                    False,
                                    "",
                                    True,
                                    Nothing)

            ' Nothing is stored as DBNull. The value is boxed to Object so that both branches of
            ' If have the same type.
            Me._row.Item("BatteriesLastChanged") = If(value Is Nothing, DBNull.Value, DirectCast(value, Object))

            Me.OnPropertyChanged(EPlexDoor.BatteriesLastChangedEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly BatteriesLastChangedEventArgs As New PropertyChangedEventArgs("BatteriesLastChanged")

#End Region

#Region "Methods"

    Public ReadOnly Property LockDownStatus() As Enums.LockDownStatus
        Get
            ' A missing or deleted door or status row reads as Unknown.
            If Me._row.RowState <> DataRowState.Deleted AndAlso
               Me.StatusRow IsNot Nothing AndAlso Me.StatusRow.RowState <> DataRowState.Deleted Then
                ' Caching the value here is what RefreshStatus compares against, so change
                ' detection is relative to the last read of this property.
                Me._lockDownStatus = Me.StatusRow.Item("LockDownStatus")

                Return CType(Me.StatusRow.Item("LockDownStatus"), Enums.LockDownStatus)
            Else
                Return Enums.LockDownStatus.Unknown
            End If

        End Get
    End Property

    Public Overrides Sub RefreshStatus()
        MyBase.RefreshStatus()

        ' Uses StatusRow without a Nothing check. An event fires only when the refreshed value
        ' differs from the cached one; for example, a cached 0 and a new 1 raise LockDownStatus.
        ' The cache itself is updated on the next read.
        If Me.StatusRow.Item("LockDownStatus") <> Me._lockDownStatus Then

            ' The status has actually changed
            Me.OnPropertyChanged(EPlexDoor.LockDownStatusEventArgs)
        End If

    End Sub

    Public Sub Set7900DefaultZAC()
        ' Allowed only for the 7900 model. If the row already holds the default ZAC, nothing
        ' happens. Otherwise the default must be free in the database and unused by every other
        ' loaded wireless door without a gateway; a clash with either throws ValidationException
        ' with the ZACInUse resource.
        If Me.LockModel <> Enums.EPlexLocks.EPlex7900 Then
            Throw New InvalidOperationException("Default ZAC can only be set for the 7900")
        End If

        ' This is again more work than it should, But...
        ' If the return of ZACAvailable was false, then that means the default ZAC already exists in the database. 
        ' 1. Do nothing if we "already have the default 7900 ZAC". 
        ' OR
        ' 2. Throw a validation message somehow when attempting to save the DAC info when: 
        'we are attempting to set a ZAC to the default 7900 ZAC (10801080) AND 
        'we do not already have the default 7900 ZAC AND   
        'the ZAC is already in use.


        If Not Me._row.Item("ZAC") = Default7900ZAC Then
            ' Is the default 7900 ZAC still free in the database?
            If DAL.EPlexDoor.ZACAvailable(Default7900ZAC, Me) Then

                ' Does any other wireless lock without a gateway in any door group have the default 7900 ZAC?
                Dim res = (
                    From DG In Me.Parent.Parent.DoorGroups
                        From lk In DG.AssignedDoors
                            Where lk.IsWireless = True AndAlso
                                  lk.Gateway Is Nothing AndAlso
                                  Not Object.Equals(lk.ID, Me.ID) AndAlso  ' Make sure we don't match ourselves
                                  lk.ZAC = Me.FormatZAC(Default7900ZAC)
                        Select DG, lk).FirstOrDefault

                ' A match means another door at this site already holds the default ZAC in memory,
                ' even though the database check passed.
                If res IsNot Nothing Then

                    ' We've identified another lock that has the default ZAC and we aren't using phx, tdias, or ultimate
                    Throw New ValidationException(Utils.GetResource("ZACInUse"))
                End If
            Else
                ' The database reports the default ZAC as unavailable for this door.
                Throw New ValidationException(Utils.GetResource("ZACInUse"))
            End If

            ' ZAC is available -just set the ZAC
            Me._row.Item("ZAC") = Default7900ZAC
            ' Written only after both checks pass, so a thrown exception leaves the old ZAC in
            ' place.
            Me.OnPropertyChanged(EPlexDoor.ZACEventArgs)

        End If

    End Sub

    ''' <summary>
    ''' Special-use method for use in DAC only. Bypasses caching and validation - no row values are set.
    ''' </summary>
    ''' <remarks>When new ZAC's are generated this way the MyBase offline XML file must be synced ASAP.</remarks>
    Public Sub GenerateZACDirect()
        ' Get random generator with a seed initialized with UTC Ticks so consecutive calls to GenerateZAC return different numbers
        ' Use Mod to deal with long number
        Dim r = New Random((DateTime.UtcNow.Ticks Mod Integer.MaxValue))
        ' Draws a ZAC with the same seed and loop as GenerateZAC, but the result goes only to the
        ' database.
        Dim valFound = False
        Dim val As Integer

        ' Loop until an unique value has been found
        Do Until valFound
            ' Next returns 0 <= randome integer number at random less than maxValue
            ' So 99999998 is the max => 8 digits
            val = r.Next(1, 99999999)
            valFound = DAL.EPlexDoor.ZACAvailable(val, Me)
        Loop

        ' The row, history and events are left untouched, so ZAC keeps showing the old value on
        ' this object.
        DAL.EPlexDoor.SetZACDirect(Me, val)
    End Sub

    Public Sub ExtendLatch()
    End Sub

    Public Sub Set7900DefaultZACDirect()
        ' Same model rule as Set7900DefaultZAC. Here only the database is consulted, and there is
        ' no early exit when the door already holds the default ZAC.
        If Me.LockModel <> Enums.EPlexLocks.EPlex7900 Then
            Throw New InvalidOperationException("Default ZAC can only be set for the 7900")
        End If
        ' This is again more work than it should, But...
        ' If the return of ZACAvailable was false, then that means the default ZAC already exists in the database.  
        ' Do nothing if we "already have the default 7900 ZAC". 
        ' Otherwise throw a validation message when attempting to save the DAC info.
        If DAL.EPlexDoor.ZACAvailable(Default7900ZAC, Me) Then
            ' Written directly through the DAL, bypassing the row and change events.
            DAL.EPlexDoor.SetZACDirect(Me, Default7900ZAC)
        Else
            ' We've identified another lock that has the default ZAC and we aren't using phx, ultimate or tdias
            Throw New ValidationException(Utils.GetResource("ZACInUse"))
        End If

    End Sub

    Public Sub MyGatewayChanged()
        ' Lets callers signal that this door's gateway changed, raising GatewayChanged with this
        ' door.
        RaiseEvent GatewayChanged(Me)
    End Sub

#Region "Operations - 3500 Series"

    Public Function Lock() As Guid Implements IDoor.Lock

        ' Requires a ValvivioPrincipal holding CanArm; otherwise SecurityException is thrown with
        ' the CanArm resource text.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("CanArm") Then
            Throw New SecurityException(Utils.GetResource("CanArm"))
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eLock, Me)
        ' An Armed transaction is saved after the command is handed over. The result of
        ' SendLockCommand is not consulted, so the text records only an attempt.
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Armed, "Lock Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
        ' Nothing converts to Guid.Empty, and that is what each of these IDoor operations returns.
        Return Nothing
    End Function

    Public Function Unlock() As Guid Implements IDoor.Unlock

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            ' Requires CanDisarm, and the unlock is logged as a Disarmed transaction.
            Throw New SecurityException(Utils.GetResource("CanDisarm"))
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eUnlock, Me)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Unlock Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
        Return Nothing
    End Function

    Public Function Pulse() As Guid Implements IDoor.Pulse

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("CanPulse") Then
            ' Requires CanPulse, and the command is logged as a Pulse transaction.
            Throw New SecurityException(Utils.GetResource("CanPulse"))
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.ePulse, Me)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Pulse, "Pulse Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
        Return Nothing
    End Function

    Public Function TimedUnlock(minutes As Integer) As Guid Implements IDoor.TimedUnlock

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("CanTimed") Then
            ' Requires CanTimed.
            Throw New SecurityException(Utils.GetResource("CanTimed"))
        End If

        ' Sent as a pulse command that carries the duration. CUShort throws OverflowException for
        ' minutes below 0 or above 65535, before anything is sent or logged.
        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.ePulse, Me, CUShort(minutes), 10, False)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Timed Unlock Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
        Return Nothing
    End Function

    Public Sub RefreshDoorStatus()

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("View-DoorStatus") Then
            ' Requires View-DoorStatus. The refresh request is sent, and no transaction is saved.
            Throw New SecurityException()
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eRefreshStatus, Me)
    End Sub

    Public Sub Page()
        ' Sends the page command for the current principal and records an Attempt transaction.
        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.ePage, Me)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Page", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
    End Sub

    Public Sub Sync(Optional FullProgramming As Boolean = False)
        ' Requires the Master or Administrator role on the current ValvivioPrincipal.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso
            Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException()
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eSync, Me, 1US, 10, FullProgramming)
        ' The log text is the FullUpload resource, whatever value FullProgramming has.
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Attempt, Utils.GetEnumResource(Enums.UploadType.FullUpload), New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
    End Sub

    Public Sub SyncClock()
        ' Sends the clock sync for the current principal and records an Attempt transaction.
        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eSyncClock, Me)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Sync Clock", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
    End Sub

    Public Sub PutOutOfService()
        ' Requires the Master or Administrator role, the same rule as Sync.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso
            Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException()
        End If

        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eOutOfService, Me)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Put Out Of Service", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
    End Sub

    Public Sub Audit(Optional NumberOfAudits As Integer = 10)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso
            Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException()
        End If

        ' NumberOfAudits, 10 by default, is passed with the audit command.
        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eAudit, Me, 1US, NumberOfAudits, False)
        Dim io As New SystemTransaction(Enums.SystemTransactionType.Attempt, "?Audit?", New List(Of Object) From {Me}, Me.Parent.Parent)
        io.Save()
    End Sub

    Public Sub Identify()
        ' Sends the identify command; no transaction is saved.
        EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eIdentify, Me)
    End Sub

    ''' <summary>
    ''' Sends one emergency command for the whole array and then saves one Lockdown transaction per
    ''' door. The role check reads Thread.CurrentPrincipal, while the principal argument is passed
    ''' only to SendEmergencyCommand.
    ''' </summary>
    Public Shared Sub ChangeLockDownState(principal As IPrincipal, doors() As EPlexDoor, state As Enums.LockDownStatus)


        ' Note this sub takes a paramater that can contain more than the doors being targetted (for example, all the doors in the group) so that the caller should pass the mask that
        ' represents the unit doors to be targetted (this avoid recalculating a mask each time -> usefull wwhen calling multiple times )

        ' Make sure user has the permission to lock down
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanLockdown") Then
            Throw New SecurityException()
        End If

        ' The role check runs before this test, so an empty array still throws for a user without
        ' CanLockdown.
        If doors.Count = 0 Then
            Return
        End If
        ' Only call the integration layer and log io if the state is changing
        Select Case state
            Case Enums.LockDownStatus.LockedDown
                ' One command covers every door in the array. The per-door transactions follow
                ' only after the command call returns.
                EPlexIntegration.SendEmergencyCommand(principal, eWirelessCommandType.eEnableLockDown, doors)
                For Each d As EPlexDoor In doors
                    ' Each transaction goes to its own door's site, so an array that spans door
                    ' groups logs each door in the right place.
                    Dim s = d.Parent.Parent
                    Dim io As New SystemTransaction(Enums.SystemTransactionType.Lockdown, "Enable Lockdown Attempted", New List(Of Object) From {d}, s)
                    io.Save()
                Next
            Case Enums.LockDownStatus.NotLockedDown
                EPlexIntegration.SendEmergencyCommand(principal, eWirelessCommandType.eDisableLockdown, doors)
                For Each d As EPlexDoor In doors
                    Dim st = d.Parent.Parent
                    Dim io As New SystemTransaction(Enums.SystemTransactionType.Lockdown, "Disable Lockdown Attempted", New List(Of Object) From {d}, st)
                    io.Save()
                Next
            Case Else
                ' Any other state, such as Unknown, throws before any command is sent.
                Throw New InvalidEnumArgumentException("state", state, GetType(Enums.LockDownStatus))
        End Select

    End Sub
    ''' <summary>
    ''' Same state rule as the array overload, but the doors come as a DataTable and no transactions
    ''' are saved.
    ''' </summary>
    Public Shared Sub ChangeLockDownState(dtEplexDoors As DataTable, state As Enums.LockDownStatus)

        ' Here the empty test comes first, so an empty table returns without checking the role.
        If dtEplexDoors.Rows.Count = 0 Then
            Exit Sub
        End If
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanLockdown") Then
            Throw New SecurityException()
        End If
        ' Only call the integration layer and log io if the state is changing
        Select Case state
            Case Enums.LockDownStatus.LockedDown
                EPlexIntegration.SendEmergencyCommand(Thread.CurrentPrincipal, eWirelessCommandType.eEnableLockDown, dtEplexDoors)
            Case Enums.LockDownStatus.NotLockedDown
                EPlexIntegration.SendEmergencyCommand(Thread.CurrentPrincipal, eWirelessCommandType.eDisableLockdown, dtEplexDoors)
            Case Else
                Throw New InvalidEnumArgumentException("state", state, GetType(Enums.LockDownStatus))
        End Select
    End Sub

    ''' <summary>
    ''' Does nothing at all when the database cannot be reached. Otherwise it requires
    ''' CanRevertToSchedule and sends a lock or unlock command chosen from today's holidays and the
    ''' group's schedules.
    ''' </summary>
    Public Sub RevertToTimeZoneAssigned()

        'Check Permissions
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
                    Not Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
                Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
            End If
            ' Is HOLIDAY In Effect
            Dim shHoliday = Parent.Parent.Holidays.FirstOrDefault(Function(x) x.IncludeInEPlex AndAlso x.Holiday.CalculatedDate = Now.Date)
            ' A holiday included in E-Plex and dated today, by local date, always locks the door,
            ' whatever the schedules say.
            If shHoliday IsNot Nothing Then
                ' ARM
                EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eLock, Me)
                Dim s As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
                s.Save()
            Else
                Dim sched As Boolean = False
                ' Schedules in the Always time zone are skipped. The first schedule whose time
                ' zone is on now decides, because both branches leave the loop. For example, with
                ' B on in Manual and a later C on in Auto, B stops the loop and the door locks.
                For Each x In Me.Parent.Schedules.Where(Function(x2) x2.TimeZone <> TimeZone.Always)
                    If x.TimeZone.ShouldBeOnInRegularHours Then
                        ' unlock
                        If x.PassageMode = Enums.PassageMode.Auto Then
                            ' Disarm
                            sched = True
                            Exit For
                        Else
                            Exit For
                        End If

                    End If
                Next
                ' An unlock is sent only when that first active schedule uses Auto passage mode.
                ' No active schedule, or a non-Auto one, leads to a lock.
                If sched = True Then
                    ' UNLOCK
                    EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eUnlock, Me)
                    Dim s As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
                    s.Save()
                Else
                    EPlexIntegration.SendLockCommand(Thread.CurrentPrincipal, eWirelessCommandType.eLock, Me)
                    Dim s As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Me.Parent.Parent)
                    s.Save()
                End If
            End If
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Base validation runs first. The P3 range is checked only when Present3 is in use.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' We are modifiying the behavior here because when we add a new EPlexDoor we require the user call this property first
        ' This prevents the user from not creating the P3Range, and creating or saving anyway
        MyBase.Validate(validationErrors)
        ' 6950 If present 3 mode IsNot set to NotUsed, then validate the P3Range
        If Not Me.Present3Mode = Enums.EPlexPresent3Modes.NotUsed Then
            Me.P3Range.Validate(validationErrors)
        End If
        ' The result reflects the whole list, so errors already in validationErrors when it is
        ' passed in also make this return False.
        Return validationErrors.Count = 0
    End Function
#End Region

    Public Overrides Function ToString() As String
        ' Shows the door by its name.
        Return Name
    End Function

    Public Sub CreateMUnitFiles(folder As String)
        ' Passes this door and the target folder to EPlexIntegration.CreateMUnitFiles.
        EPlexIntegration.CreateMUnitFiles(Me, folder)
    End Sub

    Public Sub DeleteOperations()
        ' Requires the Master role; Administrator is not enough here.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Throw New SecurityException()
        End If
        ' Any exception from the delete or the transaction save is logged and not rethrown, so the
        ' caller gets no error.
        Try
            DAL.EPlexOperation.Delete(Me)
            Dim s As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Delete E-Plex Operations", New List(Of Object) From {Me}, Me.Parent.Parent)
            s.Save()

        Catch ex As Exception
            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
        End Try

    End Sub

    ''' <summary>
    ''' Validates the door before moving it. If validation fails, ValvivioValidationException is
    ''' thrown with the collected errors and the DAL is never called.
    ''' </summary>
    Public Function MoveToNewDoorGroup(newDoorGroup As DoorGroup) As Boolean

        ' Validate first
        Dim validationErrors As List(Of ValvivioValidationError) = New List(Of ValvivioValidationError)
        If Not Me.Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        ' The returned Boolean is whatever DAL.EPlexDoor.MoveToNewDoorGroup reports.
        Return DAL.EPlexDoor.MoveToNewDoorGroup(Me, newDoorGroup)
    End Function

    ''' <summary>
    ''' Status changed event, raise appropriate events to notify customers of the changed values. This isn't exactly pretty, but it
    ''' works
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PropertyWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Test for properties we are interested in
        Select Case e.PropertyName
            Case "LastRefreshed"
                Exit Select
        End Select
    End Sub
    Private Sub P3GroupRangePropertyWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        ' Every range change except LastRefreshed is re-raised as a P3Range change on this door,
        ' which OnPropertyChanged counts as a modification.
        If e.PropertyName <> "LastRefreshed" Then Me.OnPropertyChanged(EPlexDoor.P3RangeEventArgs)

    End Sub
    ''' <summary>
    ''' Marks the door modified unless the property name contains any of the listed substrings or a
    ''' refresh is in progress. Because Contains matches substrings, any name containing "Status" or
    ''' "Version" is excluded, such as BatteryStatus or LockDownStatus. Names such as LockModel,
    ''' ZAC, Present3Mode and P3Range set the flag.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)


        ' Don't flag the lock as modified if only part of the version is changing (which happens in a Refresh)
        ' also if any of the status properties are modified in a refresh to not have it as modified.
        If (Not e.PropertyName.Contains("AVRBootVersion") And
            Not e.PropertyName.Contains("AVRVersion") And
            Not e.PropertyName.Contains("EmberVersion") And
            Not e.PropertyName.Contains("FirmwareVersion") And
            Not e.PropertyName.Contains("BootVersion") And
            Not e.PropertyName.Contains("LastPolled") And
            Not e.PropertyName.Contains("NetworkStatus") And
            Not e.PropertyName.Contains("SignalStrength") And
            Not e.PropertyName.Contains("LockDownStatus") And
            Not e.PropertyName.Contains("LastRefreshed") And
            Not e.PropertyName.Contains("Status") And
            Not e.PropertyName.Contains("ArmedStatus") AndAlso
            Not e.PropertyName.Contains("Dirty") AndAlso
            Not e.PropertyName.Contains("InService")) And
        Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso
        Not e.PropertyName.Contains("BatteryStatus") AndAlso
        Not e.PropertyName.Contains("BatteryVoltage") AndAlso
        Not Me.IsRefreshing Then Me._wasModified = True

        ' The base event is raised in every case, including changes that do not mark the door
        ' modified.
        MyBase.OnPropertyChanged(e)

    End Sub

End Class
