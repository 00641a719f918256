Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports System.Xml
Imports System.Windows.Media


Partial Public Class UserPage
    ''' <summary>
    ''' Holds the first non-empty password text seen by password_PasswordChanged. It stays Nothing
    ''' until the password box raises its first change.
    ''' </summary>
    Private _startingPwValue As String = Nothing
    ''' <summary>
    ''' Set to True by every PasswordChanged event on the password box, and nothing in this class
    ''' sets it back to False.
    ''' </summary>
    Private _pwChanged As Boolean = False
    ''' <summary>
    ''' Cleared to False whenever a LostFocus handler adds a mismatch adorner to one of the two
    ''' password boxes.
    ''' </summary>
    Private _pwSet As Boolean = False
    ''' <summary>
    ''' The principal being edited, kept equal to the page's DataContext by OnDataContextChanged.
    ''' The page listens to its PropertyChanged only while it is held here, so it must be replaced
    ''' only through the DataContext to keep the subscription paired.
    ''' </summary>
    Private _principal As ValvivioPrincipal
    ''' <summary>
    ''' Shared by every UserPage instance. It holds one view model per site enrolled for the
    ''' signed-in principal and is built on first access through userSiteVMs. After that,
    ''' PrincipalSiteCollectionChangedHandler adds and removes entries.
    ''' </summary>
    Private Shared _userSiteVMs As ObservableCollection(Of UserSiteViewModel)
    ''' <summary>
    ''' Records whether the password box had an error adorner when the identity type moved away from
    ''' Valvivio. IdentityType_SelectionChanged uses it to put the adorner back when the type
    ''' returns.
    ''' </summary>
    Private _hadValvivioPrincipalPasswordError As Boolean = false
    ''' <summary>
    ''' Same as the flag above, but for the re-enter password box.
    ''' </summary>
    Private _hadValvivioPrincipalReenterPasswordError As Boolean = False
    ''' <summary>
    ''' The permission labels that ChangingUserType turns on or off. They are enabled only for
    ''' principals holding the VisitorUser role, and they are stripped from all others.
    ''' </summary>
    Private VisitorOnlyPermissions As New List(Of String)({"ViewVisitorsOnly", "EditVisitorsOnly"})

    ''' <summary>
    ''' Shared event. Save raises it after saving the principal that is also
    ''' Thread.CurrentPrincipal, so listeners on any page can re-read the signed-in user's rights.
    ''' </summary>
    Public Shared Event UserPermissionsChanged()

    ''' <summary>
    ''' Public view of the shared site view models. Reading it triggers the lazy build in
    ''' userSiteVMs.
    ''' </summary>
    Public Shared ReadOnly Property AssignedSites As ObservableCollection(Of UserSiteViewModel)
        Get
            Return userSiteVMs
        End Get
    End Property

    ''' <summary>
    ''' Builds the shared collection only once per process. The first access requires
    ''' Thread.CurrentPrincipal to be a ValvivioPrincipal, because the DirectCast throws for any
    ''' other principal type. Each view model is created without a Principal; OnDataContextChanged
    ''' assigns one later.
    ''' </summary>
    Private Shared ReadOnly Property userSiteVMs As ObservableCollection(Of UserSiteViewModel)
        Get
            If _userSiteVMs Is Nothing Then
                _userSiteVMs = New ObservableCollection(Of UserSiteViewModel)
                For Each s As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                    _userSiteVMs.Add(New UserSiteViewModel(s))
                Next
            End If
            Return _userSiteVMs
        End Get
    End Property

    ''' <summary>
    ''' Shared routed commands. Their CanExecute handlers below always return True, so refusals only
    ''' surface as SecurityException from the role calls inside the Executed handlers.
    ''' </summary>
    Public Shared PermissionChangeCommand As New RoutedCommand
    Public Shared GroupPermissionChangeCommand As New RoutedCommand
    Public Shared SiteChangeCommand As New RoutedCommand

    ''' <summary>
    ''' Keeps _principal, its PropertyChanged subscription and the site view models in step with the
    ''' DataContext. The old handler is removed before _principal is overwritten; otherwise the page
    ''' would keep reacting to a principal it no longer shows. The DirectCast accepts Nothing but
    ''' throws if the DataContext is set to any other type.
    ''' </summary>
    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        If _principal IsNot Nothing Then
            RemoveHandler _principal.PropertyChanged, AddressOf PrincipalPropertyChangedHandler
        End If

        _principal = DirectCast(e.NewValue, ValvivioPrincipal)

        If _principal IsNot Nothing Then
            ' A principal that already exists is reloaded before it is shown. A new principal has
            ' nothing stored to reload.
            If Not _principal.IsNew Then
                _principal.Refresh(False)
            End If
            AddHandler _principal.PropertyChanged, AddressOf PrincipalPropertyChangedHandler
        End If

        ' Principal property has changed, update VM's associated..
        For Each vm As UserSiteViewModel In userSiteVMs
            ' Runs even when the new DataContext is Nothing, so every shared view model is then
            ' left with a Nothing principal.
            vm.Principal = _principal
        Next
    End Sub

    ''' <summary>
    ''' Only the IsDeleted notification matters. Clearing the DataContext first unhooks this handler
    ''' and sets _principal to Nothing. As a result, ConfirmExit inside the Navigating handler finds
    ''' nothing to confirm, and GoBack is not met with a save prompt for a principal that no longer
    ''' exists.
    ''' </summary>
    Private Sub PrincipalPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' If Principal was deleted while we are viewing it we need to navigate back
        If e.PropertyName = "IsDeleted" Then
            ' When the page is not hosted by a navigation service, it has nowhere to go back to,
            ' so the deletion is ignored.
            If Me.NavigationService IsNot Nothing Then
                MessageBox.Show(ResourceTools.GetResource("PrincipalDeletedMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                Me.DataContext = Nothing
                NavigationService.GoBack()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Subscribes to the signed-in principal's Sites collection so the shared site view models
    ''' follow additions and removals. The handler runs for every page instance that has been
    ''' initialized.
    ''' </summary>
    Private Sub UserPage_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        AddHandler DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf PrincipalSiteCollectionChangedHandler
    End Sub

    ''' <summary>
    ''' NavigationService is only available once the page is in its navigation host, so the
    ''' Navigating hook is attached here. ChangingIdentityType and ChangingUserType do nothing until
    ''' IsLoaded is True, which makes this their first effective call. The DirectCast requires a
    ''' principal DataContext at load time.
    ''' </summary>
    Private Sub UserPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ChangingIdentityType(DirectCast(Me.DataContext, ValvivioPrincipal).IdentityType)
        ChangingUserType()
        UpdatePermissionBindings()
        GivenName.Focus()
    End Sub

    ''' <summary>
    ''' Forces each listed binding to re-read its source so the page sections match the current
    ''' principal after the DataContext changes. GetBindingExpression returns Nothing for an unbound
    ''' property, so each listed property must carry a binding in the markup, or UpdateTarget fails.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        UserInfoDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        AuthenticationTypeSection.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        SetPasswordControls.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        UserNameControls.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        ResetPasswordControls.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        ChangeForgottenPassword.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        PasswordReset.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ' Editing yourself: the forgotten-password change is disabled, the reset button is enabled
        ' and the user type is locked. SetCurrentValue changes the value while leaving the
        ' bindings in place, so a later UpdateTarget can restore the bound values.
        If _principal IsNot Nothing AndAlso _principal Is Thread.CurrentPrincipal Then
            ChangeForgottenPassword.SetCurrentValue(UIElement.IsEnabledProperty, False)
            PasswordReset.SetCurrentValue(UIElement.IsEnabledProperty, True)
            UserTypes.SetCurrentValue(UIElement.IsEnabledProperty, False)
        Else
            ' The user-type selector is enabled only when the edited principal's Type is strictly
            ' lower than the signed-in user's. For example, a signed-in Type of 3 against an
            ' edited Type of 3 leaves it disabled, while 3 against 2 enables it. This branch reads
            ' _principal.Type, so it expects a principal to be set.
            If _principal.Type >= DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Type Then
                UserTypes.SetCurrentValue(UIElement.IsEnabledProperty, False)
            Else
                UserTypes.SetCurrentValue(UIElement.IsEnabledProperty, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' If the database is unreachable, every navigation away is cancelled. Otherwise ConfirmExit
    ''' decides: it cancels on Cancel or on a failed save. On approval, the handler detaches itself
    ''' so later navigations from the same host are not prompted again; Loaded attaches it once more
    ''' when the page is shown again.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' If frame is navigating, ensure it is not us navigating away
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' When both boxes hold identical text, including both being empty, error adorners are stripped
    ''' from this box and from ReenterPassword. When they differ, an InvalidAdorner is added to this
    ''' box and the mismatch tooltip is placed on ReenterPassword. The add is guarded by GetAdorners
    ''' returning Nothing, so repeated focus losses do not stack adorners.
    ''' </summary>
    Private Sub password_LostFocus(sender As Object, e As RoutedEventArgs)
        If password.Password.ToString.Equals(ReenterPassword.Password.ToString()) Then
            ' AdornerLayer.GetAdornerLayer returns Nothing when no adorner layer sits above the
            ' element. The next call therefore requires the box to be inside a window or
            ' AdornerDecorator.
            Dim lowLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(sender)
            Dim ar() As Adorner = lowLayer.GetAdorners(sender)
            If ar IsNot Nothing Then
                Dim i As Integer
                ' Removes every adorner by index; the array is a snapshot, so removing from the
                ' layer does not disturb the loop.
                For i = 0 To System.Linq.Enumerable.Count(ar) - 1
                    lowLayer.Remove(ar(i))
                Next i
                CType(sender, FrameworkElement).ToolTip = Nothing
            End If

            Dim highLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
            ' Queries the layer found for the password box but asks about ReenterPassword. This
            ' relies on both boxes sharing one adorner layer.
            Dim ar1() As Adorner = lowLayer.GetAdorners(ReenterPassword)
            If ar1 IsNot Nothing Then
                Dim i As Integer
                For i = 0 To System.Linq.Enumerable.Count(ar1) - 1
                    highLayer.Remove(ar1(i))
                Next i
                ReenterPassword.ToolTip = Nothing
            End If
        Else
            ' The layer found from ReenterPassword is also used to adorn the password box, again
            ' relying on both boxes sharing one layer.
            Dim aLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
            If aLayer.GetAdorners(password) Is Nothing Then
                aLayer.Add(New InvalidAdorner(Me.password))
                Dim tt As New ToolTip
                tt.Content = ResourceTools.GetResource("PasswordDoesNotMatch")
                ReenterPassword.ToolTip = tt
                _pwSet = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of password_LostFocus. On a match it clears both boxes' adorners and tooltips. On a
    ''' mismatch it adorns ReenterPassword itself and gives it the mismatch tooltip, once only.
    ''' </summary>
    Private Sub ReenterPassword_LostFocus(sender As Object, e As RoutedEventArgs)
        If password.Password.ToString.Equals(ReenterPassword.Password.ToString()) Then
            Dim lowLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(sender)
            Dim ar() As Adorner = lowLayer.GetAdorners(sender)
            If ar IsNot Nothing Then
                Dim i As Integer
                For i = 0 To System.Linq.Enumerable.Count(ar) - 1
                    lowLayer.Remove(ar(i))
                Next i
                CType(sender, FrameworkElement).ToolTip = Nothing
            End If

            Dim highLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(password)
            ' Looks up the password box's adorners through the layer found for ReenterPassword,
            ' which assumes a shared layer.
            Dim ar1() As Adorner = lowLayer.GetAdorners(password)
            If ar1 IsNot Nothing Then
                Dim i As Integer
                For i = 0 To System.Linq.Enumerable.Count(ar1) - 1
                    highLayer.Remove(ar1(i))
                Next i
                password.ToolTip = Nothing
            End If
        Else
            Dim aLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
            If aLayer.GetAdorners(ReenterPassword) Is Nothing Then
                aLayer.Add(New InvalidAdorner(Me.ReenterPassword))
                Dim tt As New ToolTip
                tt.Content = ResourceTools.GetResource("PasswordDoesNotMatch")
                ReenterPassword.ToolTip = tt
                _pwSet = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the image editor modally with the edited principal as its DataContext. Any photo
    ''' change is therefore made on the same object this page shows, and ShowDialog blocks until the
    ''' editor closes.
    ''' </summary>
    Private Sub AddPhotoButton_Click(sender As Object, e As RoutedEventArgs) Handles AddPhotoButton.Click
        Dim img As New ImageEditorUI
        img.DataContext = _principal
        Dim window As New ValvivioDialogWindow With {.Content = img, .ResizeMode = ResizeMode.NoResize}
        window.Title = ResourceTools.GetResource("ImageEditor")
        window.WindowStartupLocation = WindowStartupLocation.CenterScreen
        window.ShowDialog()
    End Sub

    ''' <summary>
    ''' The search dialog is built for the principal's current identity type and shares the
    ''' principal as its DataContext. Whatever it writes back lands directly on the edited
    ''' principal.
    ''' </summary>
    Private Sub DomainUserSearch_Click(sender As Object, e As RoutedEventArgs) Handles DomainUserSearch.Click
        Dim search As New ADSearch(_principal.IdentityType)
        search.DataContext = _principal
        Dim window As New ValvivioDialogWindow With {.Content = search}
        window.ShowDialog()
    End Sub

    ''' <summary>
    ''' Does nothing when there is no photo. A SecurityException from clearing the photo is reported
    ''' with the principal's full name in the NoPermissionToEdit text. Any other exception is logged
    ''' with its stack trace and shown with the same resource text unformatted.
    ''' </summary>
    Private Sub DeletePhotoButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePhotoButton.Click
        If _principal.Photo IsNot Nothing Then
            Try
                _principal.Photo = Nothing
            Catch er As Security.SecurityException
                MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToEdit"), If(_principal IsNot Nothing, String.Format("{0} {1}", _principal.GivenName, _principal.Surname), ResourceTools.GetResource("Users"))), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("Delete Photo Error{1}{0}{1}{2}", ex.ToString, Environment.NewLine, ex.StackTrace))
                Dim caption As String = ResourceTools.GetResource("NoPermissionToEdit")
                MessageBox.Show(caption, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks the identity to reset its password. A non-ValvivioIdentity makes CType throw
    ''' InvalidCastException, which reaches the general catch and shows SaveError. On a concurrency
    ''' conflict the user picks between Refresh() on No and Refresh(True) for any other answer; the
    ''' reset itself is not repeated here.
    ''' </summary>
    Private Sub PasswordReset_Click(sender As Object, e As RoutedEventArgs) Handles PasswordReset.Click
        Try
            CType(_principal.Identity, ValvivioIdentity).ResetPassword()
        Catch ex As ValvivioConcurrencyException
            Dim caption As String = ResourceTools.GetResource("ConcurrencyExceptionTitle")
            Dim message As String = ResourceTools.GetResource("ConcurrencyExceptionMessage")
            Select Case MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning)
                Case MessageBoxResult.No ' update model with values from DB
                    _principal.Refresh()
                Case Else ' overwrite the DB
                    _principal.Refresh(True)
            End Select
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' ResetPassword has already logged the failure.
            MessageBox.Show(ResourceTools.GetResource("SaveError"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only after the principal is stored. The caller needs Edit-Users, or Add-Users
    ''' when the principal is new; with Add-Users alone on an existing principal the method shows
    ''' NoPermissionToEdit and returns False. Otherwise it gathers password-box errors, runs UI
    ''' binding validation, pushes the typed password into the identity, validates the model, then
    ''' either saves and refreshes the page or lists every problem in one message box.
    ''' </summary>
    Public Function Save() As Boolean
        If Not (Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse (Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew)) Then
            ' The NoPermissionToEdit text is formatted with the page Title here, whereas
            ' DeletePhotoButton_Click formats it with the principal's name.
            Dim caption As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit"), Title)
            MessageBox.Show(caption, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        Else
            Dim badInputs As New List(Of String)()
            Dim errorList As New List(Of ValvivioValidationError)
            Dim passwordLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(password)
            Dim reEnterLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
            ' IsVisible, unlike Visibility, is False when any ancestor is collapsed. A box hidden
            ' inside a collapsed section therefore does not count as shown.
            Dim pwVisible As Boolean = (ReenterPassword.IsVisible OrElse (password.IsVisible AndAlso SetPasswordControls.Visibility = Windows.Visibility.Visible))
            Dim pwValid As Boolean
            ' If Password and ReenterPasswords are visible (or password is visible and setPasswordControls are visible)
            If pwVisible Then

                ' A tooltip on a password box marks an error flagged by an earlier check. A
                ' flagged but blank password becomes a report line built from the tooltip text. A
                ' non-blank one has its tooltip cleared, and passwordLayer is set to Nothing, so
                ' the adorner cleanup after a successful save skips this box.
                If passwordLayer IsNot Nothing AndAlso password.ToolTip IsNot Nothing Then
                    If String.IsNullOrWhiteSpace(password.Password) Then
                        badInputs.Add(String.Format("{0}: {1}", ResourceTools.GetResource("Password"), password.ToolTip.Content.ToString()))
                    Else
                        password.ToolTip = Nothing
                        passwordLayer = Nothing
                        If badInputs.Count > 0 Then
                            Dim passwordRequired As String = String.Format("{0}: {1}", ResourceTools.GetResource("Password"), ResourceTools.GetResource("PasswordRequired"))
                            For Each item As String In badInputs
                                If item.ToString = passwordRequired Then
                                    badInputs.Remove(item)
                                End If
                            Next
                        End If
                    End If
                    ' The re-enter box is reported only when it was flagged and its text still
                    ' differs from the password. In every other case its tooltip is cleared and
                    ' reEnterLayer is set to Nothing, which likewise skips its adorner cleanup
                    ' after the save.
                    If reEnterLayer IsNot Nothing AndAlso ReenterPassword.ToolTip IsNot Nothing AndAlso Not String.Equals(password.Password, ReenterPassword.Password) Then
                        badInputs.Add(String.Format("{0}: {1}", ResourceTools.GetResource("Password"), ReenterPassword.ToolTip.Content.ToString()))
                    Else
                        ReenterPassword.ToolTip = Nothing
                        reEnterLayer = Nothing
                        If badInputs.Count > 0 Then
                            Dim reEnterpasswordRequired As String = String.Format("{0}: {1}", ResourceTools.GetResource("Password"), ResourceTools.GetResource("ReenterPasswordRequired"))
                            ' Iterates over a copy because removing from a List(Of T) while
                            ' enumerating that same list throws InvalidOperationException.
                            For Each item As String In New List(Of String)(badInputs)
                                If item.ToString = reEnterpasswordRequired Then
                                    badInputs.Remove(item)
                                End If
                            Next
                        End If
                    End If
                    'Should remove generic User required message that is added by default when tooltips are added to UI
                    If password.ToolTip Is Nothing AndAlso ReenterPassword.ToolTip Is Nothing AndAlso badInputs.Count > 0 Then
                        For Each item As String In badInputs
                            badInputs.Remove(item)
                        Next
                    End If
                Else
                    ' Reached when the password box has no layer or no tooltip. Both tooltips are
                    ' then dropped, so stale error text cannot leak into the report.
                    password.ToolTip = Nothing
                    ReenterPassword.ToolTip = Nothing
                End If
            End If

            ' A hidden re-enter box means no match is needed. Otherwise the two texts must be
            ' equal ordinally, which is case-sensitive: for example, "Abc1" against "abc1" fails.
            ' Any collected password line also fails the check.
            pwValid = (Not ReenterPassword.IsVisible OrElse ReenterPassword.Password.Equals(password.Password)) AndAlso badInputs.Count = 0


            ' Validates all UI bindings on the page. badInputs is handed in and later printed
            ' first in the error report.
            Dim inputValid As Boolean = ValidationHelper.IsValid(Me, badInputs)

            ' The typed password is written to the identity only when the set-password section is
            ' shown, the Valvivio identity type is selected, and every check so far has passed.
            ' TryCast skips other identity kinds silently. A setter exception becomes a Password
            ' line and fails pwValid, so the save below is skipped.
            If SetPasswordControls.Visibility = Visibility.Visible AndAlso Me.IdentityType.SelectedItem = Enums.IdentityType.Valvivio Then
                If pwValid AndAlso inputValid Then
                    Try
                        Dim id As ValvivioIdentity = TryCast(_principal.Identity, ValvivioIdentity)

                        If id IsNot Nothing Then
                            id.Password = Me.password.Password
                        End If
                    Catch ex As Exception
                        badInputs.Add(String.Format("{0}: {1}", ResourceTools.GetResource("Password"), ex.Message))
                        pwValid = False
                        ErrorManagement.LogError(String.Format("Save Error{1}{0}{1}{2}", ex.ToString, Environment.NewLine, ex.StackTrace))
                    End Try
                End If
            End If

            ' Runs even when the UI checks already failed, so the report can show model errors
            ' alongside input errors.
            Dim modelValid As Boolean = Me._principal.Validate(errorList)

            If inputValid AndAlso modelValid AndAlso pwValid Then
                Try
                    ' Only this call and the refresh steps after it sit inside the Try. Exceptions
                    ' from the validation steps above propagate to the caller, which ConfirmExit
                    ' catches.
                    _principal.Save(False)
                    ' Handles the principal being cleared from the page during the save, for
                    ' example by the IsDeleted handler. The page refresh is then skipped and False
                    ' is returned.
                    If _principal Is Nothing Then Return False
                    ' Re-reads section bindings whose values depend on the principal's stored
                    ' state, and empties both password boxes so a saved password is not left on
                    ' screen.
                    Me.SetPasswordControls.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
                    Me.UserNameControls.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    Me.ResetPasswordControls.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
                    password.Password = ""
                    ReenterPassword.Password = ""

                    Me.AuthenticationTypeSection.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    Me.UserNameControls.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    Me.DomainUserNameControls.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    ' When the edited principal equals the signed-in one, the thread principal is
                    ' replaced with this instance so later IsInRole checks see the saved roles.
                    ' The shared event then lets other pages react.
                    If Object.Equals(_principal, TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)) Then
                        Thread.CurrentPrincipal = _principal
                        RaiseEvent UserPermissionsChanged()
                    End If
                    ' Repaints every permission checkbox from the permissions XML, starting at the
                    ' document element's first child.
                    RecursePermissionsXML(PermissionsGroupBox.FindResource("myPermissions").Document.DocumentElement.FirstChild)
                    ' Removes leftover error adorners, except for boxes whose layer variable was
                    ' set to Nothing during the checks above.
                    If passwordLayer IsNot Nothing Then
                        Dim ar() As Adorner = passwordLayer.GetAdorners(password)
                        If ar IsNot Nothing Then
                            Dim i As Integer
                            For i = 0 To System.Linq.Enumerable.Count(ar) - 1
                                passwordLayer.Remove(ar(i))
                            Next i
                        End If
                    End If
                    If reEnterLayer IsNot Nothing Then
                        Dim ar1() As Adorner = reEnterLayer.GetAdorners(ReenterPassword)
                        If ar1 IsNot Nothing Then
                            Dim i As Integer
                            For i = 0 To System.Linq.Enumerable.Count(ar1) - 1
                                reEnterLayer.Remove(ar1(i))
                            Next i
                        End If
                    End If
                    Return True
                Catch xSecurity As Security.SecurityException
                    MessageBox.Show(xSecurity.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                Catch ex As ValvivioConcurrencyException
                    Dim caption As String = ResourceTools.GetResource("ConcurrencyExceptionTitle")
                    Dim message As String = ResourceTools.GetResource("ConcurrencyExceptionMessage")
                    Select Case MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning)
                        Case MessageBoxResult.No ' update model with values from DB
                            _principal.Refresh()
                            Return False
                        Case Else ' overwrite the DB
                            _principal.Refresh(True)
                            Return Save()
                    End Select

                Catch ex As ValvivioDatabaseConnectionLostException
                    ' Shows the connection-lost message and then falls through to the final Return
                    ' False.
                    MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"),
                                ResourceTools.GetResource("DatabaseConnectionLost"),
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Catch ex As Exception
                    ' Any other failure is logged with its stack trace, SaveError is shown, and
                    ' the method falls through to Return False.
                    Dim caption As String = ResourceTools.GetResource("SaveError")
                    ErrorManagement.LogError(String.Format("Save Error{1}{0}{1}{2}", ex.ToString, Environment.NewLine, ex.StackTrace))
                    MessageBox.Show(caption, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' Validation failed: the failing bindings are re-marked from errorList, and a
                ' model error naming Password adorns the password box with the first such message.
                ' The adorner is added only when none is present.
                ValidationHelper.RevalidateBindings(Me, errorList)
                Dim errorPassword = errorList.Where(Function(x) x.PropertyNames.Contains("Password"))
                If errorPassword.Count > 0 Then
                    Dim lowLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(password)
                    Dim ar() As Adorner = lowLayer.GetAdorners(password)
                    If ar Is Nothing Then
                        lowLayer.Add(New InvalidAdorner(password))
                        Dim tt As New ToolTip
                        tt.Content = errorPassword(0).ErrorMessage
                        password.ToolTip = tt
                    End If
                End If
                ' The report lists input errors first, then model errors as the localized first
                ' property name and the message. For example, an error on Surname reading Required
                ' becomes that resource text, a colon and Required. A line is skipped when
                ' badInputs already holds the same text.
                Dim sb As New StringBuilder
                For Each item As String In badInputs
                    sb.AppendLine(item)
                Next
                For Each se As ValvivioValidationError In errorList
                    Dim errorMessage As String = String.Format("{0}: {1}", ResourceTools.GetResource(se.PropertyNames(0)), se.ErrorMessage)
                    If (Not badInputs.Contains(errorMessage)) Then
                        sb.AppendLine(errorMessage)
                    End If
                Next
                ' A shown re-enter box that is blank or differs from the password always adds the
                ' mismatch line once, and adorns the box if it has no adorner yet.
                If ReenterPassword.IsVisible AndAlso (Not ReenterPassword.Password.Equals(password.Password) OrElse String.IsNullOrWhiteSpace(ReenterPassword.Password)) Then
                    Dim passwordValidation As String = String.Format("{0}: {1}", ResourceTools.GetResource("Password"), ResourceTools.GetResource("PasswordDoesNotMatch"))
                    If (Not badInputs.Contains(passwordValidation)) Then
                        sb.AppendLine(passwordValidation)
                    End If
                    Dim aLayer As AdornerLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
                    If aLayer.GetAdorners(ReenterPassword) Is Nothing Then
                        aLayer.Add(New InvalidAdorner(Me.ReenterPassword))
                        Dim tt As New ToolTip
                        tt.Content = ResourceTools.GetResource("PasswordDoesNotMatch")
                        ReenterPassword.ToolTip = tt
                    End If
                End If
                MessageBox.Show(sb.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        ' Reached by the validation-failure path and by the exception paths that do not return on
        ' their own.
        Return False
    End Function


    ''' <summary>
    ''' Refreshes the signed-in principal's enrolled sites when present, reloads the edited
    ''' principal, and repaints the permission tree. It expects _principal to be set.
    ''' </summary>
    Public Sub Refresh()
        If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites IsNot Nothing Then
            DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Refresh(True)
        End If
        _principal.Refresh(False)
        Dim data As XmlDataProvider = DirectCast(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider)
        Dim docElement As XmlElement = data.Document.DocumentElement
        RecursePermissionsXML(docElement.FirstChild)
    End Sub


    ''' <summary>
    ''' Convenience overload for callers that do not care whether a prompt was shown.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim displayedMessage As Boolean
        Return ConfirmExit(displayedMessage)
    End Function

    ''' <summary>
    ''' Returns True when leaving is allowed. Without a principal, or with an unmodified, existing
    ''' and valid one, it returns True at once and sets displayedMessage to False. Otherwise the
    ''' user chooses: Yes returns the result of Save, No discards the changes and detaches the
    ''' principal before returning True, and Cancel or closing the box returns False.
    ''' </summary>
    Public Function ConfirmExit(ByRef displayedMessage As Boolean) As Boolean
        displayedMessage = False

        ' A new principal always triggers the prompt, even if nothing was typed, as does any
        ' binding error on the page.
        If _principal IsNot Nothing AndAlso ((_principal.WasModified OrElse _principal.IsNew) OrElse Not ValidationHelper.IsValid(Me, New List(Of String)())) Then
            displayedMessage = True
            Dim caption As String = ResourceTools.GetResource("ConfirmExit")
            Dim message As String
            ' The generic question is used when the principal has no name yet, and the named
            ' question otherwise.
            If String.IsNullOrWhiteSpace(_principal.Name) Then
                message = ResourceTools.GetResource("SaveChangesQuestion")
            Else
                message = String.Format(ResourceTools.GetResource("SaveChangesToQuestion"), _principal.Name)
            End If

            Select Case MessageBox.Show(message, caption, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                Case MessageBoxResult.Yes
                    Try
                        ' Using disposes the wait cursor even if Save throws. The catch covers
                        ' exceptions that escape Save's own handlers, such as those from its
                        ' validation steps.
                        Using New WaitCursor()
                            Return Save()
                        End Using
                    Catch ex As Exception
                        Dim captionError As String = ResourceTools.GetResource("SaveError")
                        ErrorManagement.LogError(String.Format("Save Error{1}{0}{1}{2}", ex.ToString, Environment.NewLine, ex.StackTrace))
                        MessageBox.Show(captionError, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try

                Case MessageBoxResult.No
                    Using New WaitCursor()
                        ' Restores the principal's stored values, then repaints the permission
                        ' checkboxes so they show the restored roles.
                        _principal.RejectChanges()
                        Dim data As XmlDataProvider = DirectCast(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider)
                        Dim docElement As XmlElement = data.Document.DocumentElement
                        RecursePermissionsXML(docElement.FirstChild)
                    End Using
                    Dim bindings As New List(Of System.Windows.Data.BindingExpression)
                    ValidationHelper.GetBindingExpressions(Me, bindings)

                    For Each binding As System.Windows.Data.BindingExpression In bindings
                        ' Only bindings currently in error are re-read, so error visuals from the
                        ' discarded input clear without disturbing valid bindings.
                        If binding.HasError Then
                            binding.UpdateTarget()
                        End If
                    Next

                    ' _principal is cleared before the DataContext, so OnDataContextChanged finds
                    ' no principal to unhook and receives Nothing as the new value.
                    _principal = Nothing
                    Me.DataContext = Nothing
                Case Else
                    Return False
            End Select
        End If
        Return True
    End Function


    ''' <summary>
    ''' An event with no added item, such as a cleared selection, is ignored. ChangingIdentityType
    ''' updates the IsWebEnabled checkbox first. Then, for a directory identity, the password
    ''' adorners are removed and remembered. For any other type, the remembered adorners are
    ''' restored. For example, a mismatch under Valvivio, a switch to ADDS and a switch back
    ''' re-shows the adorner, though not its tooltip.
    ''' </summary>
    Private Sub IdentityType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        If e.AddedItems.Count = 0 Then
            Return
        End If
        Dim lowLayer As AdornerLayer

        Dim addedType = CType(e.AddedItems(0), Enums.IdentityType)
        ChangingIdentityType(addedType)

        Select Case addedType
            Case Enums.IdentityType.ADDS, Enums.IdentityType.MSAM
                ' Without the ActiveDirectory license the method returns before touching adorners,
                ' so any password errors stay visible.
                If Not SoftwareRegistration.IsLicensedFor(LicenseType.ActiveDirectory) Then
                    Return
                End If

                If e.RemovedItems.Count > 0 Then
                    ' Adorners are captured only when the previous type was Valvivio. Moving
                    ' between the two directory types leaves the remembered flags unchanged.
                    If DirectCast(e.RemovedItems(0), Enums.IdentityType) = Enums.IdentityType.Valvivio Then
                        lowLayer = AdornerLayer.GetAdornerLayer(password)
                        If lowLayer IsNot Nothing Then
                            Dim ar() As Adorner = lowLayer.GetAdorners(password)
                            If ar IsNot Nothing Then
                                _hadValvivioPrincipalPasswordError = True
                                Dim i As Integer
                                For i = 0 To System.Linq.Enumerable.Count(ar) - 1
                                    lowLayer.Remove(ar(i))
                                Next i
                            Else
                                _hadValvivioPrincipalPasswordError = False
                            End If
                        End If

                        lowLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
                        If lowLayer IsNot Nothing Then
                            Dim ar() As Adorner = lowLayer.GetAdorners(ReenterPassword)
                            If ar IsNot Nothing Then
                                _hadValvivioPrincipalReenterPasswordError = True
                                Dim i As Integer
                                For i = 0 To System.Linq.Enumerable.Count(ar) - 1
                                    lowLayer.Remove(ar(i))
                                Next i
                            Else
                                _hadValvivioPrincipalReenterPasswordError = False
                            End If
                        End If
                    End If

                End If
            Case Else

                ' The flags are not reset after restoring, so they keep their values until the
                ' next switch away from Valvivio recomputes them.
                If _hadValvivioPrincipalPasswordError Then

                    lowLayer = AdornerLayer.GetAdornerLayer(password)
                    If lowLayer IsNot Nothing Then
                        If lowLayer.GetAdorners(password) Is Nothing Then
                            lowLayer.Add(New InvalidAdorner(password))
                        End If
                    End If

                End If

                If _hadValvivioPrincipalReenterPasswordError Then

                    lowLayer = AdornerLayer.GetAdornerLayer(ReenterPassword)
                    If lowLayer IsNot Nothing Then
                        If lowLayer.GetAdorners(ReenterPassword) Is Nothing Then
                            lowLayer.Add(New InvalidAdorner(ReenterPassword))
                        End If
                    End If

                End If

        End Select
    End Sub

    ''' <summary>
    ''' Handles one permission checkbox. e.Source carries the principal and e.OriginalSource is the
    ''' checkbox, whose DataContext is the XML permission node with the role name as its text. A
    ''' SecurityException from the role calls flips the checkbox back and shows the message.
    ''' </summary>
    Private Sub PermissionChange_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim user As ValvivioPrincipal = TryCast(CType(e.Source, Control).DataContext, ValvivioPrincipal)
        Dim checkbox As CheckBox = TryCast(e.OriginalSource, CheckBox)

        ' Or evaluates both tests, which is harmless here because each is only a null check.
        If user Is Nothing Or checkbox Is Nothing Then
            Return
        End If

        Dim element As XmlElement = TryCast(checkbox.DataContext, XmlElement)
        If element Is Nothing Then
            Return
        End If
        Dim permission As String = element.InnerText

        Try

            ' IsChecked is a nullable Boolean, so an indeterminate checkbox fails this test and
            ' takes the removal branch.
            If checkbox.IsChecked Then
                'If permission is not in the user's roles, add it
                If Not user.IsInRole(permission) Then
                    user.AddRole(permission)
                    ' Granting a non-View permission also grants the first View- sibling in the
                    ' same group, excluding View-OnlineTransactions. For example, checking
                    ' Edit-Doors in a group that holds View-Doors adds View-Doors as well. The
                    ' loop exits at the first View- sibling, whether or not that role was already
                    ' held.
                    If Not permission.Contains("View-") Then

                        ' ChildNodes yields Object, so child is late-bound; only nodes named
                        ' Permission qualify.
                        For Each child In element.ParentNode.ChildNodes
                            ' add View- permission as well
                            If child.InnerText.contains("View-") AndAlso child.Name = "Permission" AndAlso child.InnerText <> "View-OnlineTransactions" Then
                                If Not user.IsInRole(child.InnerText) Then
                                    user.AddRole(child.InnerText)
                                    'Need to update the binding of the "View CheckBox"
                                    Dim viewTreeViewItem As TreeViewItem = GetTreeViewItem(Permissions, child)
                                    If viewTreeViewItem IsNot Nothing Then
                                        Dim head As DependencyObject = viewTreeViewItem.Template.FindName("PART_Header", viewTreeViewItem)
                                        If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                                            Dim viewCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                                            If viewCheckbox IsNot Nothing Then
                                                Dim viewbindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(viewCheckbox, ToggleButton.IsCheckedProperty)
                                                If viewbindingExpression IsNot Nothing Then
                                                    viewbindingExpression.UpdateTarget()
                                                End If
                                            End If

                                        End If
                                    End If

                                End If
                                Exit For
                            End If
                        Next
                    End If
                End If

            Else

                ' Unchecking removes only this role; sibling roles granted alongside it stay.
                If user.IsInRole(permission) Then
                    user.RemoveRole(permission)
                End If

            End If

            ' GetTreeViewItem fills bindings with every ancestor TreeViewItem of the changed node.
            ' Their header checkboxes are refreshed because group checkboxes derive their state
            ' from their children.
            Dim bindings As New List(Of TreeViewItem)
            GetTreeViewItem(Permissions, element, bindings)

            For Each tvItem As TreeViewItem In bindings
                Dim head As DependencyObject = tvItem.Template.FindName("PART_Header", tvItem)
                If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                    Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                    If hCheckbox IsNot Nothing Then
                        Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty)
                        ' Called without a null check, so each ancestor's header checkbox must
                        ' have an IsChecked binding.
                        bindingExpression.UpdateTarget()
                    End If

                End If
            Next


        Catch ex As Security.SecurityException
            ' Flips the checkbox back to undo the visual toggle for the refused change; an
            ' indeterminate value stays indeterminate.
            checkbox.IsChecked = Not checkbox.IsChecked
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PermissionChange_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Handles a group checkbox. Checking grants every Permission below the group, at any depth;
    ''' unchecking removes them. The group's ancestors are refreshed first, then every descendant
    ''' checkbox through RefreshChildrenBinding. The helpers catch SecurityException themselves, so
    ''' a refusal partway leaves the roles already changed in place.
    ''' </summary>
    Private Sub GroupPermissionChange_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim user As ValvivioPrincipal = TryCast(CType(e.Source, Control).DataContext, ValvivioPrincipal)
        Dim checkbox As CheckBox = TryCast(e.OriginalSource, CheckBox)

        If user Is Nothing Or checkbox Is Nothing Then
            Return
        End If

        Dim element As XmlElement = TryCast(checkbox.DataContext, XmlElement)
        If element Is Nothing Then
            Return
        End If


        Try

            If checkbox.IsChecked Then
                AddSubPermissions(user, element)
            Else
                RemoveSubPermissions(user, element)
            End If

            Dim bindings As New List(Of TreeViewItem)
            Dim tvItem As TreeViewItem = GetTreeViewItem(Permissions, element, bindings)

            For Each tVItem3 As TreeViewItem In bindings
                Dim head As DependencyObject = tVItem3.Template.FindName("PART_Header", tVItem3)
                If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                    Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                    If hCheckbox IsNot Nothing Then
                        Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty)
                        bindingExpression.UpdateTarget()
                    End If

                End If
            Next

            If tvItem IsNot Nothing Then
                RefreshChildrenBinding(tvItem)
            End If
        Catch ex As Security.SecurityException
            checkbox.IsChecked = Not checkbox.IsChecked
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub GroupPermissionChange_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub


    ''' <summary>
    ''' Depth-first search over the tree's item containers for the TreeViewItem whose DataContext is
    ''' the very same object as item. Collapsed items are expanded so their child containers get
    ''' generated, and they are collapsed again afterwards. When ancestors is given, each
    ''' TreeViewItem on the path is appended on the way back up, nearest parent first; the match
    ''' itself and the root TreeView are not included. Returns Nothing when there is no match.
    ''' </summary>
    Private Function GetTreeViewItem(ByVal container As ItemsControl,
                                     ByVal item As Object,
                                     ByVal Optional ancestors As List(Of TreeViewItem) = Nothing) As TreeViewItem
        Dim toReturn As TreeViewItem = Nothing
        If container IsNot Nothing Then

            ' The match test is reference identity, so a different XmlNode with equal content does
            ' not match.
            If container.DataContext Is item Then
                Return TryCast(container, TreeViewItem)
            End If

            ' For the root TreeView, which is not a TreeViewItem, this reads the property's
            ' default value of False, and the restore step below skips it.
            Dim previouslyExpanded As Boolean = CBool(container.GetValue(TreeViewItem.IsExpandedProperty))

            If TypeOf container Is TreeViewItem AndAlso Not CType(container, TreeViewItem).IsExpanded Then
                container.SetValue(TreeViewItem.IsExpandedProperty, True)
            End If

            ' Templates must be applied before the items presenter and its panel can be looked up
            ' in the visual tree.
            container.ApplyTemplate()

            Dim itemsPresenter As ItemsPresenter = CType(container.Template.FindName("ItemsHost", container), ItemsPresenter)

            If itemsPresenter IsNot Nothing Then
                itemsPresenter.ApplyTemplate()
            Else
                ' Falls back to searching the visual tree, and forces a layout pass when the
                ' presenter has not been created yet.
                itemsPresenter = FindVisualChild(Of ItemsPresenter)(container)
                If itemsPresenter Is Nothing Then
                    container.UpdateLayout()
                    itemsPresenter = FindVisualChild(Of ItemsPresenter)(container)
                End If
            End If

            ' Requires the presenter to exist and already hold its panel as its first visual
            ' child; otherwise this line throws.
            Dim itemsHostPanel As System.Windows.Controls.Panel = DirectCast(VisualTreeHelper.GetChild(itemsPresenter, 0), System.Windows.Controls.Panel)
            Dim itemsCollection As UIElementCollection
            itemsCollection = itemsHostPanel.Children

            Dim treeViewPanel = TryCast(itemsHostPanel, MyVirtualizingStackPanel)

            For i As Integer = 0 To container.Items.Count - 1

                Dim subContainer As TreeViewItem
                ' With the custom virtualizing panel, index i is brought into view first so its
                ' container is generated before ContainerFromIndex asks for it. Otherwise the
                ' existing container is fetched and then scrolled into view.
                If treeViewPanel IsNot Nothing Then
                    treeViewPanel.BringIntoView(i)

                    subContainer = CType(container.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
                Else
                    'Bring item into view to maintain virtualization
                    subContainer = CType(container.ItemContainerGenerator.ContainerFromIndex(i), TreeViewItem)
                    subContainer.BringIntoView()
                End If
                If subContainer IsNot Nothing Then
                    'Search the next level for the object.
                    toReturn = GetTreeViewItem(subContainer, item, ancestors)

                    If toReturn IsNot Nothing Then
                        Exit For
                    End If
                End If


            Next

            ' Collapses again any item that was expanded only for the search, so the user's view
            ' is not left expanded.
            If TypeOf container Is TreeViewItem AndAlso Not previouslyExpanded Then
                container.SetValue(TreeViewItem.IsExpandedProperty, False)

            End If

        End If

        ' Example: for Permissions, GroupA, GroupB and then the target permission, the list
        ' receives GroupB and then GroupA.
        If ancestors IsNot Nothing AndAlso toReturn IsNot Nothing AndAlso TypeOf container Is TreeViewItem Then
            ancestors.Add(DirectCast(container, TreeViewItem))
        End If

        Return toReturn
    End Function


    ''' <summary>
    ''' Pre-order depth-first search. Each child is tested before its own descendants, so the first
    ''' match nearest the start of the tree wins. Returns Nothing when no descendant is of type T.
    ''' </summary>
    Private Function FindVisualChild(Of T As Visual)(visual As Visual) As T
        Dim i As Integer
        For i = 0 To VisualTreeHelper.GetChildrenCount(visual) - 1

            Dim child = TryCast(VisualTreeHelper.GetChild(visual, i), Visual)

            If child IsNot Nothing Then
                Dim correctlyTyped = TryCast(child, T)
                If correctlyTyped IsNot Nothing Then

                    Return correctlyTyped
                End If

                Dim descendent = FindVisualChild(Of T)(child)
                If descendent IsNot Nothing Then
                    Return descendent
                End If
            End If

        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Re-reads the IsChecked binding of each child's header checkbox and descends into children
    ''' named Group. Finding each child's container expands item as needed, and item is collapsed
    ''' again afterwards if it started collapsed. item must not be Nothing, because its expansion
    ''' state is read first.
    ''' </summary>
    Private Sub RefreshChildrenBinding(ByVal item As TreeViewItem)
        Dim previouslyExpanded As Boolean = CBool(item.GetValue(TreeViewItem.IsExpandedProperty))
        For Each childData In item.Items
            Dim childContainer As TreeViewItem = GetTreeViewItem(item, childData)
            If childContainer IsNot Nothing Then
                Dim head As DependencyObject = childContainer.Template.FindName("PART_Header", childContainer)
                If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                    Dim checkbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                    If checkbox IsNot Nothing Then
                        Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(checkbox, ToggleButton.IsCheckedProperty)
                        If bindingExpression IsNot Nothing Then
                            bindingExpression.UpdateTarget()
                        End If
                    End If
                End If
                If TypeOf childData Is XmlNode AndAlso DirectCast(childData, XmlNode).Name = "Group" Then
                    RefreshChildrenBinding(childContainer)
                End If
            End If
        Next
        If Not previouslyExpanded Then
            item.SetValue(TreeViewItem.IsExpandedProperty, False)
        End If
    End Sub

    ''' <summary>
    ''' Grants the text of every Permission node below node, descending into Group nodes at any
    ''' depth; other node names are ignored. Roles already held are skipped, so repeated calls
    ''' change nothing. Each recursion level catches its own SecurityException. A refusal inside a
    ''' nested group therefore shows a message and ends only that group, while the outer loop
    ''' continues and earlier grants stay.
    ''' </summary>
    Private Sub AddSubPermissions(user As ValvivioPrincipal, node As XmlNode)
        Try

            If node.HasChildNodes = True Then

                For Each child As XmlNode In node.ChildNodes

                    If child.Name = "Group" Then
                        AddSubPermissions(user, child)
                    End If

                    If child.Name = "Permission" Then
                        If Not user.IsInRole(child.InnerText) Then
                            user.AddRole(child.InnerText)
                        End If
                    End If

                Next

            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Removes every Permission below node, descending into Group nodes, each level catching its
    ''' own SecurityException. The local flag notes that this level removed View-Users or Edit-Users
    ''' from the principal shown on the page. In that case a refusal later in the same level also
    ''' strips Add-Users and Delete-Users before the message is shown.
    ''' </summary>
    Private Sub RemoveSubPermissions(user As ValvivioPrincipal, node As XmlNode)
        Dim raisePermissionsChanged As Boolean = False
        Try

            If node.HasChildNodes = True Then

                For Each child As XmlNode In node.ChildNodes

                    If child.Name = "Group" Then
                        RemoveSubPermissions(user, child)
                    End If

                    If child.Name = "Permission" Then
                        If user.IsInRole(child.InnerText) Then
                            If (child.InnerText = "View-Users" OrElse child.InnerText = "Edit-Users") AndAlso user = _principal Then
                                raisePermissionsChanged = True
                            End If
                            user.RemoveRole(child.InnerText)
                        End If
                    End If

                Next

            End If

        Catch ex As Security.SecurityException
            If raisePermissionsChanged Then
                user.RemoveRole("Add-Users")
                user.RemoveRole("Delete-Users")
            End If
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the shared site view models in step with the signed-in principal's site collection.
    ''' For each added site, any existing view model for it is replaced with one bound to this
    ''' page's principal. Removed sites drop their view model, and exceptions from that removal are
    ''' ignored. Other collection actions, such as Reset, are not handled. With several pages
    ''' subscribed, each one replaces the entry in turn, so the last handler's principal wins.
    ''' </summary>
    Private Sub PrincipalSiteCollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.Action = NotifyCollectionChangedAction.Add Then

            For Each i As Object In e.NewItems

                ' Remove any pre-existing VM's for the associated Site
                Dim oldVM As UserSiteViewModel = userSiteVMs.FirstOrDefault(Function(vm) vm.Site.Equals(DirectCast(i, Site)))
                If oldVM IsNot Nothing Then
                    userSiteVMs.Remove(oldVM)
                End If

                userSiteVMs.Add(New UserSiteViewModel(DirectCast(i, Site)) With {.Principal = _principal})
            Next

        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each i As Object In e.OldItems
                Dim oldVM As UserSiteViewModel = userSiteVMs.FirstOrDefault(Function(x) x.Site = CType(i, Site))
                If oldVM IsNot Nothing Then
                    Try
                        userSiteVMs.Remove(oldVM)
                    Catch
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Repaints the checkboxes for root and every following sibling. The sibling chain is recursed
    ''' before the current node, so siblings are processed last to first, using one stack frame per
    ''' sibling. The chain stops at the first non-element node, such as a comment. Top-level nodes,
    ''' which have no ancestors, refresh their own header checkbox, and Group nodes then refresh all
    ''' descendants.
    ''' </summary>
    Private Sub RecursePermissionsXML(ByVal root As XmlNode)
        If TypeOf root Is XmlElement Then

            If Not root.NextSibling Is Nothing Then
                RecursePermissionsXML(root.NextSibling)
            End If

            Dim bindings As New List(Of TreeViewItem)

            Dim tvItem As TreeViewItem = GetTreeViewItem(Permissions, root, bindings)
            If root.Name = "Group" Then
                ' An empty ancestor list means the node sits at the top level of the tree, where
                ' its own checkbox has to be refreshed directly.
                If bindings.Count = 0 Then
                    If tvItem IsNot Nothing Then
                        Dim head As DependencyObject = tvItem.Template.FindName("PART_Header", tvItem)
                        If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                            Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                            If hCheckbox IsNot Nothing Then
                                Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty)
                                bindingExpression.UpdateTarget()
                            End If

                        End If
                    End If
                End If

                ' Descendants of a group are refreshed here, which is why nested nodes never need
                ' their own pass through this method. tvItem must have been found, because
                ' RefreshChildrenBinding reads from it.
                RefreshChildrenBinding(tvItem)
            End If

            'Update the checkbox UI for permission only
            If root.Name = "Permission" Then
                If bindings.Count = 0 Then
                    If tvItem IsNot Nothing Then
                        Dim head As DependencyObject = tvItem.Template.FindName("PART_Header", tvItem)
                        If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                            Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                            If hCheckbox IsNot Nothing Then
                                If BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty).UpdateTarget()
                                End If

                            End If

                        End If
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Removes a fixed list of role names from the edited principal. View-Users and Edit-Users are
    ''' kept when editing yourself, so the bulk buttons cannot remove your own user-management
    ''' rights. Role names outside this list, such as VisitorUser, Master or Administrator, are left
    ''' as they are. A SecurityException stops at the failing role, leaving earlier removals done,
    ''' and is reported here instead of being passed on.
    ''' </summary>
    Private Sub RemoveAllRoles()

        ' Returns silently when the signed-in principal is not a ValvivioPrincipal or nothing is
        ' being edited.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        If _principal Is Nothing Then Return

        Try
            With _principal
                .RemoveRole("View-People")
                .RemoveRole("View-Credentials")
                .RemoveRole("View-OptionalFieldValues")
                .RemoveRole("View-Visits")

                .RemoveRole("View-Hardware")
                .RemoveRole("View-Doors")
                .RemoveRole("View-AuxiliaryOutputs")
                .RemoveRole("View-Inputs")
                .RemoveRole("View-IOCBs")
                .RemoveRole("View-GlobalIOs")
                .RemoveRole("View-Floors")
                .RemoveRole("View-Cameras")
                .RemoveRole("View-Zones")
                .RemoveRole("View-Partitions")
                .RemoveRole("View-Areas")
                .RemoveRole("View-IntrusionUsers")
                .RemoveRole("View-Gateways")
                .RemoveRole("View-SiteInformation")
                .RemoveRole("View-Priorities")
                .RemoveRole("View-Sounds")
                .RemoveRole("View-EventSettings")
                .RemoveRole("View-Groups")
                .RemoveRole("View-GroupAccessLevels")
                .RemoveRole("View-TimeZones")
                .RemoveRole("View-Holidays")
                .RemoveRole("View-Present3")
                .RemoveRole("View-DeviceImages")
                .RemoveRole("View-Maps")
                ' Reference comparison: only the very same instance as Thread.CurrentPrincipal
                ' keeps this role.
                If Not _principal Is Thread.CurrentPrincipal Then
                    .RemoveRole("View-Users")
                End If
                .RemoveRole("View-OptionalFields")
                .RemoveRole("View-DoorStatus")
                .RemoveRole("View-InputStatus")
                .RemoveRole("View-OutputStatus")
                .RemoveRole("View-IOCBInputStatus")
                .RemoveRole("View-IOCBOutputStatus")
                .RemoveRole("View-FloorStatus")
                .RemoveRole("View-PanelStatus")
                .RemoveRole("View-ScheduleStatus")
                .RemoveRole("View-IntrusionZoneStatus")
                .RemoveRole("View-IntrusionPartitionStatus")
                .RemoveRole("View-IntrusionAreaStatus")
                .RemoveRole("View-OnlineTransactions")
                .RemoveRole("View-SoftwareConnectionsStatus")
                .RemoveRole("View-TransactionResponse")
                .RemoveRole("View-AlarmWatch")
                .RemoveRole("View-GatewayStatus")
                .RemoveRole("View-EPlexOperation")


                .RemoveRole("Add-People")
                .RemoveRole("Add-Credentials")
                .RemoveRole("Add-PersonPhotos")
                .RemoveRole("Add-Visits")
                .RemoveRole("Add-Hardware")
                .RemoveRole("Add-Banks")

                .RemoveRole("Add-Priorities")
                .RemoveRole("Add-Sounds")
                .RemoveRole("Add-EventSettings")
                .RemoveRole("Add-TimeZones")
                .RemoveRole("Add-Holidays")
                .RemoveRole("Add-DeviceImages")
                .RemoveRole("Add-Maps")
                .RemoveRole("Add-Users")
                .RemoveRole("Add-OptionalFields")
                .RemoveRole("Add-CardTemplates")

                .RemoveRole("Edit-People")
                .RemoveRole("Edit-Credentials")
                .RemoveRole("Edit-PersonPhotos")
                .RemoveRole("Edit-OptionalFieldValues")
                .RemoveRole("Edit-Visits")
                .RemoveRole("Edit-Hardware")
                .RemoveRole("Edit-Doors")
                .RemoveRole("Edit-AuxiliaryOutputs")
                .RemoveRole("Edit-Inputs")
                .RemoveRole("Edit-IOCBs")
                .RemoveRole("Edit-GlobalIOs")
                .RemoveRole("Edit-Floors")
                .RemoveRole("Edit-Cameras")
                .RemoveRole("Edit-Zones")
                .RemoveRole("Edit-Partitions")
                .RemoveRole("Edit-Areas")
                .RemoveRole("Edit-IntrusionUsers")
                .RemoveRole("Edit-Gateways")
                .RemoveRole("Edit-SiteInformation")
                .RemoveRole("Edit-Priorities")
                .RemoveRole("Edit-Sounds")
                .RemoveRole("Edit-EventSettings")
                .RemoveRole("Edit-Groups")
                .RemoveRole("Edit-GroupAccessLevels")
                .RemoveRole("Edit-TimeZones")
                .RemoveRole("Edit-Holidays")
                .RemoveRole("Edit-Present3")
                .RemoveRole("Edit-Maps")
                If Not _principal Is Thread.CurrentPrincipal Then
                    .RemoveRole("Edit-Users")
                End If
                .RemoveRole("Edit-OptionalFields")
                .RemoveRole("Edit-CardTemplates")
                .RemoveRole("Edit-TransactionResponse")
                .RemoveRole("Edit-AlarmWatch")

                .RemoveRole("Delete-People")
                .RemoveRole("Delete-Credentials")
                .RemoveRole("Delete-PersonPhotos")
                .RemoveRole("Delete-Hardware")
                .RemoveRole("Delete-Banks")
                .RemoveRole("Delete-Priorities")
                .RemoveRole("Delete-Sounds")
                .RemoveRole("Delete-EventSettings")
                .RemoveRole("Delete-TimeZones")
                .RemoveRole("Delete-Holidays")
                .RemoveRole("Delete-DeviceImages")
                .RemoveRole("Delete-Maps")
                .RemoveRole("Delete-Users")
                .RemoveRole("Delete-OptionalFields")
                .RemoveRole("Delete-CardTemplates")

                .RemoveRole("CanArm")
                .RemoveRole("CanDisarm")
                .RemoveRole("CanPulse")
                .RemoveRole("CanTimed")
                .RemoveRole("CanRevertToSchedule")
                .RemoveRole("CanLockdown")
                .RemoveRole("CanViewCCTV")
                .RemoveRole("CanPrint")
                .RemoveRole("CanImport")
                .RemoveRole("CanExport")
                .RemoveRole("CanRunReports")
                .RemoveRole("ViewVisitorsOnly")
                .RemoveRole("EditVisitorsOnly")

                .RemoveRole("IsWebEnabled")
            End With

        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Adds every role in its list on top of the roles already held, without removing anything
    ''' first. The visitor-only roles are added only for principals with VisitorUser, and
    ''' IsWebEnabled only for the Valvivio identity type. The tree is repainted even when no
    ''' principal is set.
    ''' </summary>
    Private Sub SelectAllButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        Try
            If _principal IsNot Nothing Then

                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")

                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")
                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")

                    .AddRole("Add-People")
                    .AddRole("Add-Credentials")
                    .AddRole("Add-PersonPhotos")
                    .AddRole("Add-Visits")
                    .AddRole("Add-Hardware")
                    .AddRole("Add-Banks")
                    .AddRole("Add-CardTemplates")
                    .AddRole("Add-Priorities")
                    .AddRole("Add-Sounds")
                    .AddRole("Add-EventSettings")
                    .AddRole("Add-TimeZones")
                    .AddRole("Add-Holidays")
                    .AddRole("Add-DeviceImages")
                    .AddRole("Add-Maps")
                    .AddRole("Add-Users")
                    .AddRole("Add-OptionalFields")

                    .AddRole("Edit-People")
                    .AddRole("Edit-Credentials")
                    .AddRole("Edit-PersonPhotos")
                    .AddRole("Edit-OptionalFieldValues")
                    .AddRole("Edit-Visits")

                    .AddRole("Edit-Hardware")
                    .AddRole("Edit-Doors")
                    .AddRole("Edit-AuxiliaryOutputs")
                    .AddRole("Edit-Inputs")
                    .AddRole("Edit-IOCBs")
                    .AddRole("Edit-GlobalIOs")
                    .AddRole("Edit-Floors")
                    .AddRole("Edit-Cameras")
                    .AddRole("Edit-Zones")
                    .AddRole("Edit-Partitions")
                    .AddRole("Edit-Areas")
                    .AddRole("Edit-IntrusionUsers")
                    .AddRole("Edit-Gateways")
                    .AddRole("Edit-CardTemplates")
                    .AddRole("Edit-SiteInformation")
                    .AddRole("Edit-Priorities")
                    .AddRole("Edit-Sounds")
                    .AddRole("Edit-EventSettings")
                    .AddRole("Edit-Groups")
                    .AddRole("Edit-GroupAccessLevels")
                    .AddRole("Edit-TimeZones")
                    .AddRole("Edit-Holidays")
                    .AddRole("Edit-Present3")
                    .AddRole("Edit-Maps")
                    .AddRole("Edit-Users")
                    .AddRole("Edit-OptionalFields")
                    .AddRole("Edit-TransactionResponse")
                    .AddRole("Edit-AlarmWatch")

                    .AddRole("Delete-People")
                    .AddRole("Delete-Credentials")
                    .AddRole("Delete-PersonPhotos")
                    .AddRole("Delete-Hardware")
                    .AddRole("Delete-Banks")
                    .AddRole("Delete-CardTemplates")
                    .AddRole("Delete-Priorities")
                    .AddRole("Delete-Sounds")
                    .AddRole("Delete-EventSettings")
                    .AddRole("Delete-TimeZones")
                    .AddRole("Delete-Holidays")
                    .AddRole("Delete-DeviceImages")
                    .AddRole("Delete-Maps")
                    .AddRole("Delete-Users")
                    .AddRole("Delete-OptionalFields")

                    .AddRole("CanArm")
                    .AddRole("CanDisarm")
                    .AddRole("CanPulse")
                    .AddRole("CanTimed")
                    .AddRole("CanRevertToSchedule")
                    .AddRole("CanLockdown")
                    .AddRole("CanViewCCTV")
                    .AddRole("CanPrint")
                    .AddRole("CanImport")
                    .AddRole("CanExport")
                    .AddRole("CanRunReports")

                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If

                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("EditVisitorsOnly")
                    End If

                    ' Matches ChangingIdentityType, which removes IsWebEnabled for directory
                    ' identity types.
                    If _principal.IdentityType = Enums.IdentityType.Valvivio Then
                        .AddRole("IsWebEnabled")
                    End If

                End With
            End If

            ' The first top-level item of the permissions tree must be an XmlElement, or the
            ' DirectCast throws. RecursePermissionsXML then walks it and its following siblings.
            Dim item As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(DirectCast(item, XmlElement))

        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' No Try is needed here because RemoveAllRoles reports its own SecurityException. When editing
    ''' yourself, View-Users and Edit-Users survive the reset.
    ''' </summary>
    Private Sub SelectNoneButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectNoneButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        If _principal Is Nothing Then Return
        If _principal IsNot Nothing Then
            RemoveAllRoles()
            Dim item As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(DirectCast(item, XmlElement))
        End If

    End Sub

    ''' <summary>
    ''' Resets with RemoveAllRoles, then grants only View- roles, plus ViewVisitorsOnly for visitor
    ''' users. On a self-edit, Edit-Users also survives the reset, so the result is not view-only.
    ''' </summary>
    Private Sub ViewAllButton_Click(sender As Object, e As RoutedEventArgs) Handles ViewAllButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")

                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")
                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")

                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If

                End With

                Dim item As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(DirectCast(item, XmlElement))

            End If

        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Resets, then grants the View- and Edit- roles, plus both visitor-only roles for visitor
    ''' users. No Add-, Delete-, Can or IsWebEnabled role is granted, apart from what the reset
    ''' keeps on a self-edit.
    ''' </summary>
    Private Sub EditAllButton_Click(sender As Object, e As RoutedEventArgs) Handles EditAllButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("View-People")
                    .AddRole("View-Credentials")
                    .AddRole("View-OptionalFieldValues")
                    .AddRole("View-Visits")

                    .AddRole("View-Hardware")
                    .AddRole("View-Doors")
                    .AddRole("View-AuxiliaryOutputs")
                    .AddRole("View-Inputs")
                    .AddRole("View-IOCBs")
                    .AddRole("View-GlobalIOs")
                    .AddRole("View-Floors")
                    .AddRole("View-Cameras")
                    .AddRole("View-Zones")
                    .AddRole("View-Partitions")
                    .AddRole("View-Areas")
                    .AddRole("View-IntrusionUsers")
                    .AddRole("View-Gateways")
                    .AddRole("View-SiteInformation")
                    .AddRole("View-Priorities")
                    .AddRole("View-Sounds")
                    .AddRole("View-EventSettings")
                    .AddRole("View-Groups")
                    .AddRole("View-GroupAccessLevels")
                    .AddRole("View-TimeZones")
                    .AddRole("View-Holidays")
                    .AddRole("View-Present3")
                    .AddRole("View-DeviceImages")
                    .AddRole("View-Maps")

                    .AddRole("View-Users")
                    .AddRole("View-OptionalFields")
                    .AddRole("View-DoorStatus")
                    .AddRole("View-InputStatus")
                    .AddRole("View-OutputStatus")
                    .AddRole("View-IOCBInputStatus")
                    .AddRole("View-IOCBOutputStatus")
                    .AddRole("View-FloorStatus")
                    .AddRole("View-PanelStatus")
                    .AddRole("View-ScheduleStatus")
                    .AddRole("View-IntrusionZoneStatus")
                    .AddRole("View-IntrusionPartitionStatus")
                    .AddRole("View-IntrusionAreaStatus")
                    .AddRole("View-OnlineTransactions")
                    .AddRole("View-SoftwareConnectionsStatus")
                    .AddRole("View-TransactionResponse")
                    .AddRole("View-AlarmWatch")
                    .AddRole("View-GatewayStatus")
                    .AddRole("View-EPlexOperation")

                    .AddRole("Edit-People")
                    .AddRole("Edit-Credentials")
                    .AddRole("Edit-PersonPhotos")
                    .AddRole("Edit-OptionalFieldValues")
                    .AddRole("Edit-Visits")

                    .AddRole("Edit-Hardware")
                    .AddRole("Edit-Doors")
                    .AddRole("Edit-AuxiliaryOutputs")
                    .AddRole("Edit-Inputs")
                    .AddRole("Edit-IOCBs")
                    .AddRole("Edit-GlobalIOs")
                    .AddRole("Edit-Floors")
                    .AddRole("Edit-Cameras")
                    .AddRole("Edit-Zones")
                    .AddRole("Edit-Partitions")
                    .AddRole("Edit-Areas")
                    .AddRole("Edit-IntrusionUsers")
                    .AddRole("Edit-Gateways")
                    .AddRole("Edit-CardTemplates")
                    .AddRole("Edit-SiteInformation")
                    .AddRole("Edit-Priorities")
                    .AddRole("Edit-Sounds")
                    .AddRole("Edit-EventSettings")
                    .AddRole("Edit-Groups")
                    .AddRole("Edit-GroupAccessLevels")
                    .AddRole("Edit-TimeZones")
                    .AddRole("Edit-Holidays")
                    .AddRole("Edit-Present3")
                    .AddRole("Edit-Maps")

                    .AddRole("Edit-Users")
                    .AddRole("Edit-OptionalFields")
                    .AddRole("Edit-TransactionResponse")
                    .AddRole("Edit-AlarmWatch")
                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("ViewVisitorsOnly")
                    End If

                    If _principal.IsInRole("VisitorUser") Then
                        .AddRole("EditVisitorsOnly")
                    End If

                End With
                Dim item As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(DirectCast(item, XmlElement))
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Resets, then grants only Delete- roles; no View- role is added. On a self-edit, View-Users
    ''' and Edit-Users remain from the reset.
    ''' </summary>
    Private Sub DeleteAllButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteAllButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        Try
            If _principal IsNot Nothing Then
                RemoveAllRoles()
                With _principal
                    .AddRole("Delete-People")
                    .AddRole("Delete-Credentials")
                    .AddRole("Delete-PersonPhotos")
                    .AddRole("Delete-Hardware")
                    .AddRole("Delete-Banks")
                    .AddRole("Delete-CardTemplates")
                    .AddRole("Delete-Priorities")
                    .AddRole("Delete-Sounds")
                    .AddRole("Delete-EventSettings")
                    .AddRole("Delete-TimeZones")
                    .AddRole("Delete-Holidays")
                    .AddRole("Delete-DeviceImages")
                    .AddRole("Delete-Maps")
                    .AddRole("Delete-Users")
                    .AddRole("Delete-OptionalFields")
                End With
                Dim item As Object = Permissions.Items.GetItemAt(0)
                RecursePermissionsXML(DirectCast(item, XmlElement))
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the View, Edit and Delete buttons, this does not reset first, so the Add- roles are
    ''' layered onto whatever the principal already has.
    ''' </summary>
    Private Sub AddAllButton_Click(sender As Object, e As RoutedEventArgs) Handles AddAllButton.Click
        'This security check was introduced because a View user with security clearence 99 could bypass the security level and elevate themselves
        'to edit user and higher levels of their security clearance.
        If TypeOf Thread.CurrentPrincipal IsNot ValvivioPrincipal Then Return
        Try
            If _principal IsNot Nothing Then
                With _principal
                    .AddRole("Add-People")
                    .AddRole("Add-Credentials")
                    .AddRole("Add-PersonPhotos")
                    .AddRole("Add-Visits")
                    .AddRole("Add-Hardware")
                    .AddRole("Add-Banks")
                    .AddRole("Add-CardTemplates")
                    .AddRole("Add-Priorities")
                    .AddRole("Add-Sounds")
                    .AddRole("Add-EventSettings")
                    .AddRole("Add-TimeZones")
                    .AddRole("Add-Holidays")
                    .AddRole("Add-DeviceImages")
                    .AddRole("Add-Maps")
                    .AddRole("Add-Users")
                    .AddRole("Add-OptionalFields")
                End With
            End If
            Dim item As Object = Permissions.Items.GetItemAt(0)
            RecursePermissionsXML(DirectCast(item, XmlElement))

        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("User"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ChangeForgottenPassword_Click(sender As Object, e As RoutedEventArgs) Handles ChangeForgottenPassword.Click
        'Only Master and Administrators can change a user forgotten password
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then Return
        ' SetCurrentValue leaves the bindings in place. UpdatePermissionBindings, or the
        ' UpdateTarget calls after a save, can therefore restore the bound visibility and enabled
        ' state.
        SetPasswordControls.SetCurrentValue(UIElement.VisibilityProperty, Visibility.Visible)
        UserNameControls.SetCurrentValue(UIElement.IsEnabledProperty, False)
        ResetPasswordControls.SetCurrentValue(UIElement.VisibilityProperty, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Sets up the IsWebEnabled checkbox for the chosen identity type and does nothing before the
    ''' page has loaded, when no tree containers exist yet. The permission is found by its label
    ''' attribute through XPath. A directory type removes the role and disables the box. Any other
    ''' type enables it when the signed-in user may edit, except for an Administrator editing a
    ''' Master principal.
    ''' </summary>
    Private Sub ChangingIdentityType(Type As Enums.IdentityType)
        If Not Me.IsLoaded Then Return
        Dim topLevel As XmlElement = DirectCast(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider).Document.DocumentElement
        If topLevel IsNot Nothing Then
            Dim isWebEnabledElement As XmlElement = CType(topLevel.SelectSingleNode("/Permissions/Permission[@label='IsWebEnabled']"), XmlElement)
            Dim isWebEnabledtreeView As TreeViewItem = GetTreeViewItem(Permissions, isWebEnabledElement)
            If isWebEnabledtreeView IsNot Nothing Then
                Dim isWebEnabledtreeViewCheckboxHead As DependencyObject = isWebEnabledtreeView.Template.FindName("PART_Header", isWebEnabledtreeView)
                If isWebEnabledtreeViewCheckboxHead IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(isWebEnabledtreeViewCheckboxHead) > 0 Then
                    Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(isWebEnabledtreeViewCheckboxHead, 0), CheckBox)
                    If hCheckbox IsNot Nothing Then
                        Select Case Type
                            Case Enums.IdentityType.ADDS, Enums.IdentityType.MSAM
                                ' Directory identities cannot hold IsWebEnabled, so the role is
                                ' dropped before the checkbox is refreshed to show it as cleared.
                                If _principal.IsInRole("IsWebEnabled") Then
                                    _principal.RemoveRole("IsWebEnabled")
                                End If
                                hCheckbox.IsEnabled = False
                                If BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty).UpdateTarget()
                                End If
                                If BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            Case Else
                                ' AndAlso binds tighter than OrElse, so this reads as Edit-Users,
                                ' or Add-Users together with a new principal. When the test fails,
                                ' the checkbox's enabled state is left as it was.
                                If (Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew) Then
                                    If _principal.IsInRole("Master") AndAlso Thread.CurrentPrincipal.IsInRole("Administrator") Then
                                        hCheckbox.IsEnabled = False
                                    Else
                                        hCheckbox.IsEnabled = True
                                    End If
                                End If
                                If BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                        End Select
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub UserTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skipped while no principal is shown, because ChangingUserType reads the principal's
        ' roles.
        If _principal IsNot Nothing Then ChangingUserType()
    End Sub

    ''' <summary>
    ''' For each visitor-only permission, finds its checkbox by label. When the principal holds
    ''' VisitorUser, the checkbox is enabled if the signed-in user may edit. Otherwise the role is
    ''' removed, the checkbox disabled, and its checked state refreshed. The decision rests only on
    ''' whether the principal currently holds the VisitorUser role.
    ''' </summary>
    Private Sub ChangingUserType()
        If Not Me.IsLoaded Then Return

        For Each permission As String In VisitorOnlyPermissions

            Dim topLevel As XmlElement = DirectCast(PermissionsGroupBox.FindResource("myPermissions"), XmlDataProvider).Document.DocumentElement
            If topLevel IsNot Nothing Then

                Dim element As XmlElement = CType(topLevel.SelectSingleNode(String.Format("/Permissions/Permission[@label='{0}']", permission)), XmlElement)

                Dim treeView As TreeViewItem = GetTreeViewItem(Permissions, element)
                If treeView IsNot Nothing Then
                    Dim head As DependencyObject = treeView.Template.FindName("PART_Header", treeView)
                    If head IsNot Nothing AndAlso VisualTreeHelper.GetChildrenCount(head) > 0 Then
                        Dim hCheckbox As CheckBox = TryCast(VisualTreeHelper.GetChild(head, 0), CheckBox)
                        If hCheckbox IsNot Nothing Then
                            Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty)
                            If _principal.IsInRole("VisitorUser") Then
                                ' Same precedence as in ChangingIdentityType: Edit-Users, or
                                ' Add-Users on a new principal.
                                If Thread.CurrentPrincipal.IsInRole("Edit-Users") OrElse Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _principal.IsNew Then
                                    hCheckbox.IsEnabled = True
                                End If
                                Dim bindingExpression2 As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty)
                                If bindingExpression2 IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            Else
                                'Get rid of all roles because they can no longer be edited in this type
                                If _principal.IsInRole(permission) Then
                                    _principal.RemoveRole(permission)
                                End If
                                hCheckbox.IsEnabled = False
                                If bindingExpression IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, ToggleButton.IsCheckedProperty).UpdateTarget()
                                End If
                                If BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty) IsNot Nothing Then
                                    BindingOperations.GetBindingExpressionBase(hCheckbox, UIElement.IsEnabledProperty).UpdateTarget()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub password_PasswordChanged(sender As Object, e As RoutedEventArgs)
        ' In Visual Basic, comparing a string with = Nothing is also True for an empty string. An
        ' empty captured value is therefore replaced on the next change. For example, a first
        ' change to "" is followed by a change to "a", which captures "a".
        If _startingPwValue = Nothing Then
            _startingPwValue = password.Password
        End If
        _pwChanged = True
    End Sub

    Private Sub CloneButton_Click(sender As Object, e As RoutedEventArgs) Handles CloneButton.Click
        ' The source is read before ConfirmExit, because answering No there clears the
        ' DataContext. Cancelling, or a failed save, leaves the page as it is.
        Dim source As ValvivioPrincipal = CType(Me.DataContext, ValvivioPrincipal)
        If Not ConfirmExit() Then Return
        Try
            ' The copy is created through the signed-in principal's Principals collection. Setting
            ' it as the DataContext runs OnDataContextChanged, and the permission bindings are
            ' then re-read for the new principal.
            Dim clone As ValvivioPrincipal = DirectCast(CType(Thread.CurrentPrincipal, ValvivioPrincipal).Principals.Create(source), ValvivioPrincipal)
            Me.DataContext = clone
            UpdatePermissionBindings()
        Catch sEx As Security.SecurityException
            MessageBox.Show(sEx.Message, ResourceTools.GetResource("ErrorPrompt"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim msg As String = ResourceTools.GetResource("AddError")
            ErrorManagement.LogError(String.Format("Clone User Error{1}{0}{1}{2}", ex.ToString, Environment.NewLine, ex.StackTrace))
            MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no principal is shown or the shown principal is the signed-in one. For
    ''' every site the signed-in user is enrolled in, the site is added to or removed from the
    ''' edited principal according to the checkbox. A failure for one site is ignored so the rest
    ''' still proceed.
    ''' </summary>
    Private Sub SelectAllAvailableSites_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllAvailableSites.Click
        If _principal Is Nothing OrElse _principal.Equals(Thread.CurrentPrincipal) Then
            Return
        End If

        For Each site As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
            ' GetValueOrDefault turns an indeterminate checkbox into False, so every listed site
            ' is then removed.
            If DirectCast(sender, CheckBox).IsChecked.GetValueOrDefault() Then
                Try
                    _principal.EnrolledSites.Add(site)
                Catch ex As Exception

                End Try
            Else
                Try
                    _principal.EnrolledSites.Remove(site)
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub

    Private Sub SiteSelectionChange_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Re-reads the select-all checkbox's binding so it reflects the per-site changes just
        ' made.
        Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(SelectAllAvailableSites, ToggleButton.IsCheckedProperty)
        If bindingExpression IsNot Nothing Then
            bindingExpression.UpdateTarget()
        End If
    End Sub

    Private Sub SiteSelectionChange_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
End Class
