' Converts model objects such as devices, time zones, enums, panels, credentials and images into
' the booleans, strings, brushes, visibilities and bitmaps that WPF bindings display. Each class
' is stateless and stands alone, so the binding engine may call Convert at any time and in any
' order. ConvertBack is called only by two-way bindings, and many converters throw there, so those
' must be bound one-way. Several members use late binding, such as value.id or comparing an Object
' to True, so a wrong source type fails at run time rather than at compile time.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Resources

#Region "Sites and TimeZones and Devices"

''' <summary>
''' Multi-binding converter that returns True only when both bound values are Device instances with
''' equal ID. Null or non-Device values give False.
''' </summary>
Public Class DevicesAreEqual
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' The binding must supply at least two values; with fewer, indexing values(1) throws.
        Dim d1 As Device = TryCast(values(0), Device)
        Dim d2 As Device = TryCast(values(1), Device)
        If (d1 IsNot Nothing) AndAlso (d2 IsNot Nothing) Then
            Return d1.ID = d2.ID
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Produces a display name for a TimeZone, or for the TimeZone held by a TimeZoneSettingsBySite.
''' Any other value yields an empty string.
''' </summary>
Public Class TimeZoneNameConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim name As String = String.Empty
        Dim tz As TimeZone = Nothing

        If (TypeOf value Is TimeZoneSettingsBySite) Then
            tz = DirectCast(value, TimeZoneSettingsBySite).TimeZone
        ElseIf (TypeOf value Is TimeZone) Then
            tz = DirectCast(value, TimeZone)
        End If

        If (tz IsNot Nothing) Then
            ' The three special zones are recognised by ID, not by reference, so any instance
            ' carrying the same ID as NotApplicable, AllDay or Always is renamed.
            If Object.Equals(tz.ID, TimeZone.NotApplicable.ID) Then
                ' A blank parameter falls back to the fixed text "N/A". Otherwise the parameter is
                ' used as a localization resource key.
                If String.IsNullOrEmpty(parameter) Then
                    name = "N/A"
                Else
                    name = CStr(ResourceTools.LocalizationExtension.GetResource(CStr(parameter), Nothing))
                End If
            ElseIf Object.Equals(tz.ID, TimeZone.AllDay.ID) Then
                ' Unlike the other special names, "24HR" is a literal and is not looked up as a
                ' localized resource.
                name = "24HR"
            ElseIf Object.Equals(tz.ID, TimeZone.Always.ID) Then
                name = CStr(ResourceTools.LocalizationExtension.GetResource("Always", Nothing))
            Else
                name = tz.Name
            End If
        End If

        Return name
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

''' <summary>
''' Picks a brush colour for a TimeZone from the application's style dictionary. NotApplicable gets
''' one colour, AllDay and Always share another, and everything else gets the default.
''' </summary>
Public Class TimeZoneBrushConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' A fresh ResourceDictionary is loaded from the pack URI on every conversion, so the style
        ' file must exist at that path in the application assembly or loading throws.
        Dim styleDictionary = New ResourceDictionary
        styleDictionary.Source = New Uri("pack://application:,,,/Resources/StylesDictionary.xaml")
        ' Only the Color is copied into a new SolidColorBrush, so the returned brush is a separate
        ' instance from the dictionary resource.
        Dim returnedBrush = New SolidColorBrush(CType(styleDictionary("TimeZoneBrush"), SolidColorBrush).Color)

        ' Only bare TimeZone values get special colours. A TimeZoneSettingsBySite, which the name
        ' converter accepts, falls through to the default brush here.
        If (TypeOf value Is TimeZone) Then
            If Object.Equals(value.id, TimeZone.NotApplicable.ID) Then
                'TimeZone not applicable
                returnedBrush = New SolidColorBrush(CType(styleDictionary.Item("NATimeZoneBrush"), SolidColorBrush).Color)
            ElseIf Object.Equals(value.id, TimeZone.AllDay.ID) OrElse Object.Equals(value.id, TimeZone.Always.ID) Then
                returnedBrush = New SolidColorBrush(CType(styleDictionary.Item("AllDayTimeZoneBrush"), SolidColorBrush).Color)
            End If
        End If
        Return returnedBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

