Imports System.Globalization
Imports System.Threading

Namespace ResourceTools

    ''' <summary>
    ''' Text lookups for the client: ResourceTools.GetResource and ResourceTools.GetEnumResource.
    ''' The client's own strings (My.Resources.AuroraResources) come first, then the library's
    ''' (Utils.GetResource).
    ''' </summary>
    Public Module ResourceFunctions

        Public Function GetResource(ByVal key As String) As String
            Return CStr(LocalizationExtension.GetResource(key, Nothing))
        End Function

        Public Function GetEnumResource(ByVal key As String) As String
            Return LocalizationExtension.GetEnumResource(key, Nothing)
        End Function

    End Module

End Namespace
