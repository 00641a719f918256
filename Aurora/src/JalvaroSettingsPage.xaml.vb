Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.My.Resources
Imports Valvivio.Jalvaro
Imports Valvivio.Jalvaro.Enums
Imports Valvivio.Jalvaro.DTO
Imports Valvivio.ResourceTools
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Navigation
Imports Valvivio.DAL.DbExtensions

Public Class JalvaroSettingsPage
    Implements IAuroraSetupControl


#Region " Fields "

    ''' <summary>
    ''' Holds the control settings and methods that will be re-used by different instances of AuroraSetupControl objects.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the <see cref="AuroraSetupPageManager"/> object that is shared between all instances of <see cref="AuroraSetupControl"/> objects.
    ''' </summary>
    ''' <value>The page manager that is shared amongst all instances of <see cref="AuroraSetupControl"/> objects.</value>
    ''' <returns>An <see cref="AuroraSetupPageManager"/> object.</returns>
    Public ReadOnly Property PageManager() As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

#End Region

    Public Sub New()
        Me.InitializeComponent()
        ' CurrentPrincipal must be a ValvivioPrincipal when the page is built; otherwise CType
        ' throws InvalidCastException here.
        AddHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

#Region " Initialization "

    ''' <summary>
    ''' Updates the permission bindings and hooks the navigation service once the page is loaded.
    ''' </summary>
    ''' <param name="sender">The page.</param>
    ''' <param name="e">The event data.</param>
    Private Sub JalvaroSettingsPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        RemoveHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
        AddHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    ''' <summary>
    ''' Unhooks the page from the sites collection when the page is unloaded.
    ''' </summary>
    ''' <param name="sender">The page.</param>
    ''' <param name="e">The event data.</param>
    Private Sub JalvaroSettingsPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    Private Sub UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Sets the <see cref="FrameworkElement.DataContext" /> of the root page to an object of <see cref="SiteViewModel" /> type.
    ''' </summary>
    ''' <param name="site">The model item to be displayed.</param>
    Friend Overloads Sub Initialize(ByVal site As Site)
        ' A new SiteViewModel is built on every call, so any earlier view model is dropped.
        Me.DataContext = New SiteViewModel(site)
        If Not site.IsNew Then
            SitesListing.SelectedItem = site
        Else
            ' A new site is not in the listing, so nothing is selected and the stored previous
            ' index is cleared.
            SitesListing.SelectedIndex = -1
            _pageManager.ClearPreviousSiteIndex()
        End If
    End Sub

    ''' <summary>
    ''' Sets the <see cref="FrameworkElement.DataContext" /> of the root page to an object of <see cref="SiteViewModel" /> type.
    ''' </summary>
    ''' <param name="site">The model item to be displayed.</param>
    Private Sub IAuroraSetupControl_Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        ' The interface call is forwarded to Initialize.
        Me.Initialize(site)
    End Sub

    ''' <summary>
    ''' Cascades the changes in the model data down the binding hierarchy.
    ''' </summary>
    ''' <param name="sender">The <see cref="SitesListing" /> control.</param>
    ''' <param name="e">The event data.</param>
    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        ' Setting SelectedIndex to -1 for a new site raises this event with no selection; that
        ' case is not passed to the page manager.
        If CType(sender, ComboBox).SelectedItem Is Nothing Then Return
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Saves the Jalvaro settings of the selected site.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        ' Having nothing to save is reported as False, the same as a failed save.
        If ButtonGrid.DataContext Is Nothing Then Return False
        Dim siteData As JalvaroSettingsBySite = TryCast(ButtonGrid.DataContext, JalvaroSettingsBySite)
        If siteData Is Nothing Then Return False

        ' Check if the database is connected before saving.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim result As Boolean = False

        Dim errors As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Or, not OrElse, so both checks always run: the bindings fill errors and Validate
        ' fills validationErrors even when the first check already failed, and one message box
        ' lists both.
        If Not ValidationHelper.IsValid(Me, errors) Or Not siteData.Validate(validationErrors) Then
            ' The model errors are pushed back onto the bindings before being merged into the
            ' message, so the fields are marked as well as listed.
            ValidationHelper.RevalidateBindings(Me, validationErrors)
            For Each err As ValvivioValidationError In validationErrors
                Dim errMsg = String.Format("{0}: {1}", err.Instance.GetType().Name, err.ErrorMessage)
                ' A model error that matches a binding error, as "Type: message", is listed
                ' only once.
                If Not errors.Contains(errMsg) Then errors.Add(errMsg)
            Next

            Dim message As New Text.StringBuilder()
            For Each line In errors
                message.AppendLine(line)
            Next

            MessageBox.Show(message.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                Using New WaitCursor
                    siteData.Save()
                    result = True
                End Using
            Catch ex As System.Security.SecurityException
                ' The localized message takes the page title as its format argument.
                Dim message = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
                MessageBox.Show(CStr(message), Title, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioValidationException
                ' Errors raised by the model during saving are mapped back onto the bindings,
                ' as with those found before saving.
                ValidationHelper.RevalidateBindings(Me, ex.InvalidPropertyErrors)
                MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                Dim response = MessageBox.Show( _
                    LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing), _
                    LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing), _
                    MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If response = MessageBoxResult.No Then
                    siteData.Refresh(False)
                Else
                    siteData.Refresh(True)
                    ' Each retry can raise the same prompt again, so this repeats until the
                    ' save goes through, fails some other way, or the user answers No. The
                    ' retry's result becomes this call's result.
                    result = Save() ' Try saving again
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        ' Runs on every path, including a failed validation and each caught exception.
        UpdatePermissionBindings()

        Return result
    End Function

    ''' <summary>
    ''' Refreshes the model item with the changes from the database.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim siteData As JalvaroSettingsBySite = TryCast(ButtonGrid.DataContext, JalvaroSettingsBySite)
        If siteData IsNot Nothing Then siteData.Refresh(True)
    End Sub

    ''' <summary>
    ''' Asks for confirmation before exiting.
    ''' </summary>
    ''' <returns><c>true</c> if okay to exit or no changes were made; <c>false</c> otherwise.</returns>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim result As Boolean = True
        ' With no site data there is nothing to lose, so leaving is allowed.
        If ButtonGrid.DataContext Is Nothing Then Return result
        Dim siteData As JalvaroSettingsBySite = TryCast(ButtonGrid.DataContext, JalvaroSettingsBySite)
        If siteData IsNot Nothing Then
            Dim errors As New List(Of String)
            ' Asks even when nothing was changed if the page holds invalid input, since that
            ' input never reached the model.
            If siteData.WasModified OrElse Not ValidationHelper.IsValid(WindowContent, errors) Then
                Select Case MessageBox.Show( _
                    LocalizationExtension.GetResource("SaveChangesQuestion", Nothing), _
                    LocalizationExtension.GetResource("ConfirmExit", Nothing), _
                    MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                    Case MessageBoxResult.Yes
                        Using New WaitCursor ' Guarantees the cursor will be reset regardless of a validation failure or cancellation
                            ' A failed or cancelled save returns False and keeps the user on
                            ' the page.
                            result = Save()
                        End Using
                    Case MessageBoxResult.No
                        Using New WaitCursor ' Guarantees the cursor will be reset regardless of a user cancellation
                            ' Discarding the changes leaves result True, so leaving goes
                            ' ahead.
                            siteData.RejectChanges()
                        End Using
                    Case Else ' Includes MessageBoxResult.Cancel
                        result = False
                End Select
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Handles changes in the sites collection.
    ''' </summary>
    ''' <param name="sender">The MTObservableCollection object.</param>
    ''' <param name="e">The event data.</param>
    Private Sub SitesCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso e.Action = NotifyCollectionChangedAction.Remove AndAlso _
            e.OldItems.Contains(DirectCast(Me.DataContext, SiteViewModel).Site) Then
        End If
    End Sub

#End Region

#Region " Page Events "

    ''' <summary>
    ''' Prevents navigation and data loss.
    ''' </summary>
    ''' <param name="sender">The object sending the event.</param>
    ''' <param name="e">A <see cref="NavigatingCancelEventArgs" /> object that contains data related to this event.</param>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' AndAlso skips ConfirmExit while the database is unreachable, so navigation is
        ' cancelled without a prompt. Once leaving is allowed the handler is removed, so later
        ' navigations do not ask again. Loaded adds it back when the page is shown again.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

#End Region


    Private Sub AddCertificate_Click(sender As Object, e As RoutedEventArgs)
        Dim OpenFileDialog As New System.Windows.Forms.OpenFileDialog()
        Dim FileName As String = Nothing
        OpenFileDialog.Filter = "Jalvaro Certificate (*.p12, *.pem)|*.p12;*.pem|All files (*.*)|*.*"
        Try
            If ButtonGrid.DataContext Is Nothing Then Return
            Dim JalvaroSiteObject = TryCast(ButtonGrid.DataContext, JalvaroSettingsBySite)
            If JalvaroSiteObject Is Nothing Then Return
            ' The Windows Forms dialog is used from this WPF page, so its result is compared
            ' against Forms.DialogResult.
            If OpenFileDialog.ShowDialog() = Forms.DialogResult.OK Then
                If OpenFileDialog.SafeFileName IsNot Nothing Then
                    Dim previousCertificateData = JalvaroSiteObject.CertificateData
                    Try
                        JalvaroSiteObject.CertificateData = IO.File.ReadAllBytes(OpenFileDialog.FileName)
                        ' If no certificate can be read from the loaded bytes, the file is
                        ' reported as not importable.
                        If JalvaroSiteObject.Certificate Is Nothing Then
                            JalvaroSiteObject.CertificateData = previousCertificateData
                            MessageBox.Show(LocalizationExtension.GetResource("ErrorImportingFile", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Return
                        End If
                    Catch ex As Exception
                        ' Read and import errors are shown here without being logged. The
                        ' outer handler logs anything else and also shows it.
                        JalvaroSiteObject.CertificateData = previousCertificateData
                        HelperFunctions.DisplayExceptionMessage(LocalizationExtension.GetResource("ErrorImportingFile", Nothing), Title, ex)
                        Return
                    End Try
                End If
            End If
        Catch ex As Exception
            ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            HelperFunctions.DisplayExceptionMessage(LocalizationExtension.GetResource("AddError", Nothing), Title, ex)
        End Try
    End Sub

    Private Sub AccessTemplates_Click(sender As Object, e As RoutedEventArgs)
        ' The buttons act only when ButtonGrid's DataContext is a JalvaroSettingsBySite. Any
        ' other value makes the click do nothing, and the TypeOf check keeps the CType below
        ' from throwing.
        If ButtonGrid.DataContext Is Nothing OrElse Not (TypeOf ButtonGrid.DataContext Is JalvaroSettingsBySite) Then Return
        Try
            Dim JalvaroDataContext = CType(ButtonGrid.DataContext, JalvaroSettingsBySite)
            JalvaroDataContext.GetJalvaroAccessTemplates()
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredGettingJalvaroAccessTemplates"), Utils.GetResource("Jalvaro"), ex)
        End Try
    End Sub

    Private Sub AvailabilityBtn_Click(sender As Object, e As RoutedEventArgs)
        If ButtonGrid.DataContext Is Nothing OrElse Not (TypeOf ButtonGrid.DataContext Is JalvaroSettingsBySite) Then Return
        Try
            Dim JalvaroDataContext = CType(ButtonGrid.DataContext, JalvaroSettingsBySite)
            ' False means the service answered as unavailable. A failure to reach it at all
            ' throws and goes to the catch.
            If JalvaroDataContext.CheckAvailability() Then
                MessageBox.Show(LocalizationExtension.GetResource("JalvaroIsAvailable", Nothing), LocalizationExtension.GetResource("Jalvaro", Nothing), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(LocalizationExtension.GetResource("JalvaroIsNotAvailable", Nothing), LocalizationExtension.GetResource("Jalvaro", Nothing), MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredCheckingJalvaroAvailability"), Utils.GetResource("Jalvaro"), ex)
        End Try
    End Sub

    Private Sub AccessObjectsBtn_Click(sender As Object, e As RoutedEventArgs)
        If ButtonGrid.DataContext Is Nothing OrElse Not (TypeOf ButtonGrid.DataContext Is JalvaroSettingsBySite) Then Return
        Try
            Dim JalvaroDataContext = CType(ButtonGrid.DataContext, JalvaroSettingsBySite)
            JalvaroDataContext.GetJalvaroAccessObjects()
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredGettingJalvaroAccessObjects"), Utils.GetResource("Jalvaro"), ex)
        End Try
    End Sub

    Private Sub SendAllPeopleBtn_Click(sender As Object, e As RoutedEventArgs)
        If ButtonGrid.DataContext Is Nothing OrElse Not (TypeOf ButtonGrid.DataContext Is JalvaroSettingsBySite) Then Return
        Try
            Dim JalvaroDataContext = CType(ButtonGrid.DataContext, JalvaroSettingsBySite)
            JalvaroDataContext.SendAllPeople()
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredSendingAllPeople"), Utils.GetResource("Jalvaro"), ex)
        End Try
    End Sub

    Private Sub IdentityTypeCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim ItemRef = e.Item
        ' Only these four identity types pass the filter; every other value is hidden from
        ' IdentityTypeCVS.
        If (ItemRef = IdentityType.Pin OrElse ItemRef = IdentityType.Fingerprint OrElse ItemRef = IdentityType.Card) OrElse ItemRef = IdentityType.MOG Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
End Class
