' Writes one imported person, with their photo, site memberships, optional field values and
' credentials, into the database inside a transaction the caller supplies, and records audit
' entries for each change. SavePerson runs the person insert directly, then collects per-site
' settings, optional fields and audit entries in in-memory DataTables and sends each table in a
' single call through Save. It then hands each credential to SaveCredential, which follows the
' same pattern with its own set of tables. ImportUpload sends a list of site IDs the same way.
' Every command is bound to the passed DbTransaction, so committing or rolling back stays with the
' caller.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Data.Common
Imports System.Text
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Has only Shared members and keeps no state between calls; each SavePerson or SaveCredential call
''' builds and sends its own fresh DataTables.
''' </summary>
Friend Class ImportPeople

    ''' <summary>
    ''' Member names become the audit DataTable's column names through ToString, so renaming a
    ''' member renames the column sent in the table parameter.
    ''' </summary>
    Public Enum SystemTransactionColumnName
        ID
        Site_ID
        TransactionDate
        Type
        ValvivioPrincipal_ID
        Workstation
        DescriptionFormat
        ObjectType
        ObjectString
    End Enum

    ''' <summary>
    ''' Column names for the audit item table, which links one audit entry to one or more objects
    ''' ordered by ListPosition.
    ''' </summary>
    Public Enum SystemTransactionItemsColumnName
        SystemTransaction_ID
        Type
        ObjectID
        ListPosition
    End Enum

    ''' <summary>
    ''' Column names for the rows that tie the imported person to each of their sites.
    ''' </summary>
    Public Enum PersonSettingsBySiteColumnName
        Person_ID
        Site_ID
    End Enum

    ''' <summary>
    ''' Column names for optional field value rows; each row gets its own new ID when it is added.
    ''' </summary>
    Public Enum PersonOptionalFieldsColumnName
        ID
        Person_ID
        OptionalField_ID
        Value
    End Enum

    ''' <summary>
    ''' Column names for per-site credential settings; rows are filled by column name, so member
    ''' order only sets the column order of the DataTable.
    ''' </summary>
    Public Enum CredentialSettingsBySiteColumnName
        Credential_ID
        Site_ID
        IsTemporary
        LimitedUses
        OriginalLimitedUses
        ValidFrom
        ValidTo
        EnablePresent2DoorToggle
        DeadboltOverrideEnabled
    End Enum

    ''' <summary>
    ''' Column names for credential group memberships, one row per credential, site and group.
    ''' </summary>
    Public Enum CredentialSiteGroupsColumnName
        Credential_ID
        Site_ID
        Group_ID
    End Enum

    ''' <summary>
    ''' Column names for the site list that ImportUpload sends.
    ''' </summary>
    Public Enum ServerPackageColumnName
        Site_ID
    End Enum

    ''' <summary>
    ''' Inserts the person at once, then buffers the rest and flushes it. For example, a person with
    ''' two sites, a photo and three optional fields yields five audit entries (creation, two site
    ''' entries, image, optional fields) and seven item rows (1 + 2×2 + 1 + 1). Credentials are
    ''' saved only after the person's own audit tables have been sent.
    ''' </summary>
    Public Shared Sub SavePerson(importPerson As ImportPerson, principalID As Guid, workStation As String, loggingType As LoggingLevel, transaction As DbTransaction)
        ' Reassigned for every site entry, so each audit entry and its items share their own ID.
        Dim importID As Guid = System.Guid.NewGuid()
        ' Built once and reused unchanged as the description of the creation entry and of every
        ' per-site entry.
        Dim systemTransactionDescription As New StringBuilder()
        Dim transactionDescriptionPart1 As New StringBuilder()
        Dim transactionDescriptionPart2 As New StringBuilder()
        Dim systemTransactionTable As DataTable = ImportPeople.CreateSystemTransactionDataTable()
        Dim systemTransactionItemsTable As DataTable = ImportPeople.CreateSystemTransactionItemsDataTable()
        Dim personSettingsBySiteDataTable As DataTable = ImportPeople.CreatePersonSettingsBySiteDataTable()

        ' The inactive note is written at every logging level. The Enhanced details that follow
        ' each start with a newline, so an active person's description begins with a line break.
        If Not importPerson.IsActive Then
            systemTransactionDescription.Append("Is Active: False")
        End If
        ' Only Enhanced logging adds names, email and IDs; at other levels the description is
        ' empty or just the inactive note.
        If loggingType = LoggingLevel.Enhanced Then
            systemTransactionDescription.Append(String.Format("{0}Given Name: {1}", Environment.NewLine, importPerson.GivenName))
            ' Middle name is logged only when the application setting enables middle names and a
            ' value is present.
            If Global.Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled AndAlso Not String.IsNullOrEmpty(importPerson.MiddleName) Then
                systemTransactionDescription.Append(String.Format("{0}Middle Name: {1}", Environment.NewLine, importPerson.MiddleName))
            End If
            systemTransactionDescription.Append(String.Format("{0}Surname: {1}", Environment.NewLine, importPerson.Surname))
            If Not String.IsNullOrEmpty(importPerson.Email) Then
                systemTransactionDescription.Append(String.Format("{0}Email: {1}", Environment.NewLine, importPerson.Email))
            End If
            If importPerson.ExtendedEntry Then
                systemTransactionDescription.Append(String.Format("{0}Extended Entry: True", Environment.NewLine))
            End If
            If Not String.IsNullOrEmpty(importPerson.CustomPersonID) Then
                systemTransactionDescription.Append(String.Format("{0}Custom Person ID: {1}", Environment.NewLine, importPerson.CustomPersonID))
            End If
        End If

        ' Passing Nothing for the site stores DBNull in Site_ID, making this a site-less entry.
        ' Item position 0 below marks the person as its primary object.
        ImportPeople.InsertSystemTransactionRowToDataTable(importID, Nothing, DateTime.UtcNow(), 2, principalID, workStation, systemTransactionDescription.ToString(), "Person", importPerson.FullName, systemTransactionTable)
        ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Person", importPerson.ID, 0, systemTransactionItemsTable)

        ' Each site gets one settings row and one site-scoped audit entry whose items are the
        ' person at position 0 and the site at position 1. Sites must not be Nothing, since it is
        ' enumerated without a check.
        For Each site As Global.Valvivio.Site In importPerson.Sites
            ImportPeople.InsertPersonSettingsBySiteRowToDataTable(importPerson.ID, site.ID, personSettingsBySiteDataTable)

            importID = Guid.NewGuid()
            ImportPeople.InsertSystemTransactionRowToDataTable(importID, site.ID, DateTime.UtcNow(), 5, principalID, workStation, systemTransactionDescription.ToString(), "Person", importPerson.FullName, systemTransactionTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Person", importPerson.ID, 0, systemTransactionItemsTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Site", site.ID, 1, systemTransactionItemsTable)
        Next

        ' Runs immediately rather than being buffered, so the person row is written in the
        ' transaction before the image, site, optional field and credential inserts that carry
        ' importPerson.ID.
        Using command As DbCommand = DAL.Common.GetNewCommand("InsertPerson", transaction.Connection)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, importPerson.ID))
            command.Parameters.Add(CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 50, importPerson.GivenName))
            command.Parameters.Add(CreateParameterCheckValue("@MiddleName", DbDataType.NVarChar, 50, importPerson.MiddleName))
            command.Parameters.Add(CreateParameterWithValue("@Surname", DbDataType.NVarChar, 50, importPerson.Surname))
            command.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, importPerson.PersonType.ID))
            command.Parameters.Add(CreateParameterWithValue("@Accessibility", DbDataType.Bit, 1, importPerson.ExtendedEntry))
            command.Parameters.Add(CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, importPerson.IsActive))
            ' Comment is sent as UTF-8 bytes, so "Hi" becomes two bytes. A Nothing comment goes
            ' through CreateParameterCheckValue instead, because Encoding.GetBytes throws on a
            ' null string.
            If importPerson.Comment Is Nothing Then
                command.Parameters.Add(CreateParameterCheckValue("@Comment", DbDataType.Image, 0, importPerson.Comment))
            Else
                command.Parameters.Add(CreateParameterWithValue("@Comment", DbDataType.Image, 0, System.Text.Encoding.UTF8.GetBytes(importPerson.Comment)))
            End If
            command.Parameters.Add(CreateParameterCheckValue("@Email", DbDataType.NVarChar, 255, importPerson.Email))
            ' Imported people always get a null SID, ADLinked 0 and SecurityLevel 0, whatever the
            ' import data holds.
            command.Parameters.Add(CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, DBNull.Value))
            command.Parameters.Add(CreateParameterWithValue("@ADLinked", DbDataType.Bit, 1, 0))
            command.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, importPerson.CustomPersonID))
            command.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            ' Timestamps here and in every audit row use UTC.
            command.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow()))
            command.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, principalID))

            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

        ' The image row is inserted first under a new ID, then a lookup row ties it to the person
        ' as the default image. Its audit entry has an empty description and the object type
        ' "ValvivioImage".
        If importPerson.Photo IsNot Nothing Then
            Dim imageID As Guid = System.Guid.NewGuid
            Using command As DbCommand = DAL.Common.GetNewCommand("InsertValvivioImage", transaction.Connection)
                command.CommandType = CommandType.StoredProcedure

                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, imageID))
                command.Parameters.Add(CreateParameterWithValue("@Contents", DbDataType.Image, -1, importPerson.Photo))
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, 0)) 'image type
                command.Parameters.Add(CreateParameterWithValue("@Extension", DbDataType.Int, 4, importPerson.PhotoExtension))

                command.Transaction = transaction
                command.ExecuteNonQuery()
            End Using

            Using command As DbCommand = DAL.Common.GetNewCommand("InsertImageLookup", transaction.Connection)
                command.CommandType = CommandType.StoredProcedure

                command.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, importPerson.ID))
                command.Parameters.Add(CreateParameterWithValue("@ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, imageID))
                command.Parameters.Add(CreateParameterWithValue("@Default", DbDataType.Bit, 1, 1))

                command.Transaction = transaction
                command.ExecuteNonQuery()
            End Using

            Dim imageSystemTransactionID As Guid = Guid.NewGuid()
            ImportPeople.InsertSystemTransactionRowToDataTable(imageSystemTransactionID, Nothing, DateTime.UtcNow(), 2, principalID, workStation, String.Empty, "ValvivioImage", importPerson.FullName, systemTransactionTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(imageSystemTransactionID, "ValvivioImage", imageID, 0, systemTransactionItemsTable)
        End If

        ' Sends the settings table only when it has rows; with no sites nothing is sent.
        If importPerson.Sites.Count > 0 Then
            Save("InsertImportPersonSettingsBySite", transaction, "@PersonSettingsBySiteImportTable", personSettingsBySiteDataTable)
        End If

        ' All optional field values are saved in one table call and logged as a single site-less
        ' entry of type 3. OptionalFields must not be Nothing, since Count is read directly.
        If importPerson.OptionalFields.Count > 0 Then
            Dim personOptionalFieldsTable As DataTable = ImportPeople.CreatePersonOptionalFieldDataTable()

            transactionDescriptionPart1.Clear()
            transactionDescriptionPart1.Append("Optional field values updated:")

            For Each importOptionalField As ImportOptionalField In importPerson.OptionalFields
                ' Each value gets a new row ID. The row helper cuts values longer than 100
                ' characters, and a Nothing value would throw on its Length check.
                ImportPeople.InsertPersonOptionalFieldsRowToDataTable(System.Guid.NewGuid, importPerson.ID, importOptionalField.ID, importOptionalField.Value, personOptionalFieldsTable)
                If loggingType = LoggingLevel.Enhanced Then
                    ' Enhanced logging appends each field as an indented line; field "Dept" with
                    ' value "Ops" adds a newline, four spaces, then "Dept: Ops". At other levels
                    ' only the header line is stored.
                    transactionDescriptionPart1.Append(String.Format("{0}    {1}: {2}", Environment.NewLine, importOptionalField.Name, importOptionalField.Value))
                End If
            Next

            Dim systemTransactionID As Guid = Guid.NewGuid()
            ImportPeople.InsertSystemTransactionRowToDataTable(systemTransactionID, Nothing, DateTime.UtcNow(), 3, principalID, workStation, transactionDescriptionPart1.ToString(), "Person", importPerson.FullName, systemTransactionTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(systemTransactionID, "Person", importPerson.ID, 0, systemTransactionItemsTable)

            Save("InsertImportPersonOptionalFields", transaction, "@PersonOptionalFieldsImportTable", personOptionalFieldsTable)
        End If

        ' Audit entries and their items are sent last, after every row they describe. The
        ' transaction table goes before the items table that refers to its IDs.
        Save("InsertImportSystemTransaction", transaction, "@SystemTransactionImportTable", systemTransactionTable)
        Save("InsertImportSystemTransactionItems", transaction, "@SystemTransactionItemsImportTable", systemTransactionItemsTable)

        ' Credentials is the only collection checked for Nothing. Each credential is written in
        ' its own SaveCredential call with its own tables.
        If importPerson.Credentials IsNot Nothing Then
            For Each credential As ImportCredential In importPerson.Credentials
                ImportPeople.SaveCredential(credential, principalID, workStation, loggingType, transaction)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses importCredential.Parent for the person's ID and name, so Parent must be set and that
    ''' person already inserted. Writes the credential, links it to the person, adds per-site
    ''' settings and group memberships, then sends its audit tables.
    ''' </summary>
    Private Shared Sub SaveCredential(importCredential As ImportCredential, principalID As Guid, workStation As String, loggingType As LoggingLevel, transaction As DbTransaction)
        Dim importID As Guid = System.Guid.NewGuid()

        Dim sb As New StringBuilder()
        Dim systemTransactionTable As DataTable = ImportPeople.CreateSystemTransactionDataTable()
        Dim systemTransactionItemsTable As DataTable = ImportPeople.CreateSystemTransactionItemsDataTable()
        Dim credentialSettingsBySiteDataTable As DataTable = ImportPeople.CreateCredentialSettingsBySiteDataTable()
        Dim credentialSiteGroupsDataTable As DataTable = ImportPeople.CreateCredentialSiteGroupsDataTable()

        ' The credential row is inserted before the person link and before any settings or group
        ' rows that use its ID.
        Using command As DbCommand = DAL.Common.GetNewCommand("InsertCredential", transaction.Connection)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, importCredential.ID))
            command.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.NVarChar, 50, importCredential.Number))
            command.Parameters.Add(CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, importCredential.HexNumber))
            ' A blank or whitespace-only EPlex number, like a blank Name below, is stored as
            ' DBNull rather than as an empty string.
            command.Parameters.Add(CreateParameterWithValue("@EPlexHexNumber", DbDataType.NVarChar, 50, If(Not String.IsNullOrWhiteSpace(importCredential.EPlexHexNumber), CObj(importCredential.EPlexHexNumber), DBNull.Value)))
            command.Parameters.Add(CreateParameterWithValue("@BestNumber", DbDataType.NVarChar, 50, importCredential.BestNumber))
            ' The PIN value is stored here, but the audit text below always records it as
            ' "Undisclosed".
            command.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.Int, 4, importCredential.PIN))
            ' The type is sent as its integer value, while the audit text records its enum name.
            command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, CType(importCredential.Type, Integer)))
            command.Parameters.Add(CreateParameterCheckValue("@Name", DbDataType.NVarChar, 50, If(String.IsNullOrWhiteSpace(importCredential.Name), DBNull.Value, CObj(importCredential.Name))))
            command.Parameters.Add(CreateParameterWithValue("@RegistrationKey", DbDataType.NVarChar, 50, DBNull.Value))
            command.Parameters.Add(CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, importCredential.IsActive))
            command.Parameters.Add(CreateParameterWithValue("@HasLockdownAccess", DbDataType.Bit, 1, importCredential.HasLockdownAccess))
            ' A credential without a card format gets a null CardFormat_ID.
            command.Parameters.Add(CreateParameterWithValue("@CardFormat_ID", DbDataType.UniqueIdentifier, 16, If(importCredential.CardFormat Is Nothing, DBNull.Value, CType(importCredential.CardFormat.ID, Object))))
            command.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            command.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, DateTime.UtcNow()))
            command.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, principalID))

            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

        ' The description always starts with the card number and always includes lockdown access,
        ' PIN and type. The Name appears only under Enhanced logging.
        sb.Append(String.Format("Card Number: {0}", importCredential.Number))
        If Not importCredential.IsActive Then
            sb.Append(String.Format("{0}Is Active: False", Environment.NewLine))
        End If
        sb.Append(String.Format("{0}Has Lockdown Access: {1}", Environment.NewLine, importCredential.HasLockdownAccess))
        If loggingType = LoggingLevel.Enhanced AndAlso Not String.IsNullOrEmpty(importCredential.Name) Then
            sb.Append(String.Format("{0}Description: {1}", Environment.NewLine, importCredential.Name))
        End If
        sb.Append(String.Format("{0}PIN: Undisclosed", Environment.NewLine))
        sb.Append(String.Format("{0}Type: {1}", Environment.NewLine, importCredential.Type))

        ImportPeople.InsertSystemTransactionRowToDataTable(importID, Nothing, DateTime.UtcNow(), 2, principalID, workStation, sb.ToString(), ObjectType.Credential.ToString(), importCredential.FullName, systemTransactionTable)
        ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Credential", importCredential.ID, 0, systemTransactionItemsTable)

        ' Links the credential to its parent person, stamped with the current UTC time.
        Using command As DbCommand = DAL.Common.GetNewCommand("InsertPersonCredentialsAndHistory", transaction.Connection)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, importCredential.Parent.ID))
            command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, importCredential.ID))
            command.Parameters.Add(CreateParameterWithValue("@Assigned", DbDataType.DateTime, 8, DateTime.UtcNow()))

            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

        importID = Guid.NewGuid()
        ' Assignment entry of type 5, with the credential at item position 0 and the person at
        ' position 1, the same layout as the person's per-site entries.
        ImportPeople.InsertSystemTransactionRowToDataTable(importID, Nothing, DateTime.UtcNow(), 5, principalID, workStation, String.Format("Credential {0} assigned to {1}", importCredential.FullName, importCredential.Parent.FullName), ObjectType.Credential.ToString(), importCredential.FullName, systemTransactionTable)
        ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Credential", importCredential.ID, 0, systemTransactionItemsTable)
        ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Person", importCredential.Parent.ID, 1, systemTransactionItemsTable)

        sb.Clear()
        If importCredential.IsTemporary Then
            sb.Append("Is Temporary: True")
            If importCredential.LimitedUses IsNot Nothing Then
                sb.Append("Limited Uses: " & importCredential.LimitedUses)
            End If
            If importCredential.ValidFrom IsNot Nothing AndAlso importCredential.ValidFrom IsNot Nothing Then
                sb.Append("Valid From: " & importCredential.ValidFrom)
                sb.Append("Valid To: " & importCredential.ValidTo)
            End If
        Else
            sb.Append("Is Temporary: False")
        End If

        ' Each site gets a settings row with the credential's temporary, use-limit, validity and
        ' toggle values copied unchanged, plus a site-scoped entry of type 3 with the credential
        ' at 0 and the site at 1.
        For Each site As Global.Valvivio.Site In importCredential.Sites
            ImportPeople.InsertCredentialSettingsBySiteRowToDataTable(importCredential.ID, site.ID, importCredential.IsTemporary, importCredential.LimitedUses, importCredential.OriginalLimitedUses, importCredential.ValidFrom, importCredential.ValidTo, importCredential.EnablePresent2DoorToggle, importCredential.DeadboltOverrideEnabled, credentialSettingsBySiteDataTable)

            importID = Guid.NewGuid()
            ImportPeople.InsertSystemTransactionRowToDataTable(importID, site.ID, DateTime.UtcNow(), 3, principalID, workStation, String.Format("Settings created for credential ({0}) in site ({1})", importCredential.FullName, site.Name), ObjectType.Credential.ToString(), importCredential.FullName, systemTransactionTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Credential", importCredential.ID, 0, systemTransactionItemsTable)
            ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Site", site.ID, 1, systemTransactionItemsTable)
        Next

        ' Sends the settings table only when the credential has at least one site.
        If importCredential.Sites.Count > 0 Then
            Save("InsertImportCredentialSettingsBySite", transaction, "@CredentialSettingsBySiteImportTable", credentialSettingsBySiteDataTable)
        End If

        ' Produces one audit entry per site group list. The credential item is at 0 and each group
        ' at positions 1 to n, counted by groupCounter. The transaction row is added after the
        ' loop because its description needs every group name; groups "A" and "B" in site "X" give
        ' "...in site (X) added to groups:", then "A" and "B" on new lines, then ";".
        For Each CredentialSiteGroupList As ImportCredentialSiteGroups In importCredential.CredentialSiteGroups
            importID = Guid.NewGuid()

            Dim sb2 As New StringBuilder()
            Dim groupCounter As Integer = 0
            ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Credential", importCredential.ID, 0, systemTransactionItemsTable)
            For Each group As Global.Valvivio.Group In CredentialSiteGroupList.AssignedGroups
                groupCounter += 1

                ' Each assigned group becomes a membership row that takes its site from the
                ' enclosing list entry.
                ImportPeople.InsertCredentialSiteGroupsRowToDataTable(importCredential.ID, CredentialSiteGroupList.Site.ID, group.ID, credentialSiteGroupsDataTable)
                sb2.Append(String.Format("{0}{1}", Environment.NewLine, group.Name))
                ImportPeople.InsertSystemTransactionItemRowToDataTable(importID, "Group", group.ID, groupCounter, systemTransactionItemsTable)
            Next

            ImportPeople.InsertSystemTransactionRowToDataTable(importID, CredentialSiteGroupList.Site.ID, DateTime.UtcNow(), 2, principalID, workStation, String.Format("Credential ({0}) in site ({1}) added to groups:{2};", importCredential.FullName, CredentialSiteGroupList.Site.Name, sb2.ToString()), ObjectType.Credential.ToString(), importCredential.FullName, systemTransactionTable)
        Next

        ' Sends the table when there is at least one list entry, even if those entries hold no
        ' groups.
        If importCredential.CredentialSiteGroups.Count > 0 Then
            Save("InsertImportCredentialSiteGroups", transaction, "@CredentialSiteGroupsImportTable", credentialSiteGroupsDataTable)
        End If

        ' The credential's audit rows are sent last, as in SavePerson: the transactions first,
        ' then the items.
        Save("InsertImportSystemTransaction", transaction, "@SystemTransactionImportTable", systemTransactionTable)
        Save("InsertImportSystemTransactionItems", transaction, "@SystemTransactionItemsImportTable", systemTransactionItemsTable)
    End Sub

    ''' <summary>
    ''' Sends one row per site ID in a single call. Duplicates are passed through unchanged, and an
    ''' empty list sends nothing.
    ''' </summary>
    Public Shared Sub ImportUpload(importSites As List(Of Global.Valvivio.Site), transaction As DbTransaction)
        Dim serverPackageTable As DataTable = ImportPeople.CreateServerPackageDataTable()

        For Each importSite As Global.Valvivio.Site In importSites
            ImportPeople.InsertServerPackageRowToDataTable(importSite.ID, serverPackageTable)
        Next

        If importSites.Count > 0 Then
            Save("InsertImportServerPackage", transaction, "@ServerPackageImportTable", serverPackageTable)
        End If
    End Sub

    ''' <summary>
    ''' Columns follow the enum order. Site_ID is the only column that the row helper fills with
    ''' DBNull, which it does for site-less entries.
    ''' </summary>
    Private Shared Function CreateSystemTransactionDataTable() As DataTable
        Dim systemTransactionDataTable As New DataTable()
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ID.ToString(), GetType(Guid))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Site_ID.ToString(), GetType(Guid))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.TransactionDate.ToString(), GetType(DateTime))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Type.ToString(), GetType(Integer))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ValvivioPrincipal_ID.ToString(), GetType(Guid))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.Workstation.ToString(), GetType(String))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.DescriptionFormat.ToString(), GetType(String))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ObjectType.ToString(), GetType(String))
        systemTransactionDataTable.Columns.Add(SystemTransactionColumnName.ObjectString.ToString(), GetType(String))
        Return systemTransactionDataTable
    End Function

    Private Shared Function CreateSystemTransactionItemsDataTable() As DataTable
        Dim systemTransactionItemsDataTable As New DataTable()
        systemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.SystemTransaction_ID.ToString(), GetType(Guid))
        systemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.Type.ToString(), GetType(String))
        systemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.ObjectID.ToString(), GetType(Guid))
        systemTransactionItemsDataTable.Columns.Add(SystemTransactionItemsColumnName.ListPosition.ToString(), GetType(Integer))
        Return systemTransactionItemsDataTable
    End Function

    Private Shared Function CreatePersonSettingsBySiteDataTable() As DataTable
        Dim personSettingsBySiteDataTable As New DataTable()
        personSettingsBySiteDataTable.Columns.Add(PersonSettingsBySiteColumnName.Person_ID.ToString(), GetType(Guid))
        personSettingsBySiteDataTable.Columns.Add(PersonSettingsBySiteColumnName.Site_ID.ToString(), GetType(Guid))
        Return personSettingsBySiteDataTable
    End Function

    Private Shared Function CreatePersonOptionalFieldDataTable() As DataTable
        Dim personOptionalFieldDataTable As New DataTable()
        personOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.ID.ToString(), GetType(Guid))
        personOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.Person_ID.ToString(), GetType(Guid))
        personOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.OptionalField_ID.ToString(), GetType(Guid))
        personOptionalFieldDataTable.Columns.Add(PersonOptionalFieldsColumnName.Value.ToString(), GetType(String))
        Return personOptionalFieldDataTable
    End Function

    Private Shared Function CreateCredentialSettingsBySiteDataTable() As DataTable
        Dim credentialSettingsBySiteDataTable As New DataTable()
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.Credential_ID.ToString(), GetType(Guid))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.Site_ID.ToString(), GetType(Guid))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.IsTemporary.ToString(), GetType(Boolean))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.LimitedUses.ToString(), GetType(Int32))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString(), GetType(Int32))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.ValidFrom.ToString(), GetType(DateTime))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.ValidTo.ToString(), GetType(DateTime))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.EnablePresent2DoorToggle.ToString(), GetType(Boolean))
        credentialSettingsBySiteDataTable.Columns.Add(CredentialSettingsBySiteColumnName.DeadboltOverrideEnabled.ToString(), GetType(Boolean))
        Return credentialSettingsBySiteDataTable
    End Function

    Private Shared Function CreateCredentialSiteGroupsDataTable() As DataTable
        Dim credentialSiteGroupsDataTable As New DataTable()
        credentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Credential_ID.ToString(), GetType(Guid))
        credentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Site_ID.ToString(), GetType(Guid))
        credentialSiteGroupsDataTable.Columns.Add(CredentialSiteGroupsColumnName.Group_ID.ToString(), GetType(Guid))
        Return credentialSiteGroupsDataTable
    End Function

    Private Shared Function CreateServerPackageDataTable() As DataTable
        Dim serverPackageDataTable As New DataTable()
        serverPackageDataTable.Columns.Add(ServerPackageColumnName.Site_ID.ToString(), GetType(Guid))
        Return serverPackageDataTable
    End Function

    ''' <summary>
    ''' Fills one audit row. Workstation, ObjectType and ObjectString are cut to 255 characters, so
    ''' a 300-character name keeps its first 255; DescriptionFormat is not cut. None of the three
    ''' cut strings may be Nothing, because Length is read directly.
    ''' </summary>
    Private Shared Sub InsertSystemTransactionRowToDataTable(ByVal ID As Guid, ByVal Site_ID As Guid?, ByVal TransactionDate As DateTime, ByVal Type As Integer, ByVal ValvivioPrincipal_ID As Guid, ByVal Workstation As String, ByVal DescriptionFormat As String, ByVal ObjectType As String, ByVal ObjectString As String, ByVal SystemTransactionDataTable As DataTable)
        Dim dataRow As DataRow = SystemTransactionDataTable.NewRow()
        dataRow(SystemTransactionColumnName.ID.ToString()) = ID

        If Site_ID.HasValue Then
            ' Boxing a Guid? that has a value yields the plain Guid, which the Guid-typed column
            ' accepts.
            dataRow(SystemTransactionColumnName.Site_ID.ToString()) = Site_ID
        Else
            dataRow(SystemTransactionColumnName.Site_ID.ToString()) = DBNull.Value
        End If

        dataRow(SystemTransactionColumnName.TransactionDate.ToString()) = TransactionDate
        dataRow(SystemTransactionColumnName.Type.ToString()) = Type
        dataRow(SystemTransactionColumnName.ValvivioPrincipal_ID.ToString()) = ValvivioPrincipal_ID
        dataRow(SystemTransactionColumnName.DescriptionFormat.ToString()) = DescriptionFormat

        If Workstation.Length > 255 Then
            dataRow(SystemTransactionColumnName.Workstation.ToString()) = Workstation.Substring(0, 255)
        Else
            dataRow(SystemTransactionColumnName.Workstation.ToString()) = Workstation
        End If

        If ObjectType.Length > 255 Then
            dataRow(SystemTransactionColumnName.ObjectType.ToString()) = ObjectType.Substring(0, 255)
        Else
            dataRow(SystemTransactionColumnName.ObjectType.ToString()) = ObjectType
        End If

        If ObjectString.Length > 255 Then
            dataRow(SystemTransactionColumnName.ObjectString.ToString()) = ObjectString.Substring(0, 255)
        Else
            dataRow(SystemTransactionColumnName.ObjectString.ToString()) = ObjectString
        End If

        SystemTransactionDataTable.Rows.Add(dataRow)
    End Sub

    ''' <summary>
    ''' Adds one link between an audit entry and an object. ListPosition sets the object's place in
    ''' the entry: 0 for the main object, then 1 and up for related ones. Type is cut to 255
    ''' characters.
    ''' </summary>
    Private Shared Sub InsertSystemTransactionItemRowToDataTable(ByVal SystemTransaction_ID As Guid, ByVal Type As String, ByVal ObjectID As Guid, ByVal ListPosition As Integer, ByVal SystemTransactionItemsDataTable As DataTable)
        Dim dataRow As DataRow = SystemTransactionItemsDataTable.NewRow()
        dataRow(SystemTransactionItemsColumnName.SystemTransaction_ID.ToString()) = SystemTransaction_ID
        If Type.Length > 255 Then
            dataRow(SystemTransactionItemsColumnName.Type.ToString()) = Type.Substring(0, 255)
        Else
            dataRow(SystemTransactionItemsColumnName.Type.ToString()) = Type
        End If
        dataRow(SystemTransactionItemsColumnName.ObjectID.ToString()) = ObjectID
        dataRow(SystemTransactionItemsColumnName.ListPosition.ToString()) = ListPosition
        SystemTransactionItemsDataTable.Rows.Add(dataRow)
    End Sub

    Private Shared Sub InsertPersonSettingsBySiteRowToDataTable(ByVal Person_ID As Guid, ByVal Site_ID As Guid, ByVal PersonSettingsBySiteDataTable As DataTable)
        Dim dataRow As DataRow = PersonSettingsBySiteDataTable.NewRow()
        dataRow(PersonSettingsBySiteColumnName.Person_ID.ToString()) = Person_ID
        dataRow(PersonSettingsBySiteColumnName.Site_ID.ToString()) = Site_ID
        PersonSettingsBySiteDataTable.Rows.Add(dataRow)
    End Sub

    ''' <summary>
    ''' Values are cut to 100 characters, so a 120-character value keeps its first 100.
    ''' </summary>
    Private Shared Sub InsertPersonOptionalFieldsRowToDataTable(ByVal ID As Guid, ByVal Person_ID As Guid, ByVal OptionalField_ID As Guid, ByVal Value As String, ByVal PersonOptionalFieldsDataTable As DataTable)
        Dim dataRow As DataRow = PersonOptionalFieldsDataTable.NewRow()
        dataRow(PersonOptionalFieldsColumnName.ID.ToString()) = ID
        dataRow(PersonOptionalFieldsColumnName.Person_ID.ToString()) = Person_ID
        dataRow(PersonOptionalFieldsColumnName.OptionalField_ID.ToString()) = OptionalField_ID
        If Value.Length > 100 Then
            dataRow(PersonOptionalFieldsColumnName.Value.ToString()) = Value.Substring(0, 100)
        Else
            dataRow(PersonOptionalFieldsColumnName.Value.ToString()) = Value
        End If
        PersonOptionalFieldsDataTable.Rows.Add(dataRow)
    End Sub

    ''' <summary>
    ''' Every nullable setting without a value is stored as DBNull: LimitedUses Nothing becomes
    ''' DBNull, while 5 is stored as 5. IsTemporary is always set.
    ''' </summary>
    Private Shared Sub InsertCredentialSettingsBySiteRowToDataTable(ByVal Credential_ID As Guid, ByVal Site_ID As Guid, ByVal IsTemporary As Boolean, ByVal LimitedUses As Integer?, ByVal OriginalLimitedUses As Integer?, ByVal ValidFrom As DateTime?, ByVal ValidTo As DateTime?, ByVal EnablePresent2DoorToggle As Boolean?, ByVal DeadboltOverrideEnabled As Boolean?, ByVal CredentialSettingsBySiteDataTable As DataTable)
        Dim dataRow As DataRow = CredentialSettingsBySiteDataTable.NewRow()
        dataRow(CredentialSettingsBySiteColumnName.Credential_ID.ToString()) = Credential_ID
        dataRow(CredentialSettingsBySiteColumnName.Site_ID.ToString()) = Site_ID
        dataRow(CredentialSettingsBySiteColumnName.IsTemporary.ToString()) = IsTemporary

        If LimitedUses.HasValue Then
            dataRow(CredentialSettingsBySiteColumnName.LimitedUses.ToString()) = LimitedUses
        Else
            dataRow(CredentialSettingsBySiteColumnName.LimitedUses.ToString()) = DBNull.Value
        End If

        If OriginalLimitedUses.HasValue Then
            dataRow(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString()) = OriginalLimitedUses
        Else
            dataRow(CredentialSettingsBySiteColumnName.OriginalLimitedUses.ToString()) = DBNull.Value
        End If

        If ValidFrom.HasValue Then
            dataRow(CredentialSettingsBySiteColumnName.ValidFrom.ToString()) = ValidFrom
        Else
            dataRow(CredentialSettingsBySiteColumnName.ValidFrom.ToString()) = DBNull.Value
        End If

        If ValidTo.HasValue Then
            dataRow(CredentialSettingsBySiteColumnName.ValidTo.ToString()) = ValidTo
        Else
            dataRow(CredentialSettingsBySiteColumnName.ValidTo.ToString()) = DBNull.Value
        End If

        ' Assigned by column name, so these two lines may come in any order relative to the enum.
        dataRow(CredentialSettingsBySiteColumnName.DeadboltOverrideEnabled.ToString()) = If(DeadboltOverrideEnabled.HasValue, CObj(DeadboltOverrideEnabled.Value), DBNull.Value)
        dataRow(CredentialSettingsBySiteColumnName.EnablePresent2DoorToggle.ToString()) = If(EnablePresent2DoorToggle.HasValue, CObj(EnablePresent2DoorToggle.Value), DBNull.Value)
        CredentialSettingsBySiteDataTable.Rows.Add(dataRow)
    End Sub

    Private Shared Sub InsertCredentialSiteGroupsRowToDataTable(ByVal Credential_ID As Guid, ByVal Site_ID As Guid, ByVal Group_ID As Guid, ByVal CredentialSiteGroupsDataTable As DataTable)
        Dim dataRow As DataRow = CredentialSiteGroupsDataTable.NewRow()
        dataRow(CredentialSiteGroupsColumnName.Credential_ID.ToString()) = Credential_ID
        dataRow(CredentialSiteGroupsColumnName.Site_ID.ToString()) = Site_ID
        dataRow(CredentialSiteGroupsColumnName.Group_ID.ToString()) = Group_ID
        CredentialSiteGroupsDataTable.Rows.Add(dataRow)
    End Sub

    Private Shared Sub InsertServerPackageRowToDataTable(ByVal Site_ID As Guid, ByVal ServerPackageDataTable As DataTable)
        Dim dataRow As DataRow = ServerPackageDataTable.NewRow()
        dataRow(ServerPackageColumnName.Site_ID.ToString()) = Site_ID
        ServerPackageDataTable.Rows.Add(dataRow)
    End Sub

    ''' <summary>
    ''' Sends a whole DataTable as one table-valued parameter to the named procedure. The parameter
    ''' name must match the procedure's. The command is created on the transaction's connection and
    ''' bound to that transaction, so its rows commit or roll back with everything else in the
    ''' import.
    ''' </summary>
    Private Shared Sub Save(SProcName As String, transaction As DbTransaction, tableParameterName As String, table As DataTable)
        Using command As DbCommand = DAL.Common.GetNewCommand(SProcName, transaction.Connection)
            command.CommandType = CommandType.StoredProcedure

            command.Parameters.Add(CreateParameterWithValue(tableParameterName, DbDataType.Table, table))

            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
End Namespace
