' Three WPF binding helpers. One turns a System.Drawing bitmap into a WPF image source. One
' formats a bound value with a composite format string taken from the converter parameter. Its
' ConvertBack hands the reverse conversion to the component-model type converter registered for
' the target type. Both converters are stateless, so one instance can serve any number of
' bindings.
Imports System.IO
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Produces an image source for bitmaps
''' </summary>
Friend Class ImageSourceConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only an exact System.Drawing.Bitmap type matches. Subclasses and other image types fall
        ' through and yield Nothing. The Save call is late-bound on Object.
        If value IsNot Nothing AndAlso value.GetType Is GetType(System.Drawing.Bitmap) Then
            Dim source As New BitmapImage()
            Using ms As New MemoryStream()
                value.Save(ms, value.RawFormat)
                ' The stream must be rewound after Save; otherwise BitmapImage would start reading
                ' at the end and find no image data.
                ms.Position = 0
                source.BeginInit()
                source.StreamSource = ms
                ' OnLoad makes EndInit decode the whole image immediately. This is what lets the
                ' image outlive the MemoryStream, which is disposed when the Using block ends.
                source.CacheOption = BitmapCacheOption.OnLoad
                source.EndInit()
            End Using
            Return source
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Formats converted object to string based on given format parameter
''' </summary>
Friend Class FormatConverter
    Implements System.Windows.Data.IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The parameter is used as a composite format with the value as argument {0}, so a
        ' parameter of "{0:N2}" turns 3.14159 into "3.14" in the current culture.
        If parameter IsNot Nothing Then
            Dim FormatStr As String = parameter.ToString
            Return String.Format(FormatStr, value)
        Else
            ' Without a parameter the value's own ToString is used, so value must not be Nothing
            ' here.
            Return value.ToString
        End If
    End Function

    ''' <summary>
    ''' Tries to convert back using a type converter
    ''' </summary>
    ''' <remarks>End result depends on the implementation of the type converter used.</remarks>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Looks up the converter for the binding's target type. For an Integer target and a value
        ' of "42", the Int32 converter accepts String and returns 42.
        Dim Converter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(targetType)
        Dim ReturnVal As Object = Nothing
        ' value must not be Nothing. When the converter cannot read the value's type, the result
        ' stays Nothing.
        If Converter.CanConvertFrom(value.GetType) Then
            ReturnVal = Converter.ConvertFrom(value)
        End If
        Return ReturnVal
    End Function
End Class
