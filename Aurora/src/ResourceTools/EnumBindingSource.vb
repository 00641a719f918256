Imports System.Windows.Markup

Namespace ResourceTools

    ''' <summary>
    ''' In XAML, the values of the enum EnumType, e.g. as a CollectionViewSource's Source:
    ''' &lt;rt:EnumBindingSource EnumType="{x:Type enums:TransactionStatus}"/&gt;.
    ''' </summary>
    Public Class EnumBindingSource
        Inherits MarkupExtension

        Public Property EnumType As Type

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            If EnumType Is Nothing OrElse Not EnumType.IsEnum Then Return New Object() {}
            Return [Enum].GetValues(EnumType)
        End Function

    End Class

End Namespace
