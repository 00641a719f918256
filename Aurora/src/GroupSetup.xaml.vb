' Runs the group setup page: a grid of a site's groups, a people grid filtered to the members of
' the selected group, and commands to save groups or copy group names to other sites. Selecting a
' group writes it into the shared "SearchCriteria" resource, PrepareLookupTable fetches the
' matching people into a DataTable, and the people view's filter shows only people whose ID is in
' that table. Save, ConfirmExit and Refresh act on the Groups collection of the SiteViewModel that
' Initialize sets as DataContext. Leaving the page is blocked unless the database is reachable and
' ConfirmExit returns True.
Imports System.Security
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Valvivio.HelpProvider
Imports Valvivio.DAL.DbExtensions

Partial Public Class GroupSetup
    Implements IAuroraSetupControl

    Private Sub GroupSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Permission-driven bindings are re-evaluated each time the page loads, because the
        ' current principal's roles are read only when a binding updates its target.
        UpdatePermissionBindings()
        ' The handler removes itself once navigation is allowed. A cancelled navigation leaves it
        ' attached, so the next attempt prompts again.
        AddHandler NavigationService.Navigating, New System.Windows.Navigation.NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)


        Using New WaitCursor
            'This hack is to ensure that the appropriate records are displayed on first load.
            If GroupSetupGrid.SelectedItem IsNot Nothing Then
                Me.RefreshFilter()
            End If
        End Using

        ' Focus goes to the group grid after the filter work so keyboard input lands on the groups
        ' list.
        GroupSetupGrid.Focus()
    End Sub

    ''' <summary>
    ''' Visibility and enabled bindings do not react to a role change on their own, so each target
    ''' is refreshed explicitly here.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        GroupSetupSection.GetBindingExpression(System.Windows.UIElement.VisibilityProperty).UpdateTarget()
        Dim rowCollection = TryCast(GroupSetupGrid.ItemsSource, IEnumerable)
        If rowCollection IsNot Nothing Then
            For Each dataItem In rowCollection
                ' Only realised rows have a container, so rows that have not been generated are
                ' skipped and pick up their binding when created.
                Dim dataItemContainer = TryCast(GroupSetupGrid.ItemContainerGenerator.ContainerFromItem(dataItem), GridViewRow)
                If dataItemContainer IsNot Nothing Then
                    dataItemContainer.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        IntrusionUserComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    End Sub

    Private Sub GroupGrid_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangeEventArgs)
        Using New WaitCursor
            ' Only a Group selection rebuilds the people list. A null or non-Group item leaves the
            ' current filter as it is.
            If CType(sender, RadGridView).SelectedItem IsNot Nothing AndAlso TypeOf CType(sender, RadGridView).SelectedItem Is Group Then
                DisplayPeopleInSelectedGroup(CType(CType(sender, RadGridView).SelectedItem, Group))
            End If
        End Using
    End Sub

#Region " IAuroraSubControl "
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        ' The result starts as True, so an unmodified or missing Groups collection lets the caller
        ' continue without a prompt.
        ConfirmExit = True

        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site.Groups IsNot Nothing Then
            If viewModel.Site.Groups.WasModified Then
                ' Yes returns the outcome of Save, No discards edits with RejectChanges and still
                ' returns True, and Cancel or closing the box returns False so the caller stays on
                ' the page.
                Select Case MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("SaveChangesQuestion", Nothing).ToString(), ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing).ToString(), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            ConfirmExit = Save()
                        End Using
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            viewModel.Site.Groups.RejectChanges()
                        End Using
                    Case Else
                        ConfirmExit = False
                End Select
            End If
        End If
        Return ConfirmExit
    End Function

    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Using New WaitCursor
            Dim success As Boolean = False

            ' The connection check comes first, so an offline save shows the connection message
            ' even when the user lacks the edit role.
            If Not DatabaseState.CanConnect Then
                MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                Return success
            End If

            Dim viewModel As SiteViewModel

            ' Saving requires the "Edit-Groups" role. Without it the user is told and False is
            ' returned before the collection is touched.
            If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Groups") Then
                Dim title As String = ResourceTools.LocalizationExtension.GetResource("Groups", Nothing).ToString()
                Dim message As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing).ToString(), title)
                MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
                Return success
            End If

            viewModel = TryCast(Me.DataContext, SiteViewModel)
            If viewModel IsNot Nothing Then
                Try
                    If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Groups") Then viewModel.Site.Groups.Save()
                    success = True
                Catch ex As SecurityException
                    Dim title As String = ResourceTools.LocalizationExtension.GetResource("Group", Nothing).ToString()
                    Dim message As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing).ToString(), title)
                    MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioConcurrencyException
                    Dim title As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing).ToString()
                    Dim message As String = ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing).ToString()
                    If MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        viewModel.Site.Groups.Refresh(False)
                    Else
                        viewModel.Site.Groups.Refresh(True)
                        success = Save()
                    End If
                Catch ex As Exception
                    Dim msg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing).ToString()
                    ' The log entry is "Save Error", a newline, the exception text, a newline,
                    ' then the stack trace.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                    MessageBox.Show(msg, ResourceTools.LocalizationExtension.GetResource("Group", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            Return success
        End Using
    End Function

    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site.Groups IsNot Nothing Then
            viewModel.Site.Groups.Refresh(True)
        End If
    End Sub

    ''' <summary>
    ''' The page manager is created with this control as its owner, and site list selection changes
    ''' are forwarded to it.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' The dialog styles dictionary is loaded on first use in CopyGroupNameToSites_Click, and later
    ''' clicks reuse it.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary

    ''' <summary>
    ''' Initialize must run before the IAuroraSetupControl members do anything, since they all read
    ''' the SiteViewModel from DataContext.
    ''' </summary>
    Friend Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

#End Region


    Protected Friend Sub SitesListing_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Using New WaitCursor
            _pageManager.SitesListing_SelectionChanged(sender, e)
            ' Clearing the cached IDs hides every person until a group selection rebuilds the
            ' lookup table. The view refresh applies that at once.
            If foundItems IsNot Nothing Then foundItems.Clear()
            If PeopleGrid.ItemsSource IsNot Nothing Then CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource).Refresh()
        End Using
    End Sub

    Private Sub NavigationService_Navigating(ByVal sender As Object, _
       ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)

        ' Navigation proceeds only when the database is reachable and ConfirmExit agrees. If the
        ' database is unreachable, the page cannot be left at all.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Public Sub New()
        Dim idColumn As DataColumn
        Dim peopleView As ICollectionView

        InitializeComponent()

        ' A Guid "ID" primary key lets PersonFilter use Rows.Find before any search has run. The
        ' table starts empty, so the filter hides all people at first.
        idColumn = foundItems.Columns.Add("ID", GetType(Guid))
        foundItems.PrimaryKey = New DataColumn() {idColumn}

        ' The filter is attached to the default view of whatever source XAML bound. If no source
        ' is bound yet, no filter is installed.
        peopleView = CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
        If peopleView IsNot Nothing Then peopleView.Filter = New Predicate(Of Object)(AddressOf PersonFilter)

        ' Only the "CurrentSite" property is acted on, and it keeps the shared search criteria
        ' pointed at the working site.
        AddHandler PersistantData.PropertyChanged, AddressOf PersistentDataChanged
    End Sub


#Region " Person filtering "
    ''' <summary>
    ''' Holds the IDs of people who match the current search criteria. PrepareLookupTable replaces
    ''' it wholesale, and PersonFilter reads it.
    ''' </summary>
    Private foundItems As New DataTable

#Region " Lookup table used to search persons in the selected group "
    Private Sub PrepareLookupTable()
        'person filter and caching
        If foundItems IsNot Nothing Then
            foundItems.Clear()
        End If

        ' The same "SearchCriteria" resource instance is changed by DisplayPeopleInSelectedGroup
        ' and PersistentDataChanged, so this query reflects the selected group and working site.
        Dim criteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If criteria IsNot Nothing Then
            ' CType throws if the current principal is not a ValvivioPrincipal.
            foundItems = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.GetFilteredPeopleTable(criteria)
        End If

    End Sub

    ''' <summary>
    ''' Items that are not a Person are hidden. A Person is shown only when its ID is found in
    ''' foundItems. For example, with two IDs cached, a third person is filtered out.
    ''' </summary>
    Private Function PersonFilter(ByVal obj As Object) As Boolean
        Dim p = TryCast(obj, Person)
        If p Is Nothing Then
            Return False
        Else
            ' Rows.Find searches by primary key, so the table in foundItems must be keyed on the
            ' person ID.
            Return (foundItems.Rows.Find(p.ID) IsNot Nothing)
        End If
    End Function
#End Region

    ''' <summary>
    ''' The table is rebuilt before the view refresh, because Refresh re-runs PersonFilter against
    ''' foundItems and would otherwise use stale IDs.
    ''' </summary>
    Private Sub RefreshFilter()
        If PeopleGrid Is Nothing Then Exit Sub

        Using New WaitCursor
            PrepareLookupTable()
            If PeopleGrid.ItemsSource IsNot Nothing Then CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource).Refresh()
        End Using

    End Sub

    Private Sub PersistentDataChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "CurrentSite"
                Dim criteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
                If criteria IsNot Nothing Then criteria.WorkingSite = PersistantData.CurrentSite
        End Select
    End Sub
#End Region


    Private Sub DeselectItemWhenLostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Clearing the selection on lost focus means the next focus visit starts with no list item
        ' selected.
        CType(sender, ListBox).SelectedItem = Nothing
    End Sub

    Private Sub DisplayPeopleInSelectedGroup(ByVal g As Group)
        If PeopleGrid IsNot Nothing Then
            Dim criteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            criteria.ClearSearchCriteria()
            If criteria IsNot Nothing Then
                ' The criteria are reset to just the chosen group with no person type, so earlier
                ' filters do not narrow the member list.
                criteria.Group = g
                criteria.PersonType = Nothing
                Me.RefreshFilter()
            End If
        End If
    End Sub

    Private Sub CopyGroupNameToSites_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.Site IsNot Nothing Then
            ' Pending group edits must be saved or discarded before copying. If the user cancels,
            ' the copy dialog is not shown.
            If ConfirmExit() Then
                Dim siteWindow As New ValvivioDialogWindow()

                'This is done like this due to limitations in the discoverability of resources contained in
                'separate ResourceDictionaries at the App-level (i.e. ValvivioDialogStyles.xaml)

                If stylesDictionary.Source Is Nothing Then
                    stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                End If

                ' The view model is built from the current site. The dialog reads the localised
                ' message and width limit from it, and it returns the chosen sites and cancel
                ' state.
                Dim siteVM As New SiteSelectionViewModel(viewModel.Site) With {.Message = CStr(ResourceTools.LocalizationExtension.GetResource("CloneGroupsMessage", Nothing)), .MaxMessageWidth = 350}
                siteWindow.DataContext = siteVM

                siteWindow.Title = ResourceTools.LocalizationExtension.GetResource("CopyTo", Nothing).ToString()
                siteWindow.Style = CType(stylesDictionary.Item("CopyToSitesDialogStyle"), Style)
                siteWindow.SizeToContent = SizeToContent.WidthAndHeight

                HelpProvider.Help.SetKeyword(siteWindow, "/Groups_Access_Levels/Groups.htm")
                siteWindow.ShowDialog()

                ' Copying happens only when the dialog was not cancelled and at least one site was
                ' chosen.
                If Not siteVM.WasCancelled AndAlso siteVM.SelectedSites IsNot Nothing AndAlso siteVM.SelectedSites.Count > 0 Then
                    Try
                        ' The selection is taken as a list once, so the count shown in the summary
                        ' matches the sites passed to the copy.
                        Dim selectedSites = siteVM.SelectedSites.ToList()
                        Site.CopyGroupNamesToSites(viewModel.Site, selectedSites)
                        ' The site count fills both the {0} and {1} placeholders of the summary
                        ' text.
                        MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("GroupNamesCopySummary", Nothing).ToString(), selectedSites.Count, selectedSites.Count), ResourceTools.LocalizationExtension.GetResource("Group", Nothing).ToString(), MessageBoxButton.OK)
                    Catch ex As Exception
                        Dim msg As String = ResourceTools.LocalizationExtension.GetResource("SaveError", Nothing).ToString()
                        ErrorManagement.LogError(String.Format("Save Error{0}{1}{0}{2}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                        MessageBox.Show(msg, ResourceTools.LocalizationExtension.GetResource("Group", Nothing).ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If

            End If
        End If
    End Sub

    Private Sub AccessTemplate_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)

        ' Only TextBlocks bound to a JalvaroAccessTemplate get zone text. Other cells keep their
        ' bound tooltip.
        If (TypeOf (e.OriginalSource) Is TextBlock _
                    AndAlso TypeOf (CType(e.OriginalSource, TextBlock).DataContext) Is JalvaroAccessTemplate) Then
            Try
                Dim jalvaroAccessTemplate As JalvaroAccessTemplate = CType(CType(e.OriginalSource, TextBlock).DataContext, JalvaroAccessTemplate)
                ' The zone text comes from the template's parent settings. Any exception while
                ' building it shows the localised "Error" text as the tooltip.
                Dim zones As String = jalvaroAccessTemplate.Parent.JalvaroSettings.GetZoneAccess(jalvaroAccessTemplate)

                ' An empty or whitespace-only zone string shows the localised "NoZonesAssigned"
                ' text instead of a blank tooltip.
                If (String.IsNullOrWhiteSpace(zones)) Then
                    CType(e.OriginalSource, TextBlock).ToolTip = ResourceTools.LocalizationExtension.GetResource("NoZonesAssigned", Nothing)
                Else
                    CType(e.OriginalSource, TextBlock).ToolTip = zones
                End If

            Catch ex As Exception
                CType(e.OriginalSource, TextBlock).ToolTip = ResourceTools.LocalizationExtension.GetResource("Error", Nothing)
            End Try

        End If

    End Sub
End Class
