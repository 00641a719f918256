' Shows and edits the sound list of one site on a setup page. Initialize wraps the site in a
' SiteViewModel that becomes the DataContext. The add and delete handlers and Save each check the
' database connection, then a role on the current principal, then work on site.Sounds inside a Try
' block. That block turns permission, lost-connection and other errors into message boxes, and it
' logs only the unexpected ones. Loaded attaches a Navigating handler that runs ConfirmExit, which
' can save or discard pending changes, or cancel the navigation.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Telerik.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class SoundSetup
    Inherits Page
    Implements INotifyPropertyChanged
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Built with this page as its Owner, and receives the page's sites-list selection changes.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Sets the DataContext first, then selects the same site in SitesListing.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Runs on every load, and the Navigating handler is attached here. The handler removes itself
    ''' after a permitted exit, so each load attaches it once more.
    ''' </summary>
    Private Sub SoundSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating  'Attach Navigation Handler
        AddButton.Focus()
    End Sub

    ''' <summary>
    ''' Makes permission-driven bindings reread their sources without waiting for change
    ''' notifications. This covers the add button's Visibility, the grid's IsEnabled when that
    ''' binding exists, and the Visibility of each row's DeleteButton.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
        If SoundGrid.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then
            SoundGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        End If
        For i As Integer = 0 To SoundGrid.Items.Count - 1
            ' Each item's ContentPresenter is fetched through the generator, and the button is
            ' found by name inside its template. Rows whose template has no DeleteButton are
            ' skipped.
            Dim container = CType(SoundGrid.ItemContainerGenerator.ContainerFromItem(SoundGrid.Items.Item(i)), ContentPresenter)
            Dim deleteButton = TryCast(container.ContentTemplate.FindName("DeleteButton", container), Button)
            If deleteButton IsNot Nothing Then
                deleteButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lets the user pick one or more .wav files and creates one sound per file. The name is the
    ''' file name without its folder, and the full path is passed as well; a file ending in
    ''' \alarm.wav gives a sound named alarm.wav. The connection and role checks run before the
    ''' dialog opens, and the same errors are caught again in case Create raises them.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        'Check Database Server Status
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Check permissions
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Sounds") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Add
        Try
            Dim viewModel As SiteViewModel = DataContext
            ' Exit Try leaves with nothing added when no SiteViewModel is bound.
            If viewModel Is Nothing Then Exit Try
            Dim dialog As New Microsoft.Win32.OpenFileDialog() With {.DefaultExt = ".wav", .Filter = "Alarm Files (*.wav)|*.wav", .FilterIndex = 0, .Multiselect = True}
            ' ShowDialog returns a nullable Boolean, and GetValueOrDefault treats Nothing the same
            ' as a cancelled dialog.
            If dialog.ShowDialog.GetValueOrDefault() Then
                For Each fileName As String In dialog.FileNames
                    viewModel.Site.Sounds.Create(IO.Path.GetFileName(fileName), fileName)
                Next
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("AddError")
            ' Only unexpected exceptions are logged, with full text and stack trace; permission
            ' and connection failures just show a message.
            ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, GetResource("Sound"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the DeleteButton of a grid row, taking the sound from the clicked button's
    ''' DataContext. After the general delete confirmation the sound is stopped. A second Yes/No
    ''' prompt, defaulting to No, appears only when IsAssigned is True; otherwise the sound is
    ''' removed at once.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        'Check Database Server Status
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Check permissions
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Sounds") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Delete
        Try
            ' sender is typed Object, so DataContext is read late-bound at run time, and a Nothing
            ' value exits without deleting.
            Dim sound As Sound = sender.DataContext
            If sound Is Nothing Then Exit Try
            If HelperFunctions.ConfirmDelete(Utils.GetResource("Sound"), sound.Name, Title, True) Then
                Dim viewModel As SiteViewModel = DataContext
                If viewModel Is Nothing Then Exit Try
                'Stop the sound if it's playing and then check if it's being used by any hardware
                sound.Stop()
                ' Stop has already run by here, even if the user then declines the second prompt.
                If sound.IsAssigned Then
                    'Sound is used by some hardware, so confirm deletion
                    If MessageBox.Show(String.Format(GetResource("ConfirmAssignedSoundDeletion"), sound.Name), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
                        viewModel.Site.Sounds.Remove(sound)
                    End If
                Else
                    'Sound is not being used, so no need to confirm deletion
                    viewModel.Site.Sounds.Remove(sound)
                End If
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = GetResource("DeleteError")
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when site.Sounds.Save completes, either directly or through the retry
    ''' after a concurrency conflict. A failed check, failed validation or caught exception returns
    ''' False.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        'Check Database Server Status
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        'Check permissions
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Sounds") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        'Save
        Dim site As Site = TryCast(DataContext, SiteViewModel).Site
        If site Is Nothing Then Return False
        If site.Sounds Is Nothing Then Return False
        Dim wasSaved As Boolean = False
        Dim validationMessages As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Or, unlike OrElse, evaluates both sides, so the binding check on Root and the
        ' collection's Validate both run and fill their lists before any message is built.
        If Not ValidationHelper.IsValid(Root, validationMessages) Or Not site.Sounds.Validate(validationErrors) Then
            ' Passes the collection's errors to the bindings under Root so they are re-evaluated
            ' against them.
            ValidationHelper.RevalidateBindings(Root, validationErrors)
            For Each validationError As ValvivioValidationError In validationErrors
                Dim errorMessage As String
                ' Prefixes each error with the instance's Name when it has a non-blank Name
                ' property, else with its type name. A sound named Siren with message X becomes
                ' "Siren: X". Messages already present from the binding check are not added twice.
                If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                    errorMessage = $"{validationError.Instance.Name}: {validationError.ErrorMessage}"
                Else
                    errorMessage = $"{validationError.Instance.GetType().Name}: {validationError.ErrorMessage}"
                End If
                If Not validationMessages.Contains(errorMessage) Then
                    validationMessages.Add(errorMessage)
                End If
            Next
            Dim message As New Text.StringBuilder
            For Each errorMessage As String In validationMessages
                message.AppendLine(errorMessage)
            Next
            MessageBox.Show(message.ToString, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ' Using disposes the WaitCursor whether Save returns or throws.
                Using New WaitCursor()
                    site.Sounds.Save()
                    wasSaved = True
                End Using
            Catch ex As Security.SecurityException
                MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Utils.GetResource("Sound")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioValidationException
                ValidationHelper.RevalidateBindings(Root, ex.InvalidPropertyErrors)
                MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                Dim concurrencyTitle = GetResource("ConcurrencyExceptionTitle")
                Dim concurrencyMessage = GetResource("ConcurrencyExceptionMessage")
                ' No reloads with Refresh(False) and leaves wasSaved False. Yes reloads with
                ' Refresh(True) and calls Save again, whose result becomes this call's result, so
                ' each new conflict prompts again.
                Dim result = MessageBox.Show(concurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If result = MessageBoxResult.No Then
                    site.Sounds.Refresh(False)
                Else
                    site.Sounds.Refresh(True)
                    wasSaved = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim message As String = GetResource("SaveError")
                ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return wasSaved
    End Function

    ''' <summary>
    ''' Reloads with Refresh(True), the same call Save makes before retrying after a conflict.
    ''' Returns quietly when no site or sound collection is bound.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim site As Site = TryCast(DataContext, SiteViewModel).Site
        If site Is Nothing Then Return
        If site.Sounds Is Nothing Then Return
        site.Sounds.Refresh(True)
    End Sub

    ''' <summary>
    ''' Returns True when leaving is allowed, and also when nothing is bound. The prompt appears
    ''' when the collection reports changes or the bindings under Root are invalid. Yes allows exit
    ''' only if Save returns True, No rejects the changes and allows exit, and any other result
    ''' blocks exit.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim viewModel As SiteViewModel = CType(DataContext, SiteViewModel)
        If viewModel Is Nothing Then Return True
        Dim site As Site = viewModel.Site
        If site Is Nothing Then Return True
        If site.Sounds Is Nothing Then Return True

        Dim canExit As Boolean = True
        Dim validationMessages As New List(Of String)
        ' OrElse skips the binding check once WasModified is True.
        If site.Sounds.WasModified OrElse Not ValidationHelper.IsValid(Root, validationMessages) Then
            Select Case MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    Using New WaitCursor()
                        canExit = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor()
                        site.Sounds.RejectChanges()
                    End Using
                Case Else
                    canExit = False
            End Select
        End If
        Return canExit
    End Function

    ''' <summary>
    ''' While the database is unreachable, navigation is cancelled without asking. When ConfirmExit
    ''' allows leaving, the handler detaches itself so later navigations do not run it again.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect Then
            If ConfirmExit() Then
                RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating  'Unattach Navigation Handler
            Else
                e.Cancel = True
            End If
        Else
            e.Cancel = True
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