#End Region

#Region "EnumType"

''' <summary>
''' Turns an enum value into display text. It prefers the first LocalizedDescriptionAttribute's
''' Description and falls back to the member name. The binding parameter must be the enum's Type.
''' </summary>
Public Class EnumTypeConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If (value IsNot Nothing) Then
            Dim enumName As [Enum] = Nothing
            If (TypeOf parameter Is Type) Then
                ' Parsing value.ToString lets the source be the enum itself, its name as a string
                ' or its numeric text. An unknown name makes Enum.Parse throw.
                enumName = [Enum].Parse(parameter, value.ToString)
            End If
            If (enumName IsNot Nothing) Then
                Dim enumType = enumName.GetType
                ' GetField returns Nothing for a numeric value that names no member, or for a
                ' combined flags string such as "A, B", so those cases return String.Empty.
                Dim enumField = enumType.GetField(enumName.ToString)
                If (enumField IsNot Nothing) Then

                    Dim attributes = DirectCast(enumField.GetCustomAttributes(GetType(LocalizedDescriptionAttribute), False), LocalizedDescriptionAttribute())
                    If (attributes.Length() > 0) AndAlso (String.IsNullOrEmpty(attributes(0).Description) = False) Then
                        Return attributes(0).Description
                    Else
                        Return enumName.ToString
                    End If
                End If
            End If
        End If

        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

End Class

