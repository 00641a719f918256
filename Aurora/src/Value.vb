' Provides WPF binding converters that turn bound data into display values: null tests,
' property-presence checks, visibility from list contents, pictures decoded from stored bytes,
' names for numeric week, day and month values, and role checks against the current thread
' principal. Each picture converter follows the same order. It calls BeginInit, sets either a byte
' stream or a bundled resource URI, optionally sets a decode height, then calls EndInit, and falls
' back to a bundled picture when decoding throws. The device converter reads the shared
' ApplicationSettings.DefaultDeviceImages list. The two role converters read
' Thread.CurrentPrincipal at conversion time, so their result follows whichever principal is set
' on the calling thread.
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media.Imaging
Imports Valvivio.Enums


''' <summary>
''' Returns a boxed Boolean that is True when the bound value is Nothing or DBNull.Value, and False
''' for any other value, including empty strings and zero.
''' </summary>
Friend Class IsNullOrDBNullConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return IsDBNull(value) OrElse value Is Nothing
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting a Boolean back to the original value is not possible, so this converter only
        ' supports one-way bindings.
        Throw New InvalidOperationException("IsNullOrDBNullConverter can only be used OneWay.")
    End Function
End Class

''' <summary>
''' Reports whether the bound object's runtime type declares a public property whose name matches
''' the converter parameter.
''' </summary>
Friend Class ContainsPropertyConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Matching ignores case, so the parameter "name" finds a property called Name. A null
        ' value gives False without any reflection.
        If (value IsNot Nothing AndAlso (Array.Find(value.GetType().GetProperties(), Function(p As PropertyInfo) String.Compare(p.Name, CStr(parameter), True) = 0) IsNot Nothing)) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Shows the bound panel list only when it has at least one entry.
''' </summary>
Friend Class PanelsExpanderVisibilityConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CType lets Nothing through, so an unbound or null list reaches the Count test as Nothing
        ' and gives Collapsed. A value that is not a List(Of Panel) throws here.
        Dim panels As List(Of Panel) = CType(value, List(Of Panel))

        If (panels IsNot Nothing AndAlso panels.Count > 0) Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Public Class IsDefaultPersonPhotoConverter
    Implements IValueConverter
    ''' <summary>
    ''' Gives True only when the image belongs to a Person and equals that person's DefaultPhoto.
    ''' Every other case falls through to False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        If (TypeOf value Is ValvivioImage) Then
            Dim kImage As ValvivioImage = DirectCast(value, ValvivioImage)

            ' The parent must be a Person. An image owned by any other parent type is never
            ' reported as a default photo.
            If (TypeOf kImage.Parent Is Person) Then
                If (DirectCast(kImage.Parent, Person).DefaultPhoto IsNot Nothing) Then
                    ' Equals is called on the default photo, so the result follows that type's
                    ' equality rules. The null check above guards this call.
                    Return DirectCast(kImage.Parent, Person).DefaultPhoto.Equals(kImage)
                End If
            End If
        End If

        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Turns a ValvivioImage into a picture and uses the stock person picture when the value is
