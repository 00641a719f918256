' Presents a card template to a data-bound view, converting the card's dimensions between inches
' in the template and the selected measurement unit, and listing one selectable row for each site
' on the account. Assigning Template detaches the old template's events, rebuilds the site rows
' for the current ValvivioPrincipal, raises change notices for every exposed property, and then
' attaches the new template. Changes from the template, its card template, its assigned-site
' collection and each site row become this object's own PropertyChanged notices. This lets derived
' values such as CardOrientation, SelectAllSites and IsGloballyAccessible refresh when their
' inputs change.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.HelperClasses


Public Class AuroraCardViewModel
    Implements INotifyPropertyChanged

    Private _auroraCardTemplate As AuroraCardTemplate
    ''' <summary>
    ''' Multiplier that turns a length in the selected Unit into inches: 1 for inches, 0.03937 for
    ''' millimeters and 0.3937 for centimeters, and any other unit keeps the millimeter factor.
    ''' Getters divide by it and setters multiply by it, so a 2.125 inch card reads as about 53.98
    ''' mm or 5.398 cm.
    ''' </summary>
    Private ReadOnly Property unitModifier As Double
        Get
            Dim factor As Double = 0.03937

            Select Case Me.Unit
                Case MeasurementUnit.Inches
                    factor = 1
                Case MeasurementUnit.Millimeters
                    factor = factor

                Case MeasurementUnit.Centimeters
                    factor = factor * 10

            End Select

            Return factor
        End Get
    End Property

    ''' <summary>
    ''' The old template is detached before the swap. That way a replaced template no longer raises
    ''' notices here, and assigning the same template again does not register its handlers twice.
    ''' Handlers are attached only after the rows are rebuilt and the notices raised.
    ''' </summary>
    Friend Property Template As AuroraCardTemplate
        Get
            Return _auroraCardTemplate
        End Get
        Set(value As AuroraCardTemplate)
            If _auroraCardTemplate Is Nothing = False AndAlso _auroraCardTemplate.CardTemplate Is Nothing = False Then
                RemoveHandler _auroraCardTemplate.CardTemplate.PropertyChanged, AddressOf templatePropertyChanged
                RemoveHandler _auroraCardTemplate.CardTemplate.AssignedSites.CollectionChanged, AddressOf AssignedSites_CollectionChanged
            End If

            If _auroraCardTemplate Is Nothing = False Then
                RemoveHandler _auroraCardTemplate.PropertyChanged, AddressOf templatePropertyChanged
            End If
            _auroraCardTemplate = value
            ConfigureAssignedSitesForTemplate(_auroraCardTemplate)
            ' Every property below reads through Template, so all of them are announced as
            ' changed.
            RaiseEvent PropertyChanged(Me, TemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
            RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
            RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)

            If _auroraCardTemplate Is Nothing = False Then
                If _auroraCardTemplate.CardTemplate Is Nothing = False Then
                    AddHandler _auroraCardTemplate.CardTemplate.PropertyChanged, AddressOf templatePropertyChanged
                    AddHandler _auroraCardTemplate.CardTemplate.AssignedSites.CollectionChanged, AddressOf AssignedSites_CollectionChanged
                End If

                AddHandler _auroraCardTemplate.PropertyChanged, AddressOf templatePropertyChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each notice reuses one shared argument instance rather than creating a new one on every
    ''' raise.
    ''' </summary>
    Protected Shared ReadOnly NameChangedEventArgs As New PropertyChangedEventArgs("Name")
    Public Property Name As String
        Get
            ' Returns an empty string when there is no template or no card template.
            Return If(Template Is Nothing OrElse Template.CardTemplate Is Nothing OrElse Template.CardTemplate Is Nothing, String.Empty, Template.CardTemplate.Name)
        End Get
        Set(value As String)
            If Template Is Nothing = False AndAlso TypeOf Template Is AuroraCardTemplate Then
                Template.ChangeCardTemplateName(value)
                RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
            End If
        End Set
    End Property

    Protected Shared ReadOnly CardHeightChangedEventArgs As New PropertyChangedEventArgs("CardHeight")
    Public Property CardHeight As Double
        Get
            ' Reads 0 when the template or its card template is missing; otherwise the stored
            ' inches are converted into the selected unit.
            Dim height As Double = 0
            If Template Is Nothing = False AndAlso Template.CardTemplate Is Nothing = False Then
                height = Template.CardHeight / unitModifier
            End If
            Return height
        End Get
        Set(value As Double)
            If Template Is Nothing = False AndAlso TypeOf Template Is AuroraCardTemplate Then
                Dim convertedValue As Double = value
                ' Converts the entered value back to inches before storing it, for example 54 mm ×
                ' 0.03937 = 2.12598 in.
                convertedValue = value * unitModifier
                Template.ChangeCardHeight(convertedValue)
                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
            End If
        End Set
    End Property

    Protected Shared ReadOnly CardWidthChangedEventArgs As New PropertyChangedEventArgs("CardWidth")
    Public Property CardWidth As Double
        Get
            Dim width As Double = 0
            If Template Is Nothing = False AndAlso Template.CardTemplate Is Nothing = False Then
                width = Template.CardWidth / unitModifier
            End If
            Return width
        End Get
        Set(value As Double)
            If Template Is Nothing = False AndAlso TypeOf Template Is AuroraCardTemplate Then
                Dim convertedValue As Double = value
                convertedValue = value * unitModifier
                Template.ChangeCardWidth(convertedValue)
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly CardOrientationChangedEventArgs As New PropertyChangedEventArgs("CardOrientation")
    Protected Shared ReadOnly UnitsChangedEventArgs As New PropertyChangedEventArgs("Unit")

    Public Property Unit As MeasurementUnit
        Get
            ' Defaults to inches when there is no card template, which makes unitModifier 1.
            Return If(Template Is Nothing = False AndAlso Template.CardTemplate Is Nothing = False, Template.Unit, MeasurementUnit.Inches)
        End Get
        Set(value As MeasurementUnit)
            ' The displayed height and width are divided by unitModifier, which depends on Unit,
            ' so both are announced again along with Unit.
            If Template Is Nothing = False AndAlso Template.CardTemplate Is Nothing = False Then
                Template.ChangeCardUnit(value)

                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
                RaiseEvent PropertyChanged(Me, UnitsChangedEventArgs)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Derived from the template's stored inches by exact comparison with the CR80 size (3.375 ×
    ''' 2.125) and the CR79 size (3.303 × 2.051) in either orientation. Any other pair, or no
    ''' template, reports Custom.
    ''' </summary>
    Public Property CardOrientation As CardTemplateOrientation
        Get
            If Template Is Nothing Then Return CardTemplateOrientation.Custom
            If Template.CardWidth = 3.375 And Template.CardHeight = 2.125 Then
                Return CardTemplateOrientation.CR80Landscape
            ElseIf Template.CardHeight = 3.375 And Template.CardWidth = 2.125 Then
                Return CardTemplateOrientation.CR80Portrait
            ElseIf Template.CardHeight = 3.303 And Template.CardWidth = 2.051 Then
                Return CardTemplateOrientation.CR79Portrait
            ElseIf Template.CardHeight = 2.051 And Template.CardWidth = 3.303 Then
                Return CardTemplateOrientation.CR79Landscape
            Else
                Return CardTemplateOrientation.Custom
            End If
        End Get
        Set(value As CardTemplateOrientation)
            ' Each size is divided by unitModifier here because the CardWidth and CardHeight
            ' setters multiply by it again, so the template receives the inch values. Custom
            ' changes no dimensions, but the notice is still raised.
            Select Case value
                Case CardTemplateOrientation.CR80Landscape
                    CardWidth = 3.375 / unitModifier
                    CardHeight = 2.125 / unitModifier
                Case CardTemplateOrientation.CR80Portrait
                    CardWidth = 2.125 / unitModifier
                    CardHeight = 3.375 / unitModifier
                Case CardTemplateOrientation.CR79Landscape
                    CardWidth = 3.303 / unitModifier
                    CardHeight = 2.051 / unitModifier
                Case CardTemplateOrientation.CR79Portrait
                    CardWidth = 2.051 / unitModifier
                    CardHeight = 3.303 / unitModifier
            End Select

            RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly ResizeDynamicContentToFitPropertyChangedEventArgs As New PropertyChangedEventArgs("ResizeDynamicContentToFit")
    Public Property ResizeDynamicContentToFit As Boolean
        Get
            Return If(Template Is Nothing = False AndAlso Template.CardTemplate Is Nothing = False, Template.CardTemplate.ResizeDynamicContentToFit, False)
        End Get
        Set(value As Boolean)
            If Template Is Nothing = False AndAlso TypeOf Template Is AuroraCardTemplate Then
                Template.ChangeCardDnyamicResize(value)
                RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly CardTemplateTypeEventArgs As New PropertyChangedEventArgs("CardTemplateType")
    Public Property CardTemplateType As CardTemplateType
        Get
            ' Without a template this returns Nothing, which is the default value of
            ' CardTemplateType.
            If Template Is Nothing Then Return Nothing
            Return Template.CardTemplateType
        End Get
        Set(value As CardTemplateType)
            If Template Is Nothing = False AndAlso TypeOf Template Is AuroraCardTemplate Then
                Template.CardTemplateType = value
                RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)
            End If
        End Set
    End Property

    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As New PropertyChangedEventArgs("Template")
    ''' <summary>
    ''' Relays changes from the template, its card template and every site row by mapping their
    ''' property names onto this object's names. Height and Width also announce CardOrientation
    ''' again, because the orientation is computed from the dimensions. Unit announces both
    ''' dimensions again. Names not listed are ignored.
    ''' </summary>
    Private Sub templatePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Height"
                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)

            Case "Width"
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
            Case "CardOrientation"
                RaiseEvent PropertyChanged(Me, CardOrientationChangedEventArgs)
            Case "CardTemplateType"
                RaiseEvent PropertyChanged(Me, CardTemplateTypeEventArgs)
            Case "Name"
                RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
            Case "ResizeDynamicContentToFit"
                RaiseEvent PropertyChanged(Me, ResizeDynamicContentToFitPropertyChangedEventArgs)
            Case "Unit"
                RaiseEvent PropertyChanged(Me, UnitsChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardHeightChangedEventArgs)
                RaiseEvent PropertyChanged(Me, CardWidthChangedEventArgs)
        End Select
    End Sub

    ''' <summary>
    ''' One row for each account site, rebuilt by ConfigureAssignedSitesForTemplate. This class
    ''' never replaces the collection instance itself, so bindings and the sorted view stay attached
    ''' to it.
    ''' </summary>
    Private _assignedSites As New ObservableCollection(Of CardTemplateSiteViewModel)
    Public ReadOnly Property AssignedSites As ObservableCollection(Of CardTemplateSiteViewModel)
        Get
            Return _assignedSites
        End Get
    End Property

    Protected Shared ReadOnly SelectAllSitesPropertyChangedEventArgs As New PropertyChangedEventArgs(NameOf(AuroraCardViewModel.SelectAllSites))
    Public Property SelectAllSites As Boolean
        Get
            ' Reports true when the number of assigned rows equals the account's site count. With
            ' no sites, that is 0 = 0, which is true. If the principal is not a ValvivioPrincipal,
            ' it reports false.
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Dim accountCredentials = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                Dim accountSites = accountCredentials.Sites.ToList
                Dim assignedSiteCount = AssignedSites.Where(Function(svm) svm.SiteIsAssigned).Count
                Return assignedSiteCount = accountSites.Count
            Else
                Return False
            End If

        End Get
        Set(value As Boolean)
            ' Without a card template, nothing changes and no notice is raised.
            If _auroraCardTemplate Is Nothing OrElse _auroraCardTemplate.CardTemplate Is Nothing Then
                Exit Property
            End If

            If value Then
                ' ToList materializes this query before the loop adds sites, so
                ' SelectAllSites_Changed receives exactly the sites that were unassigned at the
                ' start.
                Dim newAssignedSites = From sVM In AssignedSites Where Not sVM.SiteIsAssigned Select sVM.Site
                _auroraCardTemplate.SelectAllSites_Changed(value, newAssignedSites.ToList)
                For Each assignedSiteViewModel In AssignedSites
                    If Not assignedSiteViewModel.SiteIsAssigned Then
                        ' Each Add raises CollectionChanged on the card template's collection,
                        ' which AssignedSites_CollectionChanged turns into a refresh of the
                        ' matching row.
                        _auroraCardTemplate.CardTemplate.AssignedSites.Add(assignedSiteViewModel.Site)
                    End If
                Next
            Else
                ' Deselecting passes Nothing instead of a list, then removes each assigned site
                ' one at a time.
                _auroraCardTemplate.SelectAllSites_Changed(value, Nothing)
                For Each assignedSiteViewModel In AssignedSites
                    If assignedSiteViewModel.SiteIsAssigned Then
                        _auroraCardTemplate.CardTemplate.AssignedSites.Remove(assignedSiteViewModel.Site)
                    End If
                Next
            End If

            RaiseEvent PropertyChanged(Me, SelectAllSitesPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, IsGloballyAccessiblePropertyChangedEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly IsGloballyAccessiblePropertyChangedEventArgs As New PropertyChangedEventArgs("IsGloballyAccessible")
    ''' <summary>
    ''' False without a template or card template. It is announced again after every assigned-site
    ''' change and every select-all change, so a bound view reads it afresh.
    ''' </summary>
    Public ReadOnly Property IsGloballyAccessible As Boolean
        Get
            If _auroraCardTemplate Is Nothing = False AndAlso _auroraCardTemplate.CardTemplate Is Nothing = False Then
                Return _auroraCardTemplate.CardTemplate.IsGloballyAccessible
            End If
            Return False
        End Get
    End Property

    Private Sub ConfigureAssignedSitesForTemplate(aurCardTemplate As AuroraCardTemplate)
        ' Rows about to be discarded are detached first, so they cannot keep raising notices into
        ' this object after Clear.
        For Each assignedSiteViewModel As CardTemplateSiteViewModel In AssignedSites
            RemoveHandler assignedSiteViewModel.PropertyChanged, AddressOf templatePropertyChanged
        Next
        AssignedSites.Clear()

        ' There is one row for every site on the account, whether or not the site is assigned. The
        ' list stays empty when there is no ValvivioPrincipal or no template.
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso aurCardTemplate Is Nothing = False Then
            Dim accountCredentials = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            Dim accountSites = accountCredentials.Sites.ToList
            For Each acctSite In accountSites
                ' Each row's own PropertyChanged is routed through templatePropertyChanged, so row
                ' changes with matching names surface as notices on this object.
                Dim aurCardViewModel = New CardTemplateSiteViewModel(acctSite, aurCardTemplate)
                AddHandler aurCardViewModel.PropertyChanged, AddressOf templatePropertyChanged
                AssignedSites.Add(aurCardViewModel)
            Next
        End If
        ' Both summary values depend on the rows, so they are announced again even when the list
        ' stays empty.
        RaiseEvent PropertyChanged(Me, SelectAllSitesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, IsGloballyAccessiblePropertyChangedEventArgs)
    End Sub

    Sub New()
        ' Sorts the default collection view by SiteName in ascending order. Views bound to
        ' AssignedSites show rows in that order, while the collection itself keeps the account's
        ' order.
        Dim siteSort As New SortDescription("SiteName", ListSortDirection.Ascending)
        System.Windows.Data.CollectionViewSource.GetDefaultView(AssignedSites).SortDescriptions.Add(siteSort)
    End Sub
    ''' <summary>
    ''' Keeps the rows in step with the card template's assigned-site collection. Reset refreshes
    ''' every row, while Add and Remove refresh only the rows whose site ID matches a changed site
    ''' and skip sites that have no row. Other actions refresh no row, but every action announces
    ''' the two summary properties again.
    ''' </summary>
    Private Sub AssignedSites_CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Reset
                For Each assignedSiteViewModel In AssignedSites
                    assignedSiteViewModel.RaiseSiteIsAssignedNotification()
                Next
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each newSite As Site In e.NewItems
                    Dim currentSVM = AssignedSites.FirstOrDefault(Function(ctsvm) Equals(ctsvm.Site.ID, newSite.ID))
                    If currentSVM Is Nothing = False Then
                        currentSVM.RaiseSiteIsAssignedNotification()
                    End If
                Next

            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each removedSite As Site In e.OldItems
                    Dim currentSVM = AssignedSites.FirstOrDefault(Function(ctsvm) Equals(ctsvm.Site.ID, removedSite.ID))
                    If currentSVM Is Nothing = False Then
                        currentSVM.RaiseSiteIsAssignedNotification()
                    End If
                Next

        End Select
        RaiseEvent PropertyChanged(Me, IsGloballyAccessiblePropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, SelectAllSitesPropertyChangedEventArgs)
    End Sub
    ''' <summary>
    ''' Maps a TemplateName change to this object's Name notice and ignores any other name.
    ''' </summary>
    Private Sub cardTemplatePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "TemplateName"
                RaiseEvent PropertyChanged(Me, NameChangedEventArgs)
        End Select
    End Sub

    ''' <summary>
    ''' The single event through which every notice in this class is raised.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
