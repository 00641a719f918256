' Builds the image for a WPF multi-binding from two bound values: a main image that holds encoded
' image bytes, and a secondary status object. When a main image is present and the secondary value
' is a DeviceStatusImage, the main image bytes are decoded into a BitmapImage, with an optional
' target height taken from the converter parameter. Otherwise, the Status of the secondary value
' selects a named resource bitmap. That GDI bitmap is then copied into a frozen WPF BitmapSource.
' When the inputs are incomplete or the status is not listed, the result is Nothing, and the
' binding shows no image.
Imports System.Drawing.Image
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging

Public Class CombinedBitmapConverter
    Implements IMultiValueConverter
    ''' <summary>
    ''' GetHbitmap creates a new GDI bitmap handle that the caller owns, so this native call frees
    ''' it after the WPF copy is made; without it each conversion would keep one GDI handle alive.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim newImage As New BitmapImage
        ' The converter proceeds only when exactly two values are bound and the second one holds a
        ' real value, meaning it is neither Nothing nor the unset marker of a binding that has not
        ' resolved yet.
        If values.Count = 2 And (Not values(1) Is Nothing AndAlso values(1) IsNot DependencyProperty.UnsetValue) Then
            ' An unresolved first binding is treated the same as having no main image, which sends
            ' control to the resource branch below.
            Dim mainImage As ValvivioImage = If(values(0) IsNot DependencyProperty.UnsetValue, values(0), Nothing)
            Dim secondaryImage = values(1)

            Dim t = secondaryImage.GetType
            If Not mainImage Is Nothing AndAlso secondaryImage.GetType Is GetType(DeviceStatusImage) Then
                ' Decodes the raw bytes of the main image from memory.
                Using imageStream As New IO.MemoryStream(mainImage.Image)
                    newImage.BeginInit()
                    newImage.StreamSource = imageStream
                    ' OnLoad makes EndInit read the whole stream at once, so the Using block can
                    ' dispose the stream before the image is displayed; without it the bitmap
                    ' would later try to read a closed stream.
                    newImage.CacheOption = BitmapCacheOption.OnLoad
                    If parameter Is Nothing = False Then
                        Try
                            ' The parameter is the decode height in pixels, and WPF keeps the
                            ' aspect ratio because no width is set. For example, a parameter of
                            ' "32" decodes a 640x480 image at 43x32. A parameter that cannot
                            ' convert to an integer is ignored, and the image decodes at full
                            ' size.
                            newImage.DecodePixelHeight = CInt(parameter)
                        Catch ex As Exception
                            Dim e = ex
                        End Try
                    End If
                    newImage.EndInit()
                End Using

                Return newImage
            Else
                Dim secImageType = secondaryImage.GetType
                Dim statusType As Enums.DeviceStatusImages = CType(secondaryImage, DeviceStatusImage).Status
                Dim bitMapImage As BitmapSource = Nothing
                Dim genericImage As Object = Nothing
                ' Each listed status reads the resource whose key is the status name followed by
                ' "Image"; any other status gives no image.
                Select Case statusType
                    Case Enums.DeviceStatusImages.Unknown
                        genericImage = ResourceTools.LocalizationExtension.GetResource("UnknownImage", Nothing)
                    Case Enums.DeviceStatusImages.Shunt
                        genericImage = ResourceTools.LocalizationExtension.GetResource("ShuntImage", Nothing)
                    Case Enums.DeviceStatusImages.Alarm
                        genericImage = ResourceTools.LocalizationExtension.GetResource("AlarmImage", Nothing)
                    Case Enums.DeviceStatusImages.Warning
                        genericImage = ResourceTools.LocalizationExtension.GetResource("WarningImage", Nothing)
                    Case Enums.DeviceStatusImages.Armed
                        genericImage = ResourceTools.LocalizationExtension.GetResource("ArmedImage", Nothing)
                    Case Enums.DeviceStatusImages.Disarmed
                        genericImage = ResourceTools.LocalizationExtension.GetResource("DisarmedImage", Nothing)
                    Case Enums.DeviceStatusImages.Manual
                        genericImage = ResourceTools.LocalizationExtension.GetResource("ManualImage", Nothing)
                    Case Enums.DeviceStatusImages.Auto
                        genericImage = ResourceTools.LocalizationExtension.GetResource("AutoImage", Nothing)
                    Case Enums.DeviceStatusImages.Timed
                        genericImage = ResourceTools.LocalizationExtension.GetResource("TimedImage", Nothing)
                    Case Enums.DeviceStatusImages.Pulse
                        genericImage = ResourceTools.LocalizationExtension.GetResource("PulseImage", Nothing)
                    Case Enums.DeviceStatusImages.DoorArmed
                        genericImage = ResourceTools.LocalizationExtension.GetResource("DoorArmedImage", Nothing)
                    Case Enums.DeviceStatusImages.DoorDisarmed
                        genericImage = ResourceTools.LocalizationExtension.GetResource("DoorDisarmedImage", Nothing)
                    Case Enums.DeviceStatusImages.CardOrKeypad
                        genericImage = ResourceTools.LocalizationExtension.GetResource("CardOrKeypadImage", Nothing)
                    Case Enums.DeviceStatusImages.CardOnly
                        genericImage = ResourceTools.LocalizationExtension.GetResource("CardOnlyImage", Nothing)
                    Case Enums.DeviceStatusImages.CardAndKeypad
                        genericImage = ResourceTools.LocalizationExtension.GetResource("CardAndKeypadImage", Nothing)
                    Case Enums.DeviceStatusImages.SignalVeryGood
                        genericImage = ResourceTools.LocalizationExtension.GetResource("SignalVeryGoodImage", Nothing)
                    Case Enums.DeviceStatusImages.SignalGood
                        genericImage = ResourceTools.LocalizationExtension.GetResource("SignalGoodImage", Nothing)
                    Case Enums.DeviceStatusImages.SignalUnacceptable
                        genericImage = ResourceTools.LocalizationExtension.GetResource("SignalUnacceptableImage", Nothing)
                    Case Enums.DeviceStatusImages.BatteryNormal
                        genericImage = ResourceTools.LocalizationExtension.GetResource("BatteryNormalImage", Nothing)
                    Case Enums.DeviceStatusImages.BatteryLow
                        genericImage = ResourceTools.LocalizationExtension.GetResource("BatteryLowImage", Nothing)
                    Case Enums.DeviceStatusImages.BatteryDead
                        genericImage = ResourceTools.LocalizationExtension.GetResource("BatteryDeadImage", Nothing)
                    Case Else
                        Return Nothing
                End Select

                ' TryCast gives Nothing when the resource is not a System.Drawing.Bitmap.
                Dim Img As System.Drawing.Bitmap = TryCast(genericImage, System.Drawing.Bitmap)
                Dim hBitmap = Img.GetHbitmap
                Try
                    ' Copies the pixels into a WPF-owned BitmapSource. The Finally block frees the
                    ' GDI handle even if this copy throws.
                    bitMapImage = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
                Finally
                    DeleteObject(hBitmap)
                End Try

                ' Freezing makes the bitmap immutable, so it can be shared across threads and WPF
                ' does not track it for changes.
                bitMapImage.Freeze()

                Return bitMapImage
            End If
        Else
            Return Nothing
        End If


    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' The binding is one-way, and no values are produced back from an image.
        Throw New NotImplementedException
    End Function
End Class
