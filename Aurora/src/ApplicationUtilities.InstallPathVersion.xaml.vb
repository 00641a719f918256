' Command handlers for a utilities page that run maintenance tools from under the install path.
' Most Executed handlers build a command line and start either the camera calibrator or EncryptCfg
' through Process.Start, passing the active user's ID or type. Export and import handlers first
' get a file from a dialog made by a helper, and they start the tool only when the user confirms.
' CanExecute handlers enable the certificate commands only when CertificatesList has a selection
' or NewCertificateCN holds a valid name. Firmware commands go through File, and the gateway
' command asks a service for the configured controllers before it shows its dialog.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Microsoft.Win32
Imports ValviVio.Enrollment.SolusCommunicationService
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports SolusDatabaseHandler

Partial Public Class ApplicationUtilities
    Inherits Page
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' The active user's type ID is the only argument. Process.Start returns without waiting for
    ''' the calibrator to exit.
    ''' </summary>
    Private Sub CalibrateScanner_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\CameraScannerCalibration\CameraBarcodeCalibrator.exe",
                      UISession.Current.ActiveUser.UserTypeID)
    End Sub

    Private Sub CalibrateScanner_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' This is always false, so the bound calibrate command stays disabled and never reaches
        ' its Executed handler.
        e.CanExecute = False
    End Sub

    Private Sub CleanScanner_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Starts the same calibrator, but with the literal argument CleanOnly instead of a user
        ' type.
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\CameraScannerCalibration\CameraBarcodeCalibrator.exe", "CleanOnly")
    End Sub

    Private Sub CleanScanner_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CreateRSAKey_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The -User value is the active user's ID. For user 7 the arguments read -Keys -NewRsa
        ' -skip -User 7.
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                      String.Format("-Keys -NewRsa -skip -User {0}", UISession.Current.ActiveUser.UserID))
    End Sub

    Private Sub CreateRSAKey_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub ExportPublicKey_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim SfdKey As SaveFileDialog = CreateExportRSAFileSecurity()
        ' ShowDialog returns a nullable Boolean, so comparing it with True starts the tool only on
        ' confirm, and cancelling starts nothing. The chosen path is wrapped in quotes so that a
        ' path with spaces stays one argument.
        If SfdKey.ShowDialog() = True Then Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                                                         String.Format("-Keys -NewRsa -ExportPublic ""{1}"" -skip -User {0}", UISession.Current.ActiveUser.UserID, SfdKey.FileName))
    End Sub

    Private Sub ExportPublicKey_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CreateCARootCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Double quotes are removed from the typed name because the name is itself wrapped in
        ' quotes. For example, a typed my"ca with user 7 becomes -Security -CA "myca" -skip -User
        ' 7.
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                      String.Format("-Security -CA ""{0}"" -skip -User {1}", NewCertificateCN.Text.Replace("""", String.Empty), UISession.Current.ActiveUser.UserID))
    End Sub

    Private Sub CreateCARootCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CreateServerCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Uses the same quoting as the root certificate command, with -Server in place of -CA.
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                      String.Format("-Security -Server ""{0}"" -skip -User {1}", NewCertificateCN.Text.Replace("""", String.Empty), UISession.Current.ActiveUser.UserID))
    End Sub

    Private Sub CreateServerCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub ExportCARootCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim SfdCARoot As SaveFileDialog = CreateExportCACertFileSecurity()
        ' The selected list item is turned into text with ToString and passed without quotes after
        ' -CA, while the file path is quoted.
        If SfdCARoot.ShowDialog() = True Then Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                      String.Format("-Security -ExportPublic ""{0}"" -CA {1} -skip -User {2}", SfdCARoot.FileName, CertificatesList.SelectedItem, UISession.Current.ActiveUser.UserID))
    End Sub

    Private Sub ExportCARootCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The export, delete and public export commands share this rule: each is enabled only
        ' while CertificatesList has a selection.
        e.CanExecute = CertificatesList.SelectedItem IsNot Nothing
    End Sub

    Private Sub ExportServerCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim sfdICA As SaveFileDialog = CreateExportICertFileSecurity()
        If sfdICA.ShowDialog() = True Then
            Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                          String.Format("-Security -Export ""{0}"" -Server {1} -skip -User {2}", sfdICA.FileName, CertificatesList.SelectedItem, UISession.Current.ActiveUser.UserID))
        End If
    End Sub

    Private Sub ExportServerCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CertificatesList.SelectedItem IsNot Nothing
    End Sub

    Private Sub DeleteServerCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Runs without asking for confirmation. The tool learns which server certificate to delete
        ' from the selected item's text.
        Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                      String.Format("-Security -Delete Server {0} -skip -User {1}", CertificatesList.SelectedItem, UISession.Current.ActiveUser.UserID))
    End Sub

    Private Sub DeleteServerCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CertificatesList.SelectedItem IsNot Nothing
    End Sub

    Private Sub ExportServerPublicCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim sfdServer As SaveFileDialog = CreateExportServerCertFileSecurity()
        If sfdServer.ShowDialog() = True Then
            ' The placeholders do not follow argument order. {3} is the file, {0} is the
            ' selection, and the -ICA and -CA values are the literal text Unknown.
            Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                          String.Format("-Security -ExportPublic ""{3}"" -Server {0} -ICA {1} -CA {2} -skip -User {4}",
                                        CertificatesList.SelectedItem, "Unknown", "Unknown", sfdServer.FileName, UISession.Current.ActiveUser.UserID))
        End If
    End Sub

    Private Sub ExportServerPublicCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = CertificatesList.SelectedItem IsNot Nothing
    End Sub

    Private Sub ImportRootCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Uses the CA export dialog builder and takes the FileName it returns as the certificate
        ' to import.
        Dim ofdCARoot As FileDialog = CreateExportCACertFileSecurity()
        If ofdCARoot.ShowDialog() = True Then
            ' {1} is the chosen file and {0} is the name with quotes removed. For the file
            ' C:\ca.cer and the name rootca, the arguments begin -Security -Import "C:\ca.cer" -CA
            ' "rootca".
            Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                          String.Format("-Security -Import ""{1}"" -CA ""{0}"" -skip -User {2}", NewCertificateCN.Text.Replace("""", String.Empty), ofdCARoot.FileName, UISession.Current.ActiveUser.UserID))
        End If
    End Sub

    Private Sub ImportServerCertificate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Uses the intermediate export dialog builder in the same way for the server import.
        Dim ofdServer As FileDialog = CreateExportICertFileSecurity()
        If ofdServer.ShowDialog() = True Then
            Process.Start(My.Settings.Current.EPInstallPath & "\ConfigModules\EncryptCfg\EncryptCfg.exe",
                          String.Format("-Security -Import ""{1}"" -Server ""{0}"" -skip -User {2}", NewCertificateCN.Text.Replace("""", String.Empty), ofdServer.FileName, UISession.Current.ActiveUser.UserID))
        End If
    End Sub

    ''' <summary>
    ''' Both import commands share this rule. For example, server.example.com passes the first
    ''' branch and host01 passes the second, while -host.com and my host both fail.
    ''' </summary>
    Private Sub ImportCertificate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The alternation is grouped inside the anchors. A match is either a dotted name with no
        ' leading or trailing hyphen whose last label has 2 to 6 letters, or a single run of
        ' letters and digits. An empty box always disables both import commands.
        e.CanExecute = Not String.IsNullOrEmpty(NewCertificateCN.Text) AndAlso
                       Regex.IsMatch(NewCertificateCN.Text, "^(?:(?!-)(?!.*-$)[a-zA-Z0-9-]+([\-\.]{1}[a-zA-Z0-9]+)*\.[a-zA-Z]{2,6}|[a-zA-Z0-9]+)$")
    End Sub

    Private Sub InsertEPlexFirmware_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' When this returns Nothing, no firmware is written.
        Dim ePlexFirmware = File.ReadAllDataFromOFD("Close.cmd")
        If Not ePlexFirmware Is Nothing Then
            ' The metadata comes from the command parameter, and the CanExecute rule requires that
            ' parameter to be a BinaryFirmwareFile that is not disabled. Only the file data comes
            ' from the read.
            ePlexFirmware.Description = CType(e.Parameter, BinaryFirmwareFile).Description
            ePlexFirmware.Version = CType(e.Parameter, BinaryFirmwareFile).Version
            ePlexFirmware.Date = CType(e.Parameter, BinaryFirmwareFile).Date
            ePlexFirmware.Disabled = CType(e.Parameter, BinaryFirmwareFile).Disabled
            ePlexFirmware.Channel = CType(e.Parameter, BinaryFirmwareFile).Channel
            File.WriteEPlexApplication(ePlexFirmware)
        End If
    End Sub

    Private Sub InsertEPlexFirmware_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' TypeOf is checked first, so AndAlso never casts a parameter of another type. A Nothing
        ' parameter also fails the TypeOf test.
        e.CanExecute = TypeOf (e.Parameter) Is BinaryFirmwareFile AndAlso Not DirectCast(e.Parameter, BinaryFirmwareFile).Disabled
    End Sub

    Private Sub DeleteEPlexFirmware_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The log entry is written only when the delete call returns True, and it uses the
        ' parameter's ToString text.
        If File.DeleteEPlexApplication(CType(e.Parameter, BinaryFirmwareFile)) Then
            WriteToEventViewerAndLogFile("Deleted " & e.Parameter.ToString())
        End If
    End Sub

    Private Sub DeleteEPlexFirmware_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub AddGatewayCommand_Executed()
        Dim lConfiguredControllers As INonDefaultGateway() = Nothing
        ' The Using block closes the service client before the dialog opens, so the client is not
        ' held open while the user chooses.
        Using client As New SolusCommunicationServiceClient
            lConfiguredControllers = client.CheckControllerTable()
        End Using
        ' The dialog receives the controllers that are already configured, as returned by the
        ' service call.
        Dim window As New GatewayOptions(lConfiguredControllers)
        If window.ShowDialog = True Then
            'Now create the new controller object. 
            Dim ndController = ControllerFactory.CreateInstance(window.GetSelectedFieldDeviceType(), window.GetChannelNumber)
            ' The new controller is added to NonDefaultGateways before its own
            ' OnAddNonDefaultGateway runs.
            NonDefaultGateways.AddNew(ndController)
            ndController.OnAddNonDefaultGateway()
        End If
    End Sub

    Private Sub AddGatewayCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub CredentialTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
        ' Clears IsHiddenForUI on each CredentialType item that passes through the filter, and
        ' leaves e.Accepted as the event supplied it.
        If TypeOf e.Item Is CredentialType Then DirectCast(e.Item, CredentialType).IsHiddenForUI = False
    End Sub

End Class
