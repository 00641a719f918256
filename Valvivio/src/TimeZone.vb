' Wraps one time-zone data row and keeps its weekly periods, three holiday period lists and
' default off times in memory as sorted lists keyed by start time, where the TimeSpan day part
' carries the weekday or the zero-based holiday index. The ScheduleList behind Schedules is the
' stored form: the Initialize methods read the periods out of it, and RefreshSchedules clears and
' rebuilds it from the in-memory lists after edits. Adding a period merges it with overlapping
' ones and applies extra limits for the E-Plex and BEST zone types. Save writes audit entries
' built from before/after snapshots, then the row and its schedules, inside the caller's
' transaction, and AcceptChanges or RejectChanges then settle the row, schedules, audit entries
' and snapshots. Three built-in zones are cached statically and refused by the Name setter, the
' period editors and Delete.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Security.Principal
Imports Valvivio.Enums



''' <summary>
''' Serialized under the contract name Schedule; Name, Type and Schedules are the data members, the
''' last one under the name TimePeriods, so the in-memory period lists travel only inside the
''' schedules.
''' </summary>
<DataContract(Name:="Schedule")>
Public Class TimeZone
    Inherits UniqueBase
    Implements IComparable

    ''' <summary>
    ''' Carries the Schedules count before and after a change. RemoveTimePeriod and
    ''' RemoveHolidayTimePeriod raise it even when their refresh and property events are suppressed,
    ''' and RefreshSchedules raises it when its raiseSchedulesCountEvent argument is True.
    ''' </summary>
    Friend Event SchedulesChanged As EventHandler(Of TScheduleCountChangeEventArgs)
    ''' <summary>
    ''' Raised by RejectChanges when the row is, or becomes, detached, which is the case for a zone
    ''' that was added but never accepted; in that case the in-memory period lists are not rebuilt.
    ''' </summary>
    Friend Event TimeZoneRejected(timezone As TimeZone)

#Region "Constant definitions"
    ''' <summary>
    ''' The holiday lists are created with literal loops from 0 To 2 and holiday numbers are
    ''' range-checked as 1 to 3 elsewhere, so this constant alone does not decide how many holiday
    ''' slots exist.
    ''' </summary>
    Public Const MaxHolidays As Integer = 3
#End Region

#Region "Enumerations"

#End Region

#Region "Member varaibles"
    ''' <summary>
    ''' Stored form of the zone's periods. Created lazily by the Schedules getter, or directly by
    ''' the new-zone constructor and SetSchedules; each of these paths subscribes
    ''' ReInitializeTimePeriods to SchedulesChangedDuringRefresh.
    ''' </summary>
    Private _schedules As ScheduleList
    ''' <summary>
    ''' Weekly periods keyed by StartTime, whose Days part carries the day of week, so Monday 08:00
    ''' (1.08:00:00) and Tuesday 08:00 (2.08:00:00) are distinct keys and the list sorts by day
    ''' first, then by time. Read it through _timeZoneTimePeriods so it is built from Schedules
    ''' before use.
    ''' </summary>
    Private WithEvents _timePeriods As SortedList(Of TimeSpan, TimePeriod)
    ''' <summary>
    ''' Three holiday lists indexed by zero-based holiday number; the periods inside carry that
    ''' index as their Day and in the day part of their times, which is how RemoveHolidayTimePeriod
    ''' and HolidayTimePeriodReset find the right list.
    ''' </summary>
    Private _hTimePeriods As List(Of SortedList(Of TimeSpan, TimePeriod))
    ''' <summary>
    ''' Default off times run from midnight to an off time on one day and are identified by EndTime
    ''' alone: AddDefaultOffTime skips an entry with the same day and time, and RemoveDefaultOffTime
    ''' matches by EndTime.
    ''' </summary>
    Private _defaultOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)
    ''' <summary>
    ''' Holiday default off times, with the zero-based holiday index stored as Day; the public add
    ''' and remove methods take a one-based holiday number and subtract one.
    ''' </summary>
    Private _defaultHolidayOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)

    ' Following variables are used to hold time period data so that the time periods can be retrieved after they have been changed
    Private _originalTimePeriods As New SortedList(Of TimeSpan, TimePeriod)
    ''' <summary>
    ''' Snapshots filled from Schedules by the Initialize methods and AcceptChanges. They hold new
    ''' TimePeriod objects built from new TimeSpans, so later edits to the live periods do not reach
    ''' them, and GetChangeDetails prints them as the From side of the audit text.
    ''' </summary>
    Private _originalHTimePeriods As New List(Of SortedList(Of TimeSpan, TimePeriod))
    Private _originalDefaultOffTimes As New List(Of TimePeriod)
    Private _originalDefaultHolidayOffTimes As New List(Of TimePeriod)

    ''' <summary>
    ''' Audit record for a deletion, created in Delete and written in Save; AcceptChanges and
    ''' RejectChanges settle it and set it back to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit record for an add or update, created in Save. One left over from an earlier Save that
    ''' was never accepted is rejected before a new one is built.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Cached built-in zones shared by all instances; each is loaded from the data layer on first
    ''' access through its getter and then kept.
    ''' </summary>
    Private Shared _notApplicable As TimeZone
    Private Shared _allDay As TimeZone
    Private Shared _always As TimeZone

    ''' <summary>
    ''' Names returned by DAL.TimeZone.GetReferences for this zone, refilled in place by
    ''' IsReferenced and Refresh so anything bound to References keeps observing the same collection
    ''' instance.
    ''' </summary>
    Private _references As New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' Set by the setters, the period editors, Delete and the new-zone constructor; PreSave,
    ''' SaveSchedules and Save skip their work when it is False and the zone is not new. Cleared by
    ''' AcceptChanges, RejectChanges and a Refresh that does not keep changes.
    ''' </summary>
    Private _wasModified As Boolean = False
#End Region


#Region "New Database Code"
    ''' <summary>
    ''' Event argument objects are shared statically and reused for each notification; the
    ''' validation contexts are per instance because they wrap Me.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")
    ''' <summary>
    ''' Bound to this instance with MemberName Name, so Validator.ValidateProperty applies the
    ''' Required and StringLength attributes declared on Name to the value being set.
    ''' </summary>
    Private NameValidationContext As ComponentModel.DataAnnotations.ValidationContext = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Protected Shared ReadOnly GlobalMessageEventArgs As New ComponentModel.PropertyChangedEventArgs("GlobalMessage")
    Private GlobalMessageValidationContext As ComponentModel.DataAnnotations.ValidationContext = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalMessage"}
    Protected Shared ReadOnly SchedulesEventArgs As New ComponentModel.PropertyChangedEventArgs("Schedules")
    Protected Shared ReadOnly TimeZoneTimePeriodsEventArgs As New ComponentModel.PropertyChangedEventArgs("TimeZoneTimePeriods")
    Protected Shared ReadOnly HolidayTimePeriodsEventArgs As New ComponentModel.PropertyChangedEventArgs("HolidayTimePeriods")
    Protected Shared ReadOnly DefaultOffTimePeriodsEventArgs As New ComponentModel.PropertyChangedEventArgs("DefaultOffTimes")
    Protected Shared ReadOnly DefaultHolidayOffTimesEventArgs As New ComponentModel.PropertyChangedEventArgs("DefaultHolidayOffTimes")
    Protected Shared ReadOnly ReferencesEventArgs As New ComponentModel.PropertyChangedEventArgs("References")
#End Region

#Region "Public Property Accessors"
    ''' <summary>
    ''' Well-known IDs of the built-in zones, taken from the data layer; Name, IsNew and Delete
    ''' compare ID against these three.
    ''' </summary>
    Public Shared ReadOnly Property NATimeZoneID As Guid
        Get
            Return DAL.TimeZone.NATimeZoneID
        End Get
    End Property

    Public Shared ReadOnly Property AllDayTimeZoneID As Guid
        Get
            Return DAL.TimeZone.AllDayTimeZoneID
        End Get
    End Property

    Public Shared ReadOnly Property AlwaysTimeZoneID As Guid
        Get
            Return DAL.TimeZone.AlwaysTimeZoneID
        End Get
    End Property

    ''' <summary>
    ''' First access loads the zone through DAL.TimeZone.GetNATimeZone and caches it in the shared
    ''' field; the period editors compare Me against this instance with Equals to refuse changes.
    ''' </summary>
    Public Shared ReadOnly Property NotApplicable As TimeZone
        Get
            If _notApplicable Is Nothing Then
                _notApplicable = DAL.TimeZone.GetNATimeZone
            End If
            Return _notApplicable
        End Get
    End Property

    Public Shared ReadOnly Property AllDay As TimeZone
        Get
            If _allDay Is Nothing Then
                _allDay = DAL.TimeZone.Get24HourTimeZone
            End If
            Return _allDay
        End Get
    End Property

    Public Shared ReadOnly Property Always As TimeZone
        Get
            If _always Is Nothing Then
                _always = DAL.TimeZone.GetAlwaysTimeZone
            End If
            Return _always
        End Get
    End Property

    ''' <summary>
    ''' Name must be present and at most 50 characters, with messages from the DataValidation
    ''' resources; it is the first serialized member.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
        StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
        DataMember(Name:="Name", Order:=0)>
    Public Property Name As String
        Get
            'return empty string if no name is stored in the table and the DataRowState of the row in the UPS table is detached. 
            'Was having issues with Sharepoint in this case. If a null or dbnull gets returned SharePoint bombs out.
            If _row.RowState = DataRowState.Detached And Not _row.HasVersion(DataRowVersion.Proposed) Then
                Return String.Empty
            End If
            ' Built-in zones show a localized label from resources instead of the stored Name
            ' column; a missing or blank resource falls back to fixed English text, so these zones
            ' do not show an empty name.
            If Equals(Me.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                Dim alwaysResource As String = Utils.GetResource("Always")
                If String.IsNullOrWhiteSpace(alwaysResource) Then
                    alwaysResource = "Always"
                End If
                Return alwaysResource
            ElseIf Equals(Me.ID, DAL.TimeZone.NATimeZoneID) Then
                Dim noAccessResource As String = Utils.GetResource("NoAccess")
                If String.IsNullOrWhiteSpace(noAccessResource) Then
                    noAccessResource = "No Access"
                End If
                Return noAccessResource
            ElseIf Equals(Me.ID, DAL.TimeZone.AllDayTimeZoneID) Then
                Dim allDayAccessResource As String = Utils.GetResource("AllDayAccess")
                If String.IsNullOrWhiteSpace(allDayAccessResource) Then
                    allDayAccessResource = "24HR"
                End If
                Return allDayAccessResource
            Else
                ' A deleted DataRow exposes only its Original version, and reading the current
                ' value of a deleted row throws, so the Original value is read instead.
                Return CStr(If(_row.RowState <> DataRowState.Deleted, _row.Item("Name"), _row.Item("Name", DataRowVersion.Original)))
            End If
        End Get
        Set(value As String)

            ' Validation runs before the built-in check, so an invalid name fails with
            ' ValidationException even for a built-in zone, while a valid one then fails with
            ' InvalidOperationException.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, NameValidationContext)
            If Equals(Me.ID, DAL.TimeZone.AlwaysTimeZoneID) Or Equals(Me.ID, DAL.TimeZone.NATimeZoneID) Or Equals(Me.ID, DAL.TimeZone.AllDayTimeZoneID) Then
                Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
            End If
            ' Me.Name is read before the row is written, so the history entry records the previous
            ' value; GetChangeDetails later prints these entries at the top of the audit text.
            _propertyHistory.Add("Name", Me.Name, Me, False, "", True, Nothing)
            _row.Item("Name") = value
            _wasModified = True
            Me.OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredGlobalMessage", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property GlobalMessage As Boolean
        Get
            ' Same deleted-row rule as Name: the Original version is read when the row is deleted.
            Return CBool(If(_row.RowState <> DataRowState.Deleted, _row.Item("GlobalMessage"), _row.Item("GlobalMessage", DataRowVersion.Original)))
        End Get
        Set(value As Boolean)
            ' History is recorded before the column changes, as in the Name setter; unlike Name,
            ' this setter does not refuse the built-in zones.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, GlobalMessageValidationContext)
            _propertyHistory.Add("GlobalMessage", Me.GlobalMessage, Me, False, "", True, Nothing)
            _row.Item("GlobalMessage") = value
            _wasModified = True
            Me.OnPropertyChanged(GlobalMessageEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' A new row reports ValvivioSchedule until it is first edited. The setter ignores its
    ''' value; the type comes only from the row column set by the constructor.
    ''' </summary>
    <DataMember(Name:="Type", Order:=1)>
    Public Property Type As Enums.ScheduleTypes
        Get
            If _row.RowState = DataRowState.Detached And Not _row.HasVersion(DataRowVersion.Proposed) Then
                Return ScheduleTypes.ValvivioSchedule
            End If
            ' Outside the new-row case the stored Type column is cast to ScheduleTypes, with a
            ' deleted row read through its Original version.
            Return CType(If(_row.RowState <> DataRowState.Deleted, _row.Item("Type"), _row.Item("Type", DataRowVersion.Original)), ScheduleTypes)
        End Get
        Private Set(value As Enums.ScheduleTypes)

        End Set
    End Property

    ''' <summary>
    ''' Returns new outer and inner lists on each call, each inner list in start-time order, so
    ''' callers can reorder or trim them without touching the sorted lists; the TimePeriod objects
    ''' in them are the stored ones.
    ''' </summary>
    Public ReadOnly Property HolidayTimePeriods As List(Of List(Of TimePeriod))
        Get
            Dim retval As New List(Of List(Of TimePeriod))

            If _holidayTimePeriods Is Nothing Then
                InitializeHolidayTimePeriods()
            End If

            For Each holidayList In _holidayTimePeriods
                retval.Add(New List(Of TimePeriod)(holidayList.Values))
            Next

            Return retval
        End Get
    End Property

    'updated such that even if this variable hasn't been initilized the getter will create the collection. 
    <DataMember(Name:="TimePeriods", Order:=2)>
    Public ReadOnly Property Schedules As ScheduleList
        Get
            ' Creating the list here also wires SchedulesChangedDuringRefresh to
            ' ReInitializeTimePeriods, so a refresh of the stored schedules rebuilds the in-memory
            ' period lists.
            If _schedules Is Nothing Then
                _schedules = New ScheduleList(Me)
                AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods
            End If

            Return _schedules
        End Get
    End Property

    'TimeZoneTimePeriods in NOT the diying values for the outer Schedule yourer looking for.

    Public ReadOnly Property TimeZoneTimePeriods As List(Of TimePeriod)
        Get

            ' Copy of the weekly periods in key order, which is day first, then time of day, since
            ' the key's day part leads TimeSpan comparison.
            Return New List(Of TimePeriod)(_timeZoneTimePeriods.Values)
        End Get
    End Property
    'Defaultofftimes and defaultholidayoff times will be the collection type you are looking to update within the outer Schedule 
    Public ReadOnly Property DefaultOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)
        Get
            ' Lazy creation goes through InitializeTimePeriods, which also rebuilds the weekly
            ' period list and its snapshot from Schedules.
            If _defaultOffTimes Is Nothing Then
                InitializeTimePeriods()
            End If
            Return _defaultOffTimes
        End Get
    End Property

    Public ReadOnly Property DefaultHolidayOffTimes As ObjectModel.ObservableCollection(Of TimePeriod)
        Get
            ' Lazy creation goes through InitializeHolidayTimePeriods, which also rebuilds the
            ' three holiday lists and their snapshots from Schedules.
            If _defaultHolidayOffTimes Is Nothing Then
                InitializeHolidayTimePeriods()
            End If
            Return _defaultHolidayOffTimes
        End Get
    End Property
