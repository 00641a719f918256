' Credential rows in the shared DataSet are created, saved and deleted here, with checks of
' whether hex numbers, BEST card numbers, registration keys and PINs are already used, and lookups
' of credentials by ID, hex number or owner. Most lookups check the cached Credential table first
' and query the database only when nothing matches locally. Database queries are skipped while
' DatabaseState.CanConnect is False. A failed connection open is logged and clears that flag, so
' later calls stop trying the database. PIN checks send a whole batch (temporary site table,
' SELECT, DROP) as one command, so the temporary table exists only on that connection for that
' call.
Imports System.Data.Common
Imports System.Text
Imports System.Threading

Imports Valvivio.ApplicationSettings
Imports Valvivio.Extensions
Imports Valvivio.Enums
Imports Valvivio.Interfaces
Imports Valvivio.Utilities


Namespace DAL
	Partial Friend Class Credential

#Region " Variables "

#End Region


#Region " Table changes "

		''' <summary>
		''' Reacts only to rows added in the Unchanged state, so a row created locally (state Added)
		''' raises nothing here. One CredentialAdded event is raised for each PersonCredentials link
		''' to the row; a credential linked to two persons raises it twice, and one with no link
		''' rows yet raises none.
		''' </summary>
		Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
			If (e.Action = DataRowAction.Add) AndAlso (e.Row.RowState = DataRowState.Unchanged) Then
				Dim MatchingRows = From dr In ds.Tables(tableName).AsEnumerable()
								   Join joinTableRow In ds.Tables("PersonCredentials").AsEnumerable()
								   On dr("ID") Equals joinTableRow("Credential_ID")
								   Where dr("ID").Equals(e.Row("ID"))
								   Select joinTableRow


				For Each credRow In MatchingRows

					RaiseEvent CredentialAdded(e.Row, credRow("Person_ID"))
				Next

			End If
		End Sub

#End Region


