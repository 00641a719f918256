' Collects the integer codes exchanged with the scanner and card-reading SDK, and turns failure
' codes into message boxes the user can see. The constants fall into groups: scanner indexes,
' result codes for the scan library, for the card-data library, for image operations and for
' business-card operations. Enums cover rotations, business-card fields, scan failures and
' regions. ScannerError, IdError, ImageError and BizError each show a box naming the constant that
' matched, then hand the code back unchanged. GetSDKLicense supplies the string passed to each
' library's initialisation, and GetImage loads a file from disk into a byte array.
Namespace ThirdParty.CSSN

    Friend Module CSSN

        Public Const CSSN_NONE As Integer = 0

        ''' <summary>
        ''' Scanner index values for the SDK's current-scanner setting; each name maps to one
        ''' consecutive integer.
        ''' </summary>
        Public Const CSSN_600 As Integer = 1
        Public Const CSSN_800 As Integer = 2
        Public Const CSSN_800N As Integer = 3
        Public Const CSSN_1000 As Integer = 4
        Public Const CSSN_2000 As Integer = 5
        Public Const CSSN_2000N As Integer = 6
        Public Const CSSN_800E As Integer = 7
        Public Const CSSN_800EN As Integer = 8
        Public Const CSSN_3000 As Integer = 9
        Public Const CSSN_4000 As Integer = 10
        Public Const CSSN_800G As Integer = 11
        Public Const CSSN_5000 As Integer = 12

        ''' <summary>
        ''' SS800R.InitSDK passes this index to SetCurrentScannerIndex before any library is
        ''' initialised.
        ''' </summary>
        Public Const CSSN_IDR As Integer = 13

        Public Const CSSN_800DX As Integer = 14     'Same as IMAGE&ID+ Duplex
        Public Const CSSN_800DXN As Integer = 15
        Public Const CSSN_FDA As Integer = 16
        Public Const CSSN_WMD As Integer = 17
        Public Const CSSN_TWN As Integer = 18
        Public Const CSSN_PASS As Integer = 19
        Public Const CSSN_RTE8K As Integer = 20        'Remote scanners
        Public Const CSSN_TWAIN_N As Integer = 21
        Public Const CSSN_MAGTEK_STX As Integer = 22
        Public Const CSSN_CLBS As Integer = 23
        Public Const CSSN_IP As Integer = 24
        Public Const CSSN_1000N As Integer = 25
        Public Const CSSN_3000DN As Integer = 26
        Public Const CSSN_IC_SCAN As Integer = 27
        Public Const CSSN_RTE9K As Integer = 28
        Public Const CSSN_3100 As Integer = 29
        Public Const CSSN_3100N As Integer = 30

        Public Const LAST_SCANNER As Integer = 18

        'Command Line Client Launcher Error Codes
        Public Const LICENSE_VALID As Integer = &H1
        ''' <summary>
        ''' These values (-20 to -22) carry a second meaning in the scan library, which is why
        ''' ScannerError's messages for them name two conditions.
        ''' </summary>
        Public Const LICENSE_EXPIRED As Integer = -20
        Public Const LICENSE_INVALID As Integer = -21
        Public Const LICENSE_DOES_NOT_MATCH_LIBRARY As Integer = -22

        'SLIB Constants
        Public Const SLIB_FALSE As Integer = 0
        ''' <summary>
        ''' Scan compares IsNeedCalibration with SLIB_TRUE to decide whether to calibrate first.
        ''' </summary>
        Public Const SLIB_TRUE As Integer = 1

        'SLIB Error Codes
        Public Const SLIB_ERR_NONE As Integer = 1
        ''' <summary>
        ''' Success for the scan library is 1 (SLIB_ERR_NONE), not 0. Calibrate, Clean, Scan and
        ''' InitSDK therefore treat any result below 1 as failure, and -13 is the only negative
        ''' value InitSDK accepts.
        ''' </summary>
        Public Const SLIB_ERR_INVALID_SCANNER As Integer = -1
        Public Const SLIB_ERR_BAD_WIDTH_PARAM As Integer = -2       'No Longer Used in VER2xxx
        Public Const SLIB_ERR_BAD_HEIGHT_PARAM As Integer = -3      'No Longer Used in VER2xxx
        ''' <summary>
        ''' Shares -2 with SLIB_ERR_BAD_WIDTH_PARAM and with
        ''' ScanningFailures.SLIB_ERR_SCANNER_GENERAL_FAIL. A -2 shows the width message in
        ''' ScannerError but the general-fail name in Scan's exception text.
        ''' </summary>
        Public Const SLIB_ERR_BAD_PARAM As Integer = -2             'Same as SLIB_ERR_BAD_WIDTH_PARAM
        Public Const SLIB_LIBRARY_ALREADY_INITIALIZED As Integer = -13
        Public Const SLIB_ERR_DRIVER_NOT_FOUND As Integer = -14

        Public Const GENERAL_ERR_PLUG_NOT_FOUND As Integer = -200

        'IMAGE&ID+ Constants
        Public Const ID_TRUE As Integer = &H1
        Public Const ID_FALSE As Integer = &H0

        'IMAGE&ID+ Error Codes
        Public Const ID_ERR_NONE As Integer = &H1
        ''' <summary>
        ''' Card-data results also use 1 for success: Extract compares GetFaceImage and ProcState
        ''' results with ID_ERR_NONE. A -2 from AutoDetectStateEx is the only negative detection
        ''' result Extract continues from.
        ''' </summary>
        Public Const ID_ERR_STATE_NOT_SUPORTED As Integer = -2
        Public Const ID_ERR_BAD_PARAM As Integer = -3
        Public Const ID_ERR_NO_MATCH As Integer = -4
        Public Const ID_ERR_FILE_OPEN As Integer = -5
        Public Const ID_BAD_DESTINATION_FILE As Integer = -6
        Public Const ID_ERR_FEATURE_NOT_SUPPORTED As Integer = -7
        Public Const ID_ERR_COUNTRY_NOT_INIT As Integer = -8
        Public Const ID_ERR_NO_NEXT_COUNTRY As Integer = -9
        Public Const ID_ERR_STATE_NOT_INIT As Integer = -10
        Public Const ID_ERR_NO_NEXT_STATE As Integer = -11
        Public Const ID_ERR_CANNOT_DELETE_DESTINATION_IMAGE As Integer = -12
        Public Const ID_ERR_CANNOT_COPY_TO_DESTONATION As Integer = -13
        Public Const ID_ERR_FACE_IMAGE_NOT_FOUND As Integer = -14
        Public Const ID_ERR_STATE_NOT_RECOGNIZED As Integer = -15
        Public Const ID_ERR_USA_TEMPLATES_NOT_FOUND As Integer = -16
        Public Const ID_ERR_WRONG_TEMPLATE_FILE As Integer = -17
        Public Const ID_ERR_REGION_NOT_INIT As Integer = -18
        Public Const ID_ERR_AUTO_DETECT_NOT_SUPPORTED As Integer = -19

        'IMAGE&ID+ Compare and Verifty Error Codes
        Public Const ID_ERR_COMPARE_NO_TEXT As Integer = -20
        ''' <summary>
        ''' These compare codes overlap the license codes numerically (-20 to -22), so they are told
        ''' apart only by which helper the caller passes them to.
        ''' </summary>
        Public Const ID_ERR_COMPARE_NO_BARCODE As Integer = -21
        Public Const ID_ERR_COMPARE_BC_LIB_NOT_FOUND As Integer = -22
        Public Const ID_ERR_COMPARE_LICENSE_DONT_MATCH_BC_LIBRARY As Integer = -23

        ' General Error Codes
        Public Const IMG_ERR_SUCCESS As Integer = 0
        ''' <summary>
        ''' Image operations succeed with 0, unlike the scan and card-data libraries. Extract
        ''' therefore tests RotateImage against IMG_ERR_SUCCESS instead of a lower bound.
        ''' </summary>
        Public Const IMG_ERR_FILE_OPEN As Integer = -100

        Public Const IMG_ERR_BAD_ANGLE_0 As Integer = -101
        Public Const IMG_ERR_BAD_ANGLE_1 As Integer = -102
        Public Const IMG_ERR_BAD_DESTINATION As Integer = -103
        Public Const IMG_ERR_FILE_SAVE_TO_FILE As Integer = -104
        Public Const IMG_ERR_FILE_SAVE_TO_CLIPBOARD As Integer = -105
        Public Const IMG_ERR_FILE_OPEN_FIRST As Integer = -106
        Public Const IMG_ERR_FILE_OPEN_SECOND As Integer = -107
        Public Const IMG_ERR_COMB_TYPE As Integer = -108
        Public Const IMG_ERR_BAD_COLOR As Integer = -130
        Public Const IMG_ERR_BAD_DPI As Integer = -131
        Public Const INVALID_INTERNAL_IMAGE As Integer = -132


        'IMAGE&ID+ Image Error Codes
        Public Enum ClockwiseTurns

            ''' <summary>
            ''' Quarter turns clockwise. Extract starts with ANGLE_0 and rotates the scan file only
            ''' when the value is different after detection.
            ''' </summary>
            ANGLE_0 = 0
            ANGLE_90 = 1
            ANGLE_180 = 2
            ANGLE_270 = 3

        End Enum

        Public Const SAVE_TO_FILE As Integer = 0
        Public Const SAVE_TO_CLIPBOARD As Integer = 1


        ' 01/20/09 - add business card APIs
        Public Const BIZ_OK As Integer = 0
        ''' <summary>
        ''' Business-card success is 0, like the image codes. BizError also recognises -10, which
        ''' has no constant in this module.
        ''' </summary>
        Public Const BIZ_FILE_NOT_FOUND As Integer = -1
        Public Const BIZ_CANNOT_LOAD_FILE As Integer = -2
        Public Const BIZ_NO_LINES As Integer = -3
        Public Const BIZ_IMAGE_NOT_LOADED As Integer = -4
        Public Const BIZ_INVALID_FIELD As Integer = -5
        Public Const BIZ_NO_DATA As Integer = -6
        Public Const BIZ_LAST_DATA As Integer = -7
        Public Const BIZ_NEXT_DATA_EXIST As Integer = -8

        ''' <summary>
        ''' Members take values from 0 upward in declaration order, so TEL is 0, STATE is 13 and
        ''' NAME_TITLE is 16.
        ''' </summary>
        Public Enum BIZ_FIELD
            TEL
            FAX
            EMAIL
            WEB
            NAME_FULL
            NAME_FIRST
            NAME_MIDDLE
            NAME_LAST
            NAME_PREFIX
            NAME_SUFFIX
            COMPANY
            ADDRESS
            CITY
            [STATE]
            ZIP
            COUNTRY
            NAME_TITLE
        End Enum

        ''' <summary>
        ''' Returns the Valvivio CSSN Driver SDK License String
        ''' </summary>
        ''' <returns></returns>
        Public Function GetSDKLicense() As String

            ' The SS800R constructor passes this result to all three InitLibrary calls in InitSDK,
            ' so changing it affects every SDK object at once.
            Dim l As String = ""

            l = "YOUR-SDK-LICENSE-KEY"

            Return l

        End Function

        ''' <summary>
        ''' Scan uses this enum only to turn a failed ScanToFile result into a name for its
        ''' exception text. A result with no member here, such as -1, gives Nothing from
        ''' Enum.GetName and an empty slot in the message.
        ''' </summary>
        Public Enum ScanningFailures

            SLIB_ERR_SCANNER_GENERAL_FAIL = -2
            SLIB_ERR_CANCELED_BY_USER = -3
            SLIB_ERR_SCANNER_NOT_FOUND = -4
            SLIB_ERR_HARDWARE_ERROR = -5
            SLIB_ERR_PAPER_FED_ERROR = -6
            SLIB_ERR_SCANABORT = -7
            SLIB_ERR_NO_PAPER = -8
            SLIB_ERR_PAPER_JAM = -9
            SLIB_ERR_FILE_IO_ERROR = -10
            SLIB_ERR_PRINTER_PORT_USED = -11
            SLIB_ERR_OUT_OF_MEMORY = -12

        End Enum

        ''' <summary>
        ''' Values run from USA = 0 to Africa = 6. Extract passes USA and Canada as the first two
        ''' entries of the region detection sequence.
        ''' </summary>
        Public Enum RegionID

            USA
            Canada
            SouthAmerica
            Europe
            Australia
            Asia
            Africa

        End Enum


        ''' <summary>
        ''' Select Case runs only the first matching Case, so -2 reaches the width message even
        ''' though SLIB_ERR_BAD_PARAM has the same value. Codes with no Case, success included, show
        ''' nothing. Every path returns the input unchanged, so the helper can wrap an SDK result
        ''' without altering it.
        ''' </summary>
        Public Function ScannerError(ByVal value As Integer) As Integer

            Select Case value

                Case SLIB_ERR_INVALID_SCANNER
                    MsgBox("SLIB_ERR_INVALID_SCANNER")

                Case SLIB_ERR_BAD_WIDTH_PARAM
                    MsgBox("SLIB_ERR_BAD_WIDTH_PARAM")

                Case SLIB_ERR_BAD_HEIGHT_PARAM
                    MsgBox("SLIB_ERR_BAD_HEIGHT_PARAM")

                Case SLIB_LIBRARY_ALREADY_INITIALIZED '(-13)
                    MsgBox("SLIB_LIBRARY_ALREADY_INITIALIZED")

                Case SLIB_ERR_DRIVER_NOT_FOUND '(-14)
                    MsgBox("SLIB_ERR_DRIVER_NOT_FOUND")

                Case GENERAL_ERR_PLUG_NOT_FOUND '(-200)
                    MsgBox("GENERAL_ERR_PLUG_NOT_FOUND")

                Case LICENSE_EXPIRED '(-20)
                    MsgBox("LICENSE KEY EXPIRED OR SLIB_CONFLICT_WITH_INOUTSCAN_PARAM")

                Case LICENSE_INVALID '(-21)
                    MsgBox("LICENSE INVALID OR SLIB_CONFLICT_WITH_SCAN_SIZE_PARAM")

                Case LICENSE_DOES_NOT_MATCH_LIBRARY '(-22)
                    MsgBox("LICENSE KEY DOES NOT MATCH LIBRARY OR SLIB_NO_SUPPORT_MULTIPLE_DEVICES")

            End Select

            Return value

        End Function

        ''' <summary>
        ''' Formats a string based on the IMAGE&ID+ Error Code returned returns the Code
        ''' </summary>
        ''' <param name="value">IMAGE&ID+ Error Code</param>
        ''' <returns>ID_ERROR Code</returns>
        Public Function IdError(ByVal value As Integer) As Object

            ' Follows the same pattern for card-data codes. The result is the input integer boxed
            ' in an Object, not a converted value.
            Select Case value

                Case ID_ERR_STATE_NOT_SUPORTED '(-2)
                    MsgBox("ID_ERR_STATE_NOT_SUPORTED")

                Case ID_ERR_BAD_PARAM '(-3)
                    MsgBox("ID_ERR_BAD_PARAM")

                Case ID_ERR_NO_MATCH '(-4)
                    MsgBox("ID_ERR_NO_MATCH")

                Case ID_ERR_FILE_OPEN
                    MsgBox("ID_ERR_FILE_OPEN")

                Case ID_BAD_DESTINATION_FILE
                    MsgBox("ID_BAD_DESTINATION_FILE")

                Case ID_ERR_FEATURE_NOT_SUPPORTED
                    MsgBox("ID_ERR_FEATURE_NOT_SUPPORTED")

                Case ID_ERR_COUNTRY_NOT_INIT
                    MsgBox("ID_ERR_COUNTRY_NOT_INIT")

                Case ID_ERR_NO_NEXT_COUNTRY
                    MsgBox("ID_ERR_NO_NEXT_COUNTRY")

                Case ID_ERR_STATE_NOT_INIT
                    MsgBox("ID_ERR_STATE_NOT_INIT")

                Case ID_ERR_NO_NEXT_STATE
                    MsgBox("ID_ERR_NO_NEXT_STATE")

                Case ID_ERR_CANNOT_DELETE_DESTINATION_IMAGE
                    MsgBox("ID_ERR_CANNOT_DELETE_DESTINATION_IMAGE")

                Case ID_ERR_CANNOT_COPY_TO_DESTONATION
                    MsgBox("ID_ERR_CANNOT_COPY_TO_DESTONATION")

                Case ID_ERR_FACE_IMAGE_NOT_FOUND
                    MsgBox("ID_ERR_FACE_IMAGE_NOT_FOUND")

                Case ID_ERR_STATE_NOT_RECOGNIZED
                    MsgBox("ID_ERR_STATE_NOT_RECOGNIZED")

                Case ID_ERR_USA_TEMPLATES_NOT_FOUND
                    MsgBox("ID_ERR_USA_TEMPLATES_NOT_FOUND")

                Case ID_ERR_WRONG_TEMPLATE_FILE
                    MsgBox("ID_ERR_WRONG_TEMPLATE_FILE")

                Case ID_ERR_REGION_NOT_INIT
                    MsgBox("ID_ERR_REGION_NOT_INIT")

                Case ID_ERR_AUTO_DETECT_NOT_SUPPORTED
                    MsgBox("ID_ERR_AUTO_DETECT_NOT_SUPPORTED")

                Case ID_ERR_COMPARE_NO_TEXT
                    MsgBox("ID_ERR_COMPARE_NO_TEXT")

                Case ID_ERR_COMPARE_NO_BARCODE
                    MsgBox("ID_ERR_COMPARE_NO_BARCODE")

                Case ID_ERR_COMPARE_BC_LIB_NOT_FOUND
                    MsgBox("ID_ERR_COMPARE_BC_LIB_NOT_FOUND")

                Case ID_ERR_COMPARE_LICENSE_DONT_MATCH_BC_LIBRARY
                    MsgBox("ID_ERR_COMPARE_LICENSE_DONT_MATCH_BC_LIBRARY")

            End Select

            Return value

        End Function

        ''' <summary>
        ''' Formats a string based on the IMAGE&ID+ Image Error Code returned returns the Code as an Integer Type
        ''' </summary>
        ''' <param name="value">IMAGE&ID+ Image Error Code</param>
        ''' <returns>IMG_ERROR Code as an Integer Type</returns>
        Public Function ImageError(ByVal value As Integer) As Integer

            ' Success (0) and any code without a Case fall through silently. For example, -110
            ' lies in the gap between -108 and -130 and shows no box.
            Select Case value

                Case IMG_ERR_FILE_OPEN
                    MsgBox("IMG_ERR_FILE_OPEN")

                Case IMG_ERR_BAD_ANGLE_0
                    MsgBox("IMG_ERR_BAD_ANGLE_0")

                Case IMG_ERR_BAD_ANGLE_1
                    MsgBox("IMG_ERR_BAD_ANGLE_1")

                Case IMG_ERR_BAD_DESTINATION
                    MsgBox("IMG_ERR_BAD_DESTINATION")

                Case IMG_ERR_FILE_SAVE_TO_FILE
                    MsgBox("IMG_ERR_FILE_SAVE_TO_FILE")

                Case IMG_ERR_FILE_SAVE_TO_CLIPBOARD
                    MsgBox("IMG_ERR_FILE_SAVE_TO_CLIPBOARD")

                Case IMG_ERR_FILE_OPEN_FIRST
                    MsgBox("IMG_ERR_FILE_OPEN_FIRST")

                Case IMG_ERR_FILE_OPEN_SECOND
                    MsgBox("IMG_ERR_FILE_OPEN_SECOND")

                Case IMG_ERR_COMB_TYPE
                    MsgBox("IMG_ERR_COMB_TYPE")

                Case IMG_ERR_BAD_COLOR
                    MsgBox("IMG_ERR_BAD_COLOR")

                Case IMG_ERR_BAD_DPI
                    MsgBox("IMG_ERR_BAD_DPI")

                Case INVALID_INTERNAL_IMAGE
                    MsgBox("INVALID_INTERNAL_IMAGE")

            End Select

            Return value

        End Function

        ''' <summary>
        ''' Shows the specific error that occured within the BIZ_LIB object and returns its code
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function BizError(ByVal value As Integer) As Integer

            ' The Else branch returns early with the same value the final Return gives, so the
            ' result is the input in every case. Only the listed failure codes and -10 produce a
            ' box; BIZ_OK (0) shows nothing.
            Select Case value

                Case BIZ_FILE_NOT_FOUND
                    MsgBox("BIZ_FILE_NOT_FOUND")

                Case BIZ_CANNOT_LOAD_FILE
                    MsgBox("BIZ_CANNOT_LOAD_FILE")

                Case BIZ_NO_LINES
                    MsgBox("BIZ_NO_LINES")

                Case BIZ_IMAGE_NOT_LOADED
                    MsgBox("BIZ_IMAGE_NOT_LOADED")

                Case BIZ_INVALID_FIELD
                    MsgBox("BIZ_INVALID_FIELD")

                Case BIZ_NO_DATA
                    MsgBox("BIZ_NO_DATA")

                Case BIZ_LAST_DATA
                    MsgBox("BIZ_LAST_DATA")

                Case BIZ_NEXT_DATA_EXIST
                    MsgBox("BIZ_NEXT_DATA_EXIST")

                ' No named constant exists for -10, so its label is written out here.
                Case -10
                    MsgBox("BIZ_INVALID_VERSION")

                Case Else
                    Return value

            End Select

            Return value

        End Function

        ''' <summary>
        ''' Returns Nothing when the file is absent, so callers storing the result hold Nothing
        ''' instead of image bytes.
        ''' </summary>
        Friend Function GetImage(ByVal filePath As String) As Byte()

            If Not IO.File.Exists(filePath) Then Return Nothing

            Using fs As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read)
                ' The upper bound is Length - 1, so the array holds exactly Length elements. A
                ' zero-length file gives an empty array, not Nothing.
                Dim data(fs.Length - 1) As Byte
                fs.Read(data, 0, data.Length)

                Return data
            End Using

        End Function

    End Module
End Namespace
