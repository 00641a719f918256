' Presents one site against one card template as a checkable SiteIsAssigned flag for binding.
' Reading checks the card template's AssignedSites. Writing records the change on the
' AuroraCardTemplate through its add and remove calls, and also in that same AssignedSites list,
' so later reads agree with what was written.
Imports System.ComponentModel
Imports Valvivio.BaseClasses

Public Class CardTemplateSiteViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Kept so assignment changes can be passed to the owning AuroraCardTemplate, whose
    ''' CardTemplate is also held in _cardTemplate.
    ''' </summary>
    Private _aurCardTemplate As AuroraCardTemplate
    Private _cardTemplate As CardTemplate
    Private _site As Site

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Shared SiteIsAssignedPropertyChangedEventArgs As New PropertyChangedEventArgs("SiteIsAssigned")
    Private Shared CardTemplateIsAssignedPropertyChangedEventArgs As New PropertyChangedEventArgs("CardTemplateIsAssigned")


    Public Property CardTemplate As CardTemplate
        Get
            Return _cardTemplate
        End Get
        Set(value As CardTemplate)
            _cardTemplate = value
        End Set
    End Property

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property

    ''' <summary>
    ''' Needs Site to be set, because there is no Nothing check here; CardTemplateName has the same
    ''' requirement for CardTemplate.
    ''' </summary>
    Public ReadOnly Property SiteName As String
        Get
            Return _site.DisplayName
        End Get
    End Property

    Public ReadOnly Property CardTemplateName As String
        Get
            Return _cardTemplate.Name
        End Get
    End Property

    Public Property SiteIsAssigned As Boolean
        Get
            ' Returns False when either side is missing, so an unset view model shows as
            ' unchecked.
            Return If(Site Is Nothing OrElse CardTemplate Is Nothing, False, CardTemplate.AssignedSites.Contains(Site))
        End Get
        Set(value As Boolean)
            If Site IsNot Nothing AndAlso CardTemplate IsNot Nothing Then
                If value Then
                    _aurCardTemplate.AddSiteAssignment(Site)
                    ' The Contains check keeps a site from being listed twice when True is set
                    ' repeatedly.
                    If Not CardTemplate.AssignedSites.Contains(Site) Then CardTemplate.AssignedSites.Add(Site)
                Else
                    _aurCardTemplate.RemoveSiteAssignment(Site)
                    CardTemplate.AssignedSites.Remove(Site)
                End If
                RaiseEvent PropertyChanged(Me, SiteIsAssignedPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lets callers refresh a bound checkbox after an assignment changed elsewhere, without going
    ''' through the setter.
    ''' </summary>
    Public Sub RaiseSiteIsAssignedNotification()
        RaiseEvent PropertyChanged(Me, SiteIsAssignedPropertyChangedEventArgs)
    End Sub

    Public Sub New(site As Site, aurCardTemplate As AuroraCardTemplate)
        Me.Site = site
        ' aurCardTemplate must not be Nothing, since its CardTemplate is read here.
        Me.CardTemplate = aurCardTemplate.CardTemplate
        _aurCardTemplate = aurCardTemplate
    End Sub

End Class