''' anything else or can't be decoded. The parameter optionally sets the decode height.
''' </summary>
Public Class BitmapImageConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim output As New BitmapImage()

            ' When the value is not a ValvivioImage the Using variable is Nothing, and VB's Using
            ' skips Dispose for Nothing. The stream is built from the raw bytes in the image's
            ' Image property.
            Using stream As MemoryStream = If(TypeOf value Is ValvivioImage, New MemoryStream(DirectCast(value.Image, Byte())), Nothing)
                output.BeginInit()

                If (TypeOf value Is ValvivioImage) Then
                    output.StreamSource = stream
                    ' OnLoad makes EndInit read the whole stream at once. The stream can therefore
                    ' be disposed when the Using block ends without leaving the bitmap unable to
                    ' read its pixels later.
                    output.CacheOption = BitmapCacheOption.OnLoad
                Else
                    ' A pack URI into the application's embedded resources, used when the value is
                    ' not an image object at all.
                    output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultPersonImage.png", UriKind.RelativeOrAbsolute)
                End If

                If (parameter IsNot Nothing) Then
                    Try
                        Dim decodePixelHeight As Integer
                        ' A parameter of "120" decodes the picture scaled to 120 pixels high. A
                        ' parameter that does not parse, such as "large", leaves the natural
                        ' height.
                        If (Integer.TryParse(CStr(parameter), decodePixelHeight)) Then
                            output.DecodePixelHeight = decodePixelHeight
                        End If
                    Catch ex As Exception

                    End Try

                End If

                ' Every source and decode setting must be in place before this call, because
                ' BitmapImage applies its properties when initialization ends.
                output.EndInit()
            End Using

            Return output
        Catch ex As Exception
            ' Any failure, such as bytes that are not a valid picture, ends here. A fresh bitmap
            ' is built so that none of the half-initialized state of the first one is reused.
            Dim output As New BitmapImage()
            output.BeginInit()
            output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultPersonImage.png", UriKind.RelativeOrAbsolute)
            output.EndInit()
            Return output
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Public Class PersonBitmapImageConverter
    Implements IValueConverter
    ''' <summary>
    ''' Follows the same steps as BitmapImageConverter, using the bundled default person picture
    ''' both for non-image values and for decode failures.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim output As New BitmapImage()

            Using stream As MemoryStream = If(TypeOf value Is ValvivioImage, New MemoryStream(DirectCast(value.Image, Byte())), Nothing)
                output.BeginInit()

                If (TypeOf value Is ValvivioImage) Then
                    output.StreamSource = stream
                    output.CacheOption = BitmapCacheOption.OnLoad
                Else
                    output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultPersonImage.png", UriKind.RelativeOrAbsolute)
                End If

                If (parameter IsNot Nothing) Then
                    Try
                        Dim decodePixelHeight As Integer
                        If (Integer.TryParse(CStr(parameter), decodePixelHeight)) Then
                            output.DecodePixelHeight = decodePixelHeight
                        End If
                    Catch ex As Exception

                    End Try

                End If

                output.EndInit()
            End Using

            Return output
        Catch ex As Exception
            Dim output As New BitmapImage()
            output.BeginInit()
            output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultPersonImage.png", UriKind.RelativeOrAbsolute)
            output.EndInit()
            Return output
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Public Class SiteBitmapImageConverter
    Implements IValueConverter
    ''' <summary>
    ''' Follows the same steps as the person picture converters, but falls back to the bundled
    ''' default site picture.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim output As New BitmapImage()

            Using stream As MemoryStream = If(TypeOf value Is ValvivioImage, New MemoryStream(DirectCast(value.Image, Byte())), Nothing)
                output.BeginInit()

                If (TypeOf value Is ValvivioImage) Then
                    output.StreamSource = stream
                    output.CacheOption = BitmapCacheOption.OnLoad
                Else
                    ' A value that is not a ValvivioImage, including Nothing, shows the site
                    ' placeholder instead of no picture.
                    output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultSiteImage.png", UriKind.RelativeOrAbsolute)
                End If

                If (parameter IsNot Nothing) Then
                    Try
                        Dim decodePixelHeight As Integer
                        If (Integer.TryParse(CStr(parameter), decodePixelHeight)) Then
                            output.DecodePixelHeight = decodePixelHeight
                        End If
                    Catch ex As Exception

                    End Try

                End If

                output.EndInit()
            End Using

            Return output
        Catch ex As Exception
            Dim output As New BitmapImage()
            output.BeginInit()
            output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultSiteImage.png", UriKind.RelativeOrAbsolute)
            output.EndInit()
            Return output
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Decodes a raw byte array rather than a ValvivioImage.
''' </summary>
Public Class EliteEditionLogoImageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null or zero-length byte array gives Nothing, so the target shows no picture rather
        ' than the placeholder that decode failures get.
        If value Is Nothing OrElse CType(value, Byte()).Length = 0 Then
            Return Nothing
        End If

        Try
            Dim output As New BitmapImage()
            ' The value must be a Byte array. This converter never looks for a wrapping image
            ' object.
            Using stream As New MemoryStream(DirectCast(value, Byte()))
                output.BeginInit()
                output.StreamSource = stream
                output.CacheOption = BitmapCacheOption.OnLoad
                ' CInt accepts numeric strings and numbers, so "80" or 80 both set an 80-pixel
                ' decode height. A conversion error is swallowed and the natural size is kept.
                If Not String.IsNullOrEmpty(CStr(parameter)) Then
                    Try
                        output.DecodePixelHeight = CInt(parameter)
                    Catch ex As Exception

                    End Try

                End If
                output.EndInit()
            End Using
            Return output
        Catch ex As Exception
            ' Only failures raised after the null and empty check reach this placeholder, for
            ' example bytes that do not decode.
            Dim output As New BitmapImage()
            output.BeginInit()
            output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultSiteImage.png", UriKind.RelativeOrAbsolute)
            output.EndInit()
            Return output
        End Try

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Multi-binding converter. It expects two bound values, the device's image followed by the device
''' itself. It shows the device's own picture when one exists and otherwise a per-type default.
''' </summary>
Public Class DeviceBitmapConverter
    Implements IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim output As New BitmapImage()

        ' Exactly two values are required, and the device must be bound and resolved. Otherwise
        ' the result is Nothing. And evaluates both sides, so Count is always checked together
        ' with the device test.
        If values.Count = 2 And Not ((values(1) Is Nothing OrElse values(1) Is DependencyProperty.UnsetValue)) Then
            ' UnsetValue, from an unresolved binding, is turned into Nothing before the cast, so
            ' it follows the default-picture path below.
            Dim kImage As ValvivioImage = If(values(0) IsNot DependencyProperty.UnsetValue, DirectCast(values(0), ValvivioImage), Nothing)
            Dim device As Object = values(1)

            ' IsSubclassOf is strict, so a device must be an instance of a type derived from
            ' Device for its own picture to be used.
            If kImage IsNot Nothing AndAlso device.GetType.IsSubclassOf(GetType(Device)) Then
                Using stream As New MemoryStream(DirectCast(values(0).Image, Byte()))
                    output.BeginInit()
                    output.StreamSource = stream
                    output.CacheOption = BitmapCacheOption.OnLoad
                    If (parameter IsNot Nothing) Then
                        Try
                            output.DecodePixelHeight = CInt(parameter)
                        Catch ex As Exception

                        End Try

                    End If
                    output.EndInit()
                End Using
            Else
                ' Without the configured default list no picture is produced at all, not even the
                ' bundled per-type one.
                If (ApplicationSettings.DefaultDeviceImages IsNot Nothing) Then

                    ' Matching is on the exact runtime type, so a type derived from Door does not
                    ' match the Door case and lands in Case Else.
                    Select Case device.GetType
                        Case GetType(AuxiliaryOutput)
                            output = GetDefaultDevicePhoto(DeviceType.AuxiliaryOutput, "/Aurora;component/Resources/Images/DefaultOutputImage.png")
                        Case GetType(Door)
                            output = GetDefaultDevicePhoto(DeviceType.Door, "/Aurora;component/Resources/Images/DefaultDoorImage.png")
                        ' EPlexDoor devices share the Door setting and picture.
                        Case GetType(EPlexDoor)
                            output = GetDefaultDevicePhoto(DeviceType.Door, "/Aurora;component/Resources/Images/DefaultDoorImage.png")
                        Case GetType(Reader)
                            output = GetDefaultDevicePhoto(DeviceType.Reader, "/Aurora;component/Resources/Images/DefaultReaderImage.png")
                        Case GetType(Input)
                            output = GetDefaultDevicePhoto(DeviceType.Input, "/Aurora;component/Resources/Images/DefaultInputImage.png")
                        Case GetType(IOCB)
                            ' An IOCB picks its default from its Type member: Input and Output
                            ' each map to their own setting and bundled picture.
                            If device.Type = IOCBType.Input Then
                                output = GetDefaultDevicePhoto(DeviceType.IOCBInput, "/Aurora;component/Resources/Images/DefaultIOCBInputImage.png")
                            ElseIf device.Type = IOCBType.Output Then
                                output = GetDefaultDevicePhoto(DeviceType.IOCBOutput, "/Aurora;component/Resources/Images/DefaultIOCBOutputImage.png")
                            End If

                        Case GetType(Floor)
                            output = GetDefaultDevicePhoto(DeviceType.Floor, "/Aurora;component/Resources/Images/DefaultFloorImage.png")
                        Case GetType(IntrusionPartition)
                            output = GetDefaultDevicePhoto(DeviceType.IntrusionPartition, "/Aurora;component/Resources/Images/DefaultPartitionImage.png")
                        Case GetType(IntrusionZone)
                            output = GetDefaultDevicePhoto(DeviceType.IntrusionZone, "/Aurora;component/Resources/Images/DefaultZoneImage.png")
                        Case GetType(Camera)
                            output = GetDefaultDevicePhoto(DeviceType.Camera, "/Aurora;component/Resources/Images/DefaultCameraImage.png")
                        Case GetType(IntrusionArea)
                            output = GetDefaultDevicePhoto(DeviceType.IntrusionArea, "/Aurora;component/Resources/Images/DefaultAreaImage.png")
                        ' Gateways and routers both use the Gateway setting and picture.
                        Case GetType(Gateway), GetType(Router)
                            output = GetDefaultDevicePhoto(DeviceType.Gateway, "/Aurora;component/Resources/Images/DefaultGatewayImage.png")
                        Case Else
                            output = Nothing
                    End Select
                Else
                    output = Nothing
                End If
            End If

        Else
            output = Nothing
        End If

        Return output
    End Function

    ''' <summary>
    ''' Looks up the configured picture for a device type and decodes it, or loads the bundled
    ''' resource at defaultImagePath when no usable configured picture exists.
    ''' </summary>
    Private Function GetDefaultDevicePhoto(deviceType As DeviceType, defaultImagePath As String) As BitmapImage
        Dim bitmap As New BitmapImage
        Dim defaultImageIndex As Integer = -1
        ' Linear scan of the shared list. The index stays -1 unless the first entry with the
        ' matching type also has a photo.
        For i As Integer = 0 To ApplicationSettings.DefaultDeviceImages.Count - 1
            If ApplicationSettings.DefaultDeviceImages(i).Type = deviceType Then
                If ApplicationSettings.DefaultDeviceImages(i).Photo IsNot Nothing Then
                    defaultImageIndex = i
                End If
                ' The scan stops at the first entry of the wanted type even when that entry has no
                ' photo. With entries Door without a photo followed by Door with a photo, the
                ' bundled Door picture is used.
                Exit For
            End If
        Next

        ' -1 means no usable configured photo, so the bundled pack resource is loaded from its
        ' URI.
        If defaultImageIndex = -1 Then
            bitmap.BeginInit()
            bitmap.UriSource = New Uri(defaultImagePath, UriKind.RelativeOrAbsolute)
            bitmap.EndInit()
        Else
            Using stream As New MemoryStream(ApplicationSettings.DefaultDeviceImages(defaultImageIndex).Photo.Image)
                bitmap.BeginInit()
                bitmap.StreamSource = stream
                ' OnLoad reads the configured photo's bytes fully during EndInit, before the Using
                ' block disposes the stream.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.EndInit()
            End Using
        End If

        Return bitmap
    End Function


    Public Function ConvertBack(ByVal value As System.Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Public Class BitmapDbImageConverter
    Implements IValueConverter
    ''' <summary>
    ''' Decodes a raw byte array read from a database column. A DBNull column value shows the
    ''' bundled site picture.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            Dim output As New BitmapImage()

            ' Only DBNull skips the stream. A plain Nothing reaches the MemoryStream constructor,
            ' which throws, so the catch below supplies the site placeholder.
            Using stream As MemoryStream = If(IsDBNull(value), Nothing, New MemoryStream(DirectCast(value, Byte())))
                output.BeginInit()

                If IsDBNull(value) Then
                    output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultSiteImage.png", UriKind.RelativeOrAbsolute)
                Else
                    ' The value here must be a Byte array. Any other type fails the DirectCast
                    ' above and ends in the catch.
                    output.StreamSource = stream
                    output.CacheOption = BitmapCacheOption.OnLoad
                End If

                If (parameter IsNot Nothing) Then
                    Try
                        Dim decodePixelHeight As Integer
                        If (Integer.TryParse(CStr(parameter), decodePixelHeight)) Then
                            output.DecodePixelHeight = decodePixelHeight
                        End If
                    Catch ex As Exception

                    End Try

                End If

                output.EndInit()
            End Using

            Return output
        Catch ex As Exception
            Dim output As New BitmapImage()
            output.BeginInit()
            output.UriSource = New Uri("/Aurora;component/Resources/Images/DefaultSiteImage.png", UriKind.RelativeOrAbsolute)
            output.EndInit()
            Return output
        End Try

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Maps the numbers 1 to 5 to the words First to Fifth, and the reverse. Index 0 is the empty
''' string, so 0 displays as blank.
''' </summary>
Friend Class DaylightWeekConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value.GetType Is GetType(Integer) Then
            Dim items() As String = {"", "First", "Second", "Third", "Fourth", "Fifth"}

            ' Given 3 it returns "Third". Values such as 6 or -1 fail the range test and give "".
            ' Only boxed Integers are mapped, so a Long 3 also gives "".
            If value >= 0 And value <= 5 Then
                Return items(value)
            End If
        End If

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If (value.GetType Is GetType(String)) Then
            Dim items() As String = {"", "First", "Second", "Third", "Fourth", "Fifth"}

            If Not String.IsNullOrEmpty(CStr(value)) Then
                ' The search ignores case, so "third" gives 3. Text with no match, such as
                ' "Sixth", gives -1 from FindIndex. Empty text returns 0 below.
                Return Array.FindIndex(items, Function(x) String.Compare(x, CStr(value), True) = 0)
            End If
        End If
        Return 0
    End Function
