' Code-behind for a settings page that shows one default image per device type, plus a WPF
' converter that turns each row into a picture. The page holds no list of its own: Refresh reloads
' the shared ApplicationSettings.DefaultDeviceImages collection, and the row buttons act on the
' item in their DataContext. Add opens a modal image editor bound to that row. Delete clears the
' row's Photo after the user confirms. DeviceImageBitmapConverter receives the Photo and the row
' item. It decodes the stored photo bytes when a photo is present, and otherwise falls back to a
' built-in resource image chosen by the row's device type.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Interop
Imports System.Windows.Media.Imaging
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums

''' <summary>
''' The page acts on the row it is given and keeps no data of its own, so a change the editor or
''' delete makes to a row is seen by everything else bound to the shared collection.
''' </summary>
Public Class DefaultDeviceImagesSetup
    Implements INotifyPropertyChanged


    Public Sub New()

        InitializeComponent()

        ' A missing database does not stop construction; the page still opens after the message is
        ' shown.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle,
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub


    ''' <summary>
    ''' Focusing the items control on load lets keyboard navigation start in the list without a
    ''' click first.
    ''' </summary>
    Private Sub DefaultDeviceImagesSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Me.DeviceItemsControl.Focus()
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Checking the connection before building the dialog avoids opening an editor that could
        ' not save; the catch below covers a connection lost while the dialog is open.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")),
                            CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try

                Dim dim_UI = New ImageEditorUI()
                ' The clicked button's DataContext is the row item, so the editor edits that same
                ' object in place rather than a copy handed back later.
                dim_UI.DataContext = DirectCast(sender, FrameworkElement).DataContext
                Dim dialog = New ValvivioDialogWindow()
                dialog.Content = dim_UI
                dialog.ResizeMode = ResizeMode.NoResize

                dialog.Title = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ImageEditor"))
                dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
                ' ShowDialog blocks until the editor closes, so any
                ' ValvivioDatabaseConnectionLostException raised while editing surfaces here and
                ' is caught below.
                dialog.ShowDialog()

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")),
                            CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")),
                            MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")),
                            CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ' The DataContext must be a DefaultDeviceImage; CType throws InvalidCastException
                ' for any other item.
                Dim image = CType(DirectCast(sender, Button).DataContext, DefaultDeviceImage)

                ' A row with no photo is already showing its default, so no prompt is shown and
                ' nothing changes.
                If image.Photo IsNot Nothing Then
                    ' The title argument is Nothing here, while the status-image page passes its
                    ' own Title.
                    If HelperFunctions.ConfirmInstantDelete(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultDeviceImage")),
                                                            Utils.GetEnumResource(image.Type), Nothing) Then
                        ' Clearing Photo makes DeviceImageBitmapConverter take its fallback path
                        ' and show the built-in image for this device type.
                        image.Photo = Nothing
                    End If
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")),
                                CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")),
                                MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub


    Public Sub Refresh()
        Call ApplicationSettings.DefaultDeviceImages.Refresh()
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class


''' <summary>
''' The inputs are, in order, the Photo (a ValvivioImage or unset) and the row item. The
''' converter returns Nothing unless exactly two values arrive and the second is set, so the
''' one-value binding used for read-only rows gets no image.
''' </summary>
Public Class DeviceImageBitmapConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' P/Invoke to the GDI function that frees the handle created by GetHbitmap; without it, each
    ''' conversion would leak one GDI object.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim bitmap = New BitmapImage()

        ' Both checks must pass: exactly two inputs, and a row item that is neither Nothing nor
        ' UnsetValue. Any other input returns Nothing.
        If values.Count = 2 And (Not values(1) Is Nothing AndAlso Not values(1) Is DependencyProperty.UnsetValue) Then

            ' An unset Photo binding is treated like Nothing, so it also goes to the fallback
            ' branch.
            Dim image = CType(If(values(0) Is DependencyProperty.UnsetValue, Nothing, values(0)), ValvivioImage)

            Dim obj1 = values(1)
            Dim type = obj1.GetType()
            ' The stored photo is used only when the row's runtime type is exactly
            ' DefaultDeviceImage; a subclass goes to the fallback branch.
            If image IsNot Nothing AndAlso obj1.GetType() Is GetType(DefaultDeviceImage) Then
                ' Image is read late-bound from the ValvivioImage in values(0) and must be a byte
                ' array holding an encoded image that BitmapImage can decode.
                Using ms As IO.MemoryStream = New IO.MemoryStream(CType(values(0).Image, Byte()))
                    bitmap.BeginInit()
                    bitmap.StreamSource = ms
                    ' OnLoad decodes everything during EndInit, which is required because the
                    ' MemoryStream is disposed when the Using block ends.
                    bitmap.CacheOption = BitmapCacheOption.OnLoad
                    If Not (parameter Is Nothing) Then
                        Try
                            ' The parameter sets the decoded height, and the width scales to keep
                            ' the aspect ratio. For example, "64" gives a 64-pixel-high bitmap; a
                            ' value CInt cannot convert keeps the full size.
                            bitmap.DecodePixelHeight = CInt(parameter)
                        Catch ex As Exception
                            'Invalid height parameter, keep the original size
                        End Try
                    End If
                    bitmap.EndInit()
                End Using

                Return bitmap
            Else
                Dim deviceImageType = obj1.GetType()
                Dim type1 = CType(obj1, DefaultDeviceImage).Type
                Dim imageSource As BitmapSource = Nothing
                Dim resourceImage As Object = Nothing
                ' Device types without a Case leave resourceImage as Nothing, and the check below
                ' then returns Nothing, so such rows show no image.
                Select Case type1
                    Case DeviceType.Door
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultDoorImage")
                        Exit Select
                    Case DeviceType.Reader
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultReaderImage")
                        Exit Select
                    Case DeviceType.AuxiliaryOutput
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultOutputImage")
                        Exit Select
                    Case DeviceType.Input
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultInputImage")
                        Exit Select
                    Case DeviceType.IOCBInput
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultIOCBInputImage")
                        Exit Select
                    Case DeviceType.IOCBOutput
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultIOCBOutputImage")
                        Exit Select
                    Case DeviceType.Floor
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultFloorImage")
                        Exit Select
                    Case DeviceType.IntrusionPartition
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultPartitionImage")
                        Exit Select
                    Case DeviceType.IntrusionZone
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultZoneImage")
                        Exit Select
                    Case DeviceType.Camera
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultCameraImage")
                        Exit Select
                    Case DeviceType.IntrusionArea
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultAreaImage")
                        Exit Select
                    Case DeviceType.Gateway
                        resourceImage = Valvivio.ResourceTools.LocalizationExtension.GetResource("DefaultGatewayImage")
                        Exit Select
                End Select
                If resourceImage Is Nothing Then Return Nothing
                Dim bmpImage As System.Drawing.Bitmap = TryCast(resourceImage, System.Drawing.Bitmap)
                ' GetHbitmap creates an unmanaged GDI bitmap, and the Finally frees it even if the
                ' WPF conversion throws.
                Dim hBitmap As IntPtr = bmpImage.GetHbitmap()
                Try
                    imageSource =
                        Imaging.CreateBitmapSourceFromHBitmap(hBitmap, IntPtr.Zero, Int32Rect.Empty,
                                                              BitmapSizeOptions.FromEmptyOptions())
                Finally
                    DeleteObject(hBitmap)
                End Try
                ' Freezing makes the BitmapSource read-only and usable from any thread.
                imageSource.Freeze()
                Return imageSource
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
