' Drives an ID-card scanner through the NetScanW SDK. It scans a card to a file, detects the
' card's template, rotates the image when needed, extracts the face image and exposes the
' recognised fields. Scanner owns the three SDK objects plus the calibrate and clean actions.
' SS800R initialises the libraries in its constructor; its Scan validates the device, calibrates
' if the device asks, writes the scan file and calls Extract. Extract fills the two byte arrays
' and calls IdData.RefreshData, and every text property reads from that same IdData instance. Both
' image files sit in one per-user folder under fixed names and are overwritten on each scan.
Imports System.IO
Imports System.Windows
Imports Valvivio.ResourceTools

Namespace ThirdParty.CSSN
    ''' <summary>
    ''' Base for concrete scanners; MustInherit and the protected constructor prevent direct
    ''' creation. The SDK objects are created with each instance, before a subclass constructor runs
    ''' its own initialisation.
    ''' </summary>
    Public MustInherit Class Scanner

        Protected CScanEx As New NetScanWex.SLibEx
        Protected CScan As New NetScanW.SLibEx
        Protected ImageEx As New NetScanW.CImage

        Protected Sub New()

        End Sub

        Public Sub Calibrate()
            'Run a calibration
            CScan.CalibrateScanner()
            ' Success is judged from LastErrorStatus after the call, not from a return value. Any
            ' status below 1 raises an exception with localized text.
            Dim res As Integer = CScan.LastErrorStatus
            If res < 1 Then Throw New Exception(GetResource("ScannerCalibrationFailed", Nothing))
        End Sub

        Public Sub Clean()
            'Clean the scanner roller
            CScan.Clean()
            ' Uses the same status check as Calibrate.
            Dim res As Integer = CScan.LastErrorStatus
            If res < 1 Then Throw New Exception(GetResource("ScannerCleanFailed", Nothing))
        End Sub

    End Class

    ''' <summary>
    ''' Concrete scanner that selects the CSSN_IDR device. It keeps the last scan and face image as
    ''' byte arrays and maps the SDK's card fields to formatted strings.
    ''' </summary>
    Public Class SS800R
        Inherits Scanner
        Implements IDisposable

        Private mLicense As String
        Private m_DirPath As String
        Private m_ScanPath As String
        Private m_FacePath As String
        ''' <summary>
        ''' IdData supplies the fields every property reads. IdDataEx is used only to set the region
        ''' detection order.
        ''' </summary>
        Private IdData As New NetScanW.IdData
        Private IdDataEx As New NetScanWex.IdData
        Private disposedValue As Boolean  ' To detect redundant calls

        ''' <summary>
        ''' Both arrays start as Nothing and are filled by Scan and Extract from the files they
        ''' write.
        ''' </summary>
        Private _scannedImage As Byte()
        Private _scannedPhoto As Byte()

        Public Sub New()
            ' The license must be fetched before InitSDK, which passes it to every library.
            mLicense = CSSN.GetSDKLicense()
            InitSDK()

            _scannedImage = Nothing
            _scannedPhoto = Nothing

            ' The trailing backslash is required because file names are appended by plain
            ' concatenation, giving for example ...\Roaming\Valvivio\Aurora\ScannedImage.jpg.
            m_DirPath = $"{ Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)}{"\Valvivio\Aurora\"}"
            ' The folder is created when missing, so the SDK calls that write into it have
            ' somewhere to put their files.
            If Not Directory.Exists(m_DirPath) Then Directory.CreateDirectory(m_DirPath)
            ' With fixed names, each scan overwrites the previous card's files.
            m_ScanPath = m_DirPath & "ScannedImage.jpg"
            m_FacePath = m_DirPath & "FaceImage.jpg"
        End Sub

        Private Function InitSDK() As Boolean
            CScanEx.SetCurrentScannerIndex(CSSN.CSSN_IDR)
            Dim res As Integer = CScan.InitLibrary(mLicense)
            ' A result of 1, or of SLIB_LIBRARY_ALREADY_INITIALIZED (-13), counts as success, so a
            ' library already set up earlier in the process is not treated as failure. By
            ' contrast, -14 returns False and skips the remaining libraries.
            If res < 1 And res <> SLIB_LIBRARY_ALREADY_INITIALIZED Then Return False
            res = IdData.InitLibrary(mLicense)
            If res < 1 And res <> SLIB_LIBRARY_ALREADY_INITIALIZED Then Return False
            res = ImageEx.InitLibrary(mLicense)
            If res < 1 And res <> SLIB_LIBRARY_ALREADY_INITIALIZED Then Return False

            Return True
        End Function

        Public Sub Scan()

            Dim Result As Integer
            ' A validity result below 1 stops the scan before any calibration or file write.
            Result = CScan.IsScannerValid
            If Result < 1 Then Throw New Exception(GetResource("ScannerNotValid", Nothing))
            ' Calibrate throws on failure, so the success message appears only after a calibration
            ' that reported a status of 1 or more.
            If CScan.IsNeedCalibration = SLIB_TRUE Then
                MessageBox.Show(GetResource("ScannerCalibrationRequired", Nothing), AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Calibrate()
                MessageBox.Show($"{GetResource("ScannerCalibratedSuccessfully", Nothing)} {GetResource("ScannerInsertCardToContinue", Nothing)}", AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            'Set propertyes
            CScan.ScanHeight = -1
            ' Scan size and resolution are set again on every call before ScanToFile, so no
            ' earlier setting carries over.
            CScan.ScanWidth = -1
            CScan.Resolution = 300


            'SCAN
            Result = CScan.ScanToFile(m_ScanPath)

            ' Example: -9 puts SLIB_ERR_PAPER_JAM into the message. A code with no
            ' ScanningFailures member leaves the name empty.
            If Result < 1 Then Throw New Exception(String.Format(GetResource("ScannerFailedScan", Nothing), [Enum].GetName(GetType(ScanningFailures), Result)))

            ' The raw scan is loaded before Extract, so ScannedImage already holds it if Extract
            ' later throws for an unknown template.
            _scannedImage = GetImage(m_ScanPath)

            Extract()

        End Sub

        ''' <summary>
        ''' Detects the card template from the scan file, rotates that file if needed, extracts the
        ''' face image, and processes the detected state's fields into IdData.
        ''' </summary>
        Private Sub Extract()

            Dim Result As Integer
            Dim StateID As Integer = -1
            Dim ImageRotation As ClockwiseTurns = ClockwiseTurns.ANGLE_0
            ' Detection tries USA, then Canada; the five remaining slots receive -1.
            IdDataEx.RegionSetDetectionSequence(RegionID.USA, RegionID.Canada, -1, -1, -1, -1, -1)
            ' A non-negative result is a detected state. A negative result is one of the card-data
            ' error codes, and ImageRotation is read afterwards to decide on rotation.
            StateID = IdData.AutoDetectStateEx("", ImageRotation)

            If StateID >= 0 Then
                ' + Image Rotoation:
                '***Suppose that if the card is detected non-zero rotation then it was set to zero angle
                If ImageRotation <> ClockwiseTurns.ANGLE_0 Then
                    ' The rotated image is written back over m_ScanPath. ScannedImage is reloaded
                    ' only when RotateImage returns 0; otherwise the bytes loaded in Scan stay.
                    Result = ImageEx.RotateImage("", 0, 0, m_ScanPath)
                    If Result = IMG_ERR_SUCCESS Then

                        _scannedImage = GetImage(m_ScanPath)
                    End If
                End If
                ' - Image Rotoation:

            Else
                ' -2 (ID_ERR_STATE_NOT_SUPORTED) is the only negative result that continues, with
                ' StateID set to 100 for the face and field steps. Any other negative result
                ' throws before the face step.
                If StateID = ID_ERR_STATE_NOT_SUPORTED Then
                    StateID = 100
                Else
                    Throw New Exception(GetResource("ScannerUnknownTemplate", Nothing))
                End If
            End If

            ' + Extract face image.
            Result = IdData.GetFaceImage(m_ScanPath, m_FacePath, StateID)

            ' On failure _scannedPhoto is cleared, so ScannedPhoto returns Nothing for this card.
            If Result = ID_ERR_NONE Then
                _scannedPhoto = GetImage(m_FacePath)
            Else
                _scannedPhoto = Nothing
            End If
            ' - Extract face image.

            Result = IdData.ProcState("", StateID)

            ' RefreshData runs only when ProcState returns 1. On any other result it is skipped,
            ' and Extract ends without an exception.
            If Result = ID_ERR_NONE Then
                IdData.RefreshData()

            End If

        End Sub

        Public ReadOnly Property ScannedImage As Byte()
            Get
                Return _scannedImage
            End Get
        End Property

        Public ReadOnly Property ScannedPhoto As Byte()
            Get
                Return _scannedPhoto
            End Get
        End Property

        Public ReadOnly Property GivenName As String
            Get
                ' ToTitleCase leaves all-capital words unchanged, so lowering first is what turns
                ' JOHN into John. The other title-cased properties follow the same pattern.
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.NameFirst.ToLower)
            End Get
        End Property

        Public ReadOnly Property MiddleName As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.NameMiddle.ToLower)
            End Get
        End Property

        Public ReadOnly Property Surname As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.NameLast.ToLower)
            End Get
        End Property

        Public ReadOnly Property DateOfBirth As DateTime
            Get
                ' The string is parsed with the current culture's date format, so results depend
                ' on the machine's regional settings, and an unparseable value throws
                ' FormatException. NoCurrentDateDefault gives a time-only string the date part of
                ' DateTime.MinValue instead of today's.
                Return DateTime.Parse(IdData.DateOfBirth, Globalization.CultureInfo.CurrentCulture.DateTimeFormat, Globalization.DateTimeStyles.NoCurrentDateDefault)
            End Get
        End Property

        Public ReadOnly Property LicenseNumber As String
            Get
                ' Identifiers are upper-cased, not title-cased; ID and ZipCode work the same way.
                Return IdData.license.ToUpper
            End Get
        End Property

        Public ReadOnly Property ID As String
            Get
                Return IdData.Id.ToUpper
            End Get
        End Property

        Public ReadOnly Property Eyes As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Eyes.ToLower)
            End Get
        End Property

        Public ReadOnly Property Hair As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Hair.ToLower)
            End Get
        End Property

        Public ReadOnly Property Height As String
            Get
                ' Height and Weight pass through unchanged.
                Return IdData.Height
            End Get
        End Property

        Public ReadOnly Property Weight As String
            Get
                Return IdData.Weight
            End Get
        End Property

        Public ReadOnly Property Sex As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Sex.ToLower)
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Address.ToLower)
            End Get
        End Property

        Public ReadOnly Property Address2 As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Address2.ToLower)
            End Get
        End Property

        Public ReadOnly Property Address3 As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Address3.ToLower)
            End Get
        End Property

        Public ReadOnly Property Address4 As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Address4.ToLower)
            End Get
        End Property

        Public ReadOnly Property Address5 As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.Address5.ToLower)
            End Get
        End Property

        Public ReadOnly Property City As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.City.ToLower)
            End Get
        End Property

        Public ReadOnly Property County As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.County.ToLower)
            End Get
        End Property

        Public ReadOnly Property State As String
            Get
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(IdData.State.ToLower)
            End Get
        End Property

        Public ReadOnly Property ZipCode As String
            Get
                Return IdData.Zip.ToUpper
            End Get
        End Property


        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The guard lets Dispose be called more than once while only the first call runs
            ' UnInit.
            If Not disposedValue Then
                If disposing Then
                End If

                ' UnInit runs whether or not disposing is True.
                If CScanEx IsNot Nothing Then CScanEx.UnInit()
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            ' Tells the runtime not to run a finalizer for this object once it has been disposed
            ' explicitly.
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
