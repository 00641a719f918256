Namespace ResourceTools

    ''' <summary>
    ''' The same lookup as LocalizationExtension under the name some XAML uses: {rt:Resource Key}.
    ''' </summary>
    Public Class ResourceExtension
        Inherits LocalizationExtension

        Public Sub New()
        End Sub

        Public Sub New(ByVal key As String)
            MyBase.New(key)
        End Sub

    End Class

End Namespace