#End Region

#Region "Private Property Accessors"
    ''' <summary>
    ''' Lazy accessor for the weekly list: the first read builds it from Schedules, so code reading
    ''' _timePeriods directly can see Nothing on a zone loaded from a row.
    ''' </summary>
    Private ReadOnly Property _timeZoneTimePeriods As SortedList(Of TimeSpan, TimePeriod)
        Get
            If _timePeriods Is Nothing Then
                InitializeTimePeriods()
            End If

            Return _timePeriods
        End Get
    End Property

    ''' <summary>
    ''' Lazy accessor for the three holiday lists; when _hTimePeriods is Nothing it runs
    ''' InitializeHolidayTimePeriods, which also resets the holiday default off times.
    ''' </summary>
    Private ReadOnly Property _holidayTimePeriods As List(Of SortedList(Of TimeSpan, TimePeriod))
        Get
            If _hTimePeriods Is Nothing Then
                InitializeHolidayTimePeriods()
            End If

            Return _hTimePeriods
        End Get
    End Property

    ''' <summary>
    ''' An empty collection triggers a reload through IsReferenced on each read, so a zone with no
    ''' references queries the data layer every time; the change notification fires only when the
    ''' reload found names.
    ''' </summary>
    Public ReadOnly Property References As ObjectModel.ObservableCollection(Of String)
        Get
            If _references Is Nothing OrElse _references.Count = 0 Then
                If Me.IsReferenced AndAlso Not _references.Count = 0 Then
                    OnPropertyChanged(ReferencesEventArgs)
                End If
            End If
            Return _references
        End Get
    End Property
#End Region

#Region "Publicly Accessible Methods"
    ''' <summary>
    ''' Clears and refills the existing collection rather than replacing it, so bindings to
    ''' References see the new names; returns True when the data layer reports at least one
    ''' reference. Save calls it to decide whether edits to an E-Plex zone are kept.
    ''' </summary>
    Public Function IsReferenced() As Boolean
        If _references IsNot Nothing Then
            _references.Clear()
        Else
            _references = New ObjectModel.ObservableCollection(Of String)
        End If

        Dim referenceNames = DAL.TimeZone.GetReferences(Me.ID)

        For Each value In referenceNames
            _references.Add(value)
        Next

        Return _references.Count > 0
    End Function
#End Region


#Region "Public Property Overrides - DataObject"
    ''' <summary>
    ''' Reports the instance's own flag rather than the row state, because period edits change
    ''' Schedules and the in-memory lists without touching the row.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Error text for one property, empty when valid. Collection-valued names get no check, Name is
    ''' validated against its attributes with each message on its own line, and any other name falls
    ''' back to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            'if there is a validation error, return that first, otherwise check the business rules
            Dim errorString As String = String.Empty
            Select Case propertyName
                Case "HolidayTimePeriods", "Schedules", "TimeZoneTimePeriods", "References", "IsReferenced"

                Case "Name"
                    Dim results As New List(Of ComponentModel.DataAnnotations.ValidationResult)
                    Dim validationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing)
                    validationContext.MemberName = propertyName
                    Try
                        ' The value is read through the Name getter, so a built-in zone is
                        ' validated against its localized label; an ArgumentException raised
                        ' during validation is swallowed and reported as no error.
                        ComponentModel.DataAnnotations.Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), validationContext, results)
                        If results.Count > 0 Then

                            Dim errorBuilder As New Text.StringBuilder
                            For Each result In results
                                errorBuilder.AppendLine(result.ErrorMessage)
                            Next
                            errorString = errorBuilder.ToString
                        End If

                    Catch ex As ArgumentException

                    End Try

                Case Else
                    errorString = MyBase.Item(propertyName)

            End Select


            Return errorString
        End Get
    End Property

    ''' <summary>
    ''' Built-in zones report as existing whatever their row state, so Save checks the Edit role for
    ''' them instead of Add; the base check decides for ordinary zones.
    ''' </summary>
    Public Overrides ReadOnly Property IsNew As Boolean
        Get
            If Equals(ID, DAL.TimeZone.AllDayTimeZoneID) OrElse Equals(ID, DAL.TimeZone.NATimeZoneID) OrElse Equals(ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                Return False
            Else
                Return MyBase.IsNew
            End If
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps a loaded row; the period lists stay Nothing and are built from Schedules on first
    ''' access through the lazy accessors.
    ''' </summary>
    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' Creates a row through DAL.TimeZone.Create with an empty Name and GlobalMessage True,
    ''' pre-builds the three empty holiday lists and their snapshots so holiday indexes 0 to 2 are
    ''' valid at once, and marks the zone modified so the first Save writes it even with no edits.
    ''' </summary>
    Protected Friend Sub New(Type As Enums.ScheduleTypes)
        MyBase.New(DAL.TimeZone.Create())
        _row.Item("Type") = Type
        _row.Item("Name") = ""
        _row.Item("GlobalMessage") = True
        _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        _originalHTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        For i As Integer = 0 To 2
            ' _hTimePeriods was just assigned, so the accessor returns it without calling
            ' InitializeHolidayTimePeriods.
            _holidayTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        _defaultOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        _defaultHolidayOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        _schedules = New ScheduleList(Me)
        AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods
        _wasModified = True
    End Sub

    Protected Friend Sub New(newName As String, Type As Enums.ScheduleTypes)
        Me.New(Type)
        ' Going through the property runs validation and records history, so an empty or over-long
        ' name makes construction throw.
        Me.Name = newName
    End Sub
#End Region

