Imports System.Globalization
Imports System.Windows.Data
Imports SolusCommunicationLibrary

'https://codereview.stackexchange.com/questions/90094/wpf-checkboxes-bound-to-bitflag-enum
''' <summary>
''' ValueConverter for the Enabled Weigand Formats. Customized for Checkboxes, checks if the Format ID and Enabled formats match on start,
''' writes the ID to the Enabled formats if the box is checked.
''' </summary>
Friend Class WeigandFormatsValueConverter
    Implements IValueConverter


    ''' <summary>
    ''' ConvertBack relies on this field still holding the flags stored by the last Convert call on
    ''' this instance.
    ''' </summary>
    Private formats As SolusCommunicationLibrary.Enums.WeigandFormats
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' The value must be the WeigandFormats enum itself. The parameter must be a defined
        ' member, for example from x:Static, so that both Enum.IsDefined and CUInt accept it.
        ' Combined flag values are not defined members and give False.
        If value.GetType() IsNot GetType(SolusCommunicationLibrary.Enums.WeigandFormats) OrElse Not [Enum].IsDefined(GetType(SolusCommunicationLibrary.Enums.WeigandFormats), parameter) Then
            Return False
        End If

        formats = CType(CUInt(value), SolusCommunicationLibrary.Enums.WeigandFormats)
        Dim check = CType(CUInt(parameter), SolusCommunicationLibrary.Enums.WeigandFormats)
        Return formats.HasFlag(check)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' An undefined parameter returns Binding.DoNothing, which leaves the source unchanged.
        If Not [Enum].IsDefined(GetType(SolusCommunicationLibrary.Enums.WeigandFormats), parameter) Then
            Return Binding.DoNothing
        End If

        ' Each checkbox change toggles the parameter's bit. For example, formats 0101 with
        ' parameter 0010 gives 0111.
        formats = CType(formats Xor CUInt(parameter), SolusCommunicationLibrary.Enums.WeigandFormats)
        Return formats
    End Function
End Class
