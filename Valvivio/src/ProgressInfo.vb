''' <summary>
''' Holds one progress message, set at construction and changeable through its public property.
''' </summary>
Public Class ProgressInfo

    Public Property ProgressText As String

    Public Sub New(ByVal text As String)
        ProgressText = text
    End Sub
End Class