''' <summary>
''' Compares the bound value with the parameter using Equals. The parameter must therefore be a
''' boxed value of the same enum type (for example from x:Static), because a string parameter never
''' equals an enum.
''' </summary>
Public Class EnumToBooleanConverterSimple : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' A null source value throws here, since Equals is called on it.
        Return value.Equals(parameter)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returning Binding.DoNothing when unchecked stops a radio button that is being cleared
        ' from writing back over the value just set by the newly checked one.
        Return If(value.Equals(True), parameter, Binding.DoNothing)
    End Function
End Class

''' <summary>
''' String-parameter variant: the parameter names an enum member and is parsed against the bound
''' value's own enum type. Example: value Color.Red with parameter "Red" gives True.
''' </summary>
Public Class EnumToBooleanConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim parameterString As String = TryCast(parameter, String)

        If parameterString Is Nothing Then
            ' DependencyProperty.UnsetValue tells the binding to use the target's fallback value
            ' instead of a wrong Boolean.
            Return DependencyProperty.UnsetValue
        End If

        ' A numeric value not defined in its enum is treated as unset rather than compared.
        If [Enum].IsDefined(value.[GetType](), value) = False Then
            Return DependencyProperty.UnsetValue
        End If

        ' A parameter string that is not a member name of the value's enum makes Parse throw.
        Dim parameterValue As Object = [Enum].Parse(value.[GetType](), parameterString)

        Return parameterValue.Equals(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim parameterString As String = TryCast(parameter, String)

        ' Unchecking yields UnsetValue, so only the control being checked pushes its enum member
        ' back to the source.
        If parameterString Is Nothing OrElse value.Equals(False) Then
            Return DependencyProperty.UnsetValue
        End If

        ' targetType is the source property's type, so the parameter must name a member of that
        ' enum.
        Return [Enum].Parse(targetType, parameterString)
    End Function
End Class

#End Region

#Region "ObjectTypeConverters"

''' <summary>
''' Returns True when the value's simple type name, without namespace, matches the parameter string
''' exactly. A null value returns False. A missing or blank parameter throws.
''' </summary>
Public Class ObjectTypeConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If (parameter Is Nothing) OrElse (String.IsNullOrWhiteSpace(parameter)) Then
            Throw New ArgumentException("Please provided the name of the type to compare against", "parameter")
        Else
            If (value Is Nothing) Then Return False
            ' String.Compare is case-sensitive here, so "acu" does not match a type named ACU.
            ' Subclasses with other names never match.
            Return String.Compare(value.GetType.Name, TryCast(parameter, String)) = 0
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

''' <summary>
''' True for objects whose type is named ACU or ECU. The parameter must be non-blank but does not
''' affect the result.
''' </summary>
Public Class ACUECUObjectTypeConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If (parameter Is Nothing) OrElse (String.IsNullOrWhiteSpace(parameter)) Then
            Throw New ArgumentException("Please provided the name of the type to compare against", "parameter")
        Else
            ' A Jalvaro ECU (PanelType 50) is excluded even though the name check below would
            ' accept it. GetType Is matches ECU exactly, not subclasses.
            If (value Is Nothing) OrElse (value.GetType Is GetType(ECU) AndAlso DirectCast(value, ECU).PanelType = Enums.PanelType.Jalvaro) Then Return False

            ' Matching is on the exact simple type name, so a subclass with a different name
            ' returns False.
            Select Case value.GetType.Name
                Case "ACU", "ECU" : Return True
            End Select

            Return False
        End If
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function
End Class

''' <summary>
''' For an ACU, reports whether the child collection named by the parameter exists. Non-ACU values
''' give False, and an unrecognised parameter gives True.
''' </summary>
Public Class ACULimitedByChildrenConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim acu As ACU = TryCast(value, ACU)

        If (acu Is Nothing) Then Return False

        ' Select Case compares the Object parameter against string literals, so the parameter is
        ' expected to be the collection name as a string.
        Select Case parameter
            Case "Inputs" : Return (acu.Inputs IsNot Nothing)
            Case "AuxiliaryOutputs" : Return (acu.AuxiliaryOutputs IsNot Nothing)
            Case "IOCBInputs" : Return (acu.IOCBInputs IsNot Nothing)
            Case "IOCBOutputs" : Return (acu.IOCBOutputs IsNot Nothing)
            Case Else
                Return True
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function
End Class

''' <summary>
''' True only for a type named ICU whose paneltype is Dmp. The parameter is required but otherwise
''' unused.
''' </summary>
Public Class DMPObjectTypeConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If (parameter Is Nothing) OrElse (String.IsNullOrWhiteSpace(parameter)) Then
            Throw New ArgumentException("Please provided the name of the type to compare against", "parameter")
        Else
            If (value Is Nothing) Then Return False

            Select Case value.GetType.Name
                ' paneltype is read by late binding, so it only works on the ICU instance, which
                ' the name check has just confirmed.
                Case "ICU" : If (value.paneltype = Enums.PanelType.Dmp) Then Return True
            End Select

            Return False
        End If
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function
End Class

#End Region

#Region "Enum and Boolean"

''' <summary>
''' Negates the bound value in both directions, so a two-way binding round-trips a Boolean.
''' </summary>
Public Class NotConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Return Not value

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return Not value

    End Function

End Class

''' <summary>
''' Filters a collection of AuxiliaryOutput down to those numbered 1 through 8 inclusive, returned
''' as a new list. The result is a snapshot that only changes when the binding re-evaluates.
''' </summary>
Public Class AuxOutput1to8Converter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim AuxOuts As New List(Of AuxiliaryOutput)

        ' The typed loop variable casts each element, so a non-AuxiliaryOutput item throws. A null
        ' source makes the For Each fail.
        For Each anAuxOut As AuxiliaryOutput In DirectCast(value, IEnumerable)
            If (anAuxOut IsNot Nothing) Then
                If (anAuxOut.Number > 0 AndAlso anAuxOut.Number < 9) Then
                    AuxOuts.Add(anAuxOut)
                End If
            End If
        Next

        Return AuxOuts

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Throw New NotImplementedException

    End Function

End Class

