Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Public Class AboutPage
    ''' <summary>
    ''' Accepts an item only when IsRegistered is true. Each item must be a License, or CType
    ''' throws.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(Sender As Object, e As FilterEventArgs)
        If CType(e.Item, License).IsRegistered Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
    Sub New()
        InitializeComponent()
        Version.Text = String.Format(Utils.GetResource("Version"), FileAttributes.AssemblyVersion)
        renraraCopyright.Text = FileAttributes.AssemblyCopyright
        Dim ImageSourceConverter As New ImageSourceConverter
        ' The Elite logo needs an ElitePromenade license, and anything else gets the standard
        ' logo. Both resources are converted to an image source under the current UI culture.
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.ElitePromenade) Then
            ValvivioLogo.Source = ImageSourceConverter.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraEliteEditionLogo", Nothing), GetType(Image), "", Thread.CurrentThread.CurrentUICulture)
        Else
            ValvivioLogo.Source = ImageSourceConverter.Convert(ResourceTools.LocalizationExtension.GetResource("ValvivioLogo", Nothing), GetType(Image), "", Thread.CurrentThread.CurrentUICulture)
        End If

    End Sub
    Private Sub OKButton_Click(sender As Object, e As RoutedEventArgs) Handles OKButton.Click
        ' This page must be the direct content of a ValvivioDialogWindow, otherwise TryCast yields
        ' Nothing and Close throws.
        TryCast(Parent, ValvivioDialogWindow).Close()
    End Sub
    Private Sub AboutPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim databaseVersion As String = String.Empty
        Dim location As String = String.Empty
        Dim sites As Integer = 0
        Dim result = DatabaseMaintenance.BaseClassLibraryIsOutOfDate()
        ' The warning is hidden only when the check returns a definite False. A Nothing result,
        ' meaning the status is unknown, still shows it.
        If result.HasValue AndAlso result.Value = False Then
            DBNewerThanClient.Visibility = Visibility.Collapsed
        Else
            DBNewerThanClient.Visibility = Visibility.Visible
        End If
        DBHost.Text = String.Format(ResourceTools.LocalizationExtension.GetResource("DatabaseHost", Nothing), DatabaseMaintenance.DatabaseLocation)
        ' The locals start empty or zero, so any output left unassigned collapses its line below.
        DatabaseMaintenance.GetDatabaseInfo(databaseVersion, location, sites)
        DBVersion.Text = databaseVersion
        ' A site count of zero or less hides the line rather than showing "0".
        If sites > 0 Then
            NumberOfSites.Text = String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("NumberOfSitesInTheSystem", Nothing)), sites)
            NumberOfSites.Visibility = Visibility.Visible
        Else
            NumberOfSites.Visibility = Visibility.Collapsed
        End If
        ' An empty location collapses the label instead of showing a blank value.
        If location.Length > 0 Then
            DBLocation.Text = String.Format(ResourceTools.LocalizationExtension.GetResource("DatabaseLocation", Nothing), location)
            DBLocation.Visibility = Visibility.Visible
        Else
            DBLocation.Visibility = Visibility.Collapsed
        End If

    End Sub
End Class
