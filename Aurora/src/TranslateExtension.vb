Imports System.Windows.Markup

Namespace Global.Inspector.Utility

    ''' <summary>
    ''' {IU:Translate Name='Person Name'} in PeopleLastSeenContent: the resource text of the words
    ''' (key without spaces), else the words themselves.
    ''' </summary>
    <MarkupExtensionReturnType(GetType(String))>
    Public Class TranslateExtension
        Inherits MarkupExtension

        Public Property Name As String

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            If String.IsNullOrEmpty(Name) Then Return Name
            Dim text As Object = Global.Valvivio.ResourceTools.LocalizationExtension.GetResource(Name.Replace(" ", String.Empty))
            Return If(text Is Nothing, Name, CStr(text))
        End Function

    End Class

End Namespace