End Class

''' <summary>
''' Maps the numbers 1 to 7 to Monday through Sunday, with Monday as 1, and the reverse. 0 is blank.
''' </summary>
Friend Class DaylightDayConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value.GetType Is GetType(Integer) Then
            Dim items() As String = {"", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

            ' Given 7 it returns "Sunday". Numbers outside 0 to 7 give "".
            If value >= 0 And value <= 7 Then
                Return items(value)
            End If
        End If

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If (value.GetType Is GetType(String)) Then
            Dim items() As String = {"", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday", "Sunday"}

            If Not String.IsNullOrEmpty(CStr(value)) Then
                ' "friday" gives 5. Unmatched text gives -1, while empty text falls through to 0.
                Return Array.FindIndex(items, Function(x) String.Compare(x, CStr(value), True) = 0)
            End If
        End If
        Return 0
    End Function
End Class

''' <summary>
''' Maps the numbers 1 to 12 to January through December, and the reverse. 0 is blank.
''' </summary>
Friend Class DaylightMonthConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value.GetType Is GetType(Integer) Then
            Dim items() As String = {"", "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

            ' Given 12 it returns "December". Out-of-range Integers give "".
            If value >= 0 And value <= 12 Then
                Return items(value)
            End If
        End If

        Return ""
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If (value.GetType Is GetType(String)) Then
            Dim items() As String = {"", "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

            If Not String.IsNullOrEmpty(CStr(value)) Then
                ' Case-insensitive, so "march" gives 3. Unmatched text gives -1.
                Return Array.FindIndex(items, Function(x) String.Compare(x, CStr(value), True) = 0)
            End If
        End If
        Return 0
    End Function
End Class


''' <summary>
''' Enables or shows a bound element when the current principal holds the role named by the
''' converter parameter.
''' </summary>
Friend Class RoleToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The principal is read from the calling thread on every conversion. When it is not a
        ' ValvivioPrincipal the result is Nothing, whatever the target type.
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then

            ' A Visibility target gets Visible or Collapsed. A Boolean target, and any other
            ' target type, gets True or False.
            Select Case targetType
                Case GetType(Boolean)
                    Return TestIsInRole(principal, parameter, True, False)
                Case GetType(Visibility)
                    Return TestIsInRole(principal, parameter, Visibility.Visible, Visibility.Collapsed)
                Case Else
                    Return TestIsInRole(principal, parameter, True, False)
            End Select

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns truePart when the principal is in the single role named by parameter, or in any role
    ''' of an array parameter, and falsePart otherwise.
    ''' </summary>
    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        ' An array parameter is an OR test. With {"Admin", "Operator"} and a user only in
        ' Operator, the result is truePart. An empty array always gives falsePart.
        If TypeOf parameter Is Array Then
            For Each role As Object In DirectCast(parameter, IEnumerable)
                If principal.IsInRole(CStr(role)) Then
                    Return truePart
                End If
            Next

            Return falsePart
        End If

        ' A non-array parameter is turned into one role name with CStr.
        Return If(principal.IsInRole(CStr(parameter)), truePart, falsePart)
    End Function


    Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

Friend Class InvertedPermissionConverter
    Implements IValueConverter

    ''' <summary>
    ''' Gives the reverse of RoleToVisibilityConverter: elements are disabled or hidden when the
    ''' principal holds any of the named roles.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then

            Select Case targetType
                Case GetType(Boolean)
                    ' TestIsInRole returns a boxed Boolean here, and Not on it flips the result,
                    ' so holding the role gives False.
                    Return Not TestIsInRole(principal, parameter, True, False)
                Case GetType(Visibility)
                    ' For Visibility the parts are passed swapped rather than negated, so holding
                    ' a role gives Collapsed and lacking every role gives Visible.
                    Return TestIsInRole(principal, parameter, Visibility.Collapsed, Visibility.Visible)
                Case Else
                    Return Not TestIsInRole(principal, parameter, True, False)
            End Select

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Uses the same role test as RoleToVisibilityConverter: a single name is tested directly, and
    ''' for an array any one matching role returns truePart.
    ''' </summary>
    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        If TypeOf parameter Is Array Then
            For Each role As Object In DirectCast(parameter, IEnumerable)
                If principal.IsInRole(CStr(role)) Then
                    Return truePart
                End If
            Next

            Return falsePart
        End If

        Return If(principal.IsInRole(CStr(parameter)), truePart, falsePart)
    End Function


    Public Function ConvertBack(ByVal value As System.Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
