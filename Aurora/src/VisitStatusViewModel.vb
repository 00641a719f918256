Imports System.ComponentModel
Imports System.Windows.Data

''' <summary>
''' The visit status widget's list: the operator's visits (ValvivioPrincipal.Visits), optionally
''' only today's and only those still expected.
''' </summary>
Friend Class VisitStatusViewModel
    Inherits StatusViewModel
    Public Property Title

    Public ReadOnly Property VisitsCVS As ICollectionView

    Public Property SelectedItem As Visit

    Property TodaysVisitsOnly As Boolean
        Get
            Return _todaysVisitsOnly
        End Get
        Set(value As Boolean)
            _todaysVisitsOnly = value
            VisitsCVS.Refresh()
            OnPropertyChanged("TodaysVisitsOnly")
        End Set
    End Property
    Private _todaysVisitsOnly As Boolean

    Property PendingVisitsOnly As Boolean
        Get
            Return _pendingVisitsOnly
        End Get
        Set(value As Boolean)
            _pendingVisitsOnly = value
            VisitsCVS.Refresh()
            OnPropertyChanged("PendingVisitsOnly")
        End Set
    End Property
    Private _pendingVisitsOnly As Boolean

    Public Sub New()
        VisitsCVS = New ListCollectionView(DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Visits) With {.Filter = AddressOf VisitFilter}
    End Sub

    Private Function VisitFilter(item As Object) As Boolean
        Dim visit As Visit = TryCast(item, Visit)
        If visit Is Nothing Then Return False
        If TodaysVisitsOnly AndAlso visit.Arrival.Date <> Date.Today Then Return False
        If PendingVisitsOnly AndAlso visit.Status <> Enums.VisitStatus.Expected AndAlso visit.Status <> Enums.VisitStatus.DelayedArrival Then Return False
        Return True
    End Function

End Class
