' Wraps one holiday DataRow as a bindable, validated object with three recurrence modes: a fixed
' one-off date, a yearly day and month, or a yearly weekday pattern, any of which except the
' pattern may span a start–end block. Property setters check DataAnnotations attributes through
' per-member ValidationContext objects, then ask owner-supplied delegates whether the new value
' clashes with other holidays. They then record the old value in the property history, write the
' row and raise change notifications. The owner installs those delegates through the Set*Delegate
' methods, and an unset delegate's check is skipped. The Item indexer and Validate add cross-field
' rules, while shared helpers compute and format upcoming and observed dates using the same
' weekday-pattern arithmetic as the instance members.
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums

Public Class Holiday
    Inherits Valvivio.UniqueBase

#Region "Fields"
    ''' <summary>
    ''' Hooks through which the owner judges clashes with other holidays: a single date, a weekday
    ''' pattern given as week, day and month, or a start–end block. The last one decides whether
    ''' IsBlock may switch to the given value. A False result makes the caller reject the change.
    ''' </summary>
    Public Delegate Function HolidayDateValidationDelegate(ByVal d As System.Nullable(Of Date)) As Boolean
    Public Delegate Function HolidayPatternValidationDelegate(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
    Public Delegate Function HolidayBlockValidationDelegate(ByVal sDate As System.Nullable(Of Date), ByVal eDate As System.Nullable(Of Date)) As Boolean
    Public Delegate Function CanSwitchBlockDelegate(ByVal value As Boolean) As Boolean

    ''' <summary>
    ''' HolidayRejected is raised when RejectChanges leaves the row detached, and HolidayDeleted
    ''' when the data layer reports this holiday's ID as deleted, so listeners can drop the
    ''' instance.
    ''' </summary>
    Friend Event HolidayRejected(ByVal item As Holiday)
    Friend Event HolidayDeleted(ByVal item As Holiday)

    ''' <summary>
    ''' Each stays Nothing until the matching Set*Delegate method is called; every caller tests for
    ''' Nothing and skips the check in that case.
    ''' </summary>
    Private _dateValidationDelegate As HolidayDateValidationDelegate
    Private _patternValidationDelegate As HolidayPatternValidationDelegate
    Private _blockValidationDelegate As HolidayBlockValidationDelegate
    Private _canSwitchBlockDelegateDelegate As CanSwitchBlockDelegate

    ''' <summary>
    ''' Mirrors the IsMaster column; both constructors and the IsMaster setter keep field and column
    ''' in step.
    ''' </summary>
    Private _isMaster As Boolean
    ''' <summary>
    ''' Block mode is held apart from the row: IsBlock and the RecurrenceMode setter change it
    ''' directly, and RaisePropertyChangedEvents re-derives it from whether an end date exists.
    ''' </summary>
    Private _isBlock As Boolean = HolidayEndDate.HasValue

    ''' <summary>
    ''' One context per validated property; its MemberName tells Validator.ValidateProperty which
    ''' property's attributes (Required, Range, StringLength, EnumDataType, DataType) the incoming
    ''' value is checked against, and a failure throws a ValidationException before any write.
    ''' </summary>
    Private IsMasterValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsMaster"}
    Private HolidayDateValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "HolidayDate"}
    Private HolidayEndDateValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "HolidayEndDate"}
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private RecurrenceDayValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceDay"}
    Private RecurrenceModeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceMode"}
    Private RecurrenceMonthValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceMonth"}
    Private RecurrenceWeekValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RecurrenceWeek"}

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates new holiday with given row
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal row As DataRow)
        ' The base keeps the given row as _row; the master flag is copied from it into the cached
        ' field.
        MyBase.New(row)
        _isMaster = row("IsMaster")

        ' The data layer's events report rows and IDs for every holiday, so each instance filters
        ' by its own ID in the handlers.
        AddHandler DAL.Holiday.ModifiedHolidayRemoved, AddressOf ModifiedRowDeleted
        AddHandler DAL.Holiday.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

    ''' <summary>
    ''' Creates new holiday which state is set to New
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal isMaster As Boolean)
        ' A fresh row from the data layer is seeded as a one-off holiday, with the master flag
        ' written to the row before anything reads it.
        MyBase.New(DAL.Holiday.Create())
        _row("IsMaster") = isMaster
        _row("RecurrenceMode") = HolidayRecurrenceMode.Once

        ' Non-master holidays get their default name through the Name setter, so it is validated
        ' against the 50-character limit and logged in the property history.
        If (Not isMaster) Then
            Name = Utils.GetResource("SiteHoliday")
        End If

        _isMaster = isMaster

        AddHandler DAL.Holiday.ModifiedHolidayRemoved, AddressOf ModifiedRowDeleted
        AddHandler DAL.Holiday.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

    ''' <summary>
    ''' The given name goes straight to the row, bypassing the Name setter's validation and history
    ''' entry.
    ''' </summary>
    Protected Friend Sub New(ByVal isMaster As Boolean, ByVal name As String)
        Me.New(isMaster)
        _row("Name") = name
    End Sub

#End Region

    ''' <summary>
    ''' True when the join table counts at least one site using this holiday.
    ''' </summary>
    Public ReadOnly Property IsReferenced() As Boolean
        Get
            Return DAL.JoinSiteHolidays.NumberOfSitesUsingHoliday(Me) > 0
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredIsMaster", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property IsMaster() As Boolean
        Get
            Return _isMaster
        End Get
        Set(ByVal value As Boolean)
            ' Validates first, then writes column and cached field together so they agree.
            Validator.ValidateProperty(value, IsMasterValidationContext)
            _row("IsMaster") = value
            _isMaster = value
            OnPropertyChanged(IsMasterEventArgs)
        End Set
    End Property

    <DataType(DataType.Date, ErrorMessageResourceName:="TypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property HolidayDate() As Nullable(Of DateTime)
        Get
            ' A DBNull column is surfaced as Nothing.
            Return If(IsDBNull(_row("HolidayDate")), Nothing, _row("HolidayDate"))
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            ' In block mode the proposed start is checked together with the current end date;
            ' otherwise the single-date delegate is asked. Either failure throws before anything
            ' is written.
            Validator.ValidateProperty(value, HolidayDateValidationContext)

            If IsBlock Then
                If _blockValidationDelegate IsNot Nothing Then
                    If _blockValidationDelegate(value, HolidayEndDate) = False Then
                        Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                    End If
                End If
            Else
                If _dateValidationDelegate IsNot Nothing Then
                    If _dateValidationDelegate(value) = False Then
                        Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                    End If
                End If

            End If
            ' A lifted comparison with a Nothing operand is not True, so the second test makes a
            ' first assignment log history. The old value is stored as dd/MM/yyyy text, or a
            ' single space when there was none.
            If value <> HolidayDate OrElse HolidayDate Is Nothing Then
                _propertyHistory.Add("HolidayDate", If(HolidayDate IsNot Nothing, Format(HolidayDate, "dd/MM/yyyy"), " "), Me, False, "", True)
            End If

            ' Both date notifications are raised because the Item indexer's errors for each date
            ' depend on the other.
            _row("HolidayDate") = If(value Is Nothing, DBNull.Value, value)
            OnPropertyChanged(HolidayDateEventArgs)
            OnPropertyChanged(HolidayEndDateEventArgs)
        End Set
    End Property

    <DataType(DataType.Date, ErrorMessageResourceName:="TypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property HolidayEndDate() As Nullable(Of DateTime)
        Get
            Return If(IsDBNull(_row("HolidayEndDate")), Nothing, _row("HolidayEndDate"))
        End Get
        Set(ByVal value As Nullable(Of DateTime))
            ' The block delegate is given the current start with the proposed end, whether or not
            ' IsBlock is set.
            Validator.ValidateProperty(value, HolidayEndDateValidationContext)

            If _blockValidationDelegate IsNot Nothing Then
                If _blockValidationDelegate(HolidayDate, value) = False Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If
            End If

            ' Same history rule as HolidayDate: logged on change or when no end date existed.
            If value <> HolidayEndDate OrElse HolidayEndDate Is Nothing Then
                _propertyHistory.Add("HolidayEndDate", If(HolidayEndDate IsNot Nothing, Format(HolidayEndDate, "dd/MM/yyyy"), " "), Me, False, "", True)
            End If

            _row("HolidayEndDate") = If(value Is Nothing, DBNull.Value, value)
            OnPropertyChanged(HolidayEndDateEventArgs)
            OnPropertyChanged(HolidayDateEventArgs)
        End Set
    End Property

    Public Overloads Property IsBlock() As Boolean
        Get
            Return _isBlock
        End Get
        Set(ByVal value As Boolean)
            ' The delegate receives the target state; when it refuses, the message names the limit
            ' reached, block holidays when switching on and single holidays when switching off.
            If _canSwitchBlockDelegateDelegate IsNot Nothing Then
                If _canSwitchBlockDelegateDelegate(value) = False Then
                    If value Then
                        Throw New ArgumentException(Utils.GetResource("ReachedMaxBlockSiteHolidays"))
                    Else
                        Throw New ArgumentException(Utils.GetResource("ReachedMaxSingleSiteHolidays"))
                    End If
                End If
            End If

            ' Block mode and the weekday pattern exclude each other: turning blocks on drops a
            ' pattern back to Once through the RecurrenceMode setter, which clears the pattern
            ' columns. Turning blocks off erases the end date directly, with no history entry.
            _isBlock = value
            If value = True Then
                If RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                    RecurrenceMode = HolidayRecurrenceMode.Once
                End If
            Else
                _row("HolidayEndDate") = DBNull.Value
                OnPropertyChanged(HolidayEndDateEventArgs)
            End If

            OnPropertyChanged(IsBlockEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
     StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property Name() As String
        Get
            ' A DBNull name reads as an empty string.
            Return _row("Name").ToString()
        End Get
        Set(ByVal value As String)
            ' The old name is logged before the row is overwritten.
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me, False, "", True)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredRecurrenceMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), _
    EnumDataType(GetType(HolidayRecurrenceMode), ErrorMessageResourceName:="RequiredRecurrenceMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property RecurrenceMode() As Enums.HolidayRecurrenceMode
        Get
            ' A null mode is repaired to Once in the row itself on read, so this getter can change
            ' the row.
            If IsDBNull(_row("RecurrenceMode")) Then
                _row("RecurrenceMode") = HolidayRecurrenceMode.Once
            End If
            Return CType(_row("RecurrenceMode"), HolidayRecurrenceMode)
        End Get
        Set(ByVal value As Enums.HolidayRecurrenceMode)
            Validator.ValidateProperty(value, RecurrenceModeValidationContext)
            _propertyHistory.Add("RecurrenceMode", RecurrenceMode, Me, False, "", True)
            _row("RecurrenceMode") = value
            ' Choosing the pattern mode clears both dates, seeds a default pattern of the first
            ' Monday of January, and forces block mode off because a block needs an end date. Any
            ' other mode clears the three pattern columns. These are raw column writes, so neither
            ' history nor the pattern delegate sees them.
            If value = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                _row("HolidayDate") = DBNull.Value
                _row("HolidayEndDate") = DBNull.Value
                _row("RecurrenceMonth") = 1
                _row("RecurrenceWeek") = 1
                _row("RecurrenceDay") = DayOfWeek.Monday

                OnPropertyChanged(HolidayDateEventArgs)
                OnPropertyChanged(HolidayEndDateEventArgs)
                OnPropertyChanged(RecurrenceMonthEventArgs)
                OnPropertyChanged(RecurrenceDayEventArgs)
                OnPropertyChanged(RecurrenceWeekEventArgs)
                _isBlock = False
                OnPropertyChanged(IsBlockEventArgs)
            Else
                _row("RecurrenceMonth") = DBNull.Value
                _row("RecurrenceWeek") = DBNull.Value
                _row("RecurrenceDay") = DBNull.Value

                OnPropertyChanged(HolidayDateEventArgs)
                OnPropertyChanged(RecurrenceMonthEventArgs)
                OnPropertyChanged(RecurrenceDayEventArgs)
                OnPropertyChanged(RecurrenceWeekEventArgs)

            End If
            OnPropertyChanged(RecurrenceModeEventArgs)
        End Set
    End Property

    <Range(1, 5, ErrorMessageResourceName:="RangeWeek", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property RecurrenceWeek() As Nullable(Of Integer)
        Get
            Return If(IsDBNull(_row("RecurrenceWeek")), Nothing, _row("RecurrenceWeek"))
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Week must be 1–5, where 5 means the last such weekday of the month; the raw mode
            ' column is read, so a week can be set only while the pattern mode is active.
            Validator.ValidateProperty(value, RecurrenceWeekValidationContext)

            If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(Utils.GetResource("RecurrenceWeekError"))
            End If

            ' The delegate gets the proposed week with the current day and month, so a clash is
            ' judged on the whole resulting pattern.
            If _patternValidationDelegate IsNot Nothing Then
                If _patternValidationDelegate(CInt(value), RecurrenceDay, RecurrenceMonth) = False Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If
            End If

            _propertyHistory.Add("RecurrenceWeek", RecurrenceWeek, Me, False, "", True)
            _row("RecurrenceWeek") = value
            OnPropertyChanged(RecurrenceWeekEventArgs)
        End Set
    End Property

    <EnumDataType(GetType(DayOfWeek), ErrorMessageResourceName:="EnumDay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property RecurrenceDay() As Nullable(Of DayOfWeek)
        Get
            If IsDBNull(_row("RecurrenceDay")) Then
                Return Nothing
            Else
                Return CType(_row("RecurrenceDay"), DayOfWeek)
            End If
        End Get

        Set(ByVal value As Nullable(Of DayOfWeek))
            ' Only allowed in the pattern mode; the proposed day is combined with the current week
            ' and month before asking the pattern delegate.
            Validator.ValidateProperty(value, RecurrenceDayValidationContext)
            If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(Utils.GetResource("RecurrenceDayError"))
            End If

            If _patternValidationDelegate IsNot Nothing Then
                If _patternValidationDelegate(CInt(RecurrenceWeek), CInt(value), RecurrenceMonth) = False Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If
            End If

            _propertyHistory.Add("RecurrenceDay", RecurrenceDay, Me, False, "", True)
            _row("RecurrenceDay") = value
            OnPropertyChanged(RecurrenceDayEventArgs)
        End Set
    End Property

    <Range(1, 12, ErrorMessageResourceName:="RangeMonth", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Overloads Property RecurrenceMonth() As Nullable(Of Integer)
        Get
            Return If(IsDBNull(_row("RecurrenceMonth")), Nothing, _row("RecurrenceMonth"))
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Month must be 1–12 and can be set only in the pattern mode; the current week and day
            ' complete the pattern checked for clashes.
            Validator.ValidateProperty(value, RecurrenceMonthValidationContext)

            If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                Throw New ArgumentException(Utils.GetResource("RecurrenceMonthError"))
            End If
            If _patternValidationDelegate IsNot Nothing Then
                If _patternValidationDelegate(CInt(RecurrenceWeek), CInt(RecurrenceDay), CInt(value)) = False Then
                    Throw New ArgumentException(Utils.GetResource("HolidayWithThisDateExists"))
                End If
            End If

            ' History stores the previous month as a localized month name rather than a number.
            _propertyHistory.Add("RecurrenceMonth", Microsoft.VisualBasic.MonthName(RecurrenceMonth), Me, False, "", True)
            _row("RecurrenceMonth") = value
            OnPropertyChanged(RecurrenceMonthEventArgs)
        End Set
    End Property

    Public ReadOnly Property UpcomingDate() As Nullable(Of Date)
        Get
            ' Today at midnight, so a holiday falling today still counts as upcoming.
            Dim dateToday As New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
            Select Case RecurrenceMode
                ' A one-off date is returned while it is today or later. Once it has passed, a
                ' block whose end is still today or later is under way and its start is returned;
                ' otherwise there is no upcoming date.
                Case HolidayRecurrenceMode.Once
                    Dim date1 = Date.Parse(HolidayDate)
                    If date1 >= dateToday Then
                        Return date1
                    Else
                        If IsBlock Then
                            Dim date2 = Date.Parse(HolidayEndDate)
                            If date2 >= dateToday Then
                                Return date1
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    End If

                Case HolidayRecurrenceMode.Annually
                    ' The stored day and month are projected into the current year. If that has
                    ' passed, a block whose end, moved into the same year, is still ahead returns
                    ' this year's start; otherwise next year's occurrence is returned.
                    Dim holidate = Date.Parse(HolidayDate)
                    Dim date1 = New Date(Date.Now.Year, holidate.Month, holidate.Day)
                    If date1 >= dateToday Then
                        Return date1
                    Else
                        If IsBlock Then
                            Dim date2 = Date.Parse(HolidayEndDate)
                            date2 = date2.AddYears(date1.Year - date2.Year)
                            If date2 >= dateToday Then
                                Return date1
                            Else
                                Return date1.AddYears(1)
                            End If
                        Else
                            Return date1.AddYears(1)
                        End If
                    End If

                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    ' Walks from the 1st to the first wanted weekday, then adds whole weeks.
                    ' Example: if the 1st is a Wednesday and RecurrenceDay is Monday (1), the loop
                    ' stops on the 6th, and week 3 adds 14 days to reach the 20th.
                    Dim d As New Date(Date.Now.Year, RecurrenceMonth, 1)
                    Dim dow As Integer
                    Do While (CInt(d.DayOfWeek) <> RecurrenceDay)
                        d = d.AddDays(1)
                    Loop

                    Dim ddow = 7 * (RecurrenceWeek - 1)
                    d = d.AddDays(ddow)
                    ' Week 5 means the last occurrence: from the 6th, adding 28 days passes the
                    ' end of a 30- or 31-day month, so the date lands in the next month and
                    ' stepping back 7 days gives the 27th, the month's last Monday. When the
                    ' result stays in the month it is kept.
                    If RecurrenceWeek = 5 Then
                        dow = d.Month
                        If (dow <> RecurrenceMonth) Then
                            d = d.AddDays(-7)
                        End If
                    End If

                    ' If this year's occurrence has passed, the same computation is repeated for
                    ' next year, reusing the week offset.
                    If d >= dateToday Then
                        Return d
                    Else
                        d = New Date(Date.Now.Year + 1, RecurrenceMonth, 1)
                        Do While (CInt(d.DayOfWeek) <> RecurrenceDay)
                            d = d.AddDays(1)
                        Loop
                        d = d.AddDays(ddow)
                        If RecurrenceWeek = 5 Then
                            dow = d.Month
                            If (dow <> RecurrenceMonth) Then
                                d = d.AddDays(-7)
                            End If
                        End If

                        Return d
                    End If

            End Select

            ' Reached only for a mode not handled above.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Formats the next occurrence as text through the shared helpers. A non-block holiday passes
    ''' Nothing as the end, which the helpers receive as Date's default value and read as no end.
    ''' </summary>
    Public ReadOnly Property UpcomingDates() As String
        Get
            Select Case RecurrenceMode
                Case HolidayRecurrenceMode.Once
                    Return GetUpcomingOnceDates(Date.Parse(HolidayDate), If(IsBlock, Date.Parse(HolidayEndDate), Nothing))

                Case HolidayRecurrenceMode.Annually
                    Return GetUpcomingAnnualDates(Date.Parse(HolidayDate), If(IsBlock, Date.Parse(HolidayEndDate), Nothing))

                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    Return GetUpcommingAnnualPatternDates(CType(RecurrenceDay, Integer), RecurrenceWeek, RecurrenceMonth)

                Case Else
                    Return Nothing
            End Select
        End Get

    End Property

    ''' <summary>
    ''' Describes when the holiday is observed, regardless of today: full dates for a one-off, day
    ''' and month for annual, or an ordinal weekday-in-month phrase for the pattern mode.
    ''' </summary>
    Public ReadOnly Property ObservedDays() As String
        Get
            Select Case RecurrenceMode
                Case HolidayRecurrenceMode.Once
                    Return GetObservedOnceDates(Date.Parse(HolidayDate), If(IsBlock, Date.Parse(HolidayEndDate), Nothing))

                Case HolidayRecurrenceMode.Annually
                    Return GetObservedAnnualDates(Date.Parse(HolidayDate), If(IsBlock, Date.Parse(HolidayEndDate), Nothing))

                Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                    Return GetObservedAnnualPatternDates(CType(RecurrenceDay, Integer), RecurrenceWeek, RecurrenceMonth)

                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Error text for a property: the base class's message comes first, and the cross-field rules
    ''' below apply only when that message is empty.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim returnValue As String

            returnValue = MyBase.Item(propertyName)

            If String.IsNullOrEmpty(returnValue) Then
                Select Case propertyName
                    Case "HolidayDate"
                        ' Both date-based modes require a start date. For a block with both dates,
                        ' a start after the end, or start and end in different months, is an
                        ' error.
                        If (_row("RecurrenceMode") = HolidayRecurrenceMode.Annually _
                            OrElse _row("RecurrenceMode") = HolidayRecurrenceMode.Once) _
                            AndAlso Not HolidayDate.HasValue Then
                            returnValue = Utils.GetResource("PleaseProvideDate")

                        ElseIf IsBlock AndAlso HolidayEndDate.HasValue AndAlso HolidayDate.HasValue Then
                            If HolidayDate.Value > HolidayEndDate.Value Then
                                returnValue = Utils.GetResource("StartDateAfterEndDate")

                            ElseIf HolidayDate.Value.Month <> HolidayEndDate.Value.Month Then
                                returnValue = Utils.GetResource("HolidaySameMonth")

                            ElseIf Not CBool(RecurrenceMode) Then
                                If HolidayDate.Value.Year <> HolidayEndDate.Value.Year Then
                                    returnValue = Utils.GetResource("HolidaySameYear")
                                End If

                            End If

                        End If

                    Case "HolidayEndDate"
                        ' An end date is required whenever block mode is on; the ordering and
                        ' same-month rules mirror HolidayDate but use the end date's own message.
                        If IsBlock AndAlso Not HolidayEndDate.HasValue Then
                            returnValue = Utils.GetResource("PleaseProvideDate")

                        ElseIf IsBlock AndAlso HolidayEndDate.HasValue AndAlso HolidayDate.HasValue Then
                            If HolidayDate.Value > HolidayEndDate.Value Then
                                returnValue = Utils.GetResource("EndDateBeforeStartDate")

                            ElseIf HolidayDate.Value.Month <> HolidayEndDate.Value.Month Then
                                returnValue = Utils.GetResource("HolidaySameMonth")

                            ElseIf Not CBool(RecurrenceMode) Then
                                If HolidayDate.Value.Year <> HolidayEndDate.Value.Year Then
                                    returnValue = Utils.GetResource("HolidaySameYear")
                                End If

                            End If

                        End If

                    ' Pattern columns holding a value while the mode is not the pattern are
                    ' reported as errors.
                    Case "RecurrenceDay"
                        If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern _
                            AndAlso Not IsDBNull(_row("RecurrenceDay")) Then
                            returnValue = Utils.GetResource("RecurrenceDayError")
                        End If

                    Case "RecurrenceMonth"
                        If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern _
                            AndAlso Not IsDBNull(_row("RecurrenceMonth")) Then
                            returnValue = Utils.GetResource("RecurrenceMonthError")
                        End If

                    Case "RecurrenceWeek"
                        If _row("RecurrenceMode") <> HolidayRecurrenceMode.AnnuallyBasedOnPattern _
                            AndAlso Not IsDBNull(_row("RecurrenceWeek")) Then
                            returnValue = Utils.GetResource("RecurrenceWeekError")
                        End If

                End Select
            End If

            Return returnValue
        End Get
    End Property

    ''' <summary>
    ''' Any RowState other than Unchanged counts as modified.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return (_row.RowState <> DataRowState.Unchanged)
        End Get
    End Property

#Region "Methods"

    ''' <summary>
    ''' Gives the next pattern date, or the stored HolidayDate for other modes. The year rolls
    ''' forward only when the current month is later than the pattern month, so a pattern date
    ''' already passed earlier in the current month stays in this year, whereas UpcomingDate
    ''' compares whole dates.
    ''' </summary>
    Public Function CalculatedDate() As Date
        If Me.RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then

            Dim d As New Date(If(Now.Month > RecurrenceMonth, Now.Year + 1, Now.Year), CInt(RecurrenceMonth), 1)
            Do While (CInt(d.DayOfWeek) <> RecurrenceDay)
                d = d.AddDays(1)
            Loop

            Dim ddow = 7 * (RecurrenceWeek - 1)
            d = d.AddDays(ddow)
            If RecurrenceWeek = 5 Then
                Dim dow As Integer = d.Month
                If (dow <> RecurrenceMonth) Then
                    d = d.AddDays(-7)
                End If
            End If

            Return d
        End If

        Return HolidayDate
    End Function

    ''' <summary>
    ''' Sets week, day and month together, whereas each single setter checks its new value against
    ''' the other two's current values. Day follows DayOfWeek numbering, Sunday 0 to Saturday 6.
    ''' Example: week 6, day 1, month 1 fails the week range, so the delegate is not asked and False
    ''' is returned.
    ''' </summary>
    Public Function SetRecurrencePattern(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
        Dim result As Boolean = True
        If (week <= 0 Or week > 5) Or (day < 0 Or day > 6) Or (month <= 0 Or month > 12) Then
            result = False
        End If

        If result AndAlso _patternValidationDelegate IsNot Nothing Then
            result = _patternValidationDelegate(week, day, month)
        End If

        ' Columns are written only in the pattern mode, but the check result is returned either
        ' way, so True outside that mode means valid, not stored. The writes skip history.
        If result And RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            _row("RecurrenceWeek") = week
            _row("RecurrenceDay") = day
            _row("RecurrenceMonth") = month

            OnPropertyChanged(RecurrenceMonthEventArgs)
            OnPropertyChanged(RecurrenceDayEventArgs)
            OnPropertyChanged(RecurrenceWeekEventArgs)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same range and delegate checks as SetRecurrencePattern, without changing anything.
    ''' </summary>
    Public Function ValidateRecurrencePattern(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
        Dim result As Boolean = True
        If (week <= 0 Or week > 5) Or (day < 0 Or day > 6) Or (month <= 0 Or month > 12) Then
            result = False
        End If

        If result AndAlso _patternValidationDelegate IsNot Nothing Then
            result = _patternValidationDelegate(week, day, month)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletion, staging, saving and accepting changes are all passed to the data layer with this
    ''' row.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.Holiday.Delete(_row)
    End Sub

    ''' <summary>
    ''' Base pre-save work runs first, then the row is handed to DAL.Holiday.Add.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Holiday.Add(_row)
    End Sub

    ''' <summary>
    ''' Persists the row within the caller's transaction; accepting the changes is the separate
    ''' AcceptChanges call.
    ''' </summary>
    Friend Overridable Sub Save(ByVal transaction As DbTransaction)
        DAL.Holiday.Save(_row, transaction)
    End Sub

    Friend Overridable Sub AcceptChanges()
        DAL.Holiday.AcceptChanges(_row)
    End Sub

    ''' <summary>
    ''' An unchanged row is left alone. After the base rollback, a detached row is no longer in its
    ''' table, so HolidayRejected lets listeners discard the instance; otherwise every binding is
    ''' refreshed to the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If (_row.RowState <> DataRowState.Unchanged) Then
            MyBase.RejectChanges()

            If _row.RowState = DataRowState.Detached Then
                RaiseEvent HolidayRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes bindings when a saved row's original version is newer than the given maximum; new
    ''' rows are skipped.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Errors are added in a fixed order: the end-date error, then base errors, then at most one
    ''' date or pattern error. Date modes take the HolidayDate text and the pattern mode the
    ''' RecurrenceDay text, and clash checks run only when that text is empty.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        Dim error2 As ValvivioValidationError = Nothing

        Dim tmpdate As String
        If RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            tmpdate = Item("HolidayDate")
        Else
            tmpdate = Item("RecurrenceDay")
        End If

        If Not String.IsNullOrEmpty(tmpdate) Then
            If RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                error2 = New ValvivioValidationError(Me, {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, tmpdate)
            Else
                error2 = New ValvivioValidationError(Me, {"HolidayDate"}, tmpdate)
            End If
        Else
            If RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then

                ' Outside the pattern mode CalculatedDate returns the stored date. A failing block
                ' check afterwards replaces the single-date error, so at most one clash error is
                ' kept.
                If _dateValidationDelegate IsNot Nothing Then
                    If _dateValidationDelegate(CalculatedDate) = False Then
                        Dim err = Utils.GetResource("HolidayWithThisDateExists")
                        error2 = New ValvivioValidationError(Me, {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, err)
                    End If
                End If

                If IsBlock Then
                    If _blockValidationDelegate IsNot Nothing Then
                        If _blockValidationDelegate(HolidayDate, HolidayEndDate) = False Then
                            Dim err = Utils.GetResource("HolidayWithThisDateExists")
                            error2 = New ValvivioValidationError(Me, {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, err)
                        End If
                    End If
                End If

            Else
                ' Pattern clashes are attached to all four date fields.
                If _patternValidationDelegate IsNot Nothing Then
                    If _patternValidationDelegate(CInt(RecurrenceWeek), CInt(RecurrenceDay), CInt(RecurrenceMonth)) = False Then
                        Dim err = Utils.GetResource("HolidayWithThisDateExists")
                        error2 = New ValvivioValidationError(Me, {"RecurrenceDay", "RecurrenceMonth", "RecurrenceWeek", "HolidayDate"}, err)
                    End If
                End If
            End If
        End If

        If IsBlock Then
            Dim tmpendate As String = Item("HolidayEndDate")
            If (Not String.IsNullOrEmpty(tmpendate)) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"HolidayEndDate"}, tmpendate))
            End If
        End If

        MyBase.Validate(validationErrors)
        If error2 IsNot Nothing Then
            validationErrors.Add(error2)
        End If

        ' The result counts the whole list, including errors the caller passed in.
        Return (validationErrors.Count = 0)
    End Function

    ''' <summary>
    ''' The owner installs clash checks here; passing Nothing turns a check off.
    ''' </summary>
    Friend Sub SetDateValidationDelegate(ByVal del As HolidayDateValidationDelegate)
        _dateValidationDelegate = del
    End Sub

    Friend Sub SetPatternValidationDelegate(ByVal del As HolidayPatternValidationDelegate)
        _patternValidationDelegate = del
    End Sub

    Friend Sub SetBlockValidationDelegate(ByVal del As HolidayBlockValidationDelegate)
        _blockValidationDelegate = del
    End Sub

    Friend Sub SetCanSwitchBlockDelegate(ByVal del As CanSwitchBlockDelegate)
        _canSwitchBlockDelegateDelegate = del
    End Sub

    ''' <summary>
    ''' Display text is the name, empty when the column is null.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region
    ''' <summary>
    ''' Shared counterpart of UpcomingDate taking raw values; the return type is Date, so each
    ''' Nothing result is Date's default value. An omitted end date is also that default value,
    ''' which the = Nothing tests detect. In the annual case the end date is compared as given, not
    ''' moved into the current year, and a passed annual block with a passed end returns the default
    ''' value.
    ''' </summary>
    Public Shared Function GetUpcomingDate(ByVal recurMode As HolidayRecurrenceMode, ByVal recurDay As Integer, ByVal recurWeek As Integer, ByVal recurMonth As Integer _
                                      , Optional ByVal holidayDay As Date = Nothing, Optional ByVal holidayEndDay As Date = Nothing) As Date

        Dim dateToday As New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        Select Case recurMode
            Case HolidayRecurrenceMode.Once
                Dim date1 = Date.Parse(holidayDay)
                If date1 >= dateToday Then
                    Return date1
                Else
                    If holidayEndDay = Nothing Then
                        Return Nothing
                    Else
                        Dim date2 = Date.Parse(holidayEndDay)
                        If date2 >= dateToday Then
                            Return date1
                        Else
                            Return Nothing
                        End If
                    End If
                End If

            Case HolidayRecurrenceMode.Annually
                Dim holidate = Date.Parse(holidayDay)
                Dim date1 = New Date(Date.Now.Year, holidate.Month, holidate.Day)
                If date1 >= dateToday Then
                    Return date1
                Else
                    If holidayEndDay = Nothing Then
                        Return date1.AddYears(1)
                    Else
                        Dim date2 = Date.Parse(holidayEndDay)
                        If date2 >= dateToday Then
                            Return date1
                        Else
                            Return Nothing
                        End If
                    End If
                End If

            Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                Dim d As New Date(Date.Now.Year, recurMonth, 1)
                Do While (CInt(d.DayOfWeek) <> recurDay)
                    d = d.AddDays(1)
                Loop

                Dim ddow = 7 * (recurWeek - 1)
                d = d.AddDays(ddow)
                If recurWeek = 5 Then
                    Dim dow As Integer = d.Month
                    If (dow <> recurMonth) Then
                        d = d.AddDays(-7)
                    End If
                End If

                If d >= dateToday Then
                    Return d
                Else
                    d = New Date(Date.Now.Year + 1, recurMonth, 1)
                    Do While (CInt(d.DayOfWeek) <> recurDay)
                        d = d.AddDays(1)
                    Loop
                    d = d.AddDays(ddow)
                    If recurWeek = 5 Then
                        Dim dow As Integer = d.Month
                        If (dow <> recurMonth) Then
                            d = d.AddDays(-7)
                        End If
                    End If

                    Return d
                End If

        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Example: a start on the 3rd with an end on the 7th gives "03 - 07" followed by the end's
    ''' abbreviated month and year; a lone date prints day, month and year. A past one-off whose
    ''' end, if any, has also passed gives Nothing.
    ''' </summary>
    Public Shared Function GetUpcomingOnceDates(ByVal startDate As Date, Optional ByVal endDate As Date = Nothing) As String
        Dim dateToday As New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        If startDate >= dateToday Then

            If endDate = Nothing Then
                Return startDate.ToString("dd MMM yyyy")
            Else
                Return startDate.ToString("dd") & " - " & endDate.ToString("dd MMM yyyy")
            End If

        Else
            If endDate = Nothing Then
                Return Nothing
            Else
                If endDate >= dateToday Then
                    Return startDate.ToString("dd") & " - " & endDate.ToString("dd MMM yyyy")
                Else
                    Return Nothing
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The start is projected into the current year; the end keeps its day and month but is printed
    ''' with the occurrence's year. Once this year's start has passed, a block whose end, moved into
    ''' this year, is still ahead shows this year; otherwise next year's dates are shown.
    ''' </summary>
    Public Shared Function GetUpcomingAnnualDates(ByVal startDate As Date, Optional ByVal endDate As Date = Nothing) As String
        Dim dateToday As New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        Dim date1 = New Date(Date.Now.Year, startDate.Month, startDate.Day)
        If date1 >= dateToday Then

            If endDate = Nothing Then
                Return date1.ToString("dd MMM yyyy")
            Else
                Return date1.ToString("dd") & " - " & endDate.ToString("dd MMM") & date1.ToString(" yyyy")
            End If

        Else
            If endDate = Nothing Then
                Return date1.AddYears(1).ToString("dd MMM yyyy")
            Else
                If endDate.AddYears(date1.Year - endDate.Year) >= dateToday Then
                    Return date1.ToString("dd") & " - " & endDate.ToString("dd MMM") & date1.ToString(" yyyy")
                Else
                    Return date1.AddYears(1).ToString("dd") & " - " & endDate.ToString("dd MMM") & date1.AddYears(1).ToString(" yyyy")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Text form of the next pattern date, using the same walk-and-add-weeks arithmetic and
    ''' next-year fallback as UpcomingDate.
    ''' </summary>
    Public Shared Function GetUpcommingAnnualPatternDates(ByVal recurDay As Integer, ByVal recurWeek As Integer, ByVal recurMonth As Integer) As String
        Dim dateToday As New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        Dim d As New Date(Date.Now.Year, recurMonth, 1)
        Dim dow As Integer
        Do While (CInt(d.DayOfWeek) <> recurDay)
            d = d.AddDays(1)
        Loop

        Dim ddow = 7 * (recurWeek - 1)
        d = d.AddDays(ddow)
        If (recurWeek = 5) Then
            dow = d.Month
            If (dow <> recurMonth) Then
                d = d.AddDays(-7)
            End If
        End If

        If d >= dateToday Then
            Return d.ToString("dd MMM yyyy")
        Else
            d = New Date(Date.Now.Year + 1, recurMonth, 1)
            Do While (CInt(d.DayOfWeek) <> recurDay)
                d = d.AddDays(1)
            Loop
            d = d.AddDays(ddow)
            If (recurWeek = 5) Then
                dow = d.Month
                If (dow <> recurMonth) Then
                    d = d.AddDays(-7)
                End If
            End If

            Return d.ToString("dd MMM yyyy")
        End If
    End Function

    ''' <summary>
    ''' Prints the stored dates regardless of today; in a block only the end carries the year.
    ''' </summary>
    Public Shared Function GetObservedOnceDates(ByVal startDate As Date, Optional ByVal endDate As Date = Nothing) As String
        If endDate = Nothing Then
            Return Date.Parse(startDate).ToString("dd MMM yyyy")
        Else
            Return Date.Parse(startDate).ToString("dd MMM") & " - " & Date.Parse(endDate).ToString("dd MMM yyyy")
        End If
    End Function

    ' Date format as Annual template
    Public Shared Function GetObservedAnnualDates(ByVal startDate As Date, Optional ByVal endDate As Date = Nothing) As String
        ' Years are omitted because the holiday repeats every year.
        If endDate = Nothing Then

            Return Date.Parse(startDate).ToString("dd MMM")
        Else
            Return Date.Parse(startDate).ToString("dd MMM") & " - " & Date.Parse(endDate).ToString("dd MMM")
        End If
    End Function

    ' Date format as annualy pattern template
    Public Shared Function GetObservedAnnualPatternDates(ByVal recurDay As Integer, ByVal recurWeek As Integer, ByVal recurMonth As Integer) As String
        ' Builds text of ordinal, weekday name in the current culture, the "In1" resource and the
        ' month name. Week 5 uses the "Last" resource, matching the last-occurrence rule of the
        ' date arithmetic; a week outside 1–5 leaves the ordinal empty.
        Dim holidayWeek As String = String.Empty
        Select Case recurWeek
            Case 1
                holidayWeek = Utils.GetResource("First")
            Case 2
                holidayWeek = Utils.GetResource("Second")
            Case 3
                holidayWeek = Utils.GetResource("Third")
            Case 4
                holidayWeek = Utils.GetResource("Fourth")
            Case 5
                holidayWeek = Utils.GetResource("Last")
        End Select

        Return String.Format("{0} {1} {2} {3}", holidayWeek, System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.GetDayName(CType(recurDay, DayOfWeek)), Utils.GetResource("In1"), Microsoft.VisualBasic.MonthName(recurMonth))
    End Function

    ' Date format annual pattern dates for a given year
    Public Function GetDateForPatternAtYear(ByVal year As Integer) As Date

        ' Gives this pattern's date in any given year; for other modes it throws
        ' InvalidOperationException.
        If RecurrenceMode <> HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
            Throw New InvalidOperationException("Only for Annually Based On Pattern")
        End If

        Dim d As New Date(year, RecurrenceMonth, 1)
        Do While (CInt(d.DayOfWeek) <> RecurrenceDay)
            d = d.AddDays(1)
        Loop

        Dim ddow As Integer = 7 * (RecurrenceWeek - 1)
        d = d.AddDays(ddow)
        If RecurrenceWeek = 5 Then
            Dim dow As Integer = d.Month
            If (dow <> RecurrenceMonth) Then
                d = d.AddDays(-7)
            End If
        End If

        Return d
    End Function

    ' Date format annual pattern dates for a given year
    Public Shared Function GetDateForPatternAtYear(ByVal year As Integer, ByVal month As Integer, ByVal week As Integer, ByVal day As Integer) As Date
        ' Same arithmetic with explicit arguments, so callers can compute a pattern without an
        ' instance; day uses DayOfWeek numbering.
        Dim d As New Date(year, month, 1)
        Do While (CInt(d.DayOfWeek) <> day)
            d = d.AddDays(1)
        Loop

        Dim ddow = 7 * (week - 1)
        d = d.AddDays(ddow)
        If (week = 5) Then
            Dim dow As Integer = d.Month
            If (dow <> month) Then

                d = d.AddDays(-7)
            End If
        End If

        Return d
    End Function

    ''' <summary>
    ''' On the data layer's notice that a modified row was removed, this holiday's own row has its
    ''' Deleted column reset to 0.
    ''' </summary>
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        If Object.Equals(r("ID"), ID) Then
            _row("Deleted") = 0
        End If
    End Sub

    ''' <summary>
    ''' Forwards the data layer's deletion notice as HolidayDeleted, but only for this holiday's ID.
    ''' </summary>
    Private Sub HolidayDeletedHandler(ByVal id As Guid, ByVal e As EventArgs)
        If Object.Equals(id, Me.ID) Then
            RaiseEvent HolidayDeleted(Me)
        End If
    End Sub

    ''' <summary>
    ''' Announces every property after a rollback or reload, and re-derives block mode from whether
    ''' the row now holds an end date, since _isBlock is not stored in the row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IsMasterEventArgs)
        OnPropertyChanged(HolidayDateEventArgs)
        OnPropertyChanged(RecurrenceDayEventArgs)
        OnPropertyChanged(RecurrenceModeEventArgs)
        OnPropertyChanged(RecurrenceMonthEventArgs)
        OnPropertyChanged(RecurrenceWeekEventArgs)
        OnPropertyChanged(HolidayEndDateEventArgs)
        _isBlock = HolidayEndDate.HasValue
        OnPropertyChanged(IsBlockEventArgs)
    End Sub

#Region "Event Args"
    ''' <summary>
    ''' Shared read-only event arguments, one per property, reused by every change notification.
    ''' </summary>
    Protected Shared ReadOnly IsMasterEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsMaster")
    Protected Shared ReadOnly HolidayDateEventArgs As New System.ComponentModel.PropertyChangedEventArgs("HolidayDate")
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly RecurrenceDayEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RecurrenceDay")
    Protected Shared ReadOnly RecurrenceModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RecurrenceMode")
    Protected Shared ReadOnly RecurrenceMonthEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RecurrenceMonth")
    Protected Shared ReadOnly RecurrenceWeekEventArgs As New System.ComponentModel.PropertyChangedEventArgs("RecurrenceWeek")
    Protected Shared ReadOnly HolidayEndDateEventArgs As New System.ComponentModel.PropertyChangedEventArgs("HolidayEndDate")
    Protected Shared ReadOnly IsBlockEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsBlock")

#End Region

End Class