#Region "Time Period Methods"
    ''' <summary>
    ''' Refreshes Schedules and raises events after adding; the three-argument form lets a caller
    ''' batch several edits and refresh once.
    ''' </summary>
    Public Sub AddTimePeriod(item As TimePeriod)
        AddTimePeriod(item, False, False)
    End Sub

    ''' <summary>
    ''' Adds a weekly period, merging it with the overlapping ones into a single period, stores the
    ''' result under its StartTime and rebuilds Schedules unless surpressRefreshAndEvents is True.
    ''' Resized is passed to MakeTimeBlocksTheSame for E-Plex zones, where it makes the added times
    ''' win over the stored ones.
    ''' </summary>
    Public Sub AddTimePeriod(item As TimePeriod, surpressRefreshAndEvents As Boolean, Optional Resized As Boolean = False)
        Dim overlapCrossesSaturday As Boolean
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        ' E-Plex and BEST zones reject a same-day period whose start is not before its end, e.g.
        ' Monday 17:00 to 17:00 or Monday 18:00 to 08:00.
        If (Me.Type = ScheduleTypes.EPlexSchedule Or Me.Type = ScheduleTypes.BestSchedule) AndAlso item.Day = item.EndDay AndAlso item.StartTime >= item.EndTime Then
            Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
        End If
        Dim overlappingKeys As List(Of TimeSpan)
        Dim isMerged As Boolean
        If (Me.Type = ScheduleTypes.EPlexSchedule Or Me.Type = ScheduleTypes.BestSchedule) AndAlso item.Day <> item.EndDay Then
            ' A multi-day period for these types is accepted only when it ends exactly at midnight
            ' of the next day, and is then clipped to 23:59 on its start day: Monday 18:00 to
            ' Tuesday 00:00 becomes Monday 18:00 to 23:59 (1.23:59). Any other span is rejected.
            If item.GetStartDate().AddDays(1).DayOfWeek = item.GetEndDate().DayOfWeek AndAlso item.EndTime.Hours = 0 AndAlso item.EndTime.Minutes = 0 Then
                item.SetEndDate(item.GetStartDate(), item.Day)
                item.EndTime = New TimeSpan(CInt(item.Day), 23, 59, 0)
            Else
                Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
            End If
        End If
        _wasModified = True
        ' RetrieveOverlappingItems treats touching ends as overlapping, so Monday 08:00-12:00 and
        ' a new Monday 12:00-14:00 are merged.
        overlappingKeys = RetrieveOverlappingItems(item, _timeZoneTimePeriods)
        For Each key In overlappingKeys
            ' Records whether any overlapped period is flagged CrossesOverSaturday, which decides
            ' how the first and last periods are picked below.
            If _timeZoneTimePeriods(key).CrossesOverSaturday Then
                overlapCrossesSaturday = True
                Exit For
            End If
        Next
        isMerged = False
        If overlappingKeys.Count > 0 Then
            overlappingKeys.Sort()
            Dim resolved, first, last As TimePeriod
            If Not item.CrossesOverSaturday Then
                ' With a flagged period involved the sorted keys run across the end of the week,
                ' so the merge starts with the earliest period on the day of the last key and ends
                ' with the latest period on the day of the first key, rather than with the first
                ' and last keys themselves.
                If overlapCrossesSaturday Then
                    Dim lastDay As DayOfWeek = _timeZoneTimePeriods(overlappingKeys(overlappingKeys.Count - 1)).Day
                    Dim firstDay As DayOfWeek = _timeZoneTimePeriods(overlappingKeys(0)).Day
                    Dim earliestKey As TimeSpan = (New List(Of TimeSpan)(From k In overlappingKeys Where k.Days = CInt(lastDay) Select k)).Min()
                    Dim latestKey As TimeSpan = (New List(Of TimeSpan)(From k In overlappingKeys Where k.Days = CInt(firstDay) Select k)).Max()
                    first = _timeZoneTimePeriods(earliestKey)
                    last = _timeZoneTimePeriods(latestKey)
                Else
                    first = _timeZoneTimePeriods(overlappingKeys(0))
                    last = _timeZoneTimePeriods(overlappingKeys(overlappingKeys.Count - 1))
                End If
                ' Each branch decides, from which of the two ends are flagged CrossesOverSaturday,
                ' whether the new item or the stored period supplies the start and the end that
                ' are handed to ResolveOverlap.
                If first.CrossesOverSaturday And Not last.CrossesOverSaturday Then
                    first = If(first.StartTime <= item.EndTime, item, first)
                    last = If(last.EndTime >= item.EndTime, last, item)
                ElseIf Not first.CrossesOverSaturday And last.CrossesOverSaturday Then
                    first = If(first.StartTime <= item.StartTime, first, item)
                ElseIf first.CrossesOverSaturday And last.CrossesOverSaturday Then
                    last = If(last.EndTime >= item.EndTime, last, item)
                Else
                    ' Plain case, e.g. stored Monday 08:00-12:00 and 13:00-17:00 with new
                    ' 11:00-14:00: first keeps 08:00-12:00, last keeps 13:00-17:00, and
                    ' ResolveOverlap returns Monday 08:00-17:00.
                    first = If(first.StartTime <= item.StartTime, first, item)
                    last = If(last.EndTime >= item.EndTime, last, item)
                End If
                resolved = ResolveOverlap(first, last)
            Else
                Dim lastDay As DayOfWeek = _timeZoneTimePeriods(overlappingKeys(overlappingKeys.Count - 1)).Day
                Dim firstDay As DayOfWeek = _timeZoneTimePeriods(overlappingKeys(0)).Day
                Dim earliestKey As TimeSpan = (New List(Of TimeSpan)(From k In overlappingKeys Where k.Days = CInt(lastDay) Select k)).Min()
                Dim latestKey As TimeSpan = (New List(Of TimeSpan)(From k In overlappingKeys Where k.Days = CInt(firstDay) Select k)).Max()
                first = _timeZoneTimePeriods(earliestKey)
                last = _timeZoneTimePeriods(latestKey)
                ' For a flagged new item, the combined span takes the earlier of the item's and
                ' the first period's start and the later of the item's and the last period's end,
                ' and is merged with the item again so ResolveOverlap decides which day each end
                ' falls on.
                Dim combinedStart As TimeSpan = If(first.StartTime < item.StartTime, first.StartTime, item.StartTime)
                Dim combinedEnd As TimeSpan = If(last.EndTime > item.EndTime, last.EndTime, item.EndTime)
                Dim combined As New TimePeriod(CType(combinedStart.Days, DayOfWeek), combinedStart, combinedEnd, CType(combinedEnd.Days, DayOfWeek))
                resolved = ResolveOverlap(item, combined)
            End If
            ' BEST schedules allow at most 6 distinct start/end time pairs. The overlapped
            ' periods are set aside while counting, so they do not count toward the limit,
            ' and are put back before the outcome is acted on.
            If Me.Type = ScheduleTypes.BestSchedule Then
                Dim setAside As New List(Of KeyValuePair(Of TimeSpan, TimePeriod))
                For Each key In overlappingKeys
                    If _timeZoneTimePeriods.ContainsKey(key) Then
                        setAside.Add(New KeyValuePair(Of TimeSpan, TimePeriod)(key, _timeZoneTimePeriods(key)))
                        _timeZoneTimePeriods.Remove(key)
                    End If
                Next
                Dim intervalCount As Integer = GetBestTimeIntervals(resolved).Count
                For Each pair In setAside
                    _timeZoneTimePeriods.Add(pair.Key, pair.Value)
                Next
                If intervalCount > 6 Then
                    Throw New ValidationException(Utils.GetDataValidationResource("BESTIntervalLimitation"))
                End If
            End If
            ' Removes the absorbed entries before the merged period is inserted; isMerged is still
            ' False here, so each overlapped key that is still present is removed.
            For Each key In overlappingKeys
                If _timeZoneTimePeriods.ContainsKey(key) Then
                    If _timeZoneTimePeriods(key).Day <= _timeZoneTimePeriods(key).EndDay OrElse Not isMerged Then
                        _timeZoneTimePeriods.Remove(key)
                    End If
                End If
            Next
            item = resolved
        ElseIf Me.Type = ScheduleTypes.EPlexSchedule AndAlso _timeZoneTimePeriods.Any(Function(x) x.Value.Day.Equals(item.Day)) Then
            Throw New ValidationException(Utils.GetDataValidationResource("EPlexSchedules1TPperday"))
        End If
        ' E-Plex periods share one start and end time of day; aligning runs only when other
        ' periods exist and may change both the new item and the stored periods.
        If Me.Type = ScheduleTypes.EPlexSchedule AndAlso _timeZoneTimePeriods.Count > 0 Then
            MakeTimeBlocksTheSame(item, Resized)
        End If
        ' The final BEST check counts distinct start/end pairs with the item added; after a merge
        ' the item is the merged result and the absorbed periods are already gone.
        If Me.Type = ScheduleTypes.BestSchedule AndAlso GetBestTimeIntervals(item).Count > 6 Then
            Throw New ValidationException(Utils.GetDataValidationResource("BESTIntervalLimitation"))
        End If
        If Not isMerged Then
            ' A period already stored under the same start key is replaced rather than letting
            ' SortedList.Add throw on a duplicate key.
            If _timeZoneTimePeriods.ContainsKey(item.StartTime) Then
                _timeZoneTimePeriods.Remove(item.StartTime)
            End If
            _timeZoneTimePeriods.Add(item.StartTime, item)
        End If
        ' Subscribes TimePeriodReset so later resets of this period are routed back through
        ' remove-and-add.
        ApplyEventHandlersToTimePeriod(item)
        If Not surpressRefreshAndEvents Then
            RefreshSchedules(True)
        End If
    End Sub

    Public Function RemoveTimePeriod(item As TimePeriod) As Boolean
        Return RemoveTimePeriod(item, False)
    End Function

    ''' <summary>
    ''' Removes by StartTime key, so the argument only needs the right start to match a stored
    ''' period. VB's And evaluates both sides, so the period is also taken out of Schedules when the
    ''' list held no such key, and the result is True only if both removals succeeded.
    ''' </summary>
    Private Function RemoveTimePeriod(item As TimePeriod, surpressRefreshAndEvents As Boolean) As Boolean
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        Dim removed As Boolean
        If item IsNot Nothing Then
            _wasModified = True
            Dim oldCount As Integer = Schedules.Count
            removed = _timeZoneTimePeriods.Remove(item.StartTime)
            removed = removed And RemoveTimePeriodFromSchedule(item, surpressRefreshAndEvents)
            ' RefreshSchedules runs with its count event off because SchedulesChanged is raised
            ' once below, with counts taken around the whole removal.
            If Not surpressRefreshAndEvents Then
                RefreshSchedules(False)
            End If
            Dim newCount As Integer = Schedules.Count
            If Not surpressRefreshAndEvents Then
                OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
                OnPropertyChanged(SchedulesEventArgs)
            End If
            ' Raised even when surpressRefreshAndEvents is True; suppression covers only the
            ' refresh and the property notifications.
            RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(oldCount, newCount))
        End If
        Return removed
    End Function

    ''' <summary>
    ''' Keeps E-Plex periods on one start and end time of day, compared with the day part stripped.
    ''' Unless Resized, the item is widened to the stored times and stored periods are widened to
    ''' the item's times where the item is wider; with Resized the item's times are imposed on the
    ''' stored periods. Example: stored Monday 09:00-17:00, new Tuesday 08:00-16:00 not resized: the
    ''' item ends at 17:00 and Monday moves to start at 08:00.
    ''' </summary>
    Private Sub MakeTimeBlocksTheSame(item As TimePeriod, Resized As Boolean)
        Dim itemEnd As New TimeSpan(0, item.EndTime.Hours, item.EndTime.Minutes, item.EndTime.Seconds)
        ' Max over EndTime compares whole TimeSpans, day part included, so latestEnd takes its
        ' clock time from the period on the latest weekday rather than from the latest clock time;
        ' Min over StartTime below works the same way.
        Dim latestEnd As New TimeSpan(0, _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Hours, _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Minutes, _timeZoneTimePeriods.Max(Function(x) x.Value.EndTime).Seconds)
        If itemEnd < latestEnd AndAlso Not Resized Then
            item.EndTime = New TimeSpan(CInt(item.EndDay), latestEnd.Hours, latestEnd.Minutes, latestEnd.Seconds)
        ElseIf itemEnd > latestEnd OrElse Resized Then
            For Each pair In _timeZoneTimePeriods
                pair.Value.EndTime = New TimeSpan(CInt(pair.Value.EndDay), itemEnd.Hours, itemEnd.Minutes, itemEnd.Seconds)
            Next
        End If
        Dim itemStart As New TimeSpan(0, item.StartTime.Hours, item.StartTime.Minutes, item.StartTime.Seconds)
        Dim earliestStart As New TimeSpan(0, _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Hours, _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Minutes, _timeZoneTimePeriods.Min(Function(x) x.Value.StartTime).Seconds)
        If itemStart > earliestStart AndAlso Not Resized Then
            item.StartTime = New TimeSpan(CInt(item.Day), earliestStart.Hours, earliestStart.Minutes, earliestStart.Seconds)
        ElseIf itemStart < earliestStart OrElse Resized Then
            ' Changing StartTime changes a period's key, so periods are copied out, removed and
            ' re-added under their new start; the copy keeps the SortedList from being altered
            ' while it is enumerated.
            Dim periodsCopy As New SortedList(Of TimeSpan, TimePeriod)
            For Each pair In _timeZoneTimePeriods
                periodsCopy.Add(pair.Key, pair.Value)
            Next
            For Each pair In periodsCopy
                If _timeZoneTimePeriods.ContainsKey(pair.Key) Then
                    _timeZoneTimePeriods.Remove(pair.Key)
                End If
                pair.Value.StartTime = New TimeSpan(CInt(pair.Value.Day), itemStart.Hours, itemStart.Minutes, itemStart.Seconds)
                _timeZoneTimePeriods.Add(pair.Value.StartTime, pair.Value)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds Schedules from scratch out of the in-memory lists, which are the working copy
    ''' during edits: weekly, holiday, default off, then holiday default off periods, followed by
    ''' change notifications for each collection property.
    ''' </summary>
    Private Sub RefreshSchedules(Optional raiseSchedulesCountEvent As Boolean = True)
        Dim oldCount As Integer = Schedules.Count
        ' The lists must exist before Schedules is cleared: built afterwards, they would be read
        ' from an empty ScheduleList and every period would be lost.
        If _timePeriods Is Nothing Then
            InitializeTimePeriods()
        End If
        If _hTimePeriods Is Nothing OrElse _originalHTimePeriods Is Nothing Then
            InitializeHolidayTimePeriods()
        End If
        Schedules.Clear()
        Dim newCount As Integer
        For Each tp In _timeZoneTimePeriods.Values
            AddTimePeriodToSchedule(tp, True)
        Next
        For Each holidayList In _holidayTimePeriods
            For Each tp In holidayList.Values
                AddHolidayTimePeriodToSchedule(tp, True)
            Next
        Next
        For Each tp In DefaultOffTimes
            AddDefaultOffTimePeriodToSchedule(tp, True)
        Next
        For Each tp In DefaultHolidayOffTimes
            AddDefaultOffHolidayTimePeriodToSchedule(tp, False)
        Next
        newCount = Schedules.Count
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
        OnPropertyChanged(SchedulesEventArgs)
        ' Callers that raise their own SchedulesChanged with counts taken around a larger
        ' operation pass False so only one event is raised.
        If raiseSchedulesCountEvent Then
            RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(oldCount, newCount))
        End If
    End Sub

    ''' <summary>
    ''' Adds a default off time from midnight to ts on dow. ts is first moved onto dow's day and its
    ''' seconds dropped: Wednesday with 1.17:30:45 becomes 3.17:30:45, then 3.17:30:00.
    ''' </summary>
    Public Sub AddDefaultOffTime(dow As DayOfWeek, ts As TimeSpan)
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> CInt(dow) Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0))
            ts = ts.Add(New TimeSpan(CInt(dow), 0, 0, 0))
        End If
        Dim offTime As TimePeriod
        Dim extraHours As Integer
        If ts.Hours >= 24 Then
            extraHours = ts.Hours - 24
            ts = ts.Subtract(New TimeSpan(0, ts.Hours, 0, 0))
            ts = ts.Add(New TimeSpan(0, extraHours, 0, 0))
        End If
        Dim extraMinutes As Integer
        If ts.Minutes > 59 Then
            extraMinutes = ts.Hours - 59
            ts = ts.Subtract(New TimeSpan(0, 0, ts.Minutes, 0))
            ts = ts.Add(New TimeSpan(0, 0, extraMinutes, 0))
        End If
        If ts.Seconds <> 0 Then
            ts = ts.Subtract(New TimeSpan(0, 0, 0, ts.Seconds))
        End If
        ' The start is TimeSpan zero, with no day part, while the end carries the day; a second
        ' off time at the same day and minute is ignored without refreshing or marking the zone
        ' modified.
        offTime = New TimePeriod(dow, New TimeSpan(0, 0, 0), ts, dow)
        If Not TimePeriod.IsZero(offTime) Then
            For Each existing In DefaultOffTimes
                If existing.EndTime = ts Then
                    Return
                End If
            Next
            _defaultOffTimes.Add(offTime)
            RefreshSchedules(True)
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' holidayNumber is one-based here: holiday 1 is stored with Day 0. When the day part of ts
    ''' differs from holidayNumber it is replaced with holidayNumber - 1, e.g. holiday 2 with
    ''' 0.10:00 becomes 1.10:00, and the duplicate check compares against that holiday's index with
    ''' seconds dropped.
    ''' </summary>
    Public Sub AddDefaultHolidayOffTime(holidayNumber As Integer, ts As TimeSpan)
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> holidayNumber Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(holidayNumber - 1, 0, 0, 0, 0))
        End If
        Dim compareTime As New TimeSpan(holidayNumber - 1, ts.Hours, ts.Minutes, 0)
        For Each existing In DefaultHolidayOffTimes
            If existing.EndTime = compareTime Then
                Return
            End If
        Next
        ' The stored period runs from TimeSpan zero to ts, with both Day and EndDay set to the
        ' zero-based holiday index.
        _defaultHolidayOffTimes.Add(New TimePeriod(CType(holidayNumber - 1, DayOfWeek), New TimeSpan(0, 0, 0), ts, CType(holidayNumber - 1, DayOfWeek)))
        RefreshSchedules(True)
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Removes the first default off time whose EndTime equals ts after moving ts onto dow's day;
    ''' seconds are not stripped here, so ts must match the stored minute exactly. Schedules is
    ''' rebuilt and the zone marked modified whether or not an entry matched.
    ''' </summary>
    Public Sub RemoveDefaultOffTime(dow As DayOfWeek, ts As TimeSpan)
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> CInt(dow) Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(CInt(dow), 0, 0, 0, 0))
        End If
        ' Removing inside the For Each works because the loop exits at once; another iteration
        ' after the removal would throw InvalidOperationException from the enumerator.
        For Each offTime In _defaultOffTimes
            If offTime.EndTime = ts Then
                _defaultOffTimes.Remove(offTime)
                Exit For
            End If
        Next
        RefreshSchedules(True)
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Uses the same one-based holidayNumber as AddDefaultHolidayOffTime; the first entry whose
    ''' EndTime equals the adjusted ts is removed, and Schedules is rebuilt whether or not one
    ''' matched.
    ''' </summary>
    Public Sub RemoveDefaultHolidayOffTime(holidayNumber As Integer, ts As TimeSpan)
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If ts.Days <> holidayNumber Then
            ts = ts.Subtract(New TimeSpan(ts.Days, 0, 0, 0, 0))
            ts = ts.Add(New TimeSpan(holidayNumber - 1, 0, 0, 0, 0))
        End If
        For Each offTime In _defaultHolidayOffTimes
            If offTime.EndTime = ts Then
                _defaultHolidayOffTimes.Remove(offTime)
                Exit For
            End If
        Next
        RefreshSchedules(True)
        _wasModified = True
    End Sub

    Public Sub AddHolidayTimePeriod(item As TimePeriod, holidayNumber As Integer)
        AddHolidayTimePeriod(item, holidayNumber, False)
    End Sub

    ''' <summary>
    ''' holidayNumber is zero-based here and must be below the holiday list count. The item is cut
    ''' down to a single holiday day, rebased onto that holiday, merged with the overlapping periods
    ''' of that holiday list and stored by StartTime.
    ''' </summary>
    Private Sub AddHolidayTimePeriod(item As TimePeriod, holidayNumber As Integer, surpressRefreshAndEvents As Boolean)
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        If holidayNumber >= HolidayTimePeriods.Count Then
            Throw New ArgumentException("You have provided an invalid holiday number")
        End If
        _wasModified = True
        Dim dayOffset, firstIndex, lastIndex As Integer
        ' A period starting before this holiday keeps only its part from midnight to its end; one
        ' ending after it, or ending before it starts, is cut to end at midnight. These branches
        ' build a new TimePeriod; otherwise the caller's object is rebased in place below.
        If (holidayNumber = 0 AndAlso item.StartTime.Days <> 0) OrElse item.StartTime.Days < holidayNumber Then
            item = New TimePeriod(CType(item.EndTime.Days, DayOfWeek), New TimeSpan(0, 0, 0, 0, 0), item.EndTime, CType(item.EndTime.Days, DayOfWeek))
        ElseIf item.EndTime.Days > holidayNumber Then
            item = New TimePeriod(CType(item.StartTime.Days, DayOfWeek), item.StartTime, New TimeSpan(0, 0, 0, 0, 0), CType(item.StartTime.Days + 1, DayOfWeek))
        ElseIf item.EndTime < item.StartTime Then
            item = New TimePeriod(CType(item.StartTime.Days, DayOfWeek), item.StartTime, New TimeSpan(0, 0, 0, 0, 0), CType(item.StartTime.Days + 1, DayOfWeek))
        End If
        ' Example for holiday index 1 with 1.22:00 to 2.02:00: the end is past the holiday, so it
        ' becomes 1.22:00 to 0.00:00 with EndDay 2; the differing day parts give dayOffset 1, so
        ' the end is rebased to 2.00:00, the midnight after the holiday.
        dayOffset = 0
        If item.StartTime.Days <> item.EndTime.Days Then
            dayOffset += 1
        End If
        item.StartTime = item.StartTime.Subtract(New TimeSpan(item.StartTime.Days, 0, 0, 0, 0))
        item.StartTime = item.StartTime.Add(New TimeSpan(holidayNumber, 0, 0, 0))
        item.EndTime = item.EndTime.Subtract(New TimeSpan(item.EndTime.Days, 0, 0, 0))
        item.EndTime = item.EndTime.Add(New TimeSpan(holidayNumber + dayOffset, 0, 0, 0))
        firstIndex = -1
        lastIndex = -1
        ' The overlap indexes are positions in the holiday's SortedList; the run from firstIndex
        ' to lastIndex is merged into the item and removed.
        If _holidayTimePeriods(holidayNumber).Keys.Count > 0 Then
            firstIndex = RetrieveFirstOverlappingKeyIndex(item, _holidayTimePeriods(holidayNumber))
            If firstIndex >= 0 Then
                lastIndex = RetrieveLastOverlappingKeyIndex(item, firstIndex, _holidayTimePeriods(CInt(item.Day)))
            End If
        End If
        If firstIndex >= 0 Then
            Dim resolved As TimePeriod
            Dim firstPeriod As TimePeriod = _holidayTimePeriods(holidayNumber)(_holidayTimePeriods(holidayNumber).Keys(firstIndex))
            Dim lastPeriod As TimePeriod = _holidayTimePeriods(holidayNumber)(_holidayTimePeriods(holidayNumber).Keys(If(lastIndex >= 0, lastIndex, firstIndex)))
            ' The item is merged with the last overlapping period, then with the first when it is
            ' a different one, so the result reaches from the earliest overlapping start to the
            ' latest end.
            resolved = ResolveOverlap(lastPeriod, item)
            If firstPeriod.StartTime <> lastPeriod.StartTime Then
                resolved = ResolveOverlap(firstPeriod, resolved)
            End If
            Dim keysToRemove As New List(Of TimeSpan)
            For i As Integer = firstIndex To lastIndex
                keysToRemove.Add(_holidayTimePeriods(holidayNumber).Keys(i))
            Next
            ' Keys are gathered first because removing by position inside the index loop would
            ' shift the positions still to be read.
            For Each key In keysToRemove
                If _holidayTimePeriods(holidayNumber).ContainsKey(key) Then
                    RemoveHolidayTimePeriodFromSchedule(_holidayTimePeriods(holidayNumber)(key), False)
                    _holidayTimePeriods(holidayNumber).Remove(key)
                End If
            Next
            item = resolved
        ElseIf Me.Type = ScheduleTypes.EPlexSchedule AndAlso _holidayTimePeriods(holidayNumber).Any(Function(x) x.Value.Day.Equals(item.Day)) Then
            Throw New ValidationException("?E-Plex schedules are only allowed 1 time period per day?")
        End If
        ' BEST limit: at most 6 distinct start/end pairs across weekly and holiday periods,
        ' counted with the item added to each list.
        If Me.Type = ScheduleTypes.BestSchedule AndAlso GetBestTimeIntervals(item).Count > 6 Then
            Throw New ValidationException(Utils.GetDataValidationResource("BESTIntervalLimitation"))
        End If
        If _holidayTimePeriods(holidayNumber).ContainsKey(item.StartTime) Then
            _holidayTimePeriods(holidayNumber).Remove(item.StartTime)
        End If
        _holidayTimePeriods(holidayNumber).Add(item.StartTime, item)
        ApplyEventHandlersToHolidayTimePeriod(item)
        If Not surpressRefreshAndEvents Then
            RefreshSchedules(True)
        End If
    End Sub

    Public Function RemoveHolidayTimePeriod(item As TimePeriod) As Boolean
        Return RemoveHolidayTimePeriod(item, False)
    End Function

    ''' <summary>
    ''' The holiday list is chosen by item.Day, which holds the zero-based holiday index, and the
    ''' period is matched by StartTime. The Schedules removal runs even if the list held no such
    ''' key, since VB's And evaluates both operands.
    ''' </summary>
    Private Function RemoveHolidayTimePeriod(item As TimePeriod, surpressRefreshAndEvents As Boolean) As Boolean
        If Equals(AllDay) Or Equals(NotApplicable) OrElse Equals(Always) Then
            Throw New InvalidOperationException("Cannot edit No-Access or 24-Hours schedules")
        End If
        Dim removed As Boolean
        If item IsNot Nothing Then
            _wasModified = True
            Dim oldCount As Integer = Schedules.Count
            removed = _holidayTimePeriods(CInt(item.Day)).Remove(item.StartTime)
            removed = removed And RemoveHolidayTimePeriodFromSchedule(item, True)
            If Not surpressRefreshAndEvents Then
                RefreshSchedules(False)
            End If
            Dim newCount As Integer = Schedules.Count
            If Not surpressRefreshAndEvents Then
                OnPropertyChanged(HolidayTimePeriodsEventArgs)
                OnPropertyChanged(SchedulesEventArgs)
            End If
            RaiseEvent SchedulesChanged(Me, New TScheduleCountChangeEventArgs(oldCount, newCount))
        End If
        Return removed
    End Function
#End Region

#Region "Saving and Change Tracking"
    ''' <summary>
    ''' For a modified or new zone, rebuilds Schedules from the in-memory lists when the list has
    ''' been created, so the stored form matches the edits, runs the base pre-save and hands the row
    ''' to DAL.TimeZone.Add.
    ''' </summary>
    Friend Overrides Sub PreSave()
        If _wasModified OrElse IsNew Then
            If _schedules IsNot Nothing Then
                RefreshSchedules(True)
            End If
            MyBase.PreSave()
            DAL.TimeZone.Add(_row)
        End If
    End Sub

    ''' <summary>
    ''' Batch form: runs PreSave and adds the row to rows once, so the same row is not listed twice
    ''' when several zones share the list.
    ''' </summary>
    Friend Overloads Sub PreSave(rows As List(Of DataRow))
        If _wasModified OrElse IsNew Then
            PreSave()
            If Not rows.Contains(_row) Then
                rows.Add(_row)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes only the schedules, inside the caller's transaction, and only when the zone was
    ''' modified and its ScheduleList has been created.
    ''' </summary>
    Friend Sub SaveSchedules(transaction As DbTransaction)
        If _wasModified AndAlso _schedules IsNot Nothing Then
            Schedules.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Marks the zone for deletion: checks the Delete-TimeZones role, refuses the built-in zones,
    ''' discards pending edits, deletes the schedules, records a deletion audit entry and deletes
    ''' the row. Save writes the change later.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        ' TryCast yields Nothing for a principal that is not a ValvivioPrincipal, and the IsInRole
        ' call then throws NullReferenceException instead of SecurityException.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") Then
            Throw New System.Security.SecurityException()
        End If
        If Equals(_row.Item("ID"), DAL.TimeZone.AllDayTimeZoneID) OrElse Equals(_row.Item("ID"), DAL.TimeZone.NATimeZoneID) OrElse Equals(_row.Item("ID"), DAL.TimeZone.AlwaysTimeZoneID) Then
            Throw New InvalidOperationException("You are not permitted to delete the NA or 24hr schedules")
        End If
        ' RejectChanges runs before the audit entry is created because it discards pending audit
        ' transactions, which would otherwise include this new deletion record.
        RejectChanges()
        If _schedules IsNot Nothing Then
            _schedules.Delete()
        End If
        _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)(New Object() {Me}), Nothing, Nothing, "", "")
        DAL.TimeZone.Delete(_row)
        _wasModified = True
    End Sub

    ''' <summary>
    ''' Writes the zone inside the caller's transaction: role checks, a deleted-elsewhere check,
    ''' audit entries, then the row and finally its schedules. Nothing is committed in memory here;
    ''' AcceptChanges or RejectChanges must follow.
    ''' </summary>
    Friend Sub Save(transaction As DbTransaction)
        If WasModified OrElse IsNew Then
            If _row.RowState = DataRowState.Deleted AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") Then
                Throw New System.Security.SecurityException()
            End If
            If _row.RowState <> DataRowState.Deleted Then
                ' AndAlso binds tighter than OrElse, so this reads: an existing zone needs
                ' Edit-TimeZones and a new zone needs Add-TimeZones.
                If Not IsNew AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-TimeZones") OrElse IsNew AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("Add-TimeZones") Then
                    Throw New System.Security.SecurityException()
                End If
            End If
            ' Period edits leave the row Unchanged, so it is flagged Modified for the data layer
            ' to write it.
            If WasModified And _row.RowState = DataRowState.Unchanged Then
                _row.SetModified()
            End If
            ' A saved-audit entry from an earlier Save that was not accepted is rejected and
            ' replaced by the one built below.
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
                _savedSystemTransaction = Nothing
            End If
            ' When the data layer reports this ID as deleted, saving stops with ItemAlreadyDeleted
            ' before anything is written.
            If DAL.TimeZone.TimeZoneHasBeenDeleted(ID) Then
                Throw New ItemAlreadyDeleted(Utils.GetDataValidationResource("TimeZoneWasDeleted"))
            End If
            ' Edits to a referenced E-Plex zone are discarded: RejectChanges restores the stored
            ' row and periods, and the rest of Save goes on with those.
            If Me.Type = ScheduleTypes.EPlexSchedule AndAlso WasModified AndAlso IsReferenced() Then
                RejectChanges()
            End If
            ' The audit text is built after any rejection above and before PreSave, so its From/To
            ' comparison uses the snapshots taken at the last load or accept.
            Dim changeDetails As String = GetChangeDetails()
            If Not IsNew AndAlso _row.RowState <> DataRowState.Deleted Then
                _savedSystemTransaction = New SystemTransaction(SystemTransactionType.Updated, changeDetails, New List(Of Object)(New Object() {Me}), Nothing, "", Nothing)
            ElseIf _row.RowState <> DataRowState.Deleted Then
                _savedSystemTransaction = New SystemTransaction(SystemTransactionType.Added, changeDetails, New List(Of Object)(New Object() {Me}), Nothing, "", Nothing)
            End If
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Save(transaction)
            End If
            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If
            If _row.RowState <> DataRowState.Deleted Then
                ' A newly saved zone is added to ApplicationSettings.TimeZones unless the list
                ' already holds it.
                If IsNew AndAlso Not ApplicationSettings.TimeZones.Contains(Me) Then
                    ApplicationSettings.TimeZones.Add(Me)
                End If
                ' PreSave comes after the audit text, so Schedules is rebuilt from the current
                ' lists just before the row and schedules are written.
                PreSave()
            End If
            DAL.TimeZone.Save(_row, transaction)
            If _schedules IsNot Nothing Then
                _schedules.Save(transaction)
            End If
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(GlobalMessageEventArgs)
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(SchedulesEventArgs)
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(ReferencesEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
    End Sub

    ''' <summary>
    ''' Commits the row and schedules, clears history, settles both audit entries and rebuilds the
    ''' From snapshots from the now-committed Schedules, so the next audit text compares against
    ''' what was just saved. The row is accepted only when it has pending changes.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Not (_row.RowState = DataRowState.Unchanged Or _row.RowState = DataRowState.Detached) Then
            _row.AcceptChanges()
        End If
        Schedules.AcceptChanges()
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _originalTimePeriods.Clear()
        _originalHTimePeriods.Clear()
        _originalDefaultHolidayOffTimes.Clear()
        _originalDefaultOffTimes.Clear()
        For i As Integer = 0 To 2
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        For Each sched In Schedules
            If Not sched.IsDefaultOffSchedule Then
                For Each tp In sched.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        ' Copies are built from new TimeSpans so later edits to the live period do
                        ' not alter the snapshot; SortedList.Add throws ArgumentException if two
                        ' schedules hold periods with the same start.
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
                For Each tp In sched.GetTimeZoneHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            Else
                For Each tp In sched.GetDefaultOffTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
                For Each tp In sched.GetDefaultOffHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            End If
        Next
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Undoes everything since the last accept: schedules and row are rolled back, history and
    ''' audit entries dropped, and the period lists rebuilt from the reverted Schedules with change
    ''' notifications. A zone whose row ends up detached raises TimeZoneRejected and is not rebuilt.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        Dim reinitialize As Boolean = True
        _wasModified = False
        Schedules.RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()
                ' Rejecting an Added row detaches it, so this is the path for a new zone that was
                ' never accepted.
                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent TimeZoneRejected(Me)
                    reinitialize = False
                End If
            Else
                RaiseEvent TimeZoneRejected(Me)
                reinitialize = False
            End If
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If reinitialize Then
            InitializeTimePeriods()
            InitializeHolidayTimePeriods()
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' OriginalRowVersion is compared with the version passed in; when it is greater, each property
    ''' reports a change while IsRefreshing is True.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            IsRefreshing = True
            RaisePropertyChangedEvents()
            IsRefreshing = False
        End If
    End Sub

    ''' <summary>
    ''' Reloads the row through DAL.TimeZone.RefreshTimeZone, notifies when its version moved past
    ''' the one captured before the reload, refreshes the schedules and the reference names, then
    ''' restores or clears the modified flag according to keepChanges.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        IsRefreshing = True
        Dim previouslyModified As Boolean = _wasModified
        Dim originalVersion As Long = OriginalRowVersion
        DAL.TimeZone.RefreshTimeZone(ID, keepChanges, _wasModified)
        CheckForChanges(originalVersion)
        ' Any SchedulesChangedDuringRefresh raised here is handled by ReInitializeTimePeriods,
        ' which rebuilds the in-memory lists.
        Schedules.Refresh(keepChanges)
        If _references IsNot Nothing Then
            _references.Clear()
            Dim referenceNames = DAL.TimeZone.GetReferences(ID)
            For Each value In referenceNames
                _references.Add(value)
            Next
            OnPropertyChanged(ReferencesEventArgs)
        End If
        If keepChanges Then
            _wasModified = previouslyModified
        Else
            _wasModified = False
        End If
        IsRefreshing = False
    End Sub
