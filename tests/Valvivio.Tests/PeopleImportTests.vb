Imports System.Security
Imports System.Threading

''' <summary>Saving imported people.</summary>
Public Class PeopleImportTests

    <Fact>
    Public Sub ThePeopleListRefusesAnImportWithNoSignedInUser()
        Dim previous = Thread.CurrentPrincipal
        AppDomain.CurrentDomain.SetPrincipalPolicy(Principal.PrincipalPolicy.NoPrincipal)
        Thread.CurrentPrincipal = Nothing
        Try
            Assert.Throws(Of SecurityException)(Function() PersonList.Save(New List(Of ImportPerson), New List(Of Site)))
        Finally
            AppDomain.CurrentDomain.SetPrincipalPolicy(Principal.PrincipalPolicy.UnauthenticatedPrincipal)
            Thread.CurrentPrincipal = previous
        End Try
    End Sub

    <Fact>
    Public Sub TheImportRefusesAnImportWithNoSignedInUser()
        Dim previous = Thread.CurrentPrincipal
        AppDomain.CurrentDomain.SetPrincipalPolicy(Principal.PrincipalPolicy.NoPrincipal)
        Thread.CurrentPrincipal = Nothing
        Try
            Assert.Throws(Of SecurityException)(Function() ImportPeople.Save(New List(Of ImportPerson), New List(Of Site)))
        Finally
            AppDomain.CurrentDomain.SetPrincipalPolicy(Principal.PrincipalPolicy.UnauthenticatedPrincipal)
            Thread.CurrentPrincipal = previous
        End Try
    End Sub

End Class
