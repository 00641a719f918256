' Chooses which logos the main page shows and whether a demo banner appears. CheckCustomLogo runs
' when the page loads and whenever the application settings raise CustomLogoModified. It turns
' database reachability and the Aurora license into a true or false ShowCustomLogo. The
' ShowCustomLogo setter then applies that value by setting the buffer row height and both image
' sources, reading AuroraCustomLogo for the custom image bytes.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Valvivio.ResourceTools

Public Class MainPage
    Private _showCustomLogo

    Public Property ShowCustomLogo As Boolean
        Get
            Return _showCustomLogo
        End Get
        Set(value As Boolean)
            _showCustomLogo = value
            Dim imgConverter As New ImageSourceConverter()
            Dim eliteEditionConverter As New EliteEditionLogoImageConverter()

            ' There are three outcomes: off gives a 150 buffer row and the plain logo; on with
            ' custom bytes gives a 0 buffer row, the elite logo and the custom image; on without
            ' bytes keeps the 150 buffer row and the elite logo but no custom image.
            If Not value Then
                BufferRow.Height = New GridLength(150)
                ValvivioLogo.Source = imgConverter.Convert(LocalizationExtension.GetResource("ValvivioLogo", Nothing), GetType(System.Drawing.Image), "", Threading.Thread.CurrentThread.CurrentUICulture)
                EliteEditionLogo.Source = Nothing
            ElseIf value AndAlso AuroraCustomLogo IsNot Nothing Then
                BufferRow.Height = New GridLength(0)
                ValvivioLogo.Source = imgConverter.Convert(LocalizationExtension.GetResource("ValvivioAuroraEliteEditionLogo", Nothing), GetType(System.Drawing.Image), "", Threading.Thread.CurrentThread.CurrentUICulture)
                EliteEditionLogo.Source = eliteEditionConverter.Convert(AuroraCustomLogo, GetType(System.Drawing.Image), "", Threading.Thread.CurrentThread.CurrentUICulture)
            ElseIf value AndAlso AuroraCustomLogo Is Nothing Then
                BufferRow.Height = New GridLength(150)
                ValvivioLogo.Source = imgConverter.Convert(LocalizationExtension.GetResource("ValvivioAuroraEliteEditionLogo", Nothing), GetType(System.Drawing.Image), "", Threading.Thread.CurrentThread.CurrentUICulture)
                EliteEditionLogo.Source = Nothing
            End If
        End Set
    End Property

    Public ReadOnly Property AuroraCustomLogo As Byte()
        Get
            ' When the database is unreachable, the bytes come from a resource instead of the
            ' settings; DirectCast throws if that resource is not a Byte array.
            If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
                Return DirectCast(LocalizationExtension.GetResource("ValvivioLogo", Nothing), Byte())
            End If

            Return ApplicationSettings.AuroraCustomLogo
        End Get
    End Property

    Public Sub New()

        Me.InitializeComponent()

        ' Each CustomLogoModified event re-runs the license and connection check, so the logos
        ' follow settings changes without reloading the page.
        AddHandler ApplicationSettings.CustomLogoModified, AddressOf CheckCustomLogo
    End Sub

    Private Sub CheckCustomLogo()
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            ShowCustomLogo = False
        Else
            If SoftwareRegistration.IsLicensedFor(Valvivio.Enums.LicenseType.Aurora) Then
                ShowCustomLogo = True
            Else
                ShowCustomLogo = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hidden rather than Collapsed keeps the grid's layout space even when the banner is not
    ''' shown.
    ''' </summary>
    Private Sub DemoGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles DemoGrid.Loaded
        If SoftwareRegistration.DealerDemoLicense Then
            DemoGrid.Visibility = Visibility.Visible
        Else
            DemoGrid.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Sets the initial logo state before any settings change event has fired.
        CheckCustomLogo()
    End Sub
End Class
