' Converts a bound value into display text for WPF bindings. When the parameter is "ObjectType",
' the value's text is parsed as an ObjectType, case-insensitively; any other parameter casts the
' value to SystemTransactionType. The text comes from the enum field's
' LocalizedDescriptionAttribute if present, otherwise from the member name. SystemLogType wraps a
' SystemTransactionType and looks up its localized name from resources on first read, then caches
' it.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Data
Friend Class LogTypeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Stays empty when no parameter is given.
        Dim returnValue As String = String.Empty

        If parameter IsNot Nothing Then ' "ObjectType" parses an ObjectType, any other parameter reads a SystemTransactionType
            Dim v As Object
            If parameter = "ObjectType" Then
                ' Enum.Parse throws if the text names no ObjectType member.
                v = CType([Enum].Parse(GetType(Enums.ObjectType), CStr(value), True), Enums.ObjectType)
            Else
                v = CType(value, Enums.SystemTransactionType)
            End If

            ' A value matching no named member yields no field, so the result stays empty.
            Dim fi As FieldInfo = v.GetType().GetField(v.ToString())

            If fi IsNot Nothing Then
                Dim attributes As LocalizedDescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(LocalizedDescriptionAttribute), False), LocalizedDescriptionAttribute())

                ' Only the first attribute counts; a blank description falls back to the member
                ' name.
                If attributes.Length > 0 AndAlso Not String.IsNullOrEmpty(attributes(0).Description) Then
                    returnValue = attributes(0).Description
                Else
                    returnValue = v.ToString()
                End If
            End If
        End If

        Return returnValue

    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return True
    End Function

End Class
Class SystemLogType
    Private _enum As Enums.SystemTransactionType
    Private _friendlyName As String

    Public ReadOnly Property EnumValue() As Enums.SystemTransactionType
        Get
            Return _enum
        End Get
    End Property

    Public ReadOnly Property FriendlyName() As String
        Get
            ' Nothing means unresolved, so a name that both lookups miss is looked up again on
            ' every read.
            If _friendlyName Is Nothing Then
                _friendlyName = ResourceTools.LocalizationExtension.GetEnumResource(EnumValue, Nothing)
                If _friendlyName Is Nothing Then
                    ' The fallback key appends "1" to the member name, so a member named X is
                    ' looked up as "X1".
                    _friendlyName = ResourceTools.LocalizationExtension.GetEnumResource(EnumValue.ToString & 1, Nothing)
                End If
            End If
            Return _friendlyName
        End Get
    End Property

    Public Sub New(ByVal value As Enums.SystemTransactionType)
        _enum = value
    End Sub
End Class
