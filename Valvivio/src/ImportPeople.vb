''' <summary>
''' Saves a batch of imported people in one database transaction. Each person is written first, and
''' for every site with Jalvaro settings that have an API URL and a certificate, elevator access is
''' updated from that person's row. The import upload then runs, and when EPlex is visible, the
''' affected EPlex doors are marked dirty. Returns False without throwing if the database is flagged
''' unreachable or the connection will not open, requires the "Add-People" role, and after a commit
''' reloads the current user's People list.
''' </summary>
Public Class ImportPeople


#Region " Methods "

	''' <summary>
	''' Save a list of imported people
	''' </summary>
	Public Shared Function Save(ByVal importedPeople As List(Of ImportPerson), ByVal importSites As List(Of Site)) As Boolean

		If DAL.DbExtensions.DatabaseState.CanConnect = False Then
			Return False
		End If

		' A missing principal becomes Nothing here and raises a SecurityException.
		Dim currentUser As ValvivioPrincipal = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
		If currentUser Is Nothing Then
			Throw New Security.SecurityException
		End If
		If Not currentUser.IsInRole("Add-People") Then
			Throw New Security.SecurityException
		End If
		' The machine name and logging level are read once and passed to every SavePerson call.
		Dim machineName As String = Environment.MachineName
		Dim loggingLevel As Enums.LoggingLevel = ApplicationSettings.LoggingLevel

		Dim success As Boolean = False

		Using cn = DAL.Common.GetNewConnectionNoSQLServerCheck()

			Try
				cn.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString)
				' Clearing CanConnect makes later calls such as GatewayList.Refresh and this
				' method return early.
				DAL.DbExtensions.DatabaseState.CanConnect = False
				Return False
			End Try

			Using tx = cn.BeginTransaction()
				Try
					For Each p In importedPeople
						DAL.ImportPeople.SavePerson(p, currentUser.ID, machineName, loggingLevel, tx)



						' Elevator access is only updated for sites that have Jalvaro settings
						' with an API URL and a certificate. The person row is read through tx so
						' the person saved just above is visible.
						If importSites.FirstOrDefault(Function(s) s.JalvaroSettings IsNot Nothing AndAlso
										 Not String.IsNullOrWhiteSpace(s.JalvaroSettings.APIUrl) AndAlso
										 s.JalvaroSettings.Certificate IsNot Nothing) IsNot Nothing Then
							For Each importSite In importSites.Where(Function(s) s.JalvaroSettings IsNot Nothing AndAlso
																	   Not String.IsNullOrWhiteSpace(s.JalvaroSettings.APIUrl) AndAlso
																	   s.JalvaroSettings.Certificate IsNot Nothing)
								Dim row As DataRow = DAL.Person.GetPersonRowFromDb(p.ID, importSite.ID, tx)
								If row IsNot Nothing Then
									Jalvaro.Endpoints.CreateUpdateAccessByPersonRow(importSite.JalvaroSettings, row, tx)
								End If
							Next
						End If
					Next

					' Runs once, after every person has been saved in the same transaction.
					DAL.ImportPeople.ImportUpload(importSites, tx)

					'Mark all credentials dirty
					If ApplicationSettings.AppSettings.EPlexVisible = True AndAlso importedPeople.FirstOrDefault IsNot Nothing AndAlso importedPeople.FirstOrDefault.PersonType.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed Then
						For Each s As Site In importSites
							' For this site, collects the IDs of EPlex assigned groups from
							' credential site groups whose credential has no card format or a
							' Wiegand format. For example, a Wiegand credential whose group for
							' this site has two EPlex groups and one other adds two IDs; repeated
							' IDs are not removed.
							Dim credentialSiteGroupIDs As List(Of Guid) = importedPeople.SelectMany(Function(x) x.Credentials).SelectMany(Function(c) c.CredentialSiteGroups.Where(Function(x) x.Site = s), Function(c, csg) New With {c, csg}).SelectMany(Function(a) a.csg.AssignedGroups.Where(Function(x) x.IsEPlex), Function(a, ag) New With {a, ag}).Where(Function(a) a.a.c.CardFormat Is Nothing OrElse a.a.c.CardFormat.FormatType = Enums.CardFormatTypes.Wiegand).Select(Function(a) a.ag.ID).ToList()

							DAL.DeviceStatus.MarkEPlexDoorDirty(tx, credentialSiteGroupIDs, s)
						Next

					End If


					tx.Commit()

					success = True

				Catch ex As Data.DBConcurrencyException
					' The transaction is rolled back, and the error is reported as a
					' ValvivioConcurrencyException.
					tx.Rollback()

					Throw New ValvivioConcurrencyException

				Catch ex As SqlClient.SqlException
					'we failed saving, but we can fix this problem on our side.
					ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
					' The database is flagged unreachable, and the error is rethrown wrapped with
					' a localized message.
					DAL.DbExtensions.DatabaseState.CanConnect = False

					Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)

				Catch ex As Exception

					tx.Rollback()

					ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
					Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)

				End Try
			End Using
		End Using

		' The reload happens only after a commit and after the connection has been disposed.
		If success = True Then
			currentUser.People.Refresh(False)
		End If

		Return success

	End Function

#End Region

End Class
