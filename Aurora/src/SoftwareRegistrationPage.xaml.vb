Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' The software registration screen: the machine key, the licences with their unlock codes, and
''' registration through SoftwareRegistration (online, or by exporting a request and importing
''' the completed file). It raises SoftwareRegistered when a registration is accepted.
''' </summary>
Public Class SoftwareRegistrationPage

    ''' <param name="fullSQLRegistered">True when the basic software is now registered.</param>
    Public Event SoftwareRegistered(ByVal fullSQLRegistered As Boolean)

    Private Sub SoftwareRegistrationPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ShowRegistration()
    End Sub

    Private Sub ShowRegistration()
        MachineKey.Text = SoftwareRegistration.MachineKey
        Licenses.ItemsSource = SoftwareRegistration.Licenses
        If SoftwareRegistration.BasicSoftwareIsRegistered Then
            RegistrationStatus.Text = ResourceTools.GetResource("BasicLicenseRegistered")
        Else
            RegistrationStatus.Text = ResourceTools.GetResource("MustRegisterFullSQL")
        End If
    End Sub

    Public Sub Save()
        Try
            SoftwareRegistration.Save()
        Catch ex As ValvivioValidationException
            ShowErrors(ex.InvalidPropertyErrors)
        Catch ex As Security.SecurityException
            MessageBox.Show(ResourceTools.GetResource("NoPermission"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ShowRegistration()
    End Sub

    Public Sub Refresh(ByVal keepChanges As Boolean)
        SoftwareRegistration.Refresh(keepChanges)
        ShowRegistration()
    End Sub

    ''' <summary>
    ''' True lets the operator leave: unchanged, saved, or changes dropped.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        If Not SoftwareRegistration.WasModified Then Return True
        Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
            Case MessageBoxResult.Yes
                Save()
                Return Not SoftwareRegistration.WasModified
            Case MessageBoxResult.No
                SoftwareRegistration.RejectChanges()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub RegisterButton_Click(sender As Object, e As RoutedEventArgs)
        Dim validationErrors As New List(Of ValvivioValidationError)
        Try
            Registered(SoftwareRegistration.Register(validationErrors), validationErrors)
        Catch ex As Security.SecurityException
            MessageBox.Show(ResourceTools.GetResource("NoPermission"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog
        If dialog.ShowDialog() = True Then File.WriteAllText(dialog.FileName, SoftwareRegistration.ExportRegistration())
    End Sub

    Private Sub ImportButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog
        If dialog.ShowDialog() <> True Then Return
        Dim validationErrors As New List(Of ValvivioValidationError)
        Registered(SoftwareRegistration.CompleteRegistration(File.ReadAllBytes(dialog.FileName), validationErrors), validationErrors)
    End Sub

    Private Sub Registered(ByVal result As SoftwareTypeRegistered, ByVal validationErrors As List(Of ValvivioValidationError))
        ShowErrors(validationErrors)
        Select Case result
            Case SoftwareTypeRegistered.ModuleLicense, SoftwareTypeRegistered.AdditionalLicense, SoftwareTypeRegistered.ModuleAndAdditionalLicense, SoftwareTypeRegistered.LicensesReregistered
                RaiseEvent SoftwareRegistered(SoftwareRegistration.BasicSoftwareIsRegistered)
        End Select
        ShowRegistration()
    End Sub

    Private Sub ShowErrors(ByVal validationErrors As IEnumerable(Of ValvivioValidationError))
        If validationErrors Is Nothing OrElse Not validationErrors.Any() Then Return
        MessageBox.Show(String.Join(Environment.NewLine, validationErrors.Select(Function(v) v.ErrorMessage)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

End Class
