Option Strict On
Option Explicit On


'''<summary>
'''  A strongly-typed resource class, for looking up localized strings, etc.
'''</summary>
Friend NotInheritable Class Resources

    Private Shared _resourceManager As System.Resources.ResourceManager

    Private Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this class.
    '''</summary>
    Private Shared ReadOnly Property TheResourceManager() As System.Resources.ResourceManager
        Get
            If ReferenceEquals(_resourceManager, Nothing) Then
                _resourceManager = New System.Resources.ResourceManager("Valvivio.ErrorResources", GetType(Resources).Assembly)
            End If
            Return _resourceManager
        End Get
    End Property

    Public Shared Function GetString(ByVal key As String) As String
        Try
            Dim value As String
            value = TheResourceManager.GetString(key)
            If value Is Nothing Then value = ""
            Return value
        Catch ex As Exception
            'Troubles
            Return ""
        End Try
    End Function

End Class
