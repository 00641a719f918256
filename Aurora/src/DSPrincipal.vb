Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal

''' <summary>
''' A directory account found by ADSearch or looked up by PersonSIDToDSPrincipalConverter: its SID
''' (what a Person or ValvivioPrincipal stores) and the names shown in a list.
''' </summary>
Public Class DSPrincipal

    Public Sub New(ByVal principal As Principal)
        Sid = principal.Sid
        SamAccountName = principal.SamAccountName
        DisplayName = principal.DisplayName
    End Sub

    Public ReadOnly Property Sid As SecurityIdentifier

    Public ReadOnly Property SamAccountName As String

    Public ReadOnly Property DisplayName As String

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrEmpty(DisplayName), SamAccountName, $"{DisplayName} ({SamAccountName})")
    End Function

End Class