''' <summary>
''' Builds a BitmapImage from the raw bytes of a ValvivioImage. An optional parameter sets the
''' decode height.
''' </summary>
Public Class TransImageConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim bitmap As New Media.Imaging.BitmapImage

        If (value Is Nothing) Then
            Return Nothing
        End If

        ' The stream exists only for ValvivioImage values. Any other non-null value reaches
        ' BeginInit with no source.
        Using ms As System.IO.MemoryStream = If(TypeOf value Is ValvivioImage, New System.IO.MemoryStream(DirectCast(value.Image, Byte())), Nothing)

            bitmap.BeginInit()

            'Set BitmapImage properties
            If (TypeOf value Is ValvivioImage) Then
                bitmap.StreamSource = ms
                ' OnLoad makes the bitmap decode completely during EndInit, which is what allows
                ' the Using block to dispose the MemoryStream immediately afterwards.
                bitmap.CacheOption = Media.Imaging.BitmapCacheOption.OnLoad
            End If

            If (parameter IsNot Nothing) Then
                Try
                    ' Setting only DecodePixelHeight scales the decoded image to that height,
                    ' keeps its aspect ratio and saves memory. A parameter that does not convert
                    ' to Integer is silently ignored, and the image decodes at full size.
                    bitmap.DecodePixelHeight = CInt(parameter)
                Catch ex As Exception
                End Try
            End If

            bitmap.EndInit()
        End Using

        Return bitmap

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return True

    End Function

End Class

''' <summary>
''' Maps a Boolean to Enums.YesNo. ConvertBack returns Integer 1 or 0, not a Boolean, so the source
''' property must accept that numeric form.
''' </summary>
Public Class BooleanToYesNoConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Late-bound comparison: any value that compares equal to True maps to Yes, and everything
        ' else, including Nothing, maps to No.
        If (value = True) Then
            Return Enums.YesNo.Yes
        Else
            Return Enums.YesNo.No
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If (value = Enums.YesNo.Yes) Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' Returns one fixed ARGB brush for True and another for False. CBool(Nothing) is False, so a null
''' value gets the False colour.
''' </summary>
Public Class InactiveColorConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If (IsDBNull(value)) Then
            ' DBNull returns the Boolean True rather than a brush.
            Return True
        End If
        If CBool(value) Then
            Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFDDDDDD"), Color))
        Else
            Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFF90101"), Color))
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Non-Boolean values, Nothing included, count as False and give Hidden. Hidden keeps the element's
''' layout space, unlike Collapsed.
''' </summary>
Public Class BooleanToHiddenConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result = False
        If (TypeOf value Is Boolean) Then
            result = CBool(value)
        End If

        Return If(result = True, Visibility.Visible, Visibility.Hidden)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Mirror of BooleanToHiddenConverter: True hides the element, while False and any non-Boolean or
''' Nothing value show it.
''' </summary>
Public Class InvertedBooleanToHiddenConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result = False
        If (TypeOf value Is Boolean) Then
            result = CBool(value)
        End If

        Return If(result = False, Visibility.Visible, Visibility.Hidden)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

#End Region

