' Supplies a shared list of whole-minute timer choices for IOCB devices, built on first read.
Imports System.Collections.ObjectModel

Friend Class IOCBViewModel
    Inherits DeviceViewModelBase

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Equals 240, the largest minute value offered.
    ''' </summary>
    Private Const MaxTimerValue As Integer = 4 * 60
    Private Shared _timerMinuteValues As ObservableCollection(Of Integer) = Nothing
    Public Shared ReadOnly Property TimerMinuteValues As ObservableCollection(Of Integer)
        Get
            If _timerMinuteValues Is Nothing Then
                _timerMinuteValues = New ObservableCollection(Of Integer)
                ' Inclusive bounds give 241 entries, 0 through 240; the list is shared by every
                ' instance and filled only once.
                For i As UInteger = 0 To MaxTimerValue
                    _timerMinuteValues.Add(CInt(i))
                Next
            End If
            Return _timerMinuteValues
        End Get
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

End Class
