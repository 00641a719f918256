' Holds an application-wide current site in a shared field. A shared PropertyChanged event is
' raised only when a different site is assigned.
Imports System.ComponentModel

Class PersistantData

#Region "Declarations"

    Private Shared _currentSite As Site = Nothing

#End Region

#Region "Properties"

    Public Shared Property CurrentSite As Site
        Set(value As Site)
            ' A change is a switch between Nothing and a site, or two sites that Equals says
            ' differ; reassigning an equal site raises nothing.
            If (value Is Nothing Xor _currentSite Is Nothing) Or (value IsNot Nothing And _currentSite IsNot Nothing AndAlso Not _currentSite.Equals(value)) Then
                _currentSite = value
                RaiseEvent PropertyChanged(Nothing, CurrentSitePropertyChanged)
            End If
        End Set
        Get
            Return _currentSite
        End Get
    End Property

#End Region

#Region "Events"

    Public Shared Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs)

#End Region

#Region "Event Arguments"

    ''' <summary>
    ''' One args instance is reused for every notification.
    ''' </summary>
    Private Shared CurrentSitePropertyChanged As New PropertyChangedEventArgs("CurrentSite")

#End Region

End Class