#Region "Credential Converters"
''' <summary>
''' Multi-binding converter: values(0) is the credential type and values(1) is the card data as a
''' hexadecimal string. It splits the data into a high field and a low field by bit shifts and masks
''' according to the type.
''' </summary>
Public Class CredentialFormatConverter : Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' If either value is null or unset, the result is Nothing, so the target shows empty until
        ' both bindings have resolved.
        If values(1) IsNot Nothing AndAlso values(1) IsNot DependencyProperty.UnsetValue AndAlso values(0) IsNot Nothing Then
            If values(0) IsNot DependencyProperty.UnsetValue Then
                ' The string is parsed as a hex literal; non-hex text throws InvalidCastException.
                ' Example: "12ABCD" becomes 1223629.
                Dim credentialData As ULong = CULng($"&H{values(1)}")

                Select Case CType(values(0), Valvivio.Enums.CredentialType)
                    Case Valvivio.Enums.CredentialType.Format0, Valvivio.Enums.CredentialType.Format4, Valvivio.Enums.CredentialType.Format15
                        ' Bits 16 to 23 and the low 16 bits, both in decimal. Tracing "12ABCD":
                        ' 0x12 = 18 and 0xABCD = 43981 give "018-43981". The D format pads with
                        ' zeros but never truncates.
                        Return String.Format("{0:D3}-{1:D5}", (credentialData >> 16) And &HFF&, credentialData And &HFFFF&)
                    Case Valvivio.Enums.CredentialType.Format1
                        ' The high field is printed in hexadecimal (X3), not decimal. The low
                        ' field is the bottom 20 bits in decimal.
                        Return String.Format("{0:X3}-{1:D7}", (credentialData >> 20) And &HFFF&, credentialData And &HFFFFF&)
                    Case Valvivio.Enums.CredentialType.Format9
                        ' The upper part is masked to 22 bits after a 23-bit shift and shown in
                        ' hex. The low 23 bits are shown in decimal.
                        Return String.Format("{0:X6}-{1:D7}", (credentialData >> 23) And &H3FFFFF&, credentialData And &H7FFFFF&)
                    Case Valvivio.Enums.CredentialType.Format2
                        ' The whole value is shown as a single decimal number.
                        Return String.Format("{0}", credentialData)

                    Case Valvivio.Enums.CredentialType.Kiss
                        ' Split at bit 19: a 16-bit high field and a 19-bit low field, both in
                        ' decimal.
                        Return String.Format("{0:D5}-{1:D6}", (credentialData >> 19) And &HFFFF&, credentialData And &H7FFFF&)

                    Case Valvivio.Enums.CredentialType.Format6 'HID-H10306
                        Return String.Format("{0:D8}-{1:D7}", (credentialData >> 20) And &HFFFFFF&, credentialData And &HFFFFF&)
                    Case Valvivio.Enums.CredentialType.Format7 'HID-C15002
                        Return String.Format("{0:D8}-{1:D8}", (credentialData >> 24) And &HFFFFFF&, credentialData And &HFFFFFF&)

                End Select

                ' Types without a case here show the raw hex string unchanged.
                Return values(1)
            End If
        End If

        Return Nothing
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Convert uses CBool, so Nothing gives True and strings like "False" are accepted. ConvertBack
''' accepts only real Booleans and throws otherwise.
''' </summary>
Public Class InvertedBooleanConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim boolval = CBool(value)
        Return Not boolval
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        If TypeOf value Is Boolean Then
            Return Not CBool(value)
        End If

        Throw New NotSupportedException
    End Function
End Class

#End Region

#Region "WorkingSitesCountImageConverter"

#End Region

#Region "BLE Credential"
''' <summary>
''' Chooses the visibility of the mobile BLE picker for a credential. Mobile credentials always
''' collapse the picker. The parameter is a numeric Visibility value that is applied only to a
''' fresh, unnumbered MobileBLE credential.
''' </summary>
Public Class MobileBLEPickerVisibilityConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        ' Guards against binding this converter to a non-Visibility property.
        If Not Object.Equals(targetType, GetType(Windows.Visibility)) Then
            Throw New InvalidOperationException
        End If

        Dim tmpCredential As Credential = TryCast(value, Credential)
        If (tmpCredential Is Nothing) Then Return DependencyProperty.UnsetValue

        If (tmpCredential.Type = Enums.CredentialType.Mobile) Then
            Return Visibility.Collapsed
        Else

            ' The parameter converts through Byte, so XAML can pass "0", "1" or "2" for Visible,
            ' Hidden or Collapsed.
            Dim OriginalVisibility = CType(CType(parameter, Byte), Visibility)
            ' Only Visible (0) flips to Collapsed, and Hidden or Collapsed both flip to Visible.
            ' Example: with parameter "0", a new MobileBLE credential with a blank card number
            ' shows the picker and other non-Mobile credentials collapse it.
            Dim UnspecifiedVisibility = If(CByte(OriginalVisibility) = 0, Visibility.Collapsed, Visibility.Visible)

            ' Only a new MobileBLE credential with no card number yet gets the
            ' parameter's visibility; every other non-Mobile credential gets the opposite
            ' state.
            If (String.IsNullOrWhiteSpace(tmpCredential.CardNumber) AndAlso tmpCredential.Type = Enums.CredentialType.MobileBLE AndAlso tmpCredential.IsNew) Then
                Return OriginalVisibility
            Else
                Return UnspecifiedVisibility
            End If

        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
#End Region
