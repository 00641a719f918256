' Two shared functions gather person data for export. GetExportDataSet sends a list of IDs as a
' table-valued parameter to a stored procedure, along with flags from the export settings, and
' fills a DataSet with whatever result sets come back. GetPeopleForExport builds one dynamic SQL
' batch from search criteria: it loads matching people into a temporary table, narrows it with
' optional DELETE steps, returns it sorted and then drops it. Each function opens and disposes its
' own connection, command and adapter, and returns Nothing if the connection cannot be opened.
Imports System.Data
Imports System.Data.SqlClient
Imports Valvivio.Enums

Namespace DAL
Public Class ExportPeople

#Region " Data Members "

    ''' <summary>
    ''' Passed as the second argument to Common.GetNewCommand, but only by GetPeopleForExport.
    ''' GetExportDataSet does not use it.
    ''' </summary>
    Private Const ExportTimeout As Integer = 600

#End Region ' Data Members

#Region " Functions "
    ''' OVERVIEW: builds a table of the selected People Ids and passes it to the export stored procedure
    ''' Created On: Nov-09-2018
    ''' PARAMETERS: ExportPeopleSettings 
    ''' RETURNS: Dataset  
    Public Shared Function GetExportDataSet(exportSettings As ExportPeopleSettings) As DataSet
        Dim dsResults As New DataSet()
        Dim dtPeopleIDs As New DataTable()

        ' The table goes out as the structured parameter typed IDsTable, so this single string
        ' column has to fit that table type in the database.
        dtPeopleIDs.Columns.Add("ID", GetType(String))
            ' Each ID becomes its own row, and duplicates are kept. An empty PeopleIDs list still
            ' sends an empty table.
            For Each id In exportSettings.PeopleIDs
                Dim dr = dtPeopleIDs.NewRow
                dr.SetField(0, id)
                dtPeopleIDs.Rows.Add(dr)
            Next

            Using connection = Common.GetNewConnection(True)
                ' A failed open returns Nothing rather than an empty DataSet, so callers must
                ' check for Nothing.
                If Not Common.OpenConnection(connection) Then Return Nothing

                Using command = Common.GetNewCommand("GetPeopleExportData", connection)
                    With command
                        .CommandType = CommandType.StoredProcedure
                        .Parameters.Add(Common.CreateParameterWithValue("@PeopleIDs", Enums.SqlDbType.Structured, "IDsTable", dtPeopleIDs))

                        ' If no ExportSite is set, Guid.Empty is sent. The NoSite flag travels as
                        ' a separate parameter.
                        .Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, If(exportSettings.ExportSite Is Nothing, Guid.Empty, exportSettings.ExportSite.ID)))
                        .Parameters.Add(Common.CreateParameterWithValue("@NoSite", DbDataType.Bit, exportSettings.NoSite))
                        .Parameters.Add(Common.CreateParameterWithValue("@IncludePhotos", DbDataType.Bit, exportSettings.IncludePersonPictures))
                        .Parameters.Add(Common.CreateParameterWithValue("@IncludeCredentials", DbDataType.Bit, exportSettings.IncludeCredentials))
                        .Parameters.Add(Common.CreateParameterWithValue("@IncludeGroups", DbDataType.Bit, exportSettings.IncludeCredentialGroups))
                        .Parameters.Add(Common.CreateParameterWithValue("@IncludeSiteOptionalFields", DbDataType.Bit, exportSettings.IncludeSiteOptionalFields))
                        .Parameters.Add(Common.CreateParameterWithValue("@IncludeCommonOptionalFields", DbDataType.Bit, exportSettings.IncludeCommonOptionalFields))

                    End With

                    ' Fill adds one DataTable to dsResults for each result set the procedure
                    ' returns.
                    Using expDataAdapter = Common.GetNewDataAdapter(command)
                        With expDataAdapter
                            .SelectCommand = command
                            .Fill(dsResults)
                        End With

                    End Using

                End Using

            End Using

            ' The DataSet is disconnected, so it is still usable after the connection has been
            ' disposed.
            Return dsResults

    End Function

    ''' OVERVIEW: gets the data table array separately from export to csv
    ''' Created On: Nov-05-2018
    ''' PARAMETERS: PersonSearchCriteria 
    ''' RETURNS: DataTable
    Friend Shared Function GetPeopleForExport(psc As PersonSearchCriteria) As DataTable
        Dim dtSearchResults As New DataTable()
        Dim personOrGuestJoinLine1 As String
        ' Inside this block, the leading-dot members such as .NoSite and .Name are read from psc.
        With psc
            Using connection = Common.GetNewConnection()
                If Not Common.OpenConnection(connection) Then Return Nothing

                Using command = Common.GetNewCommand(connection, ExportTimeout)
                    ' DISTINCT matters because the credential joins added below can produce
                    ' several rows per person. The inner join to PersonType drops any person whose
                    ' PersonType_ID has no matching PersonType row.
                    Dim sql = "CREATE TABLE #People (ID uniqueidentifier NOT NULL, Surname nvarchar(50), MiddleName nvarchar(50), GivenName nvarchar(50), IsActive bit, PersonType nvarchar(50));" & _
                        "INSERT INTO #People (ID, Surname, MiddleName, GivenName, IsActive, PersonType)" & _
                        "    SELECT DISTINCT Person.ID, Person.Surname, Person.MiddleName, Person.GivenName, Person.IsActive, PersonType.Name AS PersonType" & _
                        "    FROM Person WITH (NOLOCK)" & _
                        "    JOIN PersonType ON Person.PersonType_ID = PersonType.ID "

                    Dim WhereClause As String = "WHERE Person.Deleted = 0 "
                    ' With NoSite, the left join plus the IS NULL check keeps only people who have
                    ' no PersonSettingsBySite row at all. Otherwise the inner join limits people
                    ' to @Site_ID, so WorkingSite must be set in that branch.
                    If .NoSite Then
                        personOrGuestJoinLine1 = "LEFT JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID "
                        WhereClause &= "AND PersonSettingsBySite.Person_ID IS NULL "
                    Else
                        personOrGuestJoinLine1 = "JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID "
                        WhereClause &= "AND PersonSettingsBySite.Site_ID = @Site_ID "
                        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, .WorkingSite.ID))
                    End If

                    ' The type filter is skipped when PersonType is missing or holds Guid.Empty.
                    If Not .PersonType Is Nothing AndAlso .PersonType.ID <> Guid.Empty Then
                        WhereClause &= "AND Person.PersonType_ID = @PersonType_ID "
                        command.Parameters.Add(Common.CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, .PersonType.ID))
                    End If

                    If Not String.IsNullOrWhiteSpace(.Name) Then
                        WhereClause &= "AND (GivenName LIKE @Name OR MiddleName LIKE @Name OR Surname LIKE @Name OR GivenName + ' ' + Surname LIKE @Name OR (MiddleName IS NOT NULL AND GivenName + ' ' + MiddleName + ' ' + Surname LIKE @Name)) "
                        ' The text is lowercased and wrapped in wildcards, so "Ann" becomes
                        ' "%ann%". The combined-name checks let "ann smith" match a person with
                        ' GivenName Ann and Surname Smith.
                        command.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 154, "%" & .Name.ToLower() & "%"))
                    End If

                    ' Both filters accept a person if either the person or any linked credential
                    ' meets the test. So ActiveOnly still keeps an inactive person who has an
                    ' active credential. Any other AnyActiveType value adds no join and no filter.
                    If .AnyActiveType = ActiveType.ActiveOnly OrElse .AnyActiveType = ActiveType.InactiveOnly Then
                        personOrGuestJoinLine1 &= "LEFT JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID LEFT JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID "
                        If .AnyActiveType = ActiveType.ActiveOnly Then
                            WhereClause &= "AND (Person.IsActive = 1 OR [Credential].IsActive = 1) "
                        Else
                            WhereClause &= "AND (Person.IsActive = 0 OR [Credential].IsActive = 0) "
                        End If
                    End If

                    ' The extra joins have to sit between the PersonType join and the WHERE
                    ' clause, which is why the parts are assembled in this order.
                    sql = $"{sql}{personOrGuestJoinLine1}{WhereClause};"

                    ' This step removes people who have no non-PIN-only credential whose number
                    ' contains the search text. For example, a card search of "12" keeps only
                    ' people with a credential number containing "12".
                    If Not String.IsNullOrWhiteSpace(.CardNumber) Then
                        sql &= "DELETE FROM #People WHERE ID NOT IN (" & _
                               "    SELECT PersonCredentials.Person_ID" & _
                               "    FROM PersonCredentials" & _
                               "    JOIN #People p ON PersonCredentials.Person_ID = p.ID" & _
                               "    JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID" & _
                               "    WHERE [Credential].Number LIKE @CardNumber AND [Credential].Type != @PINOnly); "
                        command.Parameters.Add(Common.CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))
                        command.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 52, "%" & .CardNumber.ToLower() & "%"))
                    End If

                    ' This step depends on @Site_ID, which is added only in the site branch, so it
                    ' is skipped when NoSite is set.
                    If Not .NoSite AndAlso Not String.IsNullOrWhiteSpace(.GroupName) Then
                        sql &= "DELETE FROM #People WHERE ID NOT IN (" & _
                               "    SELECT DISTINCT PersonCredentials.Person_ID FROM PersonCredentials" & _
                               "    JOIN #People p ON PersonCredentials.Person_ID = p.ID" & _
                               "    JOIN CredentialSiteGroups ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID" & _
                               "    JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID" & _
                               "    WHERE [Group].Name LIKE @GroupName AND CredentialSiteGroups.Site_ID = @Site_ID); "
                        command.Parameters.Add(Common.CreateParameterWithValue("@GroupName", DbDataType.NVarChar, 52, "%" & .GroupName.ToLower() & "%"))
                    End If

                    ' A person stays if any of their optional field values contains the text,
                    ' whichever field it belongs to.
                    If Not String.IsNullOrWhiteSpace(.OptionalField) Then
                        sql &= "DELETE FROM #People WHERE ID NOT IN (" & _
                               "    SELECT PersonOptionalFields.Person_ID FROM PersonOptionalFields" & _
                               "    JOIN #People p ON PersonOptionalFields.Person_ID = p.ID" & _
                               "    WHERE Value LIKE @OptionalFieldValue); "
                        command.Parameters.Add(Common.CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 52, "%" & .OptionalField.ToLower() & "%"))
                    End If

                    ' Only this SELECT returns rows, so it is the result that Fill loads. Dropping
                    ' #People in the same batch frees the temporary table before the connection
                    ' closes.
                    sql &= "; SELECT * FROM #People ORDER BY Surname, GivenName; DROP TABLE #People;"

                    command.CommandText = sql

                    Using ad = Common.GetNewDataAdapter(command)
                        ad.Fill(dtSearchResults)
                    End Using
                End Using
            End Using
        End With
        ' The table is empty when no one matches. Nothing is returned only when the connection
        ' failed to open.
        Return dtSearchResults
    End Function
#End Region

End Class
End Namespace