#End Region

#Region "Schedule Queries"
    ''' <summary>
    ''' Counts stored periods overlapping item: weekly ones when holidayNumber is negative, else
    ''' those in that zero-based holiday list. The count spans SortedList positions from the first
    ''' to the last overlapping key, including any stored periods between them; when firstIndex is
    ''' past lastIndex it wraps through the list end, e.g. 5 entries with firstIndex 3 and lastIndex
    ''' 1 give 2 + 2 = 4. Equal indexes give 1, no overlap gives 0.
    ''' </summary>
    Public Function CheckTimePeriodOverlap(item As TimePeriod, Optional holidayNumber As Integer = -1) As Integer
        Dim overlapCount As Integer = 0
        Dim firstIndex As Integer = -1
        Dim lastIndex As Integer = -1
        Dim wrapsToStart As Boolean = False
        Dim periods As SortedList(Of TimeSpan, TimePeriod)
        If holidayNumber < 0 Then
            periods = _timeZoneTimePeriods
        Else
            periods = _holidayTimePeriods(holidayNumber)
        End If
        If periods.Keys.Count > 0 Then
            firstIndex = RetrieveFirstOverlappingKeyIndex(item, periods)
            If firstIndex < 0 AndAlso item.CrossesOverSaturday AndAlso item.EndTime >= periods.Keys(0) Then
                wrapsToStart = True
            End If
            If firstIndex >= 0 Or wrapsToStart Then
                lastIndex = RetrieveLastOverlappingKeyIndex(item, firstIndex, periods)
            End If
            If holidayNumber = -1 Then
                CheckIfItemOverlapsLastElement(item, False)
            End If
            Dim count As Integer = 0
            If firstIndex <> lastIndex Then
                If firstIndex >= 0 And lastIndex >= 0 Then
                    If firstIndex < lastIndex Then
                        For i As Integer = firstIndex To lastIndex
                            count += 1
                        Next
                    Else
                        For i As Integer = firstIndex To periods.Count - 1
                            count += 1
                        Next
                        For i As Integer = 0 To lastIndex
                            count += 1
                        Next
                    End If
                ElseIf lastIndex >= 0 Then
                    For i As Integer = 0 To lastIndex
                        count += 1
                    Next
                ElseIf firstIndex >= 0 Then
                    For i As Integer = 0 To firstIndex
                        count += 1
                    Next
                End If
                overlapCount = count
            ElseIf firstIndex = lastIndex AndAlso firstIndex >= 0 Then
                overlapCount = 1
            End If
        End If
        Return overlapCount
    End Function

    ''' <summary>
    ''' True when the current local time falls inside at least one weekly period, tested as a
    ''' zero-length period at Now.
    ''' </summary>
    Public Function ShouldBeOnInRegularHours() As Boolean
        Dim currentPeriod As New TimePeriod(Now.DayOfWeek, Now.TimeOfDay, Now.TimeOfDay, Now.DayOfWeek)
        Return CheckTimePeriodOverlap(currentPeriod, -1) > 0
    End Function

    ''' <summary>
    ''' holidayType is one-based, 1 to 3, and is converted to the zero-based holiday list; any other
    ''' value gives False.
    ''' </summary>
    Public Function ShouldBeOnInHolidayHours(holidayType As Integer) As Boolean
        Dim shouldBeOn As Boolean = False
        If holidayType >= 1 And holidayType <= 3 Then
            Dim currentPeriod As New TimePeriod(CType(holidayType - 1, DayOfWeek), Now.TimeOfDay, Now.TimeOfDay, CType(holidayType - 1, DayOfWeek))
            shouldBeOn = CheckTimePeriodOverlap(currentPeriod, holidayType - 1) > 0
        End If
        Return shouldBeOn
    End Function

    ''' <summary>
    ''' Returns the localized label for built-in zones, as Name does.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' A new zone is never looked up; an existing one asks the data layer whether its ID has been
    ''' deleted.
    ''' </summary>
    Public Function WasDeleted() As Boolean
        Dim deleted As Boolean = False
        If Not IsNew Then
            deleted = DAL.TimeZone.TimeZoneHasBeenDeleted(ID)
        End If
        Return deleted
    End Function

    ''' <summary>
    ''' Replaces this zone's schedules with copies of those in slist, each a new Schedule owned by
    ''' this zone and filled through CopyFrom, then rebuilds the period lists from them. The refresh
    ''' handler is attached only when the list is created here, so repeated calls do not subscribe
    ''' twice.
    ''' </summary>
    Friend Sub SetSchedules(slist As ScheduleList)
        If _schedules Is Nothing Then
            _schedules = New ScheduleList(Me)
            AddHandler _schedules.SchedulesChangedDuringRefresh, AddressOf ReInitializeTimePeriods
        Else
            _schedules.Clear()
        End If
        For Each sourceSchedule In slist
            Dim scheduleCopy As New Schedule(Me)
            scheduleCopy.CopyFrom(sourceSchedule)
            _schedules.Add(scheduleCopy)
        Next
        InitializeTimePeriods()
        InitializeHolidayTimePeriods()
    End Sub

    ''' <summary>
    ''' Ignores this instance and asks the data layer about the ID passed in.
    ''' </summary>
    Public Function HasFirstPersonIn(timeZoneID As Guid) As Boolean
        Return DAL.TimeZone.HasFirstPersonIn(timeZoneID)
    End Function

    ''' <summary>
    ''' Orders zones by Name with String.Compare, which is culture-sensitive and case-sensitive;
    ''' Nothing sorts before any zone, and a non-TimeZone argument throws ArgumentException.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If obj Is Nothing Then
            Return 1
        End If
        Dim otherTimeZone As TimeZone = TryCast(obj, TimeZone)
        If otherTimeZone IsNot Nothing Then
            Return String.Compare(Me.Name, otherTimeZone.Name)
        Else
            Throw New ArgumentException("Object is not a schedule")
        End If
    End Function

    ''' <summary>
    ''' Builds one fixed BEST interval for the all-day zone: 00:01 to 23:59 on Monday to Saturday
    ''' and the three holidays. Only hour and minute of the DateTime values matter; the date is
    ''' January 1 of the current year.
    ''' </summary>
    Public Shared Function Get24HourBestTimeZoneIntervals() As List(Of BestTimeInterval)
        Dim intervals As New List(Of BestTimeInterval)
        Dim allDayPeriods As List(Of TimePeriod) = AllDay.TimeZoneTimePeriods
        Dim allDayHolidayPeriods As List(Of List(Of TimePeriod)) = AllDay.HolidayTimePeriods
        Dim allDayPeriod As New TimePeriod(DayOfWeek.Monday, New TimeSpan(0, 1, 0), New TimeSpan(23, 59, 0))
        Dim interval As New BestTimeInterval
        interval.StartTime = New DateTime(Now.Year, 1, 1, allDayPeriod.StartTime.Hours, allDayPeriod.StartTime.Minutes, 0)
        interval.EndTime = New DateTime(Now.Year, 1, 1, allDayPeriod.EndTime.Hours, allDayPeriod.EndTime.Minutes, 0)
        interval.OccursMonday = True
        interval.OccursTuesday = True
        interval.OccursWednesday = True
        interval.OccursThursday = True
        interval.OccursFriday = True
        interval.OccursSaturday = True
        interval.Holiday1 = True
        interval.Holiday2 = True
        interval.Holiday3 = True
        intervals.Add(interval)
        Return intervals
    End Function

    ''' <summary>
    ''' Groups periods into BEST intervals: each distinct pair of start and end hour:minute becomes
    ''' one interval, with a day flag for each weekly period and a holiday flag for each holiday
    ''' period sharing that pair. Example: Monday and Wednesday 08:00-17:00 plus Friday 08:00-12:00
    ''' give two intervals. Seconds and day parts are ignored.
    ''' </summary>
    Public Function GetBestTimeIntervals() As List(Of BestTimeInterval)
        Dim intervals As New List(Of BestTimeInterval)
        For Each tp In TimeZoneTimePeriods
            Dim interval As BestTimeInterval = intervals.FirstOrDefault(Function(x) x.StartTime.Hour = tp.StartTime.Hours AndAlso x.StartTime.Minute = tp.StartTime.Minutes AndAlso x.EndTime.Hour = tp.EndTime.Hours AndAlso x.EndTime.Minute = tp.EndTime.Minutes)
            If interval Is Nothing Then
                interval = New BestTimeInterval
                interval.StartTime = New DateTime(Now.Year, 1, 1, tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                interval.EndTime = New DateTime(Now.Year, 1, 1, tp.EndTime.Hours, tp.EndTime.Minutes, 0)
                intervals.Add(interval)
            End If
            Select Case tp.Day
                Case DayOfWeek.Monday
                    interval.OccursMonday = True
                Case DayOfWeek.Tuesday
                    interval.OccursTuesday = True
                Case DayOfWeek.Wednesday
                    interval.OccursWednesday = True
                Case DayOfWeek.Thursday
                    interval.OccursThursday = True
                Case DayOfWeek.Friday
                    interval.OccursFriday = True
                Case DayOfWeek.Saturday
                    interval.OccursSaturday = True
                Case DayOfWeek.Sunday
                    interval.OccursSunday = True
            End Select
        Next
        For holidayIndex As Integer = 0 To HolidayTimePeriods.Count - 1
            For Each tp In HolidayTimePeriods(holidayIndex)
                Dim interval As BestTimeInterval = intervals.FirstOrDefault(Function(x) x.StartTime.Hour = tp.StartTime.Hours AndAlso x.StartTime.Minute = tp.StartTime.Minutes AndAlso x.EndTime.Hour = tp.EndTime.Hours AndAlso x.EndTime.Minute = tp.EndTime.Minutes)
                If interval Is Nothing Then
                    interval = New BestTimeInterval
                    interval.StartTime = New DateTime(Now.Year, 1, 1, tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                    interval.EndTime = New DateTime(Now.Year, 1, 1, tp.EndTime.Hours, tp.EndTime.Minutes, 0)
                    intervals.Add(interval)
                End If
                Select Case holidayIndex
                    Case 0
                        interval.Holiday1 = True
                    Case 1
                        interval.Holiday2 = True
                    Case 2
                        interval.Holiday3 = True
                End Select
            Next
        Next
        Return intervals
    End Function

    ''' <summary>
    ''' Same grouping with proposedNewTimePeriod added to the weekly periods and to each holiday
    ''' list; the count of the result is what the six-interval BEST limit is checked against. In the
    ''' holiday pass the proposal only sets holiday flags on the interval the weekly pass already
    ''' made for it.
    ''' </summary>
    Public Function GetBestTimeIntervals(proposedNewTimePeriod As TimePeriod) As List(Of BestTimeInterval)
        Dim intervals As New List(Of BestTimeInterval)
        Dim regularPeriods As New List(Of TimePeriod)(TimeZoneTimePeriods)
        regularPeriods.Add(proposedNewTimePeriod)
        For Each tp In regularPeriods
            Dim interval As BestTimeInterval = intervals.FirstOrDefault(Function(x) x.StartTime.Hour = tp.StartTime.Hours AndAlso x.StartTime.Minute = tp.StartTime.Minutes AndAlso x.EndTime.Hour = tp.EndTime.Hours AndAlso x.EndTime.Minute = tp.EndTime.Minutes)
            If interval Is Nothing Then
                interval = New BestTimeInterval
                interval.StartTime = New DateTime(Now.Year, 1, 1, tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                interval.EndTime = New DateTime(Now.Year, 1, 1, tp.EndTime.Hours, tp.EndTime.Minutes, 0)
                intervals.Add(interval)
            End If
            Select Case tp.Day
                Case DayOfWeek.Monday
                    interval.OccursMonday = True
                Case DayOfWeek.Tuesday
                    interval.OccursTuesday = True
                Case DayOfWeek.Wednesday
                    interval.OccursWednesday = True
                Case DayOfWeek.Thursday
                    interval.OccursThursday = True
                Case DayOfWeek.Friday
                    interval.OccursFriday = True
                Case DayOfWeek.Saturday
                    interval.OccursSaturday = True
                Case DayOfWeek.Sunday
                    interval.OccursSunday = True
            End Select
        Next
        For holidayIndex As Integer = 0 To HolidayTimePeriods.Count - 1
            Dim holidayPeriods As New List(Of TimePeriod)(HolidayTimePeriods(holidayIndex))
            holidayPeriods.Add(proposedNewTimePeriod)
            For Each tp In holidayPeriods
                Dim interval As BestTimeInterval = intervals.FirstOrDefault(Function(x) x.StartTime.Hour = tp.StartTime.Hours AndAlso x.StartTime.Minute = tp.StartTime.Minutes AndAlso x.EndTime.Hour = tp.EndTime.Hours AndAlso x.EndTime.Minute = tp.EndTime.Minutes)
                If interval Is Nothing Then
                    interval = New BestTimeInterval
                    interval.StartTime = New DateTime(Now.Year, 1, 1, tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                    interval.EndTime = New DateTime(Now.Year, 1, 1, tp.EndTime.Hours, tp.EndTime.Minutes, 0)
                    intervals.Add(interval)
                End If
                Select Case holidayIndex
                    Case 0
                        interval.Holiday1 = True
                    Case 1
                        interval.Holiday2 = True
                    Case 2
                        interval.Holiday3 = True
                End Select
            Next
        Next
        Return intervals
    End Function
#End Region

#Region "Private Event Handlers"

    Private Sub TimePeriodStartTimePropertyChanged(sender As Object, e As TTimePeriodChangedEventArgs)
        Dim item As TimePeriod = CType(sender, TimePeriod)

        If item.StartTime <> e.OldValue And _timeZoneTimePeriods.ContainsKey(e.OldValue) Then
            Dim removeTP As New TimePeriod(CType(e.OldValue.Days, DayOfWeek), e.OldValue, item.EndTime, item.EndDay)
            RemoveTimePeriod(removeTP)
            AddTimePeriod(item)
        End If
    End Sub

    Private Sub TimePeriodEndTimePropertyChanged(sender As Object, e As TTimePeriodChangedEventArgs)
        Dim item As TimePeriod = CType(sender, TimePeriod)
        ' The following code is done to ensure the correct End Date gets set when the end time changes
        Dim removeTP As New TimePeriod(item.Day, New TimeSpan(item.StartTime.Hours, item.StartTime.Minutes, item.StartTime.Seconds),
                                       New TimeSpan(item.EndTime.Hours, item.EndTime.Minutes, item.EndTime.Seconds), item.EndDay)
        Me.TimePeriodReset(item, New TTimePeriodResetEventArgs(removeTP))
    End Sub

    Private Sub TimePeriodDeleting(ByVal sender As Object, ByVal e As EventArgs)
        ' The following check prevents infinite recursion calls when responding to a TimePeriodDeleting event for this period in the timezone schedule because
        ' the RemoveTimePeriod method raises the TimePeriodDeleting event for the sender.
        If _timeZoneTimePeriods.ContainsKey(CType(sender, TimePeriod).StartTime) Then
            RemoveTimePeriod(CType(sender, TimePeriod))

            OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Handles a reset of a stored weekly period: for E-Plex and BEST zones the replacement must
    ''' stay on one day with start not after end; the old period is removed quietly and the new one
    ''' added as Resized, so for E-Plex it sets the times of the other periods. On a
    ''' ValidationException the old period is re-added under its start key and Schedules rebuilt
    ''' before rethrowing.
    ''' </summary>
    Private Sub TimePeriodReset(ByVal sender As Object, ByVal e As TTimePeriodResetEventArgs)
        Dim item As TimePeriod = CType(sender, TimePeriod)
        Dim newValue As TimePeriod = e.NewValue
        ' Periods no longer stored under their current start key are ignored.
        If _timeZoneTimePeriods.ContainsKey(item.StartTime) Then
            If Me.Type = ScheduleTypes.BestSchedule Or Me.Type = ScheduleTypes.EPlexSchedule Then
                ' Throw Validation Exception Here if it is an EPlexSchedule type
                If newValue.Day = newValue.EndDay AndAlso newValue.StartTime <= newValue.EndTime Then

                Else
                    Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
                End If
            End If
            RemoveTimePeriod(item, True)
            Try
                AddTimePeriod(e.NewValue, True, True)
            Catch ex As ValidationException
                _timeZoneTimePeriods.Add(item.StartTime, item)
                Me.RefreshSchedules()
                Throw
            End Try
            Me.RefreshSchedules()
        End If
    End Sub

    ''' <summary>
    ''' Holiday counterpart of TimePeriodReset: the old period's list is chosen by item.Day, and the
    ''' new value goes to the holiday list named by its own Day, passed as the zero-based holiday
    ''' number.
    ''' </summary>
    Private Sub HolidayTimePeriodReset(ByVal sender As Object, ByVal e As TTimePeriodResetEventArgs)
        Dim item As TimePeriod = CType(sender, TimePeriod)
        Dim newValue As TimePeriod = e.NewValue
        If _holidayTimePeriods(CInt(item.Day)).ContainsKey(item.StartTime) Then
            If Me.Type = ScheduleTypes.BestSchedule Or Me.Type = ScheduleTypes.EPlexSchedule Then
                ' Throw Validation Exception Here if it is an EPlexSchedule type
                If newValue.Day = newValue.EndDay AndAlso newValue.StartTime <= newValue.EndTime Then

                Else
                    Throw New ValidationException(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"))
                End If
            End If
            RemoveHolidayTimePeriod(item, True)
            AddHolidayTimePeriod(e.NewValue, CInt(e.NewValue.Day), True)
            Me.RefreshSchedules()
        End If
    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Merges two overlapping periods into a new TimePeriod whose Day and EndDay come from the day
    ''' parts of the chosen start and end. A period counts as spanning when its Day differs from its
    ''' EndDay or it is flagged CrossesOverSaturday; the branch used depends on whether neither, one
    ''' or both span.
    ''' </summary>
    Private Function ResolveOverlap(tpA As TimePeriod, tpB As TimePeriod) As TimePeriod
        Dim startTime, endTime As TimeSpan
        Dim spanning As TimePeriod = Nothing
        Dim otherSpanning As TimePeriod = Nothing
        If tpA.Day <> tpA.EndDay OrElse tpA.CrossesOverSaturday Then
            spanning = tpA
            If tpB.Day <> tpB.EndDay OrElse tpB.CrossesOverSaturday Then
                otherSpanning = tpB
            End If
        ElseIf tpB.Day <> tpB.EndDay OrElse tpB.CrossesOverSaturday Then
            spanning = tpB
        End If
        If spanning Is Nothing Then
            If tpA IsNot Nothing AndAlso tpB IsNot Nothing Then
                ' Neither spans: earlier start and later end, e.g. Monday 08:00-12:00 and
                ' 10:00-14:00 give Monday 08:00-14:00.
                startTime = If(tpA.StartTime < tpB.StartTime, tpA.StartTime, tpB.StartTime)
                endTime = If(tpA.EndTime > tpB.EndTime, tpA.EndTime, tpB.EndTime)
            End If
        ElseIf otherSpanning Is Nothing Then
            Dim sameDay As TimePeriod = Nothing
            If tpA.Day = tpA.EndDay AndAlso Not tpA.CrossesOverSaturday Then
                sameDay = tpA
            ElseIf tpB.Day = tpB.EndDay AndAlso Not tpB.CrossesOverSaturday Then
                sameDay = tpB
            End If
            ' One spans days: the single-day period extends the start when it lies on the spanning
            ' period's first day, the end when it lies on its last day, and otherwise the spanning
            ' period is kept as is. Example: Monday 22:00 to Tuesday 06:00 with Tuesday
            ' 05:00-09:00 gives Monday 22:00 to Tuesday 09:00.
            If spanning.Day <> spanning.EndDay Then
                If sameDay.Day = spanning.Day Then
                    startTime = If(sameDay.StartTime < spanning.StartTime, sameDay.StartTime, spanning.StartTime)
                    endTime = spanning.EndTime
                ElseIf sameDay.Day = spanning.EndDay Then
                    endTime = If(sameDay.EndTime > spanning.EndTime, sameDay.EndTime, spanning.EndTime)
                    startTime = spanning.StartTime
                Else
                    startTime = spanning.StartTime
                    endTime = spanning.EndTime
                End If
            Else
                ' For a flagged period whose Day equals its EndDay, the end is widened when the
                ' other period starts at or before the flagged end, and the start is widened when
                ' the other ends at or after the flagged start.
                endTime = spanning.EndTime
                If sameDay.StartTime <= spanning.EndTime Then
                    endTime = If(sameDay.EndTime > spanning.EndTime, sameDay.EndTime, spanning.EndTime)
                    startTime = spanning.StartTime
                End If
                If sameDay.EndTime >= spanning.StartTime Then
                    startTime = If(sameDay.StartTime < spanning.StartTime, sameDay.StartTime, spanning.StartTime)
                End If
            End If
            ' A start exactly at midnight of its day is replaced by the single-day period's start,
            ' or failing that the spanning period's start, whichever is not itself midnight of its
            ' day; the end is handled the same way below.
            If startTime = New TimeSpan(startTime.Days, 0, 0, 0) Then
                If sameDay.StartTime <> New TimeSpan(CInt(sameDay.Day), 0, 0, 0) Then
                    startTime = sameDay.StartTime
                ElseIf spanning.StartTime <> New TimeSpan(CInt(spanning.Day), 0, 0, 0) Then
                    startTime = spanning.StartTime
                End If
            End If
            If endTime = New TimeSpan(endTime.Days, 0, 0, 0) Then
                If sameDay.EndTime <> New TimeSpan(CInt(sameDay.EndDay), 0, 0, 0) Then
                    endTime = sameDay.EndTime
                ElseIf spanning.EndTime <> New TimeSpan(CInt(spanning.EndDay), 0, 0, 0) Then
                    endTime = spanning.EndTime
                End If
            End If
        Else
            ' Both span: which period supplies the start and end depends on whether each runs
            ' forward within the week (Day before EndDay) or not.
            If spanning.Day < spanning.EndDay Then
                If otherSpanning.Day < otherSpanning.EndDay Then
                    startTime = If(otherSpanning.StartTime < spanning.StartTime, otherSpanning.StartTime, spanning.StartTime)
                    endTime = If(otherSpanning.EndTime > spanning.EndTime, otherSpanning.EndTime, spanning.EndTime)
                ElseIf spanning.EndTime >= otherSpanning.StartTime And spanning.StartTime > otherSpanning.EndTime Then
                    startTime = If(spanning.StartTime < otherSpanning.StartTime, spanning.StartTime, otherSpanning.StartTime)
                    endTime = otherSpanning.EndTime
                Else
                    startTime = otherSpanning.StartTime
                    endTime = If(spanning.EndTime > otherSpanning.EndTime, spanning.EndTime, otherSpanning.EndTime)
                End If
            ElseIf otherSpanning.Day < otherSpanning.EndDay Then
                If otherSpanning.EndTime >= spanning.StartTime Then
                    startTime = If(spanning.StartTime < otherSpanning.StartTime, spanning.StartTime, otherSpanning.StartTime)
                    endTime = spanning.EndTime
                Else
                    startTime = spanning.StartTime
                    endTime = If(spanning.EndTime > otherSpanning.EndTime, spanning.EndTime, otherSpanning.EndTime)
                End If
            Else
                startTime = If(otherSpanning.StartTime < spanning.StartTime, otherSpanning.StartTime, spanning.StartTime)
                endTime = If(otherSpanning.EndTime > spanning.EndTime, otherSpanning.EndTime, spanning.EndTime)
            End If
            ' Same midnight replacement for the two-spanning case; here the other period's start
            ' is used only when its day part is after the result's end day.
            If startTime = New TimeSpan(startTime.Days, 0, 0, 0) Then
                If otherSpanning.StartTime <> New TimeSpan(CInt(otherSpanning.Day), 0, 0, 0) AndAlso otherSpanning.StartTime.Days > endTime.Days Then
                    startTime = otherSpanning.StartTime
                ElseIf spanning.StartTime <> New TimeSpan(CInt(spanning.Day), 0, 0, 0) Then
                    startTime = spanning.StartTime
                End If
            End If
            If endTime = New TimeSpan(endTime.Days, 0, 0, 0) Then
                If otherSpanning.EndTime <> New TimeSpan(CInt(otherSpanning.EndDay), 0, 0, 0) Then
                    endTime = otherSpanning.EndTime
                ElseIf spanning.EndTime <> New TimeSpan(CInt(spanning.EndDay), 0, 0, 0) Then
                    endTime = spanning.EndTime
                End If
            End If
        End If
        Return New TimePeriod(CType(startTime.Days, DayOfWeek), startTime, endTime, CType(endTime.Days, DayOfWeek))
    End Function

    ''' <summary>
    ''' Position in periodList of the smallest overlapping key, or -1 when nothing overlaps.
    ''' </summary>
    Private Function RetrieveFirstOverlappingKeyIndex(item As TimePeriod, periodList As SortedList(Of TimeSpan, TimePeriod)) As Integer
        Dim overlappingKeys As List(Of TimeSpan) = RetrieveOverlappingItems(item, periodList)
        overlappingKeys.Sort()
        If overlappingKeys.Count > 0 Then
            Return periodList.IndexOfKey(overlappingKeys(0))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Position of the last overlapping key in query order, which follows the SortedList's key
    ''' order, so it is the largest overlapping key; -1 when nothing overlaps.
    ''' </summary>
    Private Function RetrieveLastOverlappingKeyIndex(item As TimePeriod, firstOverlappingItemIndex As Integer, periodList As SortedList(Of TimeSpan, TimePeriod)) As Integer
        Dim overlappingKeys As List(Of TimeSpan) = RetrieveOverlappingItems(item, periodList)
        If overlappingKeys.Count > 0 Then
            Return periodList.IndexOfKey(overlappingKeys(overlappingKeys.Count - 1))
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns start keys of stored periods overlapping item. For two unflagged periods the test is
    ''' inclusive, so touching ends count: item overlaps when it starts no later than the stored end
    ''' and either starts at or after the stored start or ends at or after it. With exactly one side
    ''' flagged CrossesOverSaturday, the unflagged period matches when it reaches the flagged one's
    ''' start or end; two flagged periods overlap unconditionally.
    ''' </summary>
    Private Function RetrieveOverlappingItems(item As TimePeriod, periodList As SortedList(Of TimeSpan, TimePeriod)) As List(Of TimeSpan)
        Dim overlappingStartTimes As IEnumerable(Of TimeSpan) = From currentItem In periodList.Values
                                                                Where (Not item.CrossesOverSaturday AndAlso Not currentItem.CrossesOverSaturday AndAlso Not item.StartTime > currentItem.EndTime AndAlso Not (item.StartTime < currentItem.StartTime AndAlso item.EndTime < currentItem.StartTime)) OrElse
                                                                      (Not item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday AndAlso item.Day = currentItem.Day AndAlso (item.StartTime <= currentItem.StartTime And item.EndTime >= currentItem.StartTime)) OrElse
                                                                      (Not item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday AndAlso (currentItem.StartTime <= item.EndTime OrElse currentItem.EndTime >= item.StartTime OrElse item.EndTime > currentItem.StartTime)) OrElse
                                                                      (item.CrossesOverSaturday AndAlso Not currentItem.CrossesOverSaturday AndAlso (item.StartTime <= currentItem.EndTime OrElse item.EndTime >= currentItem.StartTime OrElse currentItem.EndTime > item.StartTime)) OrElse
                                                                      (item.CrossesOverSaturday AndAlso currentItem.CrossesOverSaturday)
                                                                Select currentItem.StartTime
        If overlappingStartTimes Is Nothing Then
            Return New List(Of TimeSpan)
        End If
        Return overlappingStartTimes.ToList()
    End Function

    ''' <summary>
    ''' Adds one period to the stored schedules; RefreshSchedules passes True so it can send its
    ''' notifications once at the end.
    ''' </summary>
    Private Sub AddTimePeriodToSchedule(timePeriodToAdd As TimePeriod, surpressEventRaising As Boolean)
        Schedules.AddTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    Private Function RemoveTimePeriodFromSchedule(oldTimePeriod As TimePeriod) As Boolean
        Return RemoveTimePeriodFromSchedule(oldTimePeriod, False)
    End Function

    ''' <summary>
    ''' When ScheduleList cannot find the period, Schedules is rebuilt from the in-memory lists
    ''' instead, unless surpressRefresh is set, so the stored form still matches the lists.
    ''' </summary>
    Private Function RemoveTimePeriodFromSchedule(oldTimePeriod As TimePeriod, surpressRefresh As Boolean) As Boolean
        Dim removed As Boolean = Schedules.RemoveTimePeriodFromSchedule(oldTimePeriod)
        If Not removed AndAlso Not surpressRefresh Then
            RefreshSchedules(True)
        End If
        Return removed
    End Function

    Private Sub AddHolidayTimePeriodToSchedule(timePeriodToAdd As TimePeriod, surpressEventRaising As Boolean)
        Schedules.AddHolidayTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    Private Sub AddDefaultOffTimePeriodToSchedule(timePeriodToAdd As TimePeriod, surpressEventRaising As Boolean)
        Schedules.AddDefaultOffTimePeriodToSchedule(timePeriodToAdd)
        If Not surpressEventRaising Then
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' The holiday index is taken from the period's Day, which holds the zero-based holiday number.
    ''' </summary>
    Private Sub AddDefaultOffHolidayTimePeriodToSchedule(timePeriodToAdd As TimePeriod, surpressEventRaising As Boolean)
        Schedules.AddHolidayDefaultOffTimePeriodToSchedule(CInt(timePeriodToAdd.Day), timePeriodToAdd)
        If Not surpressEventRaising Then
            OnPropertyChanged(SchedulesEventArgs)
        End If
    End Sub

    Private Function RemoveHolidayTimePeriodFromSchedule(oldTimePeriod As TimePeriod, surpressEventRaising As Boolean) As Boolean
        Dim removed As Boolean = Schedules.RemoveHolidayTimePeriodFromSchedule(oldTimePeriod)
        If Not surpressEventRaising Then
            OnPropertyChanged(SchedulesEventArgs)
        End If
        Return removed
    End Function

    ''' <summary>
    ''' Each call adds another subscription, and RemoveHandler in the Initialize methods removes one
    ''' subscription per call.
    ''' </summary>
    Private Sub ApplyEventHandlersToTimePeriod(ByVal item As TimePeriod)
        AddHandler item.TimePeriodReset, AddressOf Me.TimePeriodReset
    End Sub

    Private Sub ApplyEventHandlersToHolidayTimePeriod(ByVal item As TimePeriod)
        AddHandler item.TimePeriodReset, AddressOf Me.HolidayTimePeriodReset
    End Sub

    ''' <summary>
    ''' Checks item against the stored period with the highest key, and only when that period is
    ''' flagged CrossesOverSaturday; with shouldResolveOverlap True an overlap is merged and
    ''' replaces both in the list and in Schedules. It expects at least one stored period, since
    ''' indexing Keys(Count - 1) on an empty list throws.
    ''' </summary>
    Private Function CheckIfItemOverlapsLastElement(item As TimePeriod, Optional shouldResolveOverlap As Boolean = True) As Boolean
        Dim overlaps As Boolean
        Dim lastElement As TimePeriod = _timeZoneTimePeriods(_timeZoneTimePeriods.Keys(_timeZoneTimePeriods.Keys.Count - 1))
        If lastElement.CrossesOverSaturday Then
            If item.CrossesOverSaturday Then
                If shouldResolveOverlap Then
                    Dim resolved As TimePeriod = ResolveOverlap(item, lastElement)
                    ResolveLastItemOverlap(lastElement, item, resolved)
                End If
                overlaps = True
            ElseIf lastElement.Day <> lastElement.EndDay Then
                Dim dayIndex As Integer = CInt(lastElement.Day)
                Dim endDayIndex As Integer = CInt(lastElement.EndDay)
                ' Walks the days the last period covers, from its Day up to but excluding its
                ' EndDay, wrapping from Saturday (6) to Sunday (0). Example: Friday 20:00 to
                ' Monday 02:00 visits 5, 6, 0; a Sunday item overlaps, a Friday item only if it
                ' ends at or after 20:00, and a Monday item is caught after the loop when it
                ' starts by 02:00.
                Do While dayIndex <> endDayIndex
                    If CInt(item.Day) = dayIndex Or CInt(item.EndDay) = dayIndex Then
                        If dayIndex <> CInt(lastElement.Day) OrElse (dayIndex = CInt(lastElement.Day) AndAlso item.EndTime >= lastElement.StartTime) Then
                            If shouldResolveOverlap Then
                                Dim resolved As TimePeriod = ResolveOverlap(item, lastElement)
                                ResolveLastItemOverlap(lastElement, item, resolved)
                            End If
                            overlaps = True
                        End If
                        Exit Do
                    End If
                    dayIndex = If(dayIndex = 6, 0, dayIndex + 1)
                Loop
                If Not overlaps AndAlso item.Day = lastElement.EndDay AndAlso item.StartTime <= lastElement.EndTime Then
                    If shouldResolveOverlap Then
                        Dim resolved As TimePeriod = ResolveOverlap(item, lastElement)
                        ResolveLastItemOverlap(lastElement, item, resolved)
                    End If
                    overlaps = True
                End If
            ElseIf item.Day <> lastElement.EndDay OrElse (item.StartTime <= lastElement.EndTime Or item.EndTime >= lastElement.StartTime) Then
                If shouldResolveOverlap Then
                    Dim resolved As TimePeriod = ResolveOverlap(item, lastElement)
                    ResolveLastItemOverlap(lastElement, item, resolved)
                End If
                overlaps = True
            End If
        End If
        Return overlaps
    End Function

    ''' <summary>
    ''' Replaces lastElement, and item if it is already stored, with the merged period in both
    ''' Schedules and the sorted list, then adds the merged period to Schedules with a change
    ''' notification.
    ''' </summary>
    Private Sub ResolveLastItemOverlap(lastElement As TimePeriod, item As TimePeriod, resolvedTP As TimePeriod)
        RemoveTimePeriodFromSchedule(lastElement)
        _timeZoneTimePeriods.Remove(lastElement.StartTime)
        If _timeZoneTimePeriods.ContainsKey(item.StartTime) Then
            RemoveTimePeriodFromSchedule(item)
            _timeZoneTimePeriods.Remove(item.StartTime)
        End If
        _timeZoneTimePeriods.Add(resolvedTP.StartTime, resolvedTP)
        AddTimePeriodToSchedule(resolvedTP, False)
    End Sub

    ''' <summary>
    ''' Rebuilds the weekly periods, default off times and their snapshots from Schedules without
    ''' raising notifications. Handlers on the previous periods are removed before the list is
    ''' cleared. Only the first period per start key is kept, so a start time repeated across
    ''' schedules is dropped.
    ''' </summary>
    Private Sub InitializeTimePeriods()
        If _timePeriods IsNot Nothing Then
            For Each key In _timePeriods.Keys
                RemoveHandler _timePeriods(key).TimePeriodReset, AddressOf TimePeriodReset
            Next
            _timePeriods.Clear()
        Else
            _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        If _defaultOffTimes IsNot Nothing Then
            _defaultOffTimes.Clear()
        Else
            _defaultOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        End If
        If _originalDefaultOffTimes IsNot Nothing Then
            _originalDefaultOffTimes.Clear()
        Else
            _originalDefaultOffTimes = New List(Of TimePeriod)
        End If
        If _originalTimePeriods IsNot Nothing Then
            _originalTimePeriods.Clear()
        Else
            _originalTimePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        ' Default-off schedules supply default off times and the other schedules supply weekly
        ' periods; periods for which TimePeriod.IsZero is True are skipped.
        For Each sched In Schedules
            If Not sched.IsDefaultOffSchedule Then
                For Each tp In sched.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) AndAlso Not _timePeriods.ContainsKey(tp.StartTime) Then
                        _timePeriods.Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf TimePeriodReset
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            Else
                For Each tp In sched.GetDefaultOffTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultOffTimes.Add(tp)
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Holiday counterpart of InitializeTimePeriods: rebuilds the three holiday lists, the holiday
    ''' default off times and their snapshots from Schedules, placing each period in the list named
    ''' by its Day.
    ''' </summary>
    Private Sub InitializeHolidayTimePeriods()
        If _hTimePeriods IsNot Nothing Then
            ' Using the _holidayTimePeriods accessor here does not recurse, because _hTimePeriods
            ' was just checked to be non-null.
            For i As Integer = 0 To _holidayTimePeriods.Count - 1
                For Each key In _holidayTimePeriods(i).Keys
                    RemoveHandler _holidayTimePeriods(i)(key).TimePeriodReset, AddressOf HolidayTimePeriodReset
                Next
            Next
            _hTimePeriods.Clear()
        Else
            _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If
        If _originalHTimePeriods IsNot Nothing Then
            _originalHTimePeriods.Clear()
        Else
            _originalHTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If
        If _defaultHolidayOffTimes IsNot Nothing Then
            _defaultHolidayOffTimes.Clear()
        Else
            _defaultHolidayOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        End If
        _originalDefaultHolidayOffTimes.Clear()
        For i As Integer = 0 To 2
            _hTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        For Each sched In Schedules
            If Not sched.IsDefaultOffSchedule Then
                For Each tp In sched.GetTimeZoneHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) AndAlso Not _hTimePeriods(CInt(tp.Day)).ContainsKey(tp.StartTime) Then
                        _hTimePeriods(CInt(tp.Day)).Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf HolidayTimePeriodReset
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            Else
                For Each tp In sched.GetDefaultOffHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultHolidayOffTimes.Add(tp)
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handler for SchedulesChangedDuringRefresh: rebuilds all four collections and their snapshots
    ''' from Schedules in one pass, then raises change notifications. Unlike the Initialize methods
    ''' it has no first-wins guard, so a start key repeated across schedules makes SortedList.Add
    ''' throw ArgumentException.
    ''' </summary>
    Private Sub ReInitializeTimePeriods()
        If _timePeriods IsNot Nothing Then
            For Each key In _timePeriods.Keys
                RemoveHandler _timePeriods(key).TimePeriodReset, AddressOf TimePeriodReset
            Next
        Else
            _timePeriods = New SortedList(Of TimeSpan, TimePeriod)
        End If
        If _hTimePeriods IsNot Nothing Then
            For i As Integer = 0 To _holidayTimePeriods.Count - 1
                For Each key In _holidayTimePeriods(i).Keys
                    RemoveHandler _holidayTimePeriods(i)(key).TimePeriodReset, AddressOf HolidayTimePeriodReset
                Next
            Next
        Else
            _hTimePeriods = New List(Of SortedList(Of TimeSpan, TimePeriod))
        End If
        If _defaultOffTimes IsNot Nothing Then
            _defaultOffTimes.Clear()
        Else
            _defaultOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        End If
        If _defaultHolidayOffTimes IsNot Nothing Then
            _defaultHolidayOffTimes.Clear()
        Else
            _defaultHolidayOffTimes = New ObjectModel.ObservableCollection(Of TimePeriod)
        End If
        ' Clearing comes after the handler loops above, which enumerate the same lists.
        _timePeriods.Clear()
        _originalTimePeriods.Clear()
        _originalDefaultOffTimes.Clear()
        _originalDefaultHolidayOffTimes.Clear()
        _holidayTimePeriods.Clear()
        _originalHTimePeriods.Clear()
        For i As Integer = 0 To 2
            _hTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
            _originalHTimePeriods.Add(New SortedList(Of TimeSpan, TimePeriod))
        Next
        For Each sched In Schedules
            If Not sched.IsDefaultOffSchedule Then
                For Each tp In sched.GetTimeZoneTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _timePeriods.Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf TimePeriodReset
                        _originalTimePeriods.Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
                For Each tp In sched.GetTimeZoneHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _holidayTimePeriods(CInt(tp.Day)).Add(tp.StartTime, tp)
                        AddHandler tp.TimePeriodReset, AddressOf HolidayTimePeriodReset
                        _originalHTimePeriods(CInt(tp.Day)).Add(tp.StartTime, New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            Else
                For Each tp In sched.GetDefaultOffTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultOffTimes.Add(tp)
                        _originalDefaultOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
                For Each tp In sched.GetDefaultOffHolidayTimePeriods()
                    If Not TimePeriod.IsZero(tp) Then
                        _defaultHolidayOffTimes.Add(tp)
                        _originalDefaultHolidayOffTimes.Add(New TimePeriod(tp.Day, New TimeSpan(tp.StartTime.Days, tp.StartTime.Hours, tp.StartTime.Minutes, tp.StartTime.Seconds, 0), New TimeSpan(tp.EndTime.Days, tp.EndTime.Hours, tp.EndTime.Minutes, tp.EndTime.Seconds, 0), tp.EndDay))
                    End If
                Next
            End If
        Next
        OnPropertyChanged(TimeZoneTimePeriodsEventArgs)
        OnPropertyChanged(HolidayTimePeriodsEventArgs)
        OnPropertyChanged(DefaultOffTimePeriodsEventArgs)
        OnPropertyChanged(DefaultHolidayOffTimesEventArgs)
    End Sub

    ''' <summary>
    ''' Builds the audit text saved with a change: history lines first; for an existing zone, From
    ''' and To lines per weekday for weekly periods, per holiday, then for default off and holiday
    ''' default off times; for a new zone only current values. A deleted zone gets only the history
    ''' lines.
    ''' </summary>
    Private Function GetChangeDetails() As String
        Dim details As New Text.StringBuilder
        Dim days As Array
        For Each history In _propertyHistory
            Dim historyText As String = history.ToString
            If Not String.IsNullOrEmpty(historyText) Then
                details.AppendLine(historyText)
            End If
        Next
        ' Days come from the DayOfWeek enum, so the lines run Sunday to Saturday.
        days = [Enum].GetValues(GetType(DayOfWeek))
        If Not IsNew AndAlso _row.RowState <> DataRowState.Deleted Then
            For Each day As DayOfWeek In days
                Dim originalPeriods = From tp In _originalTimePeriods.Values Where tp.Day = day Select tp
                Dim currentPeriods = From tp In TimeZoneTimePeriods Where tp.Day = day Select tp
                details.Append(String.Format("From {0} [", day.ToString))
                For Each period In originalPeriods
                    ' Times print as hh:mm-hh:mm with the end day appended when it differs from
                    ' the start day, after a space on the From side and after a dash on the To
                    ' side: Monday 22:00 to Tuesday 06:00 shows as 22:00-06:00 Tuesday and
                    ' 22:00-06:00-Tuesday.
                    details.Append(String.Format(" {0}:{1}-{2}:{3}{4} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c), IIf(period.EndDay <> day, String.Format(" {0}", period.EndDay), "")))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
                details.Append(String.Format("To      {0} [", day.ToString))
                For Each period In currentPeriods
                    details.Append(String.Format(" {0}:{1}-{2}:{3}{4} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c), IIf(period.EndDay <> day, String.Format("-{0}", period.EndDay), "")))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            For holidayIndex As Integer = 0 To _holidayTimePeriods.Count - 1
                details.Append(String.Format("From Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In _originalHTimePeriods(holidayIndex).Values
                    details.Append(String.Format(" {0}:{1}-{2}:{3} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
                details.Append(String.Format("To      Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In _hTimePeriods(holidayIndex).Values
                    details.Append(String.Format(" {0}:{1}-{2}:{3} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            details.AppendLine("Default Off Time Changes:")
            For Each day As DayOfWeek In days
                Dim originalOffTimes = From tp In _originalDefaultOffTimes Where tp.Day = day Select tp
                Dim currentOffTimes = From tp In DefaultOffTimes Where tp.Day = day Select tp
                details.Append(String.Format("From {0} [", day.ToString))
                For Each period In originalOffTimes
                    ' Default off periods start at midnight, so only their end time is printed.
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
                details.Append(String.Format("To      {0} [", day.ToString))
                For Each period In currentOffTimes
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            For holidayIndex As Integer = 0 To _hTimePeriods.Count - 1
                ' Holiday default off times are matched to a holiday by their Day, the zero-based
                ' index.
                Dim originalHolidayOffTimes = From tp In _originalDefaultHolidayOffTimes Where CInt(tp.Day) = holidayIndex Select tp
                Dim currentHolidayOffTimes = From tp In _defaultHolidayOffTimes Where CInt(tp.Day) = holidayIndex Select tp
                details.Append(String.Format("From Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In originalHolidayOffTimes
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
                details.Append(String.Format("To      Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In currentHolidayOffTimes
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
        ElseIf _row.RowState <> DataRowState.Deleted Then
            ' A new zone has no baseline, so only its current values are listed, without From/To
            ' pairs.
            For Each day As DayOfWeek In days
                Dim currentPeriods = From tp In TimeZoneTimePeriods Where tp.Day = day Select tp
                details.Append(String.Format("{0} [", day.ToString))
                For Each period In currentPeriods
                    details.Append(String.Format(" {0}:{1}-{2}:{3}{4} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c), IIf(period.EndDay <> day, String.Format("-{0}", period.EndDay), "")))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            For holidayIndex As Integer = 0 To _hTimePeriods.Count - 1
                details.Append(String.Format("Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In _hTimePeriods(holidayIndex).Values
                    details.Append(String.Format(" {0}:{1}-{2}:{3} ", period.StartTime.Hours.ToString.PadLeft(2, "0"c), period.StartTime.Minutes.ToString.PadLeft(2, "0"c), period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            details.AppendLine("Default Off Times:")
            For Each day As DayOfWeek In days
                Dim currentOffTimes = From tp In _defaultOffTimes Where tp.Day = day Select tp
                details.Append(String.Format("{0} [", day.ToString))
                For Each period In currentOffTimes
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
            For holidayIndex As Integer = 0 To _hTimePeriods.Count - 1
                Dim currentHolidayOffTimes = From tp In _defaultHolidayOffTimes Where CInt(tp.Day) = holidayIndex Select tp
                details.Append(String.Format("Holiday {0} [", (holidayIndex + 1).ToString))
                For Each period In currentHolidayOffTimes
                    details.Append(String.Format(" {0}:{1} ", period.EndTime.Hours.ToString.PadLeft(2, "0"c), period.EndTime.Minutes.ToString.PadLeft(2, "0"c)))
                Next
                details.Append(String.Format(" ]{0}", Environment.NewLine))
            Next
        End If
        Return details.ToString
    End Function

    Private Class TPGroupItem
        Public Property Time As TimeSpan
        Public Property TimePeriod As TimePeriod

        Public Sub New(tKey As TimeSpan, tp As TimePeriod)
            Time = tKey
            Me.TimePeriod = tp
        End Sub
    End Class

#End Region
End Class
