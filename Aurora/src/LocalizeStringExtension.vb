''' <summary>
''' {p:LocalizeString Key}, the name PeopleInOutReport.xaml gives the client's localization markup
''' extension: the same lookup as {RT:Localization Key} (ResourceTools.LocalizationExtension).
''' </summary>
Public Class LocalizeStringExtension
    Inherits ResourceTools.LocalizationExtension

    Public Sub New()
    End Sub

    Public Sub New(ByVal key As String)
        MyBase.New(key)
    End Sub

End Class
