' Wraps one DataRow holding a BEST door record in a bindable object. Constructors either adopt an
' existing row or create one through the DAL, and InitializePrivateMembers then copies its columns
' into private fields. Property setters change only those fields, raise PropertyChanged (which
' marks the object modified) and run DataAnnotations validation, and several of them enforce G
' series or V series limits through DoorGroupType. PreSave later writes changed fields back into
' the row and logs each old value in _propertyHistory, while CheckForChanges goes the other way
' and pulls row values into the properties. AcceptChanges or RejectChanges ends the cycle by
' clearing the history and the modified flag.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Text
Imports EPLEXKnownObjects
Imports Valvivio.Enums

''' <summary>Represents a BEST door</summary>
Public Class BestDoor
	Inherits UniqueBase

	''' <summary>
	''' Transaction that is accepted or rejected together with this door in AcceptChanges and
	''' RejectChanges, and then released.
	''' </summary>
	Private _savedSystemTransaction As SystemTransaction = Nothing
	''' <summary>
	''' Sticky modified flag. OnPropertyChanged sets it outside a refresh, PreSave raises it, and
	''' WasModified ORs it with a row comparison. Only AcceptChanges and RejectChanges clear it.
	''' </summary>
	Private _wasModified As Boolean
	''' <summary>
	''' Row version taken from OriginalRowVersion each time changes are accepted or rejected.
	''' </summary>
	Private _currentRowVersion As Long

	''' <summary>Maximum number of credentials that can be assigned to a lock</summary>
	Public Const MaxCredentialsPerLock As Integer = 5000


	''' <summary>
	''' Each validated property owns one ValidationContext bound to this instance and named after
	''' the property. It is reused on every set, so the DataAnnotations attributes of that property
	''' are the ones checked.
	''' </summary>
	Private ReadOnly NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
	Private _name As String
	<Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<StringLength(33, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<DataMember(Order:=0, Name:="Name")>
	Public Overridable Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal value As String)
			_name = value

			' The value is stored and the change raised before validation. A name that fails the
			' Required check or the 33-character limit therefore stays in the field, and the
			' ValidationException reaches the caller afterwards.
			OnPropertyChanged(NameEventArgs)
			Validator.ValidateProperty(value, NameValidationContext)
		End Set
	End Property

	Private ReadOnly LockModelValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LockModel"}
	Private _lockModel As BESTLocks
	<Required(ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<EnumDataType(GetType(BESTLocks), ErrorMessageResourceName:="RequiredLockModel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property LockModel() As BESTLocks
		Get
			Return _lockModel
		End Get
		Set(ByVal value As BESTLocks)
			' Unlike most setters here, this one validates first. A value outside BESTLocks
			' therefore throws before the field, or DoorGroupType, changes.
			Validator.ValidateProperty(value, LockModelValidationContext)

			_lockModel = value

			OnPropertyChanged(LockModelEventArgs)
		End Set
	End Property

	''' <summary>
	''' LockModel decides the group. GSeriesMagnetic and GSeriesDual (0 and 1) map to the G series
	''' and VSeriesMagnetic through VSeriesProximityDual (2 to 5) map to the V series. Any other
	''' value throws NotSupportedException, and so does
	''' every setter below that reads DoorGroupType.
	''' </summary>
	Public ReadOnly Property DoorGroupType() As Enums.DoorGroupType
		Get
			Select Case LockModel
				Case BESTLocks.GSeriesMagnetic, BESTLocks.GSeriesDual
					Return Enums.DoorGroupType.BestDoorGroupGSeries
				' The To range follows the numeric order of BESTLocks, so any member placed
				' between VSeriesMagnetic and VSeriesProximityDual also counts as V series.
				Case BESTLocks.VSeriesMagnetic To BESTLocks.VSeriesProximityDual
					Return Enums.DoorGroupType.BestDoorGroupVSeries
				Case Else
					Throw New NotSupportedException()
			End Select
		End Get
	End Property

	Private ReadOnly NumberValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
	Private _number As Integer
	Public Property Number As Integer
		Get
			Return _number
		End Get
		Private Set(ByVal value As Integer)
			_number = value

			OnPropertyChanged(NumberEventArgs)
			Validator.ValidateProperty(value, NumberValidationContext)
		End Set
	End Property

	Private ReadOnly ReaderNumberValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ReaderNumber"}
	Private _sysReaderID As Integer
	Public Property ReaderNumber As Integer
		Get
			Return _sysReaderID
		End Get
		Private Set(ByVal value As Integer)
			_sysReaderID = value

			OnPropertyChanged(ReaderNumberEventArgs)
			Validator.ValidateProperty(value, ReaderNumberValidationContext)
		End Set
	End Property

#Region "Members and Events"
	''' <summary>
	''' Shared event arguments, one instance per property name, used by every setter and by
	''' RaisePropertyChangedEvents.
	''' </summary>
	Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
	Protected Shared ReadOnly LockModelEventArgs As New PropertyChangedEventArgs("LockModel")
	Protected Shared ReadOnly NumberEventArgs As New PropertyChangedEventArgs("Number")
	Protected Shared ReadOnly ReaderNumberEventArgs As New PropertyChangedEventArgs("ReaderNumber")
	Protected Shared ReadOnly LocationEventArgs As New PropertyChangedEventArgs("Location")
	Protected Shared ReadOnly IsCommonDoorEventArgs As New PropertyChangedEventArgs("IsCommonDoor")
	Protected Shared ReadOnly MemoryEventArgs As New PropertyChangedEventArgs("Memory")
	Protected Shared ReadOnly GuestCardNumberStartEventArgs As New PropertyChangedEventArgs("GuestCardNumberStart")
	Protected Shared ReadOnly GuestCardNumberStopEventArgs As New PropertyChangedEventArgs("GuestCardNumberStop")
	Protected Shared ReadOnly GuestCardRangeEventArgs As New PropertyChangedEventArgs("GuestCardRange")
	Protected Shared ReadOnly DefaultDoorModeEventArgs As New PropertyChangedEventArgs("DefaultDoorMode")
	Protected Shared ReadOnly ChassisTypeEventArgs As New PropertyChangedEventArgs("ChassisType")
	Protected Shared ReadOnly ChassisVolumeEventArgs As New PropertyChangedEventArgs("ChassisVolume")
	Protected Shared ReadOnly UnlockTimeEventArgs As New PropertyChangedEventArgs("UnlockTime")
	Protected Shared ReadOnly ExtendedEntryUnlockTimeEventArgs As New PropertyChangedEventArgs("ExtendedEntryUnlockTime")
	Protected Shared ReadOnly LookAheadOffsetEventArgs As New PropertyChangedEventArgs("LookAheadOffset")
	Protected Shared ReadOnly LookAheadRangeEventArgs As New PropertyChangedEventArgs("LookAheadRange")
	Protected Shared ReadOnly DeniedAttemptsLimitEventArgs As New PropertyChangedEventArgs("DeniedAttemptsLimit")
	Protected Shared ReadOnly DeniedAttemptsTimeoutEventArgs As New PropertyChangedEventArgs("DeniedAttemptsTimeout")
	Protected Shared ReadOnly EnableGuestOperationEventArgs As New PropertyChangedEventArgs("EnableGuestOperation")
	Protected Shared ReadOnly EnableLookAheadEventArgs As New PropertyChangedEventArgs("EnableLookAhead")
	Protected Shared ReadOnly EnableDualCustodyEventArgs As New PropertyChangedEventArgs("EnableDualCustody")
	Protected Shared ReadOnly EnableDeactivationDateEventArgs As New PropertyChangedEventArgs("EnableDeactivationDate")
	Protected Shared ReadOnly EnableActivationDateEventArgs As New PropertyChangedEventArgs("EnableActivationDate")
	Protected Shared ReadOnly EnableUseLimitEventArgs As New PropertyChangedEventArgs("EnableUseLimit")
	Protected Shared ReadOnly IsDirtyEventArgs As New PropertyChangedEventArgs("IsDirty")

#End Region
	Private ReadOnly LocationValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Location"}
	Private _location As String
	''' <summary>
	''' Only the length is checked, so an empty location passes. A DBNull column is loaded as an
	''' empty string.
	''' </summary>
	<StringLength(255, ErrorMessageResourceName:="LengthLocation", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Location() As String
		Get
			Return _location
		End Get
		Set(ByVal value As String)
			_location = value

			OnPropertyChanged(LocationEventArgs)
			Validator.ValidateProperty(value, LocationValidationContext)
		End Set
	End Property

	Private ReadOnly IsCommonDoorValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsCommonDoor"}
	Private _isCommonDoor As Boolean
	Public Property IsCommonDoor() As Boolean
		Get
			Return _isCommonDoor
		End Get
		Set(ByVal value As Boolean)
			' VB And does not short-circuit, so DoorGroupType is read on every set and throws for
			' an unsupported LockModel even when the value is unchanged. On V series only an
			' actual change throws, so reassigning the current value succeeds.
			If value <> _isCommonDoor And DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then Throw New NotSupportedException("V Series units do not support Guest Operations")

			_isCommonDoor = value

			OnPropertyChanged(IsCommonDoorEventArgs)
			Validator.ValidateProperty(value, IsCommonDoorValidationContext)
		End Set
	End Property

	Private ReadOnly MemoryValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Memory"}
	''' <summary>
	''' Loaded from the Memory column in InitializePrivateMembers, with DBNull read as 0, and
	''' written back by PreSave when it differs.
	''' </summary>
	Private _memory As Integer
	<Required(ErrorMessageResourceName:="RequiredMemoryValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<EnumDataType(GetType(BESTLocks), ErrorMessageResourceName:="RequiredMemoryValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<Range(0, 2, ErrorMessageResourceName:="RequiredMemoryValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property Memory() As Enums.BESTMemorySizes
		Get
			Return _memory
		End Get
		Private Set(ByVal value As BESTMemorySizes)
			_memory = value

			OnPropertyChanged(MemoryEventArgs)
			Validator.ValidateProperty(value, MemoryValidationContext)
		End Set
	End Property

	Private ReadOnly GuestCardNumberStartValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GuestCardNumberStart"}
	Private _guestCardNumberStart As Integer
	<Range(0, 999999998, ErrorMessageResourceName:="GuestCardNumberStartOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property GuestCardNumberStart() As Integer
		Get
			Return _guestCardNumberStart
		End Get
		Set(ByVal value As Integer)
			' Same V series rule as IsCommonDoor: only an actual change is refused.
			If value <> _guestCardNumberStart And DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then Throw New NotSupportedException("V Series units do not support Guest Operations")

			' Equal values return early, so no event fires, no validation runs and the range is
			' left as it is.
			If value = _guestCardNumberStart Then Return

			_guestCardNumberStart = value

			' The range counts both ends, so start 100 and stop 104 give 5. If stop is still 0,
			' start 100 gives 0 - 100 + 1 = -99, which the GuestCardRange setter clamps to 0.
			Dim newRange As Integer = _guestCardNumberStop - _guestCardNumberStart + 1

			' Start and stop both 0 means no guest block, so the range is forced to 0 instead of
			' the formula's 1.
			If _guestCardNumberStart = 0 And _guestCardNumberStop = 0 Then
				GuestCardRange = 0
			Else
				' The range goes through its property setter, which raises events for range, start
				' and stop.
				If _guestCardRange <> newRange Then GuestCardRange = newRange
			End If

			OnPropertyChanged(GuestCardNumberStartEventArgs)
			Validator.ValidateProperty(value, GuestCardNumberStartValidationContext)
		End Set
	End Property

	Private ReadOnly GuestCardNumberStopValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GuestCardNumberStop"}
	Private _guestCardNumberStop As Integer
	<Range(0, 999999999, ErrorMessageResourceName:="GuestCardNumberStopOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property GuestCardNumberStop() As Integer
		Get
			Return _guestCardNumberStop
		End Get
		Set(ByVal value As Integer)
			If value <> _guestCardNumberStart And DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then Throw New NotSupportedException("V Series units do not support Guest Operations")

			' Same early return as the start setter. The range is then recomputed with the same
			' formula; for example, start 100 followed by stop 109 gives range 10.
			If value = _guestCardNumberStop Then Return

			_guestCardNumberStop = value

			Dim newRange As Integer = _guestCardNumberStop - _guestCardNumberStart + 1

			If _guestCardNumberStart = 0 And _guestCardNumberStop = 0 Then
				GuestCardRange = 0
			Else
				If _guestCardRange <> newRange Then GuestCardRange = newRange
			End If

			OnPropertyChanged(GuestCardNumberStopEventArgs)
			Validator.ValidateProperty(value, GuestCardNumberStopValidationContext)
		End Set
	End Property


	Private ReadOnly GuestCardRangeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GuestCardRange"}
	Private _guestCardRange As Integer
	''' <summary>
	''' Besides the start, the range is the only guest-card number stored in the row. The stop is
	''' rebuilt from start and range whenever the row is loaded.
	''' </summary>
	Public Property GuestCardRange() As Integer
		Get
			Return _guestCardRange
		End Get
		Set(ByVal value As Integer)
			If value <> _guestCardRange And DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then Throw New NotSupportedException("V Series units do not support Guest Operations")

			If value = _guestCardRange Then Return

			' Negative ranges, such as one produced by a stop below the start, are stored as 0.
			If (value < 0) Then value = 0

			_guestCardRange = value

			' Start and stop notifications are raised as well, so bound views refresh all three
			' values even though only the range field changes here.
			OnPropertyChanged(GuestCardRangeEventArgs)
			OnPropertyChanged(GuestCardNumberStopEventArgs)
			OnPropertyChanged(GuestCardNumberStartEventArgs)
			Validator.ValidateProperty(value, GuestCardRangeValidationContext)
		End Set
	End Property

	Private ReadOnly DefaultDoorModeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DefaultDoorMode"}
	Private _defaultDoorMode As BestReaderDefaultModes
	<Required(ErrorMessageResourceName:="RequiredDefaultDoorMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<EnumDataType(GetType(BestReaderDefaultModes), ErrorMessageResourceName:="RequiredDefaultDoorMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<Range(0, 6, ErrorMessageResourceName:="RequiredDefaultDoorMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property DefaultDoorMode() As BestReaderDefaultModes
		Get
			Return _defaultDoorMode
		End Get
		Set(ByVal value As BestReaderDefaultModes)
			_defaultDoorMode = value

			OnPropertyChanged(DefaultDoorModeEventArgs)
			Validator.ValidateProperty(value, DefaultDoorModeValidationContext)
		End Set
	End Property


	Private ReadOnly ChassisTypeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ChassisType"}
	Private _chassisType As BESTChassisType
	<Required(ErrorMessageResourceName:="RequiredChassisType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<EnumDataType(GetType(BESTChassisType), ErrorMessageResourceName:="RequiredChassisType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property ChassisType() As BESTChassisType
		Get
			Return _chassisType
		End Get
		Set(ByVal value As BESTChassisType)
			' Validated before storing, so an undefined BESTChassisType leaves both type and
			' volume untouched.
			Validator.ValidateProperty(value, ChassisTypeValidationContext)
			_chassisType = value

			' Setting the chassis type also overwrites ChassisVolume with the enum's integer
			' value, and both change events are raised. When both are assigned, set ChassisVolume
			' after ChassisType, as ApplySettings does.
			_chassisVolume = value

			OnPropertyChanged(ChassisTypeEventArgs)
			OnPropertyChanged(ChassisVolumeEventArgs)
		End Set
	End Property


	Private ReadOnly ChassisVolumeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ChassisVolume"}
	Private _chassisVolume As Integer
	Public Property ChassisVolume() As Integer
		Get
			Return _chassisVolume
		End Get
		Set(ByVal value As Integer)
			_chassisVolume = value

			OnPropertyChanged(ChassisVolumeEventArgs)
			Validator.ValidateProperty(value, ChassisVolumeValidationContext)
		End Set
	End Property

	Private ReadOnly UnlockTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "UnlockTime"}
	Private _unlockTime As Integer
	<Required(ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	<Range(1, 255, ErrorMessageResourceName:="RequiredUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property UnlockTime() As Integer
		Get
			Return _unlockTime
		End Get
		Set(ByVal value As Integer)
			' Stored before validation against 1 to 255. ExtendedEntryUnlockTime below follows the
			' same order, with a range of 3 to 255.
			_unlockTime = value

			OnPropertyChanged(UnlockTimeEventArgs)
			Validator.ValidateProperty(value, UnlockTimeValidationContext)
		End Set
	End Property

	Private ReadOnly ExtendedEntryUnlockTimeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ExtendedEntryUnlockTime"}
	Private _extendedEntryUnlockTime As Integer
	<Range(3, 255, ErrorMessageResourceName:="ExtendedUnlockTimeOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property ExtendedEntryUnlockTime() As Integer
		Get
			Return _extendedEntryUnlockTime
		End Get
		Set(ByVal value As Integer)
			_extendedEntryUnlockTime = value

			OnPropertyChanged(ExtendedEntryUnlockTimeEventArgs)
			Validator.ValidateProperty(value, ExtendedEntryUnlockTimeValidationContext)
		End Set
	End Property

	Private ReadOnly LookAheadOffsetValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LookAheadOffset"}
	Private _lookAheadOffset As Integer
	<Range(0, 9, ErrorMessageResourceName:="LookAheadOffsetOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property LookAheadOffset() As Integer
		Get
			Return _lookAheadOffset
		End Get
		Set(ByVal value As Integer)
			' Allowed range is 0 to 9. EnableLookAhead also writes this property: 0 when disabling
			' and 1 when enabling.
			_lookAheadOffset = value

			OnPropertyChanged(LookAheadOffsetEventArgs)
			Validator.ValidateProperty(value, LookAheadOffsetValidationContext)
		End Set
	End Property

	Private ReadOnly LookAheadRangeValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LookAheadRange"}
	Private _lookAheadRange As Integer
	<Range(1, 9, ErrorMessageResourceName:="LookAheadRangeOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property LookAheadRange() As Integer
		Get
			Return _lookAheadRange
		End Get
		Set(ByVal value As Integer)
			_lookAheadRange = value

			OnPropertyChanged(LookAheadRangeEventArgs)
			Validator.ValidateProperty(value, LookAheadRangeValidationContext)
		End Set
	End Property

	Private ReadOnly DeniedAttemptsLimitValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DeniedAttemptsLimit"}
	Private _deniedAttemptsLimit As Integer
	<Range(0, 99, ErrorMessageResourceName:="DeniedAttemptsLimitOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property DeniedAttemptsLimit() As Integer
		Get
			Return _deniedAttemptsLimit
		End Get
		Set(ByVal value As Integer)
			' Unlike the guest-operation checks, this throws on G series for any assignment, even
			' of the current value. Callers must branch on DoorGroupType first, as ApplySettings
			' does.
			If Me.DoorGroupType = Enums.DoorGroupType.BestDoorGroupGSeries Then Throw New NotSupportedException("G Series units do not support Denied Attempts Limits")

			_deniedAttemptsLimit = value

			OnPropertyChanged(DeniedAttemptsLimitEventArgs)
			Validator.ValidateProperty(value, DeniedAttemptsLimitValidationContext)
		End Set
	End Property

	Private ReadOnly DeniedAttemptsTimeoutValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DeniedAttemptsTimeout"}
	Private _deniedAttemptsTimeout As Integer
	<Range(0, 999, ErrorMessageResourceName:="DeniedAttemptsTimeoutOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
	Public Property DeniedAttemptsTimeout() As Integer
		Get
			Return _deniedAttemptsTimeout
		End Get
		Set(ByVal value As Integer)
			' Same unconditional G series refusal as DeniedAttemptsLimit.
			If Me.DoorGroupType = Enums.DoorGroupType.BestDoorGroupGSeries Then Throw New NotSupportedException("G Series units do not support Denied Attempts Limits")

			_deniedAttemptsTimeout = value

			OnPropertyChanged(DeniedAttemptsTimeoutEventArgs)
			Validator.ValidateProperty(value, DeniedAttemptsTimeoutValidationContext)
		End Set
	End Property

	Private ReadOnly EnableGuestOperationValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableGuestOperation"}
	Private _enableGuestOperation As Boolean
	Public Property EnableGuestOperation() As Boolean
		Get
			Return _enableGuestOperation
		End Get
		Set(ByVal value As Boolean)
			' On V series only a change is refused. Assigning False to a V series door that is
			' already False therefore passes and still runs the reset below.
			If value <> _enableGuestOperation And DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then Throw New NotSupportedException("V Series units do not support Guest Operations")

			_enableGuestOperation = value

			OnPropertyChanged(EnableGuestOperationEventArgs)

			' Disabling clears the guest block. Stop is zeroed before start: with start 100, the
			' stop step gives range -99, which is clamped to 0, and the start step then sees both
			' zeros and sets range 0. IsCommonDoor is cleared last.
			If _enableGuestOperation = False Then
				GuestCardNumberStop = 0
				GuestCardNumberStart = 0
				IsCommonDoor = False
			Else
				' Enabling fills a block only when none exists. The start comes from the parent
				' group and the stop equals the start, which gives a range of 1. An existing
				' nonzero start is kept.
				If _guestCardNumberStart = 0 Then
					GuestCardNumberStart = Me.GetNextGuestStartNumber()
					GuestCardNumberStop = GuestCardNumberStart
				End If
			End If

			Validator.ValidateProperty(value, EnableGuestOperationValidationContext)
		End Set
	End Property

	Private ReadOnly EnableLookAheadValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableLookAhead"}
	Private _enableLookAhead As Boolean
	Public Property EnableLookAhead() As Boolean
		Get
			Return _enableLookAhead
		End Get
		Set(ByVal value As Boolean)
			_enableLookAhead = value

			OnPropertyChanged(EnableLookAheadEventArgs)

			' Toggling look-ahead always resets offset and range to a fixed pair, discarding
			' earlier values: 0 and 1 when off, 1 and 3 when on. To keep other values, assign
			' LookAheadOffset and LookAheadRange after this property.
			If _enableLookAhead = False Then
				LookAheadOffset = 0
				LookAheadRange = 1
			Else
				LookAheadOffset = 1
				LookAheadRange = 3
			End If

			Validator.ValidateProperty(value, EnableLookAheadValidationContext)
		End Set
	End Property

	Private ReadOnly EnableDualCustodyValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableDualCustody"}
	Private _enableDualCustody As Boolean
	Public Property EnableDualCustody() As Boolean
		Get
			Return _enableDualCustody
		End Get
		Set(ByVal value As Boolean)
			' Throws on G series for any assignment, including the current value.
			If Me.DoorGroupType = Enums.DoorGroupType.BestDoorGroupGSeries Then Throw New NotSupportedException("G Series units do not support Dual Custody")

			_enableDualCustody = value

			OnPropertyChanged(EnableDualCustodyEventArgs)
			Validator.ValidateProperty(value, EnableDualCustodyValidationContext)
		End Set
	End Property

	Private ReadOnly EnableDeactivationDateValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableDeactivationDate"}
	Private _enableDeactivationDate As Boolean
	Public Property EnableDeactivationDate() As Boolean
		Get
			Return _enableDeactivationDate
		End Get
		Set(ByVal value As Boolean)
			_enableDeactivationDate = value

			OnPropertyChanged(EnableDeactivationDateEventArgs)
			Validator.ValidateProperty(value, EnableDeactivationDateValidationContext)
		End Set
	End Property

	Private ReadOnly EnableActivationDateValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableActivationDate"}
	Private _enableActivationDate As Boolean
	Public Property EnableActivationDate() As Boolean
		Get
			Return _enableActivationDate
		End Get
		Set(ByVal value As Boolean)
			_enableActivationDate = value

			OnPropertyChanged(EnableActivationDateEventArgs)
			Validator.ValidateProperty(value, EnableActivationDateValidationContext)
		End Set
	End Property

	Private ReadOnly EnableUseLimitValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableUseLimit"}
	Private _enableUseLimit As Boolean
	Public Property EnableUseLimit() As Boolean
		Get
			Return _enableUseLimit
		End Get
		Set(ByVal value As Boolean)
			' Same unconditional G series rule as the other V series settings.
			If Me.DoorGroupType = Enums.DoorGroupType.BestDoorGroupGSeries Then Throw New NotSupportedException("G Series units do not support Enabling Use Limits")

			_enableUseLimit = value

			OnPropertyChanged(EnableUseLimitEventArgs)
			Validator.ValidateProperty(value, EnableUseLimitValidationContext)
		End Set
	End Property

	Private ReadOnly IsDirtyValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsDirty"}
	Private _isDirty As Boolean
	Public Property IsDirty() As Boolean
		Get
			Return _isDirty
		End Get
		Private Set(ByVal value As Boolean)
			' Private setter, used by ApplySettings and CheckForChanges. PreSave sets the field
			' directly, so no event is raised there.
			_isDirty = value

			OnPropertyChanged(IsDirtyEventArgs)
		End Set
	End Property

	Public Overrides ReadOnly Property WasModified As Boolean
		Get
			' The result is written back into the flag. Once any check returns True, it stays True
			' until AcceptChanges or RejectChanges.
			_wasModified = CheckWasModified()
			Return _wasModified
		End Get
	End Property

	Private Function CheckWasModified() As Boolean

		' When the flag is already set, the row is not examined and the flag itself is returned.
		If (Not _wasModified) Then
			' New and deleted rows count as modified regardless of their values.
			If (_row.RowState = DataRowState.Added) Then
				Return True
			End If
			If (_row.RowState = DataRowState.Deleted) Then
				Return True
			End If
			' Each column is compared with the current property using late-bound <>, and the first
			' mismatch returns True. Number, SysReaderID and Memory are not among the compared
			' columns.
			If (_row("Name") <> Name) Then Return True
			If (_row("LockModel") <> LockModel) Then Return True
			If (_row("IsCommon") <> IsCommonDoor) Then Return True
			' A DBNull location column and an empty Location string count as equal.
			If (IsDBNull(_row("Location")) AndAlso Not String.IsNullOrEmpty(Location)) OrElse
			   (Not IsDBNull(_row("Location")) AndAlso _row("Location") <> Location) Then Return True
			' Only the start and range are compared, because the stop has no column.
			If (_row("FirstCardNumber") <> GuestCardNumberStart) Then Return True
			If (_row("GuestCardRange") <> GuestCardRange) Then Return True
			If (_row("OnlineMode") <> DefaultDoorMode) Then Return True
			If (_row("ChassisType") <> ChassisType) Then Return True
			If (_row("ChassisVolume") <> ChassisVolume) Then Return True
			If (_row("UnlockTime") <> UnlockTime) Then Return True
			If (_row("ExtUnlockTime") <> ExtendedEntryUnlockTime) Then Return True
			If (_row("LookAheadOffset") <> LookAheadOffset) Then Return True
			If (_row("LookAheadRange") <> LookAheadRange) Then Return True
			If (_row("DeniedAttemptsLimit") <> DeniedAttemptsLimit) Then Return True
			If (_row("DeniedAttemptsTimeout") <> DeniedAttemptsTimeout) Then Return True
			If (_row("EnableGuestOperation") <> EnableGuestOperation) Then Return True
			If (_row("EnableLookAhead") <> EnableLookAhead) Then Return True
			If (_row("EnableDualCustody") <> EnableDualCustody) Then Return True
			If (_row("EnableDeactivationDate") <> EnableDeactivationDate) Then Return True
			If (_row("EnableActivationDate") <> EnableActivationDate) Then Return True
			If (_row("EnableUseLimit") <> EnableUseLimit) Then Return True
			If (_row("IsDirty") <> IsDirty) Then Return True
		End If
		' Reached with False only when every comparison matched.
		Return _wasModified
	End Function

	Public Shadows ReadOnly Property Parent As BestDoorGroup
		Get
			' Narrows the base Parent to BestDoorGroup. CType throws InvalidCastException if the
			' base parent is of another type.
			Return CType(MyBase.Parent, BestDoorGroup)
		End Get
	End Property

	Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
		Get
			' Error text for one property name. It tries DataAnnotations errors first, then the
			' base class's message, then cross-field guest-card rules. An empty string means no
			' error.
			Dim returnValue As String = String.Empty

			Try
				Dim results As New List(Of ValidationResult)
				Dim context As New ValidationContext(Me, Nothing, Nothing)
				context.MemberName = propertyName
				' An unknown name yields no descriptor, so Nothing is validated.
				Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
				' TryValidateProperty collects failures into results instead of throwing
				' ValidationException. The messages are joined, one per line.
				Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me), Nothing), context, results)
				If (results.Count > 0) Then
					Dim sb As New StringBuilder
					For Each result In results
						sb.AppendLine(result.ErrorMessage)
					Next
					returnValue = sb.ToString
				End If
			Catch ex As ArgumentException
				'This is probably a big temporary kludge because this property does not have validation set. 
			End Try

			If (String.IsNullOrEmpty(returnValue)) Then
				Dim dummy = propertyName
				' The base indexer is consulted only when attribute validation found nothing.
				returnValue = MyBase.Item(propertyName)
			End If

			If (String.IsNullOrEmpty(returnValue)) Then

				' Names are matched without regard to case. These rules apply only while guest
				' operation is enabled.
				Select Case propertyName.ToLower
					Case "GuestCardNumberStart".ToLower, "GuestCardNumberStop".ToLower, "GuestCardRange".ToLower
						If (EnableGuestOperation) Then
							' A start of 0 or less is reported once, under GuestCardRange only.
							' For example, enabled with start 0 returns
							' InvalidGuestStartCardNumber for GuestCardRange and an empty string
							' for start and stop.
							If (GuestCardNumberStart <= 0) Then
								If (String.Compare(propertyName, "GuestCardRange", True) = 0) Then
									returnValue = Utils.GetDataValidationResource("InvalidGuestStartCardNumber")
								End If
							Else
								' With a positive start, a stop below the start or a negative
								' range is reported under all three names. For example, start 100
								' and stop 90 return GuestCardRangeInvalid for each of them.
								If (Me.GuestCardNumberStop < Me.GuestCardNumberStart) Or (Me.GuestCardRange < 0) Then
									returnValue = Utils.GetDataValidationResource("GuestCardRangeInvalid")
								ElseIf (Me.IsCommonDoor = False) Then
								End If
							End If
						End If
				End Select

			End If

			Return returnValue
		End Get
	End Property

	Public Function GetNextGuestStartNumber() As Integer
		' Numbering belongs to the parent group, so Parent must already be set. The constructors
		' that create rows pass the parent to MyBase.New before reaching this call.
		Return Parent.GetNextGuestStartNumber()
	End Function

	''' <summary>
	''' Wraps an existing row and loads the fields from it; nothing is written to the row.
	''' </summary>
	Protected Friend Sub New(ByVal row As DataRow, ByVal parent As BestDoorGroup)
		MyBase.New(row, parent)

		InitializePrivateMembers()
	End Sub

	Protected Friend Sub New(ByVal parent As BestDoorGroup, ByVal type As BESTLocks, ByVal doorName As String)

		' A new row comes from the DAL, is filled with defaults below and added through the DAL.
		' It is then read back into the fields, so the row supplies every initial value.
		MyBase.New(Valvivio.DAL.BestDoor.Create(), parent)

		_row("BestDoorGroup_ID") = parent.ID

		' Without a name, the group's name and a localized door label form the base.
		If String.IsNullOrEmpty(doorName) Then
			doorName = String.Format("{0} - {1} ", parent.Name, Utils.GetResource("Door"))
		End If
		' The suffix is the door's position after the group's current doors; for example, 3
		' assigned doors give 4. If the result exceeds 33 characters, the Name length limit, a
		' generic localized name with the same number is used instead.
		Dim newName As String = String.Format(Utils.GetResource("BestDoorFormat"), doorName, (parent.AssignedDoors.Count + 1).ToString)
		If (newName.Length > 33) Then
			newName = String.Format(Utils.GetResource("BestDoorFormat"), Utils.GetResource("BestDoor") + " #", (parent.AssignedDoors.Count + 1).ToString)
		End If
		_row("Name") = newName
		_row("LockModel") = type
		_row("Number") = 0
		_row("IsCommon") = False
		_row("Memory") = 0
		_row("FirstCardNumber") = 0
		_row("GuestCardRange") = 0
		' Defaults are automatic online mode, a cylindrical chassis, unlock time 3 with extended
		' unlock 5, look-ahead off with offset 0 and range 1, and every optional feature switched
		' off.
		_row("OnlineMode") = BestReaderDefaultModes.Automatic
		_row("ChassisType") = BESTChassisType.Cylindrical
		_row("ChassisVolume") = 28899
		_row("UnlockTime") = 3
		_row("ExtUnlockTime") = 5
		_row("LookAheadOffset") = 0
		_row("LookAheadRange") = 1
		_row("DeniedAttemptsLimit") = 0
		_row("DeniedAttemptsTimeout") = 60
		_row("EnableGuestOperation") = False
		_row("EnableLookAhead") = False
		_row("EnableDualCustody") = False
		_row("EnableDeactivationDate") = False
		_row("EnableActivationDate") = False
		_row("EnableUseLimit") = False
		_row("IsDirty") = True

		_row("Deleted") = False
		_row("SecurityLevel") = 0
		_row("LastUpdate") = Utils.ConvertDateToUTCDate(Now)
		' The current thread principal must be a ValvivioPrincipal. Any other type makes CType
		' throw InvalidCastException.
		_row("LastUpdateBy") = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
		Valvivio.DAL.BestDoor.Add(_row)
		InitializePrivateMembers()
	End Sub

	''' <summary>
	''' Creates a row for a new door in parent, copying most settings from otherDoor. The new door
	''' gets its own name, number and guest block.
	''' </summary>
	Protected Friend Sub New(ByVal parent As BestDoorGroup, ByVal type As BESTLocks, ByVal otherDoor As BestDoor, ByVal doorName As String, ByVal startNumber As Integer?)
		MyBase.New(Valvivio.DAL.BestDoor.Create(), parent)

		' A missing or non-positive start number falls back to the group's door count plus one.
		If startNumber Is Nothing OrElse startNumber <= 0 Then
			startNumber = parent.AssignedDoors.Count + 1
		End If

		_row("BestDoorGroup_ID") = parent.ID

		If String.IsNullOrEmpty(doorName) Then
			doorName = String.Format("{0} - {1} ", parent.Name, Utils.GetResource("Door"))
		End If
		Dim newName As String = String.Format(Utils.GetResource("BestDoorFormat"), doorName, startNumber.ToString)
		' A "#%" marker in the supplied name is replaced by the number and takes the place of the
		' formatted name; for example, "Lobby #%" with 7 gives "Lobby 7". The 33-character
		' fallback is checked after this step.
		If (doorName.Contains("#%")) Then
			newName = doorName.Replace("#%", startNumber.ToString)
		End If
		If (newName.Length > 33) Then
			newName = String.Format(Utils.GetResource("BestDoorFormat"), Utils.GetResource("BestDoor") + " #", startNumber.ToString)
		End If
		_row("Name") = newName
		_row("LockModel") = type
		_row("Number") = 0
		_row("IsCommon") = otherDoor.IsCommonDoor
		_row("Memory") = 0
		' If otherDoor uses guest operation, the copy gets a fresh start number from the group and
		' the same range. Otherwise both start and range are 0.
		If otherDoor._enableGuestOperation Then
			_row("FirstCardNumber") = Me.GetNextGuestStartNumber()
			_row("GuestCardRange") = otherDoor.GuestCardRange
		Else
			_row("FirstCardNumber") = 0
			_row("GuestCardRange") = 0
		End If
		_row("OnlineMode") = otherDoor.DefaultDoorMode
		_row("ChassisType") = otherDoor.ChassisType
		_row("ChassisVolume") = otherDoor.ChassisVolume
		_row("UnlockTime") = otherDoor.UnlockTime
		_row("ExtUnlockTime") = otherDoor.ExtendedEntryUnlockTime
		_row("LookAheadOffset") = otherDoor.LookAheadOffset
		_row("LookAheadRange") = otherDoor.LookAheadRange
		_row("DeniedAttemptsLimit") = otherDoor.DeniedAttemptsLimit
		_row("DeniedAttemptsTimeout") = otherDoor.DeniedAttemptsTimeout
		_row("EnableGuestOperation") = otherDoor.EnableGuestOperation
		_row("EnableLookAhead") = otherDoor.EnableLookAhead
		_row("EnableDualCustody") = otherDoor.EnableDualCustody
		_row("EnableDeactivationDate") = otherDoor.EnableDeactivationDate
		_row("EnableActivationDate") = otherDoor.EnableActivationDate
		_row("EnableUseLimit") = otherDoor.EnableUseLimit
		_row("IsDirty") = True
		_row("Deleted") = False
		_row("SecurityLevel") = 0
		_row("LastUpdate") = Utils.ConvertDateToUTCDate(Now)
		_row("LastUpdateBy") = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID
		Valvivio.DAL.BestDoor.Add(_row)

		InitializePrivateMembers()
	End Sub

	Private Sub InitializePrivateMembers()
		_name = _row("Name")
		' The integer column is converted and stored in the enum-typed field.
		_lockModel = CInt(_row("LockModel"))
		_number = _row("Number")
		_sysReaderID = _row("SysReaderID")
		_location = If(IsDBNull(_row("Location")), String.Empty, _row("Location"))
		' The nullable Location and Memory columns become an empty string and 0.
		_memory = If(IsDBNull(_row("Memory")), 0, _row("Memory"))
		_guestCardNumberStart = _row("FirstCardNumber")
		_guestCardRange = _row("GuestCardRange")
		' The stop is not stored, so it is rebuilt here: start 100 with range 5 gives 104, and
		' range 0 gives stop 0.
		If _guestCardRange > 0 Then
			_guestCardNumberStop = _guestCardNumberStart + _guestCardRange - 1
		Else
			_guestCardNumberStop = 0
		End If

		' Fields are assigned directly rather than through the setters, so no events fire, no
		' validation runs and the series rules are not applied.
		_defaultDoorMode = CType(_row("OnlineMode"), BestReaderDefaultModes)
		_chassisType = CType(_row("ChassisType"), BESTChassisType)
		_chassisVolume = CInt(_row("ChassisVolume"))
		_unlockTime = CInt(_row("UnlockTime"))
		_extendedEntryUnlockTime = CInt(_row("ExtUnlockTime"))
		_lookAheadOffset = CInt(_row("LookAheadOffset"))
		_lookAheadRange = CInt(_row("LookAheadRange"))
		_deniedAttemptsLimit = CInt(_row("DeniedAttemptsLimit"))
		_deniedAttemptsTimeout = CInt(_row("DeniedAttemptsTimeout"))
		_isCommonDoor = CBool(_row("IsCommon"))
		_enableGuestOperation = CBool(_row("EnableGuestOperation"))
		_enableLookAhead = CBool(_row("EnableLookAhead"))
		_enableDualCustody = CBool(_row("EnableDualCustody"))
		_enableDeactivationDate = CBool(_row("EnableDeactivationDate"))
		_enableActivationDate = CBool(_row("EnableActivationDate"))
		_enableUseLimit = CBool(_row("EnableUseLimit"))
		_isDirty = CBool(_row("IsDirty"))
	End Sub

	Friend Overrides Sub PreSave()
		' New rows are always flagged for update. Otherwise updateRow becomes True once any field
		' differs from its column.
		Dim updateRow As Boolean = _row.RowState = DataRowState.Added

		' For each changed field, the old column value is logged in _propertyHistory under the
		' property name, and then the column is overwritten.
		If (_row("Name") <> _name) Then
			_propertyHistory.Add("Name", _row("Name"), Me)
			_row("Name") = _name
			updateRow = True
		End If
		If (_row("LockModel") <> _lockModel) Then
			_propertyHistory.Add("LockModel", _row("LockModel"), Me)
			_row("LockModel") = _lockModel
			updateRow = True
		End If
		' Changes to IsCommon and to the settings below also set the IsDirty field. Name,
		' LockModel, Location and ChassisType changes do not.
		If (_row("IsCommon") <> _isCommonDoor) Then
			_propertyHistory.Add("IsCommonDoor", _row("IsCommon"), Me)
			_row("IsCommon") = _isCommonDoor
			updateRow = True
			_isDirty = True
		End If
		If (IsDBNull(_row("Location")) AndAlso Not String.IsNullOrEmpty(Location)) OrElse
		   (Not IsDBNull(_row("Location")) AndAlso _row("Location") <> Location) Then
			_propertyHistory.Add("Location", _row("Location"), Me)
			_row("Location") = _location
			updateRow = True
		End If
		If (_row("Memory") <> _memory) Then
			_propertyHistory.Add("Memory", _row("Memory"), Me)
			_row("Memory") = _memory
			updateRow = True
			_isDirty = True
		End If
		' Only the start and range are written; the stop is derived from them on load.
		If (_row("FirstCardNumber") <> _guestCardNumberStart) Then
			_propertyHistory.Add("GuestCardNumberStart", _row("FirstCardNumber"), Me)
			_row("FirstCardNumber") = _guestCardNumberStart
			updateRow = True
			_isDirty = True
		End If
		If (_row("GuestCardRange") <> _guestCardRange) Then
			_propertyHistory.Add("GuestCardRange", _row("GuestCardRange"), Me)
			_row("GuestCardRange") = _guestCardRange
			updateRow = True
			_isDirty = True
		End If
		If (_row("OnlineMode") <> _defaultDoorMode) Then
			_propertyHistory.Add("OnlineMode", _row("OnlineMode"), Me)
			_row("OnlineMode") = _defaultDoorMode
			updateRow = True
			_isDirty = True
		End If
		If (_row("ChassisType") <> _chassisType) Then
			_propertyHistory.Add("ChassisType", _row("ChassisType"), Me)
			_row("ChassisType") = _chassisType
			updateRow = True
		End If
		If (_row("ChassisVolume") <> _chassisVolume) Then
			_propertyHistory.Add("ChassisVolume", _row("ChassisVolume"), Me)
			_row("ChassisVolume") = _chassisVolume
			updateRow = True
			_isDirty = True
		End If
		If (_row("UnlockTime") <> _unlockTime) Then
			_propertyHistory.Add("UnlockTime", _row("UnlockTime"), Me)
			_row("UnlockTime") = _unlockTime
			updateRow = True
			_isDirty = True
		End If
		If (_row("ExtUnlockTime") <> _extendedEntryUnlockTime) Then
			_propertyHistory.Add("ExtUnlockTime", _row("ExtUnlockTime"), Me)
			_row("ExtUnlockTime") = _extendedEntryUnlockTime
			updateRow = True
			_isDirty = True
		End If
		If (_row("LookAheadOffset") <> _lookAheadOffset) Then
			_propertyHistory.Add("LookAheadOffset", _row("LookAheadOffset"), Me)
			_row("LookAheadOffset") = _lookAheadOffset
			updateRow = True
			_isDirty = True
		End If
		If (_row("LookAheadRange") <> _lookAheadRange) Then
			_propertyHistory.Add("LookAheadRange", _row("LookAheadRange"), Me)
			_row("LookAheadRange") = _lookAheadRange
			updateRow = True
			_isDirty = True
		End If
		If (_row("DeniedAttemptsLimit") <> _deniedAttemptsLimit) Then
			_propertyHistory.Add("DeniedAttemptsLimit", _row("DeniedAttemptsLimit"), Me)
			_row("DeniedAttemptsLimit") = _deniedAttemptsLimit
			updateRow = True
			_isDirty = True
		End If

		If (_row("DeniedAttemptsTimeout") <> _deniedAttemptsTimeout) Then
			_propertyHistory.Add("DeniedAttemptsTimeout", _row("DeniedAttemptsTimeout"), Me)
			_row("DeniedAttemptsTimeout") = _deniedAttemptsTimeout
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableGuestOperation") <> _enableGuestOperation) Then
			_propertyHistory.Add("EnableGuestOperation", _row("EnableGuestOperation"), Me)
			_row("EnableGuestOperation") = _enableGuestOperation
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableLookAhead") <> _enableLookAhead) Then
			_propertyHistory.Add("EnableLookAhead", _row("EnableLookAhead"), Me)
			_row("EnableLookAhead") = _enableLookAhead
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableDualCustody") <> _enableDualCustody) Then
			_propertyHistory.Add("EnableDualCustody", _row("EnableDualCustody"), Me)
			_row("EnableDualCustody") = _enableDualCustody
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableDeactivationDate") <> _enableDeactivationDate) Then
			_propertyHistory.Add("EnableDeactivationDate", _row("EnableDeactivationDate"), Me)
			_row("EnableDeactivationDate") = _enableDeactivationDate
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableActivationDate") <> _enableActivationDate) Then
			_propertyHistory.Add("EnableActivationDate", _row("EnableActivationDate"), Me)
			_row("EnableActivationDate") = _enableActivationDate
			updateRow = True
			_isDirty = True
		End If
		If (_row("EnableUseLimit") <> _enableUseLimit) Then
			_propertyHistory.Add("EnableUseLimit", _row("EnableUseLimit"), Me)
			_row("EnableUseLimit") = _enableUseLimit
			updateRow = True
			_isDirty = True
		End If
		' The dirty flag is synced last, without a history entry, so it reflects any of the
		' changes above.
		If (_row("IsDirty") <> _isDirty) Then
			_row("IsDirty") = _isDirty
		End If

		' PreSave can only raise the modified flag, never clear it.
		If (Not _wasModified) Then
			_wasModified = updateRow
		End If

		' The base PreSave runs after the row holds the current values.
		MyBase.PreSave()
	End Sub

	Protected Friend Overrides Sub Delete()
		Valvivio.DAL.BestDoor.Delete(_row)
	End Sub

	Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
		' The row version argument is ignored, and every call compares all columns.
		CheckForChanges()
	End Sub

	''' <summary>
	''' Pulls row values into the object through the property setters, and only where they differ.
	''' Each change therefore raises its event, runs validation and applies the series checks.
	''' </summary>
	Protected Friend Overloads Sub CheckForChanges()
		If (_row("Name") <> Name) Then Name = _row("Name")
		If (_row("LockModel") <> LockModel) Then LockModel = CInt(_row("LockModel"))
		' Guest operation is applied before IsCommon, start and range because its setter writes
		' defaults into those. The row values that follow then replace the defaults.
		If (_enableGuestOperation <> _row("EnableGuestOperation")) Then EnableGuestOperation = CBool(_row("EnableGuestOperation"))
		If (_row("IsCommon") <> IsCommonDoor) Then IsCommonDoor = CBool(_row("IsCommon"))
		If (IsDBNull(_row("Location")) AndAlso Not String.IsNullOrEmpty(Location)) OrElse
		   (Not IsDBNull(_row("Location")) AndAlso _row("Location") <> Location) Then Location = _row("Location")
		If (_row("FirstCardNumber") <> GuestCardNumberStart) Then GuestCardNumberStart = _row("FirstCardNumber")
		If (_row("GuestCardRange") <> GuestCardRange) Then GuestCardRange = _row("GuestCardRange")
		' The stop is rebuilt as in InitializePrivateMembers, but only when both start and range
		' are positive; for example, start 100 with range 5 gives 104.
		If GuestCardNumberStart > 0 And GuestCardRange > 0 Then
			GuestCardNumberStop = GuestCardNumberStart + GuestCardRange - 1
		Else
			GuestCardNumberStop = 0
		End If
		If (_row("OnlineMode") <> DefaultDoorMode) Then DefaultDoorMode = CInt(_row("OnlineMode"))
		If (_row("ChassisType") <> ChassisType) Then ChassisType = CInt(_row("ChassisType"))
		If (_row("ChassisVolume") <> ChassisVolume) Then ChassisVolume = CInt(_row("ChassisVolume"))
		If (_row("UnlockTime") <> UnlockTime) Then UnlockTime = _row("UnlockTime")
		If (_row("ExtUnlockTime") <> ExtendedEntryUnlockTime) Then ExtendedEntryUnlockTime = _row("ExtUnlockTime")
		If (_row("LookAheadOffset") <> LookAheadOffset) Then LookAheadOffset = _row("LookAheadOffset")
		If (_row("LookAheadRange") <> LookAheadRange) Then LookAheadRange = _row("LookAheadRange")
		If (_row("DeniedAttemptsLimit") <> DeniedAttemptsLimit) Then DeniedAttemptsLimit = _row("DeniedAttemptsLimit")
		If (_row("DeniedAttemptsTimeout") <> DeniedAttemptsTimeout) Then DeniedAttemptsTimeout = _row("DeniedAttemptsTimeout")
		If (_enableLookAhead <> _row("EnableLookAhead")) Then EnableLookAhead = CBool(_row("EnableLookAhead"))
		If (_enableDualCustody <> _row("EnableDualCustody")) Then EnableDualCustody = CBool(_row("EnableDualCustody"))
		If (_enableDeactivationDate <> _row("EnableDeactivationDate")) Then EnableDeactivationDate = CBool(_row("EnableDeactivationDate"))
		If (_enableActivationDate <> _row("EnableActivationDate")) Then EnableActivationDate = CBool(_row("EnableActivationDate"))
		If (_enableUseLimit <> _row("EnableUseLimit")) Then EnableUseLimit = CBool(_row("EnableUseLimit"))
		If (_row("IsDirty") <> _isDirty) Then IsDirty = CBool(_row("IsDirty"))
		' Number and ReaderNumber can only change here, through their private setters.
		If (_row("SysReaderID") <> _sysReaderID) Then ReaderNumber = CInt(_row("SysReaderID"))
		If (_row("Number") <> _number) Then Number = CInt(_row("Number"))
	End Sub
	''' <summary>
	''' Commits the row through the DAL unless it is detached. It then clears the history, commits
	''' any saved system transaction and resets the modified flag.
	''' </summary>
	Friend Overloads Sub AcceptChanges()
		If _row.RowState <> DataRowState.Detached Then
			DAL.BestDoor.AcceptChanges(_row)
			_currentRowVersion = Me.OriginalRowVersion
		End If

		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.AcceptChanges()
			_savedSystemTransaction = Nothing
		End If

		_wasModified = False
	End Sub
	''' <summary>
	''' Rolls back the base state, the history and the saved transaction. It then reloads the fields
	''' from the row and raises every change event, so bindings show the restored values.
	''' </summary>
	Public Overrides Sub RejectChanges()
		MyBase.RejectChanges()
		_currentRowVersion = Me.OriginalRowVersion
		_propertyHistory.Clear()
		If _savedSystemTransaction IsNot Nothing Then
			_savedSystemTransaction.RejectChanges()
			_savedSystemTransaction = Nothing
		End If
		If (_row.RowState <> DataRowState.Detached) Then
			InitializePrivateMembers()
			RaisePropertyChangedEvents()
		End If
		' Cleared last, because the events raised just above set the flag again unless the object
		' is refreshing.
		_wasModified = False
	End Sub

	Protected Overrides Sub RaisePropertyChangedEvents()
		MyBase.RaisePropertyChangedEvents()

		OnPropertyChanged(NameEventArgs)
		OnPropertyChanged(LockModelEventArgs)
		OnPropertyChanged(NumberEventArgs)
		OnPropertyChanged(LocationEventArgs)
		OnPropertyChanged(IsCommonDoorEventArgs)
		OnPropertyChanged(UnlockTimeEventArgs)
		OnPropertyChanged(ExtendedEntryUnlockTimeEventArgs)
		OnPropertyChanged(MemoryEventArgs)
		OnPropertyChanged(GuestCardNumberStartEventArgs)
		OnPropertyChanged(GuestCardRangeEventArgs)
		OnPropertyChanged(DefaultDoorModeEventArgs)
		OnPropertyChanged(ChassisTypeEventArgs)
		OnPropertyChanged(ChassisVolumeEventArgs)
		OnPropertyChanged(LookAheadOffsetEventArgs)
		OnPropertyChanged(LookAheadRangeEventArgs)
		OnPropertyChanged(DeniedAttemptsLimitEventArgs)
		OnPropertyChanged(DeniedAttemptsTimeoutEventArgs)
		OnPropertyChanged(EnableGuestOperationEventArgs)
		OnPropertyChanged(EnableLookAheadEventArgs)
		OnPropertyChanged(EnableDualCustodyEventArgs)
		OnPropertyChanged(EnableDeactivationDateEventArgs)
		OnPropertyChanged(EnableActivationDateEventArgs)
		OnPropertyChanged(EnableUseLimitEventArgs)
		OnPropertyChanged(IsDirtyEventArgs)
	End Sub

	Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
		' Base errors go into the same list, and the result is True only if the list is empty
		' afterwards. Errors the caller had already added therefore also make it False.
		MyBase.Validate(validationErrors)

		' Only the start and stop messages from Item become errors here. A message returned only
		' for GuestCardRange is not added.
		Dim start As String = Item("GuestCardNumberStart")
		Dim stop_num As String = Item("GuestCardNumberStop")
		If (String.IsNullOrEmpty(start) = True AndAlso String.IsNullOrEmpty(stop_num) = True) Then
			If (EnableGuestOperation = True AndAlso IsCommonDoor = False) Then
			End If
		Else
			If (String.IsNullOrEmpty(start) = False) Then validationErrors.Add(New ValvivioValidationError(Me, {NameOf(GuestCardNumberStart)}, start))
			If (String.IsNullOrEmpty(stop_num) = False) Then validationErrors.Add(New ValvivioValidationError(Me, {NameOf(GuestCardNumberStop)}, stop_num))
		End If

		Return validationErrors.Count = 0
	End Function

	Public Overrides Function ToString() As String
		Return Me.Name
	End Function


	Public Sub ApplySettings(ByVal otherDoor As BestDoor)
		' Applying a door's settings to itself does nothing.
		If Not Equals(ID, otherDoor.ID) Then
			DefaultDoorMode = otherDoor.DefaultDoorMode
			ChassisType = otherDoor.ChassisType
			ChassisVolume = otherDoor.ChassisVolume
			UnlockTime = otherDoor.UnlockTime
			ExtendedEntryUnlockTime = otherDoor.ExtendedEntryUnlockTime
			' EnableLookAhead is set before the offset and range because its setter resets them.
			' The copied values assigned next then take effect.
			EnableLookAhead = otherDoor.EnableLookAhead
			LookAheadOffset = otherDoor.LookAheadOffset
			LookAheadRange = otherDoor.LookAheadRange

			' V-only settings are copied only to V series doors, since their setters throw on G
			' series. Guest settings are copied only to G series doors, whose setters accept them.
			If Me.DoorGroupType = Enums.DoorGroupType.BestDoorGroupVSeries Then
				DeniedAttemptsLimit = otherDoor.DeniedAttemptsLimit
				DeniedAttemptsTimeout = otherDoor.DeniedAttemptsTimeout
				EnableUseLimit = otherDoor.EnableUseLimit
				EnableDualCustody = otherDoor.EnableDualCustody
			Else
				' Guest settings are copied only when the source uses guest operation and this
				' door does not yet.
				If otherDoor._enableGuestOperation And EnableGuestOperation = False Then
					' Start and stop are set before EnableGuestOperation. Its setter then sees a
					' nonzero start and keeps them instead of allocating a new block.
					GuestCardNumberStart = Me.GetNextGuestStartNumber()
					GuestCardNumberStop = GuestCardNumberStart + otherDoor.GuestCardRange
					EnableGuestOperation = otherDoor.EnableGuestOperation
					IsCommonDoor = otherDoor.IsCommonDoor
				End If
			End If

			EnableDeactivationDate = otherDoor.EnableDeactivationDate
			EnableActivationDate = otherDoor.EnableActivationDate

			' Set through the property, so the IsDirty event is raised and the object is marked
			' modified.
			IsDirty = True
		End If
	End Sub


	Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
	End Sub

	Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
		' Outside a refresh, every change event marks the object modified, including those raised
		' by RaisePropertyChangedEvents.
		If Not IsRefreshing Then
			_wasModified = True
		End If
		MyBase.OnPropertyChanged(e)
	End Sub
End Class
