Imports System.Globalization
Imports System.Threading

Namespace ResourceTools

    ''' <summary>
    ''' Text lookups for the client: ResourceTools.GetResource and ResourceTools.GetEnumResource.
    ''' The client's own strings (My.Resources.AuroraResources) come first, then the library's
    ''' (Utils.GetResource).
    ''' </summary>
    Public Module ResourceFunctions

        <Runtime.CompilerServices.Extension()>
        Public Function GetResource(ByVal key As String, Optional ByVal resourceFile As String = Nothing) As String
            Return CStr(LocalizationExtension.GetResource(key, resourceFile))
        End Function

        Public Function GetEnumResource(ByVal key As Object, Optional ByVal resourceFile As String = Nothing) As String
            Return LocalizationExtension.GetEnumResource(key, resourceFile)
        End Function

        ''' <summary>The text of an enumeration value, as value.GetEnumResource (TransTypes).</summary>
        <Runtime.CompilerServices.Extension()>
        Public Function GetEnumResource(ByVal value As [Enum]) As String
            Return LocalizationExtension.GetEnumResource(value)
        End Function

    End Module

End Namespace
