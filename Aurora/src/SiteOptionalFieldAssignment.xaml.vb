Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports System.Security
Imports Telerik.Windows.Data
Imports System.Windows.Navigation
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Page for assigning optional fields to a site, working through a view model resource named
''' "siteOptFieldAssignmentVM" whose Site is copied from the SiteViewModel DataContext when the page
''' loads, when the data context changes and on Refresh. Save checks the user's roles and the
''' database connection, saves the site's OptionalFields and handles concurrency conflicts by
''' refreshing and saving again. Once a save attempt gets past those checks, Refresh reloads the
''' data. ConfirmExit asks about unsaved changes, and the Navigating handler uses it to cancel
''' leaving the page until the database is reachable and the user agrees.
''' </summary>
Public Class SiteOptionalFieldAssignment
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Created with this control as Owner; it is exposed through PageManager and receives the site
    ''' list's selection changes.
    ''' </summary>
    Private _pageManager As AuroraSetupPageManager = New AuroraSetupPageManager With {.Owner = Me}

    Private Sub SiteOptionalFieldAssignment_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Detached only in NavigationService_Navigating, once leaving the page is allowed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ' The exact type check means a subclass of SiteViewModel does not match, so the resource
        ' view model keeps its old Site.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(SiteViewModel) Then
            Dim viewmodel As SiteOptionalFieldAssignmentViewModel = Me.FindResource("siteOptFieldAssignmentVM")
            viewmodel.Site = DirectCast(Me.DataContext, SiteViewModel).Site
        End If
        SitesListing.Focus()
    End Sub

    ''' <summary>
    ''' Makes each generated row read its IsEnabled binding again so permission-driven enabling
    ''' matches current values; items without a realized row return Nothing from ContainerFromItem
    ''' and are skipped.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Dim items = TryCast(Me.OptionalFieldGridView.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each item In items
                Dim row = TryCast(Me.OptionalFieldGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub
    Private Sub OptionalFieldGridView_Sorting(sender As Object, e As GridViewSortingEventArgs) Handles OptionalFieldGridView.Sorting
        ' The grid's default sort is cancelled for this column because the sort key is
        ' ValueType.Name, not the cell value.
        If (e.Column.UniqueName = "ValueType") Then
            e.Cancel = True

            'Manually sort on the value type object.
            Dim existingDescriptor = (From d In OptionalFieldGridView.SortDescriptors.OfType(Of SortDescriptor(Of OptionalField, String)) Select d).FirstOrDefault
            ' Clicks cycle through states: the first adds an ascending sort, the second switches
            ' it to descending, and the third removes it and clears the column's arrow.
            If existingDescriptor Is Nothing Then
                ' A plain click replaces every other column's sort; a multi-column click keeps
                ' them.
                If Not e.IsMultipleColumnSorting Then
                    OptionalFieldGridView.SortDescriptors.Clear()
                End If
                Dim descriptor As New SortDescriptor(Of OptionalField, String)
                descriptor.SortingExpression = Function(t) t.ValueType.Name
                descriptor.SortDirection = System.ComponentModel.ListSortDirection.Ascending
                OptionalFieldGridView.SortDescriptors.Add(descriptor)
                e.Column.SortingState = SortingState.Ascending
            Else
                If existingDescriptor.SortDirection = ListSortDirection.Ascending Then
                    existingDescriptor.SortDirection = ListSortDirection.Descending
                    e.Column.SortingState = SortingState.Descending
                Else
                    OptionalFieldGridView.SortDescriptors.Remove(existingDescriptor)
                    e.Column.SortingState = SortingState.None
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the resource view model's Site in step when a new SiteViewModel is assigned, for
    ''' example by Initialize.
    ''' </summary>
    Private Sub OptionalFieldSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(SiteViewModel) Then
            Dim viewmodel As SiteOptionalFieldAssignmentViewModel = Me.FindResource("siteOptFieldAssignmentVM")
            viewmodel.Site = DirectCast(Me.DataContext, SiteViewModel).Site
        End If

    End Sub

    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        'Check for permissions.

        Dim principle = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Both conditions are needed: Master or Administrator, and also Edit-OptionalFields. An
        ' Administrator without Edit-OptionalFields is refused.
        If Not (principle.IsInRole("Master") OrElse principle.IsInRole("Administrator")) OrElse Not principle.IsInRole("Edit-OptionalFields") Then
            Dim caption = GetResource("SiteOptionalFields", Nothing)
            Dim message As String = String.Format(GetResource("NoPermissionToEdit", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        ' Checked before the Try, so Refresh is not reached on this path or the permission path.
        If DatabaseState.CanConnect = False Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing),
                            MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim saveSuccessful As Boolean = False
        Try
            ' If the DataContext is not a SiteViewModel, the result stays False; if the site has
            ' no OptionalFields, nothing is saved but the result is True.
            If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(SiteViewModel) Then
                If DirectCast(Me.DataContext, SiteViewModel).Site.OptionalFields IsNot Nothing Then
                    DirectCast(Me.DataContext, SiteViewModel).Site.OptionalFields.Save()
                End If

                saveSuccessful = True
            End If
        Catch ex As SecurityException
            Dim caption = GetResource("SiteOptionalFields", Nothing)
            Dim message As String = String.Format(GetResource("NoPermissionToEdit", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioConcurrencyException
            Dim caption As String = GetResource("ConcurrencyExceptionTitle", Nothing)
            Dim message As String = GetResource("ConcurrencyExceptionMessage", Nothing)

            ' In both branches OptionalFields.Refresh(False) runs; on Yes, Save is called again
            ' and its result becomes this call's result, so each new conflict prompts the user
            ' again.
            If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                'User chooses not to overwrite, reload the data.
                DirectCast(Me.DataContext, SiteViewModel).Site.OptionalFields.Refresh(False)
            Else
                'Overwrite with user's changes.
                DirectCast(Me.DataContext, SiteViewModel).Site.OptionalFields.Refresh(False)
                saveSuccessful = Save()
            End If
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("SaveError", Nothing)
            ' The full exception text and stack trace go to the log; the user sees only the
            ' generic SaveError message.
            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")

            MessageBox.Show(message, GetResource("SiteOptionalFields", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Runs after success or any caught failure. After a retry, the nested Save has already
        ' refreshed once.
        Me.Refresh()
        Return saveSuccessful
    End Function
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)

        If viewModel IsNot Nothing Then
            ' Both the site's list and the global ApplicationSettings list must exist; the global
            ' list is refreshed first, then the site's, then the resource view model's Site is set
            ' again.
            If viewModel.Site.OptionalFields IsNot Nothing And ApplicationSettings.SiteOptionalFields IsNot Nothing Then
                ApplicationSettings.SiteOptionalFields.Refresh(True)
                viewModel.Site.OptionalFields.Refresh(True)

                Dim optVM As SiteOptionalFieldAssignmentViewModel = Me.FindResource("siteOptFieldAssignmentVM")
                optVM.Site = DirectCast(Me.DataContext, SiteViewModel).Site
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when there is no SiteViewModel, no OptionalFields or no changes. Yes returns
    ''' Save's result, No discards the changes and returns True, and Cancel returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim canExit As Boolean = True

        Dim siteVM As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then
            If siteVM.Site.OptionalFields IsNot Nothing Then
                If siteVM.Site.OptionalFields.WasModified Then
                    Dim caption = GetResource("ConfirmExit", Nothing)
                    Dim message = GetResource("SaveChangesQuestion", Nothing)

                    Select Case MessageBox.Show(message, caption, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                        Case MessageBoxResult.Yes
                            ' The wait cursor lasts only for the Using block, covering the save
                            ' and any prompts it raises.
                            Using New WaitCursor
                                canExit = Save()
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                siteVM.Site.OptionalFields.RejectChanges()
                            End Using

                            Exit Select
                        Case Else
                            canExit = False

                            Exit Select
                    End Select
                End If
            End If
        End If

        Return canExit

    End Function

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Friend Sub Initialize(currentSite As Site)
        ' Setting DataContext raises DataContextChanged, which passes the site to the resource
        ' view model before the list selection is set.
        Me.DataContext = New SiteViewModel(currentSite)
        Me.SitesListing.SelectedItem = currentSite
    End Sub
    Private Sub IAuroraSetupControl_Initialize(currentSite As Site) Implements IAuroraSetupControl.Initialize
        Me.Initialize(currentSite)
    End Sub

    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Site selection handling belongs to the page manager; this control only forwards the
        ' event.
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' AndAlso skips ConfirmExit when the database is unreachable, so navigation is cancelled
        ' without prompting; once leaving is allowed, the handler is removed so later navigations
        ' do not prompt.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
End Class
