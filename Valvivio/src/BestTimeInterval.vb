Public Class BestTimeInterval

    Public StartTime As DateTime
    Public EndTime As DateTime

    ''' <summary>
    ''' The bit array below starts from this byte's value, 0, so a new interval has no days set.
    ''' Only the bit array changes afterwards.
    ''' </summary>
    Private _daysOfWeek As Byte = 0
    Private _daysOfWeekBits As New BitArray(New Byte() {_daysOfWeek})

    Private _holidayTypes As Byte = 0
    Private _holidayTypesBits As New BitArray(New Byte() {_holidayTypes})

    '' Byte Property to Access the DaysOfWeek by Bit

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Monday
    ''' </summary>
    Public Property OccursMonday() As Boolean
        Get
            ' Days run from the high bit down: Monday is bit 7 (128) and Sunday is bit 1 (2). No
            ' property sets bit 0, so DaysOfWeek is always even.
            Return _daysOfWeekBits(7)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(7) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Tuesday
    ''' </summary>
    Public Property OccursTuesday() As Boolean
        Get
            Return _daysOfWeekBits(6)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(6) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Wednesday
    ''' </summary>
    Public Property OccursWednesday() As Boolean
        Get
            Return _daysOfWeekBits(5)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(5) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Thursday
    ''' </summary>
    Public Property OccursThursday() As Boolean
        Get
            Return _daysOfWeekBits(4)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(4) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Friday
    ''' </summary>
    Public Property OccursFriday() As Boolean
        Get
            Return _daysOfWeekBits(3)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(3) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Saturday
    ''' </summary>
    Public Property OccursSaturday() As Boolean
        Get
            Return _daysOfWeekBits(2)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(2) = value
        End Set
    End Property

    ''' <summary>
    ''' The user has access to the elevator at this bit of time on Sunday
    ''' </summary>
    Public Property OccursSunday() As Boolean
        Get
            Return _daysOfWeekBits(1)
        End Get
        Set(ByVal value As Boolean)
            _daysOfWeekBits(1) = value
        End Set
    End Property

    ''' <summary>
    ''' Holidays Types for Elevator Access
    ''' </summary>
    Public Property Holiday1() As Boolean
        Get
            ' Holidays run from the low bit up: Holiday1 is bit 0 (1) and Holiday8 is bit 7 (128).
            Return _holidayTypesBits(0)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(0) = value
        End Set
    End Property

    Public Property Holiday2() As Boolean
        Get
            Return _holidayTypesBits(1)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(1) = value
        End Set
    End Property

    Public Property Holiday3() As Boolean
        Get
            Return _holidayTypesBits(2)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(2) = value
        End Set
    End Property

    Public Property Holiday4() As Boolean
        Get
            Return _holidayTypesBits(3)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(3) = value
        End Set
    End Property

    Public Property Holiday5() As Boolean
        Get
            Return _holidayTypesBits(4)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(4) = value
        End Set
    End Property

    Public Property Holiday6() As Boolean
        Get
            Return _holidayTypesBits(5)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(5) = value
        End Set
    End Property

    Public Property Holiday7() As Boolean
        Get
            Return _holidayTypesBits(6)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(6) = value
        End Set
    End Property

    Public Property Holiday8() As Boolean
        Get
            Return _holidayTypesBits(7)
        End Get
        Set(ByVal value As Boolean)
            _holidayTypesBits(7) = value
        End Set
    End Property

    Public ReadOnly Property DaysOfWeek() As Byte
        Get
            Dim ret(0) As Byte
            ' BitArray index 0 becomes the least significant bit of the byte. For example, Monday
            ' and Sunday give 128 + 2 = 130.
            _daysOfWeekBits.CopyTo(ret, 0)
            Return ret(0)
        End Get
    End Property

    Public ReadOnly Property HolidayTypes() As Byte
        Get
            Dim ret(0) As Byte
            ' Holiday1 and Holiday3 give 1 + 4 = 5.
            _holidayTypesBits.CopyTo(ret, 0)
            Return ret(0)
        End Get
    End Property

End Class