#Region " Methods "

		Public Shared Function Create() As DataRow
			Return DAL.Common.CreateRow(tableName)
		End Function


		Public Shared Sub Delete(ByVal row As DataRow)
			' Thread.CurrentPrincipal must be a ValviVioPrincipal here. The values are written
			' onto the shared adapter's DeleteCommand, so they must be set just before DeleteRow
			' runs.
			theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
			theAdapter.DeleteCommand.Parameters("@workStation").Value = Environment.MachineName
			DeleteRow(row)
		End Sub


		''' <summary>
		''' A new row from Create is Detached; it is added to the shared table first so the adapter
		''' sees it as Added and inserts it. Rows already in the table go straight to the adapter
		''' within the caller's transaction.
		''' </summary>
		Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
			If row.RowState = DataRowState.Detached Then
				DAL.Common.ds.Tables(tableName).Rows.Add(row)
			End If

			DAL.Common.Save(row, theAdapter, transaction)
		End Sub

#End Region


#Region " Validations "

		''' <summary>
		''' Returns the highest rowversion number for the Credential table, filtered on a person's ID
		''' </summary>
		''' <param name="personID">Person ID</param>
		''' <returns>Max RowVersion</returns>
		Friend Shared Function GetMaxRowVersion(ByVal personID As Guid) As Object
			' Joins cached credentials to their PersonCredentials links and keeps those whose
			' nullable Person_ID equals personID; a null Person_ID compares as Nothing and is
			' filtered out.
			Dim MatchingRows = From CredRow In ds.Tables(tableName).AsEnumerable()
							   Join joinTableRow In ds.Tables("PersonCredentials").AsEnumerable()
							   On CredRow("ID") Equals joinTableRow("Credential_ID")
							   Where joinTableRow.Field(Of Guid?)("Person_ID") = personID

			' Projects the joined pairs back to the credential rows alone, so the shared helper
			' sees only Credential rows.
			Return DAL.Common.GetMaxRowVersion(MatchingRows.[Select](Function(s) s.CredRow))


		End Function


		''' <summary>
		''' Checks the database if a Credential exists because of it's hexnumber
		''' </summary>
		''' <param name="currentCredentialID">The ID of the Credential being validated</param>
		''' <param name="HexNumber">The HexNumber</param>
		''' <returns>True if the credential exists</returns>
		Friend Shared Function CredentialExists(ByVal currentCredentialID As Guid, ByVal HexNumber As String) As Boolean
			' Excludes the credential being validated so it never matches itself, and matches the
			' value against either hex column.
			Dim row As DataRow = (From cr In ds.Tables(tableName)
								  Where cr.Field(Of Guid)("ID") <> currentCredentialID AndAlso (cr.Field(Of String)("Hexnumber") = HexNumber OrElse cr.Field(Of String)("EPlexHexNumber") = HexNumber)).FirstOrDefault

			' A cached match settles the answer without asking the database: a cached row marked
			' Deleted gives False even if another, non-deleted row in the database uses the same
			' number.
			If row IsNot Nothing Then
				Return CBool(Not row("Deleted"))
			Else
				' With the database flagged unreachable and no cached match, the number is
				' reported as unused.
				If Not DatabaseState.CanConnect Then Return False

				Using dbConnection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand("SELECT * FROM [Credential] WHERE NOT [ID]=@currentCredentialID AND ([HexNumber] = @HexNumber OR [EPlexHexNumber] = @HexNumber) AND [Deleted] = 0 ", dbConnection)

					command.Parameters.Add(CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, HexNumber))
					command.Parameters.Add(CreateParameterWithValue("@currentCredentialID", DbDataType.UniqueIdentifier, 16, currentCredentialID))

					Try
						dbConnection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Return False
					End Try

					Using reader As DbDataReader = command.ExecuteReader()
						' The query already excludes the current ID and deleted rows, so any
						' returned row means the number is taken.
						Return reader.HasRows
					End Using
				End Using
			End If

		End Function

		''' <summary>
		''' Checks the database if a Credential exists because of it's BEST Card Number
		''' </summary>
		''' <param name="currentCredentialID">The ID of the Credential being validated</param>
		''' <param name="BestCardNumber">The BEST CardNumber</param>
		''' <returns>True if the credential exists</returns>
		Friend Shared Function BESTCardNumberExists(ByVal currentCredentialID As Guid, ByVal bestCardNumber As String) As Boolean
			' An empty or null card number is never treated as a duplicate, so credentials without
			' a BEST number pass.
			If String.IsNullOrEmpty(bestCardNumber) Then Return False

			Dim row As DataRow = (From cr In ds.Tables(tableName)
								  Where cr.Field(Of Guid)("ID") <> currentCredentialID AndAlso cr.Field(Of String)("BestNumber") = bestCardNumber).FirstOrDefault

			If row IsNot Nothing Then
				' As with hex numbers, a cached match decides the result and the Deleted flag of
				' that cached row is returned inverted.
				Return CBool(Not row("Deleted"))
			Else
				If Not DatabaseState.CanConnect Then Return False

				Using dbConnection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand("SELECT * FROM [Credential] WHERE NOT [ID]=@currentCredentialID AND ([BestNumber] = @BestNumber) AND [Deleted] = 0 ", dbConnection)

					command.Parameters.Add(CreateParameterWithValue("@BestNumber", DbDataType.NVarChar, 50, bestCardNumber))
					command.Parameters.Add(CreateParameterWithValue("@currentCredentialID", DbDataType.UniqueIdentifier, 16, currentCredentialID))

					Try
						dbConnection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Return False
					End Try

					Using reader As DbDataReader = command.ExecuteReader()
						Return reader.HasRows
					End Using
				End Using
			End If

		End Function

		''' <summary>
		''' Checks if a Credential with the given registration key exists
		''' </summary>
		''' <param name="key">The registration key</param>
		''' <returns>True if the credential exists</returns>
		Friend Shared Function RegistrationKeyExists(ByVal key As String) As Boolean

			' Unlike the other checks, no ID is excluded and the Deleted flag of a cached row is
			' ignored: any cached row with this key counts as existing.
			Dim row As DataRow = (From cr In ds.Tables(tableName)
								  Where cr.Field(Of String)("RegistrationKey") = key).FirstOrDefault

			If row IsNot Nothing Then
				Return True
			Else
				' There is no CanConnect check here; a failed open through OpenConnection leads to
				' the final False.
				Using dbConnection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand("SELECT * FROM [Credential] WHERE [RegistrationKey] = @RegistrationKey AND Deleted = 0", dbConnection)

					command.Parameters.Add(CreateParameterWithValue("@RegistrationKey", DbDataType.NVarChar, 50, key))
					If OpenConnection(dbConnection) Then
						Using dbReader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow)
							If dbReader.HasRows Then Return True
						End Using
					End If
				End Using
				Return False
			End If

		End Function


		''' <summary>
		''' Checks if the PIN is used on any sites linked to CardFormats
		''' </summary>
		''' <param name="pin">The PIN</param>
		''' <param name="currentCredentialID">The ID of the Credential being validated</param>
		Friend Shared Function PINExists(ByVal pin As Integer, ByVal currentCredentialID As Guid, ByVal siteIDs As List(Of Guid)) As Boolean
			' Checks whether another non-deleted credential on any of the given sites already has
			' this PIN; a PIN of 0 is not excluded here.
			If DatabaseState.CanConnect Then
				Using connection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand()

					command.Connection = connection
					command.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, pin))
					command.Parameters.Add(CreateParameterWithValue("@currentCredentialID", DbDataType.UniqueIdentifier, 16, currentCredentialID))

					Dim commandBuilder As New StringBuilder

					' The temporary table, the inserts, the SELECT and the DROP are one batch on
					' one command, so the table lives only for this call's connection.
					commandBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")

					Dim siteIndex As Integer = 0
					For Each siteID In siteIDs
						' Each site gets its own parameter so IDs are never written into the SQL
						' text; for two sites the batch holds @Site_ID0 and @Site_ID1, each added
						' right below with the matching value.
						commandBuilder.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES (@Site_ID{0}); ", siteIndex))
						command.Parameters.Add(CreateParameterWithValue("@Site_ID" & siteIndex.ToString(), DbDataType.UniqueIdentifier, 16, siteID))
						siteIndex += 1
					Next

					'check if data already exists in the DB
					commandBuilder.Append("SELECT TOP 1 Cred.PIN FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID WHERE Cred.Deleted = 0 AND Cred.PIN = @Number AND Cred.ID != @currentCredentialID; ")
					commandBuilder.Append("DROP TABLE #SiteIDs;")

					command.CommandText = commandBuilder.ToString

					Try
						connection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Return False
					End Try

					' Only the SELECT yields a result set, so HasRows reports whether a matching
					' PIN was found.
					Using reader As DbDataReader = command.ExecuteReader()
						Return reader.HasRows
					End Using
				End Using
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Checks if the PIN is used on any sites on which the Credential is setup on with Card Formats
		''' </summary>
		''' <param name="pin">The PIN</param>
		''' <param name="currentCredentialID">The ID of the Credential being validated</param>
		Friend Shared Function PINExists(ByVal pin As Integer, ByVal currentCredentialID As Guid) As Boolean
			' Same check as the overload above, but the sites are those the current credential is
			' already linked to in CredentialSettingsBySite, read inside the batch.
			If DatabaseState.CanConnect Then
				Using connection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand()

					command.Connection = connection
					command.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, pin))
					command.Parameters.Add(CreateParameterWithValue("@currentCredentialID", DbDataType.UniqueIdentifier, 16, currentCredentialID))

					Dim commandBuilder As New StringBuilder

					commandBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
					' Filling the table from the database means the result reflects saved site
					' links only, not unsaved local changes.
					commandBuilder.Append("INSERT INTO #SiteIDs (ID) (SELECT Site_ID FROM CredentialSettingsBySite WHERE Credential_ID = @currentCredentialID); ")

					'check if data already exists in the DB
					commandBuilder.Append("SELECT TOP 1 Cred.PIN FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID WHERE Cred.Deleted = 0 AND Cred.PIN = @Number AND Cred.ID != @currentCredentialID; ")
					commandBuilder.Append("DROP TABLE #SiteIDs; ")

					command.CommandText = commandBuilder.ToString

					Try
						connection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Return False
					End Try

					Using reader As DbDataReader = command.ExecuteReader()
						Return reader.HasRows
					End Using
				End Using
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' Checks if the PIN is used on any sites other than those on which the Credential is setup on
		''' </summary>
		''' <param name="credentialID">The credential ID</param>
		''' <param name="siteIDs">The site IDs the credential is setup on</param>
		Friend Shared Function PINExists(ByVal credentialID As Guid, ByVal siteIDs As List(Of Guid)) As Boolean
			' Compares the PIN stored in the database for credentialID, not a value passed in,
			' against other non-deleted credentials on the given sites; a PIN of 0 on either side
			' never counts as a clash.
			If Not DatabaseState.CanConnect Then Return False

			' Builds one parameter name per site by index; for three sites IDs becomes
			' "@Site_ID0,@Site_ID1,@Site_ID2" for the IN list.
			Dim siteIDNames = siteIDs.Select(Function(s, i) "@Site_ID" & i.ToString()).ToArray()
			Dim IDs = String.Join(",", siteIDNames)

			Dim queryString =
				$"DECLARE @currentPIN int = (SELECT TOP 1 PIN FROM [Credential] WHERE ID = @credentialID); " &
				"SELECT TOP 1 [Credential].PIN FROM [Credential] JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = [Credential].ID " &
				"WHERE [Credential].Deleted = 0 AND [Credential].ID <> @credentialID AND [Credential].PIN = @currentPIN AND [Credential].PIN <> 0 AND @currentPIN <> 0 " &
				$"AND CredentialSettingsBySite.Site_ID IN ({IDs})"

			Using connection As DbConnection = GetNewConnection()
				If Not OpenConnection(connection) Then Return False

				Using command As DbCommand = GetNewCommand(queryString, connection)
					command.Parameters.Add(CreateParameterWithValue("@credentialID", DbDataType.UniqueIdentifier, 16, credentialID))

					' Names and values are paired by the same index i, so the order of siteIDs
					' must not change between building the names and adding the parameters.
					For i As Integer = 0 To siteIDNames.Length - 1
						command.Parameters.Add(CreateParameterCheckValue(siteIDNames(i), DbDataType.UniqueIdentifier, siteIDs(i)))
					Next

					Using reader = command.ExecuteReader()
						Return reader.HasRows
					End Using
				End Using
			End Using

		End Function

		''' <summary>
		''' Counts, per given site, the non-deleted credentials with a non-zero PIN and returns True
		''' if any site has reached MaxPIN. For example, if MaxPIN were 100, a site with 100 such
		''' credentials returns True and one with 99 does not.
		''' </summary>
		Friend Shared Function ReachedMaxNumberOfPINs(ByVal SiteIDs As List(Of Guid)) As Boolean
			If DatabaseState.CanConnect Then
				Using connection As DbConnection = GetNewConnection()

					Dim commandBuilder As New StringBuilder

					commandBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")

					Dim siteIndex As Integer = 0
					For Each siteID In SiteIDs
						' Parameter names are written here but their values are added later by
						' index, so both loops must number the sites the same way from 0.
						commandBuilder.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES (@Site_ID{0}); ", siteIndex))
						siteIndex += 1
					Next

					commandBuilder.Append("SELECT TOP 1 * FROM (SELECT CSBS.Site_ID, COUNT(Cred.PIN) AS PINCount FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID WHERE Deleted = 0 AND Cred.PIN != 0 GROUP BY CSBS.Site_ID) AS PINCounts WHERE PINCount >= @MaxNumPINs; ")
					commandBuilder.Append("DROP TABLE #SiteIDs;")

					Using command As DbCommand = GetNewCommand(commandBuilder.ToString, connection)

						command.Parameters.Add(CreateParameterWithValue("@MaxNumPINs", DbDataType.Int, 4, MaxPIN))

						For i As Integer = 0 To SiteIDs.Count - 1
							command.Parameters.Add(CreateParameterWithValue("@Site_ID" & i.ToString(), DbDataType.UniqueIdentifier, 16, SiteIDs(i)))
						Next

						Try
							connection.Open()
						Catch ex As Exception
							ErrorManagement.LogError(ex.ToString)
							DatabaseState.CanConnect = False
							Return False
						End Try

						Using reader As DbDataReader = command.ExecuteReader()
							Return (reader.HasRows)
						End Using

					End Using

				End Using

			End If

			Return False
		End Function

		''' <summary>
		''' Same per-site count as ReachedMaxNumberOfPINs, limited to credentials that have a
		''' CardFormat_ID, with the threshold fixed at 9999.
		''' </summary>
		Friend Shared Function ReachedMaxNumberOfBestPINs(ByVal SiteIDs As List(Of Guid)) As Boolean
			If DatabaseState.CanConnect Then
				Using connection As DbConnection = GetNewConnection()

					Dim commandBuilder As New StringBuilder

					commandBuilder.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")

					Dim siteIndex As Integer = 0
					For Each siteID In SiteIDs
						commandBuilder.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES (@Site_ID{0}); ", siteIndex))
						siteIndex += 1
					Next

					commandBuilder.Append("SELECT TOP 1 * FROM (SELECT CSBS.Site_ID, COUNT(Cred.PIN) AS PINCount FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID WHERE Deleted = 0 AND Cred.PIN != 0 AND NOT Cred.CardFormat_ID IS Null GROUP BY CSBS.Site_ID) AS PINCounts WHERE PINCount >= @MaxNumPINs; ")
					commandBuilder.Append("DROP TABLE #SiteIDs;")

					Using command As DbCommand = GetNewCommand(commandBuilder.ToString, connection)

						command.Parameters.Add(CreateParameterWithValue("@MaxNumPINs", DbDataType.Int, 4, 9999))

						For i As Integer = 0 To SiteIDs.Count - 1
							command.Parameters.Add(CreateParameterWithValue("@Site_ID" & i.ToString(), DbDataType.UniqueIdentifier, 16, SiteIDs(i)))
						Next

						Try
							connection.Open()
						Catch ex As Exception
							ErrorManagement.LogError(ex.ToString)
							DatabaseState.CanConnect = False
							Return False
						End Try

						Using reader As DbDataReader = command.ExecuteReader()
							Return (reader.HasRows)
						End Using

					End Using

				End Using

			End If

			Return False
		End Function

#End Region


#Region " Find "

		''' <summary>
		''' Searches only the cached table by primary key and returns Nothing when the ID is not
		''' loaded; Rows.Find needs a primary key defined on the table.
		''' </summary>
		Public Shared Function Find(ByVal ID As Guid) As DataRow
			Dim ct As DataTable = ds.Tables(tableName)
			Return ct.Rows.Find(ID)
		End Function

#End Region

#Region " Get "

		Public Shared Function GetCredential(ByVal id As Guid) As Valvivio.Credential
			' When the database is flagged unreachable this returns Nothing even if the credential
			' is cached locally.
			If Not DatabaseState.CanConnect Then Return Nothing

			Dim credential As Valvivio.Credential = Nothing

			' The RowState test comes first through AndAlso because reading a field of a Deleted
			' row throws; deleted cached rows are thus skipped and the database is asked instead.
			Dim matchingRows = From row In ds.Tables(tableName) _
								Where (row.RowState <> DataRowState.Deleted) AndAlso (row.Field(Of Guid)("ID") = id)

			credential = (From row In matchingRows Select New Valvivio.Credential(row)).ElementAtOrDefault(0)

			If credential Is Nothing Then
				' Rows loaded from the database go into a throwaway DataSet and are not merged
				' into the shared one, so later Find calls will still miss them.
				Dim tempDs As New DataSet
				Using connection As DbConnection = GetNewConnection(), _
					  command As DbCommand = GetNewCommand("SELECT * FROM Credential WHERE ID = @ID", connection)

					command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))

					Try
						connection.Open()
					Catch ex As Exception
						ErrorManagement.LogError(ex.ToString)
						DatabaseState.CanConnect = False
						Return Nothing
					End Try

					Using da As DbDataAdapter = GetNewDataAdapter(command)
						da.Fill(tempDs)
					End Using
				End Using

				' Returns Nothing when the database has no row with this ID.
				credential = (From row In tempDs.Tables(0).AsEnumerable() Select New Valvivio.Credential(row)).ElementAtOrDefault(0)
			End If

			Return credential

		End Function

		Public Shared Function GetCredentialID(ByVal hexNumber As String) As Guid
			' Nothing for a Guid is Guid.Empty, so every failure path and the no-match case return
			' Guid.Empty.
			If Not DatabaseState.CanConnect Then Return Nothing

			Dim credentialID As Guid = Guid.Empty

			' TOP 1 without ordering means that if several non-deleted credentials share the
			' number, any one of their IDs may be returned.
			Using connection As DbConnection = GetNewConnection(), _
				  command As DbCommand = GetNewCommand("SELECT TOP 1 ID FROM [Credential] WHERE ([HexNumber] = @HexNumber OR [EPlexHexNumber] = @HexNumber) AND [Deleted] = 0", connection)

				command.Parameters.Add(CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, hexNumber))

				Try
					connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString)
					DatabaseState.CanConnect = False
					Return credentialID
				End Try

				Using reader As DbDataReader = command.ExecuteReader()
					If reader.HasRows AndAlso reader.Read() Then
						credentialID = CType(reader.Item("ID"), Guid)
					End If
				End Using
			End Using

			Return credentialID

		End Function

		Public Shared Function GetCredentialIDs(ByVal ownerID As Guid) As List(Of Guid)
			' Returns Nothing, not an empty list, when the database is unreachable, the open fails
			' or the person has no non-deleted credentials.
			If Not DatabaseState.CanConnect Then Return Nothing

			Dim credentialIDs As List(Of Guid) = Nothing

			Dim commandText As String = "SELECT Credential.ID " & _
				" FROM Credential" & _
				"   INNER JOIN PersonCredentials ON Credential.ID = PersonCredentials.Credential_ID" & _
				"   WHERE  PersonCredentials.Person_ID = @Person_ID and Credential.Deleted = 0"

			Using connection As DbConnection = GetNewConnection(), _
				  command As DbCommand = GetNewCommand(commandText, connection)

				command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, ownerID))

				Try
					connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString)
					DatabaseState.CanConnect = False
					Return credentialIDs
				End Try

				Using reader As DbDataReader = command.ExecuteReader
					If reader.HasRows Then
						' The list is created only when rows exist, which is why callers see
						' Nothing for a person without credentials.
						credentialIDs = New List(Of Guid)
						While reader.Read
							credentialIDs.Add(CType(reader("ID"), Guid))
						End While
					End If
				End Using
			End Using

			Return credentialIDs

		End Function


#End Region

	End Class
End Namespace
