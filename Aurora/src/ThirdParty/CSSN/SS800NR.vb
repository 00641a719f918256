' Drives a card scanner through the NetBizCOM libraries. The constructor initialises those
' libraries and fixes a scan file path under the user's roaming application data folder. Scan
' checks the device, calibrates it if needed, scans to that file, stores the image bytes and then
' runs business-card extraction, which may rotate the file and reload the image. The field
' properties read from the extraction results held in CBizScan, so they reflect a card only after
' Scan has completed. Dispose releases the libraries once.
Imports Valvivio.ThirdParty.CSSN
Imports Valvivio.ResourceTools
Imports System.Windows
Imports NetBizCOM

Namespace ThirdParty.CSSN
    Partial Public Class SS800NR
        Inherits Scanner
        Implements IDisposable

        ''' <summary>
        ''' The business-card engine: Extract fills it, and every name, contact and address property
        ''' below reads from it.
        ''' </summary>
        Private CBizScan As CBiz = New CBiz()
        ''' <summary>
        ''' Field initialisers run before the constructor body, so the license is already set when
        ''' InitSDK uses it.
        ''' </summary>
        Private mLicense As String = GetSDKLicense()

        Private m_DirPath As String
        Private m_ScanPath As String
        Private _scannedImage As Byte()

        Public Sub New()
            InitSDK()
            _scannedImage = Nothing

            ' Gives a folder such as ...\AppData\Roaming\Valvivio\Aurora\ with a trailing
            ' backslash, so appending a file name at the next step stays inside it.
            m_DirPath = String.Format("{0}{1}", Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "\Valvivio\Aurora\")
            ' CreateDirectory is skipped when the folder already exists; m_ScanPath is fixed here,
            ' so every scan targets the same file.
            If (Not IO.Directory.Exists(m_DirPath)) Then
                IO.Directory.CreateDirectory(m_DirPath)
            End If
            m_ScanPath = m_DirPath + "ScannedImage.jpg"
        End Sub

        ''' <summary>
        ''' Selects scanner index 13, then initialises the scan, business-card and image libraries
        ''' in that order, stopping at the first failure. A result of 1 or more counts as success
        ''' and -13 is accepted too; for example, 0 or -2 returns False, while -13 carries on to the
        ''' next library.
        ''' </summary>
        Private Function InitSDK() As Boolean
            CScanEx.SetCurrentScannerIndex(13)

            Dim result As Integer = CScan.InitLibrary(mLicense)
            If (result < 1 And result <> -13) Then Return False

            result = CBizScan.InitBizLibrary(mLicense)
            If (result < 1 And result <> -13) Then Return False

            result = ImageEx.InitLibrary(mLicense)
            If (result < 1 And result <> -13) Then Return False

            Return True
        End Function


        Public Sub Scan()
            ' A validity result below 1 aborts with a localised error before the device is
            ' touched.
            Dim result As Integer = CScan.IsScannerValid
            If (result < 1) Then Throw New Exception(LocalizationExtension.GetResource("ScannerNotValid", Nothing))

            ' Only a flag of exactly 1 triggers calibration: the user is warned, Calibrate runs,
            ' and a second message asks for the card before scanning continues.
            If (CScan.IsNeedCalibration = 1) Then
                MessageBox.Show(LocalizationExtension.GetResource("ScannerCalibrationRequired", Nothing),
                                FileAttributes.AssemblyProduct,
                                MessageBoxButton.OK,
                                MessageBoxImage.Exclamation)
                Calibrate()

                MessageBox.Show(String.Format("{0} {1}", LocalizationExtension.GetResource("ScannerCalibratedSuccessfully", Nothing), LocalizationExtension.GetResource("ScannerInsertCardToContinue", Nothing)),
                                FileAttributes.AssemblyProduct,
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
            End If

            ' Size and resolution are reapplied before each scan rather than once at construction.
            CScan.ScanHeight = -1
            CScan.ScanWidth = -1
            CScan.Resolution = 300

            result = CScan.ScanToFile(m_ScanPath)
            ' A negative result is named through ScanningFailures for the message; if it matches
            ' no member, GetName returns Nothing and that part of the message is blank.
            If (result < 0) Then Throw New Exception(String.Format(LocalizationExtension.GetResource("ScannerFailedScan", Nothing), [Enum].GetName(GetType(ScanningFailures), result)))

            ' The image is stored before extraction, so ScannedImage is already set even if
            ' Extract then throws.
            _scannedImage = GetImage(m_ScanPath)

            Extract()
        End Sub

        ''' <summary>
        ''' A negative ProcessBizCard result raises an error and zero leaves the image untouched. A
        ''' positive result rotates the file in place and, only when the rotation returns 0, reloads
        ''' the image so ScannedImage matches the rotated file.
        ''' </summary>
        Private Sub Extract()
            Dim result As Integer = CBizScan.ProcessBizCard("")
            If (result < 0) Then Throw New Exception(LocalizationExtension.GetResource("ScannerCouldNotProcess", Nothing))

            If (result > 0) Then
                result = ImageEx.RotateImage("", 0, 0, m_ScanPath)

                If (result = 0) Then
                    _scannedImage = GetImage(m_ScanPath)
                End If
            End If
        End Sub

        Public ReadOnly Property ScannedImage As Byte()
            Get
                Return _scannedImage
            End Get
        End Property

        Public ReadOnly Property GivenName As String
            Get
                Dim szFirstName As String = Nothing
                CBizScan.GetBizData(5, 0, szFirstName, "")
                ' ToTitleCase leaves all-caps words unchanged, so the text is lowercased first;
                ' for example, JOHN becomes john and then John. The other name, company and
                ' address properties follow the same pattern with their own field numbers.
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(szFirstName.ToLower())
            End Get
        End Property

        Public ReadOnly Property MiddleName As String
            Get
                Dim szMiddleName As String = Nothing
                CBizScan.GetBizData(6, 0, szMiddleName, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(szMiddleName.ToLower())
            End Get
        End Property

        Public ReadOnly Property Surname As String
            Get
                Dim lastName As String = Nothing
                CBizScan.GetBizData(7, 0, lastName, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(lastName.ToLower())
            End Get
        End Property

        Public ReadOnly Property Telephone As String
            Get
                Dim Contact As String = Nothing
                CBizScan.GetBizData(0, 0, Contact, "")
                ' Telephone and fax also go through title casing; digits are unaffected, but
                ' letters such as ext become Ext.
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Contact.ToLower())
            End Get
        End Property

        Public ReadOnly Property Fax As String
            Get
                Dim Contact As String = Nothing
                CBizScan.GetBizData(1, 0, Contact, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(Contact.ToLower())
            End Get
        End Property

        Public ReadOnly Property Email As String
            Get
                Dim Contact As String = Nothing
                CBizScan.GetBizData(2, 0, Contact, "")
                ' Email and website are returned exactly as extracted, with no case change.
                Return Contact
            End Get
        End Property

        Public ReadOnly Property Website As String
            Get
                Dim Contact As String = Nothing
                CBizScan.GetBizData(3, 0, Contact, "")
                Return Contact
            End Get
        End Property

        Public ReadOnly Property Company As String
            Get
                Dim companyName As String = Nothing
                CBizScan.GetBizData(10, 0, companyName, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(companyName.ToLower())
            End Get
        End Property

        Public ReadOnly Property Title As String
            Get
                Dim jobTitle As String = Nothing
                CBizScan.GetBizData(16, 0, jobTitle, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(jobTitle.ToLower())
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Dim streetAddress As String = Nothing
                CBizScan.GetBizData(11, 0, streetAddress, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(streetAddress.ToLower())
            End Get
        End Property

        Public ReadOnly Property City As String
            Get
                Dim cityName As String = Nothing
                CBizScan.GetBizData(12, 0, cityName, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(cityName.ToLower())
            End Get
        End Property

        Public ReadOnly Property Country As String
            Get
                Dim nation As String = Nothing
                CBizScan.GetBizData(15, 0, nation, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(nation.ToLower())
            End Get
        End Property

        Public ReadOnly Property State As String
            Get
                Dim stateName As String = Nothing
                CBizScan.GetBizData(13, 0, stateName, "")
                Return Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(stateName.ToLower())
            End Get
        End Property

        Public ReadOnly Property ZipCode As String
            Get
                Dim postalCode As String = Nothing
                CBizScan.GetBizData(14, 0, postalCode, "")
                ' Postal codes are upper-cased instead; for example, sw1a 1aa becomes SW1A 1AA.
                Return postalCode.ToUpper()
            End Get
        End Property

#Region "IDisposable Support"
        ''' <summary>
        ''' Ensures the libraries are released at most once per instance.
        ''' </summary>
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                End If

                ' Runs for both values of disposing, so the libraries are released whether Dispose
                ' is called directly or from a finaliser.
                If CScanEx IsNot Nothing Then CScanEx.UnInit()
                If CBizScan IsNot Nothing Then CBizScan.UnInitBizLibrary()
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
