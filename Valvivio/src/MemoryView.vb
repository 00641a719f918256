''' <summary>
''' Wraps one data row holding a memory address and a comma-separated list of hex byte strings, and
''' exposes them as fixed-width strings for display. The constructor splits the row's Answer into an
''' array that the sixteen indexed properties, ChrText and Answer all read. MemLoc comes from the
''' row's MemLoc column converted to hex. No member changes the values after construction, and the
''' change-tracking overrides are empty.
''' </summary>
Public Class MemoryView
    Inherits Base
    Implements System.ComponentModel.INotifyPropertyChanged


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#Region " DBProperties "

    ''' <summary>
    ''' The 16-element initial array is replaced by the result of Split in the constructor, so its
    ''' length then follows the row's data.
    ''' </summary>
    Private arrayresults(15) As String

    ''' <summary>
    ''' Hex digits padded to four, e.g. a MemLoc of 255 becomes FF and then 00FF.
    ''' </summary>
    Public ReadOnly Property MemLoc As String
        Get
            Return _memLoc.PadLeft(4, "0"c)
        End Get
    End Property

    ''' <summary>
    ''' Each indexed property pads its entry to two characters, e.g. A becomes 0A; the index is
    ''' fixed, so the Answer list needs at least that many entries.
    ''' </summary>
    Public ReadOnly Property Zero As String
        Get
            Return arrayresults(0).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property One As String
        Get
            Return arrayresults(1).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Two As String
        Get
            Return arrayresults(2).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Three As String
        Get
            Return arrayresults(3).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Four As String
        Get
            Return arrayresults(4).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Five As String
        Get
            Return arrayresults(5).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Six As String
        Get
            Return arrayresults(6).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Seven As String
        Get
            Return arrayresults(7).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Eight As String
        Get
            Return arrayresults(8).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Nine As String
        Get
            Return arrayresults(9).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Ten As String
        Get
            Return arrayresults(10).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Eleven As String
        Get
            Return arrayresults(11).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Twelve As String
        Get
            Return arrayresults(12).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Thirteen As String
        Get
            Return arrayresults(13).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Fourteen As String
        Get
            Return arrayresults(14).PadLeft(2, "0"c)
        End Get
    End Property

    Public ReadOnly Property Fifteen As String
        Get
            Return arrayresults(15).PadLeft(2, "0"c)
        End Get
    End Property

    Private _charText As String

    ''' <summary>
    ''' Built once on first read and cached. Each entry is parsed as hex through the &amp;H prefix;
    ''' codes below 32 become a space and the rest become their character, e.g. 41 gives A and 0A
    ''' gives a space.
    ''' </summary>
    Public ReadOnly Property ChrText As String
        Get
            If _charText Is Nothing Then
                For Each b As String In arrayresults
                    If CInt("&H" & b) < 32 Then
                        _charText = _charText & " "
                    Else
                        _charText = _charText & Chr(CInt("&H" & b))
                    End If
                Next
            End If
            Return _charText
        End Get
    End Property

    Dim _memLoc As String

#End Region

#Region " Functionality "
    ''' <summary>
    ''' Returns the same array the properties read, not a copy.
    ''' </summary>
    Public ReadOnly Property Answer As Array
        Get
            Return arrayresults
        End Get
    End Property

#End Region

    Protected Friend Sub New(row As System.Data.DataRow)
        MyBase.New(row)
        ' Split on commas; each entry is expected to be a hex byte string that ChrText can parse.
        arrayresults = Split(row("Answer"), ",")
        _memLoc = Hex(row("MemLoc"))
    End Sub

    ''' <summary>
    ''' Empty override: a MemoryView does nothing when asked to delete itself, check for changes or
    ''' raise its change events.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
    End Sub

    Protected Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

End Class
