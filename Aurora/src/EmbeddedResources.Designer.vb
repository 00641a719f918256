Option Strict On
Option Explicit On


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Friend NotInheritable Class EmbeddedResources
    Private Shared _resourceManager As Global.System.Resources.ResourceManager

#Region "Class Constructors"

    Private Sub New()
    End Sub

#End Region

#Region "Private Shared Properties"

    Private Shared ReadOnly Property TheResourceManager() As Global.System.Resources.ResourceManager
        Get
            If _resourceManager Is Nothing Then
                _resourceManager = New Global.System.Resources.ResourceManager("Valvivio.BubbleBarResources", Global.System.Reflection.Assembly.GetExecutingAssembly())
            End If
            Return _resourceManager
        End Get
    End Property

#End Region

#Region "Public Shared Methods"

    Public Shared Function GetString(key As String) As String
        Try
            GetString = TheResourceManager.GetString(key)
            If Nothing Is GetString Then GetString = ""
        Catch ex As System.Exception
            GetString = ""
        End Try
    End Function

#End Region

End Class
