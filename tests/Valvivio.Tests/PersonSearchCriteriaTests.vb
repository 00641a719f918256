Imports System.Security
Imports System.Threading

''' <summary>The rules of the person search criteria.</summary>
Public Class PersonSearchCriteriaTests

    Private Shared Sub AsUser(test As Action(Of PersonSearchCriteria))
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("GivenName")
        table.Columns.Add("Surname")
        Dim previous = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New ValvivioPrincipal(table.Rows.Add(Guid.NewGuid, "Ann", "Lee"))
        Try
            test(New PersonSearchCriteria(True))
        Finally
            Thread.CurrentPrincipal = previous
        End Try
    End Sub

    <Fact>
    Public Sub OnlyAnApplicationUserMayBuildCriteria()
        Dim previous = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New Principal.GenericPrincipal(New Principal.GenericIdentity("x"), Nothing)
        Try
            Assert.Throws(Of SecurityException)(Function() New PersonSearchCriteria(True))
        Finally
            Thread.CurrentPrincipal = previous
        End Try
    End Sub

    <Fact>
    Public Sub UnknownSortValuesFallBackToSurnameAscending()
        AsUser(Sub(criteria)
                   Assert.Equal("Surname", criteria.SortOn)
                   criteria.SortOn = "GivenName"
                   Assert.Equal("GivenName", criteria.SortOn)
                   criteria.SortOn = "surname"
                   Assert.Equal("Surname", criteria.SortOn)
                   criteria.SortDirection = "desc"
                   Assert.Equal("DESC", criteria.SortDirection)
                   criteria.SortDirection = "down"
                   Assert.Equal("ASC", criteria.SortDirection)
                   Assert.True(criteria.WasModified)
               End Sub)
    End Sub

    <Fact>
    Public Sub OnlyDeletedPeopleImpliesDeletedPeople()
        AsUser(Sub(criteria)
                   criteria.IncludeOnlyDeletedPeople = True
                   Assert.True(criteria.IncludeDeletedPeople)
                   criteria.IncludeDeletedPeople = False
                   Assert.False(criteria.IncludeOnlyDeletedPeople)
               End Sub)
    End Sub

    <Fact>
    Public Sub OnlyTheSearchFieldsMakeCriteriaNonEmpty()
        AsUser(Sub(criteria)
                   Assert.True(criteria.IsEmpty)
                   criteria.Surname = "Lee"
                   Assert.True(criteria.IsEmpty)
                   criteria.Name = "Lee"
                   Assert.False(criteria.IsEmpty)
                   criteria.Name = Nothing
                   criteria.LastUpdatedEndDate = Date.Today
                   Assert.False(criteria.IsEmpty)
               End Sub)
    End Sub

    <Fact>
    Public Sub ACloneSearchesOnlyDeletedPeopleToo()
        AsUser(Sub(criteria)
                   criteria.IncludeOnlyDeletedPeople = True
                   Dim copy = CType(criteria.Clone(), PersonSearchCriteria)
                   Assert.True(copy.IncludeOnlyDeletedPeople)
               End Sub)
    End Sub

    <Fact>
    Public Sub DisposingACloneKeepsTheOriginalsSitesAndPeople()
        AsUser(Sub(criteria)
                   Dim siteID = Guid.NewGuid
                   Dim personID = Guid.NewGuid
                   criteria.SiteIDs.Add(siteID)
                   criteria.Person_IDs.Add(personID)
                   Dim copy = CType(criteria.Clone(), PersonSearchCriteria)
                   copy.Dispose()
                   Assert.Equal({siteID}, criteria.SiteIDs)
                   Assert.Equal({personID}, criteria.Person_IDs)
               End Sub)
    End Sub

End Class
