' Data-access routines for credentials: creating one tied to a person, updating chosen fields, and
' adding or removing its group memberships at a site. Each public routine first checks the shared
' DatabaseState.CanConnect flag, opens its own connection, and clears that flag if opening fails
' so that later calls stop early. Each one sends its writes as a single multi-statement batch on
' one command and then writes audit entries through SystemTransaction.InsertNew. The update and
' site routines build their audit text from GetObjectString, which reads the card number and
' holder name back on a fresh connection. Removal also calls GetAssignedSiteGroups to decide
' whether to log that the site settings were dropped. Every write stamps the user from
' Thread.CurrentPrincipal, so that principal must be a ValvivioPrincipal or the cast throws.
Imports System.Data.Common
Imports System.Threading
Imports GenericToolBox
Imports Valvivio.Enums

Namespace DAL
    Partial Friend Class Credential


        ''' <summary>
        ''' Inserts a credential under the caller-supplied id and links it to the person. It records
        ''' the link in the history table, touches the person's timestamp, and writes two audit
        ''' entries. It returns the same id on success. When the database is unavailable it returns
        ''' Nothing, which for a Guid is Guid.Empty, so callers can test against that value.
        ''' </summary>
        Public Shared Function Create(ByVal id As Guid,
                                       ByVal personID As Guid,
                                       ByVal credentialType As CredentialType,
                                       ByVal credentialNumber As String,
                                       ByVal cardHex As String,
                                       ByVal cardEplexHex As String,
                                       ByVal PIN As Integer,
                                       ByVal credentialDescription As String,
                                       ByVal credentialActive As Boolean,
                                       ByVal registrationKey As String) As Guid

            ' A false flag, left by an earlier failed open, skips all work and returns Guid.Empty
            ' without a connection attempt.
            If DbExtensions.DatabaseState.CanConnect = False Then
                Return Nothing
            End If

            Dim ds As DataSet
            Using conn As DbConnection = DAL.Common.GetNewConnection()
                Try
                    ' On failure the error is logged and the shared flag is cleared, so this call
                    ' and later ones return early.
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                ' Four statements run in one batch on the same parameters. They insert the
                ' credential row, insert the person link, insert a history row whose Assigned time
                ' equals LastUpdate with Removed null, and stamp the person. @ID and @Person_ID
                ' are shared between the statements.
                Using command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Credential (ID, Number, HexNumber, EPlexHexNumber, PIN, Type, Name, IsActive, SecurityLevel, LastUpdate, LastUpdateBy) VALUES (@ID, @Number, @HexNumber, @EPlexHexNumber, @PIN, @Type, @Name, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy); " & _
                                                                      "INSERT INTO PersonCredentials (Person_ID, Credential_ID) VALUES (@Person_ID, @ID); " & _
                                                                      "INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned, Removed) VALUES (@Person_ID, @ID, @LastUpdate, @Removed); " & _
                                                                      "UPDATE Person Set LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = @Person_ID;", conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.NVarChar, 50, credentialNumber))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, cardHex))
                    ' Null, empty or whitespace-only e-plex hex is stored as NULL rather than as
                    ' an empty string.
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@EPlexHexNumber", DbDataType.NVarChar, 50, If(String.IsNullOrWhiteSpace(cardEplexHex), DBNull.Value, cardEplexHex)))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@PIN", DbDataType.Int, 4, PIN))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, Integer.Parse(credentialType)))
                    ' Because VB compares Nothing equal to "", both a null and an empty
                    ' description are stored as NULL.
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, If(credentialDescription <> "", credentialDescription, DBNull.Value)))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, credentialActive))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                    ' The same UTC value feeds Credential.LastUpdate, Person.LastUpdate and the
                    ' history Assigned time, so all three match exactly.
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow))
                    ' The cast throws InvalidCastException if the current principal is not a
                    ' ValvivioPrincipal.
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Removed", DbDataType.DateTime, 8, DBNull.Value))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@RegistrationKey", DbDataType.NVarChar, 50, If(Not String.IsNullOrEmpty(registrationKey), registrationKey, DBNull.Value)))
                    command.ExecuteNonQuery()
                End Using

                ds = New DataSet
                ' The holder's name is read on the still-open connection for the Assigned audit
                ' text; a person marked Deleted returns no row.
                Using command As DbCommand = DAL.Common.GetNewCommand("Select TOP 1 GivenName, MiddleName, Surname FROM Person WHERE ID=@Person_ID And Deleted='0';", conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
                    Using dataAdapter As DbDataAdapter = DAL.Common.GetNewDataAdapter(command)
                        dataAdapter.Fill(ds)
                    End Using
                End Using
                ' This indexes Rows(0), so it needs the person to exist and not be deleted; with
                ' no row, the indexing throws after the insert has already run. The IsDBNull test
                ' comes before the = "" test with OrElse, so a NULL middle name is never compared
                ' as a string; it becomes "" instead.
                SystemTransaction.InsertNew( _
                 SystemTransactionType.Assigned, _
                ObjectType.Credential, _
                Nothing, _
                Nothing, _
                DateTime.UtcNow, _
                CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                Environment.MachineName, _
                 String.Format( _
                    "Credential {0} assigned to {1}{2}{3}", _
                    credentialNumber, _
                    ds.Tables(0).Rows(0).Item(0), _
                    If(IsDBNull(ds.Tables(0).Rows(0).Item(1)) OrElse ds.Tables(0).Rows(0).Item(1) = "", "", ds.Tables(0).Rows(0).Item(1)), _
                    ds.Tables(0).Rows(0).Item(2) _
                 ), _
                credentialNumber & If(credentialDescription = "", "", " - " & credentialDescription) _
             )
            End Using

            ' This entry is written after the connection closes. With number 1234, PIN 5678 and
            ' description "Lobby", the text reads "Card Number: 1234 Description: Lobby", a line
            ' break, " PIN: Undisclosed", a line break, then " Type: " and the enum name. As in
            ' the update path, the PIN value is kept out of this text.
            SystemTransaction.InsertNew(SystemTransactionType.Created, _
                ObjectType.Credential, _
                Nothing, _
                Nothing, _
                DateTime.UtcNow, _
                CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                Environment.MachineName, _
                String.Format("Card Number: {0}{3}{4} PIN: {1}{4} Type: {2}", credentialNumber, "Undisclosed", credentialType.ToString(), If(credentialDescription = "", "", " Description: " & credentialDescription), Environment.NewLine), _
                credentialNumber & If(credentialDescription = "", "", " - " & credentialDescription))

            ' Returns the id passed in; no identifier is generated here.
            Return id
        End Function


        ''' <summary>
        ''' Updates only the PIN, description and active flag, chosen by dictionary keys matched
        ''' case-insensitively. It then stamps the credential and its person and runs the credential
        ''' package procedure. Unlike Create, an unavailable database raises an exception instead of
        ''' returning a value. Keys other than the three recognised ones contribute nothing to the
        ''' SQL, the parameters or the audit text.
        ''' </summary>
        Public Shared Sub UpdateCredential(ByVal credentialID As Guid, _
                                           ByVal properties As Dictionary(Of String, Object))

            If DbExtensions.DatabaseState.CanConnect = False Then
                Throw New Exception("Error connecting to database.")
            End If

            ' Collects the audit wording for each changed field; it is used only after the
            ' connection closes.
            Dim strDescription = ""

            Using conn As DbConnection = DAL.Common.GetNewConnection()
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception("Error connecting to database.")
                End Try

                'Create the SQL string
                Dim SQLString = "UPDATE Credential SET "
                'loop through the properties lookup
                For Each key As String In properties.Keys
                    'Make sure there is a comma before each extra field
                    If SQLString <> "UPDATE Credential SET " AndAlso Array.IndexOf(New String() {"pin", "description", "isactive"}, key.ToLower()) >= 0 Then
                        ' A comma is added only before a recognised key once something follows
                        ' SET. For example, {"PIN": 1234, "IsActive": True} builds "UPDATE
                        ' Credential SET PIN=@PIN,IsActive=@IsActive" before the stamps are
                        ' appended.
                        SQLString &= ","
                    End If

                    'add the field to the SQL, and the description to the log trace
                    Select Case key.ToLower()
                        Case "pin"
                            SQLString &= "PIN=@PIN"
                            ' Only a fixed marker is logged for the PIN, whatever value was
                            ' passed.
                            strDescription &= " PIN: Undisclosed"
                        Case "description"
                            SQLString &= "Name=@Name"
                            strDescription &= " Description: " & Convert.ToString(properties(key))
                        Case "isactive"
                            SQLString &= "IsActive=@IsActive"
                            ' With True this adds "IsActive:", a line break, a tab, then "New
                            ' Value:True " to the audit text.
                            strDescription &= String.Format("IsActive: {0}{1}New Value:{2} ", Environment.NewLine, vbTab, properties(key))
                        Case Else
                            'Do nothing here, as this is the lookupID and old value
                    End Select
                Next

                'Append the last update stamps
                SQLString &= ",LastUpdate=@LastUpdate,LastUpdateBy=@LastUpdateBy WHERE ID = @Credential_ID; "
                ' The owning person is found through PersonCredentials, so the person's LastUpdate
                ' moves together with the credential's.
                SQLString &= "UPDATE Person Set LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE ID = (SELECT Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID); "
                ' The package procedure runs last in the batch, after the credential row already
                ' holds the new values.
                SQLString &= "EXEC [sp_CredentialPackages] @CredentialID = @Credential_ID, @UpdateType = 'U'; "

                Using command As DbCommand = DAL.Common.GetNewCommand(SQLString, conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, SystemTransactionType.Updated))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, Environment.MachineName))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, "Credential"))
                    'Dynamically add the parameters.
                    For Each key As String In properties.Keys
                        Select Case key.ToLower()
                            Case "pin"
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@PIN", DbDataType.Int, 4, properties(key)))
                            Case "description"
                                ' An empty description is stored as NULL, matching how Create
                                ' treats an empty description.
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, If(properties(key) = "", DBNull.Value, properties(key))))
                            Case "isactive"
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, properties(key)))
                            Case Else
                                'Do nothing here, as this is the lookupID and old value
                        End Select
                    Next
                    command.ExecuteNonQuery()
                End Using
            End Using

            Dim cardnum As String = ""
            Dim strDetail As String = ""
            ' Reads the card number and holder name back after the update, because the dictionary
            ' need not carry the number.
            GetObjectString(credentialID, cardnum, strDetail)
            ' The summary column shows the card number, followed by " - " and the holder's name
            ' only when a name was found.
            SystemTransaction.InsertNew(SystemTransactionType.Updated, _
                ObjectType.Credential, _
                Nothing, _
                Nothing, _
                DateTime.UtcNow, _
                CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                Environment.MachineName, _
                "Card Number: " & cardnum & strDescription, _
                cardnum & If(strDetail = "", "", " - " & strDetail))

        End Sub



        ''' <summary>
        ''' Adds the credential to each given group at a site in one batch. It creates the
        ''' credential's site settings row and the person's site settings row when they are missing,
        ''' stamps the person, and can mark e-plex devices dirty. It runs the site package procedure
        ''' unless skipPackage is set, then logs one audit entry that lists the group names.
        ''' </summary>
        Public Shared Sub AddCredentialGroupsBySite(ByVal credentialID As Guid, ByVal site As Global.Valvivio.Site, ByVal groups As List(Of Global.Valvivio.Group), ByVal skipPackage As Boolean, ByVal hasEplex As Boolean)
            If DbExtensions.DatabaseState.CanConnect = False Then
                Throw New Exception("Error connecting to database.")
            End If
            Dim msg As String = " Added to groups:"
            Using conn As DbConnection = DAL.Common.GetNewConnection()
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception("Error connecting to database.")
                End Try

                Dim sqlString As String = ""

                ' The settings row is inserted only when none exists, as non-temporary with NULL
                ' use limits and dates. @LimitedUses fills both LimitedUses and
                ' OriginalLimitedUses. Its CredentialNumber comes from the database function
                ' NextAvailableCSBSNumber for the site.
                sqlString = "IF NOT EXISTS(SELECT Top 1 * FROM CredentialSettingsBySite WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID)" & _
                                       "INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, TemporaryGroup_ID, CredentialNumber) VALUES (@Credential_ID, @Site_ID, @IsTemporary, @LimitedUses, @LimitedUses, @ValidFrom, @ValidTo, @TemporaryGroup_ID, [dbo].[NextAvailableCSBSNumber](@Site_ID))"

                ' Each group gets its own INSERT with an indexed parameter. Groups A and B produce
                ' @Group_ID0 and @Group_ID1, and msg becomes " Added to groups:", a line break,
                ' "A", a line break, "B". An empty list adds no group rows, but the settings and
                ' person statements still run.
                For i As Integer = 0 To groups.Count - 1
                    sqlString &= String.Format(" INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES (@Credential_ID, @Site_ID, @Group_ID{0}); ", i.ToString)
                    msg &= Environment.NewLine & groups(i).Name
                Next

                ' The person is found through PersonCredentials, and a per-site settings row is
                ' created only if that person has none for this site.
                sqlString &= "IF NOT EXISTS(SELECT Top 1 * FROM PersonSettingsBySite WHERE Person_ID = (SELECT Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID) AND Site_ID = @Site_ID) " & _
                                       "Insert Into [PersonSettingsBySite] (Person_ID, Site_ID) VALUES ((SELECT Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID), @Site_ID); "


                sqlString &= "UPDATE Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @LastUpdateBy WHERE ID = (SELECT Top 1 Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID); "


                ' This statement comes after the group inserts in the batch, so the join through
                ' CredentialSiteGroups already includes the new groups when devices are marked
                ' dirty. Devices are marked only for e-plex groups whose access-level time zone
                ' differs from @TimeZone_ID, and only when the person type's EPlexPersonType
                ' exceeds -1.
                If hasEplex Then
                    sqlString &= "IF (SELECT pt.EPlexPersonType " & _
                        "    FROM PersonType pt " & _
                        "    INNER JOIN Person p ON p.PersonType_ID = pt.ID " & _
                        "    INNER JOIN PersonCredentials pc ON pc.Person_ID = p.ID " & _
                        "    WHERE pc.Credential_ID = @Credential_ID) > -1 " & _
                        "UPDATE DeviceStatus SET Dirty = 1 " & _
                        "FROM CredentialSettingsBySite CSBS " & _
                        "INNER JOIN [CredentialSiteGroups] csg ON csg.Credential_ID = CSBS.Credential_ID AND csg.Site_ID = CSBS.Site_ID " & _
                        "INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID <> @TimeZone_ID " & _
                        "INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID " & _
                        "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                        "WHERE grp.IsEPlex = 1 AND CSBS.Credential_ID = @Credential_ID; "
                End If

                ' When skipPackage is true, the site package procedure is left out of the batch.
                If skipPackage = False Then sqlString &= "EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'U'; "

                Using command As DbCommand = DAL.Common.GetNewCommand(sqlString, conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsTemporary", DbDataType.Bit, 1, False))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LimitedUses", DbDataType.Int, 4, DBNull.Value))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ValidFrom", DbDataType.DateTime, 8, DBNull.Value))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ValidTo", DbDataType.DateTime, 8, DBNull.Value))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TemporaryGroup_ID", DbDataType.UniqueIdentifier, 16, DBNull.Value))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, TimeZone.NATimeZoneID))
                    ' The names built here must match the @Group_ID{i} placeholders written above,
                    ' using the same index order.
                    For i As Integer = 0 To groups.Count - 1
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue(String.Format("@Group_ID{0}", i), DbDataType.UniqueIdentifier, 16, groups(i).ID))
                    Next
                    command.ExecuteNonQuery()
                End Using
            End Using

            Dim cardnum As String = ""
            Dim strDetail As String = ""
            GetObjectString(credentialID, cardnum, strDetail)

            ' For card 1234 at site "Main", this produces "Credential (1234) in site (Main) Added
            ' to groups:" followed by one group name per line.
            Dim description = "Credential (" & cardnum & ") in site (" & site.Name & ")" & msg
            SystemTransaction.InsertNew(SystemTransactionType.Updated, _
                ObjectType.Credential, _
                Nothing, _
                site.ID, _
                DateTime.UtcNow, _
                CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                Environment.MachineName, _
                description, _
                cardnum & If(strDetail = "", "", " - " & strDetail))
        End Sub

        ''' <summary>
        ''' Removes the credential from each given group at a site. If no groups remain there, it
        ''' drops the credential's site settings and runs the package procedure in delete mode;
        ''' otherwise it runs it in update mode. It stamps the person and logs either one or two
        ''' audit entries.
        ''' </summary>
        Public Shared Sub RemoveCredentialGroupsBySite(ByVal credentialID As Guid, ByVal site As Global.Valvivio.Site, ByVal groups As List(Of Global.Valvivio.Group), ByVal hasEplex As Boolean)
            If DbExtensions.DatabaseState.CanConnect = False Then
                Throw New Exception("Error connecting to database.")
            End If

            Dim msg As String = "Removed from groups: "

            Using conn As DbConnection = DAL.Common.GetNewConnection()
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception("Error connecting to database.")
                End Try

                Dim sqlString As String = String.Empty

                ' The dirty marking is placed before the deletes, so the join still finds the
                ' groups being removed and their doors get flagged.
                If hasEplex Then
                    sqlString = "IF (SELECT pt.EPlexPersonType " & _
                        "    FROM PersonType pt " & _
                        "    INNER JOIN Person p ON p.PersonType_ID = pt.ID " & _
                        "    INNER JOIN [PersonCredentials] pc ON pc.Person_ID = p.ID " & _
                        "    WHERE pc.Credential_ID = @Credential_ID) > -1 " & _
                        "UPDATE DeviceStatus SET Dirty = 1 " & _
                        "FROM CredentialSettingsBySite CSBS " & _
                        "INNER JOIN [CredentialSiteGroups] csg ON csg.Credential_ID = CSBS.Credential_ID AND csg.Site_ID = CSBS.Site_ID " & _
                        "INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID <> @TimeZone_ID " & _
                        "INNER JOIN [Group] grp ON grp.ID = EGAL.Group_ID " & _
                        "INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                        "WHERE grp.IsEPlex = 1 AND CSBS.Credential_ID = @Credential_ID; "
                End If

                ' One DELETE per group uses the indexed @Group_ID{i} parameters, and the group
                ' names are appended to msg one per line.
                For i As Integer = 0 To groups.Count - 1
                    sqlString &= String.Format("DELETE FROM CredentialSiteGroups WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID AND Group_ID=@Group_ID{0}; ", i.ToString)
                    msg &= Environment.NewLine & groups(i).Name
                Next
                ' This check runs after all the deletes in the same batch. Removing the last group
                ' at the site deletes the CredentialSettingsBySite row and calls the procedure
                ' with 'D'; if any group is left, it calls the procedure with 'U'.
                sqlString &= " IF NOT EXISTS(SELECT * FROM CredentialSiteGroups WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID)BEGIN DELETE FROM CredentialSettingsBySite WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID; EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'D'; END ELSE BEGIN EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = 'U'; END "

                sqlString &= "UPDATE Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @LastUpdateBy WHERE ID = (SELECT Person_ID FROM PersonCredentials WHERE Credential_ID = @Credential_ID); "


                Using command As DbCommand = DAL.Common.GetNewCommand(sqlString, conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, TimeZone.NATimeZoneID))
                    For i As Integer = 0 To groups.Count - 1
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue(String.Format("@Group_ID{0}", i), DbDataType.UniqueIdentifier, 16, groups(i).ID))
                    Next
                    command.ExecuteNonQuery()
                End Using
            End Using

            Dim cardnum As String = ""
            Dim strDetail As String = ""
            GetObjectString(credentialID, cardnum, strDetail)
            ' A Nothing result means no group rows are left at the site, so an extra Deleted entry
            ' records that the site settings were removed. GetAssignedSiteGroups also returns
            ' Nothing when its connection fails to open, which takes this branch as well.
            If GetAssignedSiteGroups(credentialID, site.ID) Is Nothing Then
                SystemTransaction.InsertNew(SystemTransactionType.Deleted, _
                    ObjectType.Credential, _
                    Nothing, _
                    site.ID, _
                    DateTime.UtcNow, _
                    CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                    Environment.MachineName, _
                    String.Format("Settings for Credential ({0}) removed from site({1})", cardnum, site.Name), _
                    cardnum & If(strDetail = "", "", " - " & strDetail))
            End If

            ' The Updated entry is written in both cases, after any Deleted entry.
            Dim description = "Credential (" & cardnum & ") in site (" & site.Name & ")" & msg
            SystemTransaction.InsertNew(SystemTransactionType.Updated, _
                ObjectType.Credential, _
                Nothing, _
                site.ID, _
                DateTime.UtcNow, _
                CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID, _
                Environment.MachineName, _
                description, _
                cardnum & If(strDetail = "", "", " - " & strDetail))
        End Sub


        ''' <summary>
        ''' The audit text of a credential: its number, and the name of the person who holds it
        ''' (empty when it has none).
        ''' </summary>
        Private Shared Sub GetObjectString(ByVal credentialID As Guid, ByRef cardnum As String, ByRef detail As String)
            Using conn As DbConnection = DAL.Common.GetNewConnection
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT Credential.Number, Person.GivenName, Person.Surname FROM Credential LEFT JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID LEFT JOIN Person ON Person.ID = PersonCredentials.Person_ID WHERE Credential.ID = @ID", conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    ' If the connection cannot open, the ByRef outputs keep whatever the caller
                    ' passed; every caller here passes "".
                    If Not DAL.Common.OpenConnection(conn) Then Exit Sub
                    Using reader As DbDataReader = command.ExecuteReader
                        ' Only the first row is read. The LEFT JOINs keep a credential that has no
                        ' person, and its name columns then come back as DBNull. When the
                        ' credential does not exist, no row is returned and both outputs stay
                        ' unchanged.
                        If reader.Read Then
                            cardnum = If(IsDBNull(reader("Number")), "", reader("Number").ToString)
                            ' Trim removes the joining space when one part is missing, so given
                            ' name "Ann" with a NULL surname gives "Ann", and both missing gives
                            ' "".
                            detail = Trim(If(IsDBNull(reader("GivenName")), "", reader("GivenName").ToString) & " " & If(IsDBNull(reader("Surname")), "", reader("Surname").ToString))
                        End If
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>The IDs of the groups the credential has in the site; Nothing when it has none.</summary>
        Private Shared Function GetAssignedSiteGroups(ByVal credentialID As Guid, ByVal siteID As Guid) As List(Of Guid)
            Dim groups As New List(Of Guid)
            Using conn As DbConnection = DAL.Common.GetNewConnection
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT Group_ID FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID", conn)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
                    ' A failed open also returns Nothing, the same value used for "no groups".
                    If Not DAL.Common.OpenConnection(conn) Then Return Nothing
                    Using reader As DbDataReader = command.ExecuteReader
                        While reader.Read
                            groups.Add(reader.GetGuid(0))
                        End While
                    End Using
                End Using
            End Using
            ' An empty result becomes Nothing, so callers test with Is Nothing rather than with
            ' Count.
            Return If(groups.Count = 0, Nothing, groups)
        End Function
    End Class
End Namespace
