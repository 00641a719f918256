' Wraps a remote access-control REST API. Read calls fetch availability, templates, profiles,
' objects, lifts and zones as DTOs, and write calls post, fetch or delete one person's access
' record keyed by the person's GUID. Each request builds its own handler restricted to TLS 1.2. It
' loads client certificates from the site settings through GetCertificates and attaches
' ServerCertificateCustomValidation before creating a client over the settings' API URL. Each call
' blocks on task results, so callers run synchronously. A person record is built either from a
' Person object or from a data row plus DAL queries, and SendAllPeople and
' UpdateOnGroupAccessTemplateChange drive the row path in bulk.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication
Imports Valvivio.Jalvaro
Imports Newtonsoft.Json
Imports Valvivio.Enums
Imports Valvivio.Jalvaro.Enums
Imports Valvivio.Jalvaro.DataTransferObjects
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Reflection

Namespace Jalvaro
''' <summary>
''' All members are Shared and no fields exist, so no state carries between calls; each method
''' receives the settings it needs and builds a fresh client.
''' </summary>
Public Class Endpoints

#Region " READ "

    ''' <summary>
    ''' GETs /availability/ and deserializes the body into one AvailabilityDTO. The five list
    ''' readers below repeat these steps with their own path and element type.
    ''' </summary>
    Friend Shared Function Availability(settings As JalvaroSettingsBySite) As AvailabilityDTO
        Dim handler As HttpClientHandler = New HttpClientHandler()
        ' Only TLS 1.2 is offered, so a server that cannot negotiate it fails the handshake and
        ' GetAsync throws.
        handler.SslProtocols = SslProtocols.Tls12
        ' If the certificate data cannot be imported, the collection is empty and the loop adds
        ' nothing.
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        ' Replaces the default server check with ServerCertificateCustomValidation for this
        ' handler only.
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        ' The single-argument HttpClient constructor disposes the handler with the client, so
        ' certificates and callback live only for this request.
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/availability/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                ' The read is awaited synchronously before Result is used, keeping the method
                ' blocking like the GetAsync call above.
                task.Wait()
                Return JsonConvert.DeserializeObject(Of AvailabilityDTO)(task.Result)
            Else
                ' Any non-success status, including 404, surfaces as a plain Exception whose
                ' message is the raw response body.
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same request pattern as Availability against /accessTemplate/. A JSON array becomes a list,
    ''' so an empty array gives an empty list, and a body of null gives Nothing.
    ''' </summary>
    Friend Shared Function AccessTemplate(settings As JalvaroSettingsBySite) As List(Of AccessTemplateDTO)
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/accessTemplate/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of List(Of AccessTemplateDTO))(task.Result)
            Else
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same request pattern against /accessProfile/, returning the array as a list of
    ''' AccessProfileDTO.
    ''' </summary>
    Friend Shared Function AccessProfile(settings As JalvaroSettingsBySite) As List(Of AccessProfileDTO)
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/accessProfile/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of List(Of AccessProfileDTO))(task.Result)
            Else
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same request pattern against /accessObject/, returning the array as a list of
    ''' AccessObjectDTO.
    ''' </summary>
    Friend Shared Function AccessObject(settings As JalvaroSettingsBySite) As List(Of AccessObjectDTO)
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/accessObject/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of List(Of AccessObjectDTO))(task.Result)
            Else
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same request pattern against /lift/, returning the array as a list of LiftDTO.
    ''' </summary>
    Friend Shared Function Lifts(settings As JalvaroSettingsBySite) As List(Of LiftDTO)
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/lift/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of List(Of LiftDTO))(task.Result)
            Else
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Same request pattern against /accessZone/, returning the array as a list of AccessZoneDTO.
    ''' </summary>
    Friend Shared Function AccessZone(settings As JalvaroSettingsBySite) As List(Of AccessZoneDTO)
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.GetAsync("/accessZone/").Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of List(Of AccessZoneDTO))(task.Result)
            Else
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

#End Region

#Region " CREATE/UPDATE ACCESS "


    ''' <summary>
    ''' Builds an AccessDTO from the in-memory Person and posts it to /access/ on the site's API. It
    ''' returns True only when the response status is a success. Identities are ordered as person
    ''' number, then optional email, then card numbers.
    ''' </summary>
    Friend Shared Function CreateUpdateAccess(person As Person, site As Site) As Boolean

        ' Enrollment is checked before the active test, so an unenrolled inactive person throws
        ' instead of being deleted.
        If person.EnrolledSites.FirstOrDefault(Function(s) s.Site.ID.Equals(site.ID)) = Nothing Then
            Throw New Exception(String.Format("Person isn't enrolled in site {0}", site.Name))
        End If
        ' An inactive person is removed from the vendor instead of being posted. The result of
        ' the delete is returned.
        If Not person.IsActive Then
            Return DeleteAccessUser(site.JalvaroSettings, person.ID)
        End If
        Dim accessDTO As AccessDTO = New AccessDTO()
        accessDTO.userData = New UserDataDTO() With {
            .firstName = person.GivenName,
            .familyName = person.Surname
        }
        ' The person GUID, uppercased, is the textId that GetAccessUser and DeleteAccessUser put
        ' in their path. For example, 3f2504e0-4f89-11d3-9a0c-0305e82c3301 is sent as
        ' 3F2504E0-4F89-11D3-9A0C-0305E82C3301, so later lookups address this record.
        accessDTO.identity = New List(Of IdentityDTO)()
        accessDTO.identity.Add(New IdentityDTO() With {
            .textId = person.ID.ToString().ToUpper(),
            .type = Jalvaro.Enums.IdentityType.Number
        })
        ' A blank or whitespace email adds no identity at all rather than an empty one.
        If Not String.IsNullOrWhiteSpace(person.Email) Then accessDTO.identity.Add(New IdentityDTO() With {
            .textId = person.Email,
            .type = Jalvaro.Enums.IdentityType.Email
        })
        ' One identity is added per active credential that has a site setting for this site with
        ' an assigned group that has a template. A credential reached through two such groups is
        ' added once, because Distinct is applied here as it is for templates.
        For Each c In person.Credentials.Where(Function(cr) cr.IsActive) _
            .SelectMany(Function(cred) cred.SettingsBySite.Where(Function(s) s.Site.ID.Equals(site.ID)), Function(cred, sbs) New With {.cred = cred, sbs}) _
            .SelectMany(Function(a) a.sbs.AssignedGroups.Where(Function(g) g.AccessTemplate IsNot Nothing), Function(a, group) a.cred) _
            .Distinct()
            ' Card types other than the two handled below keep their raw hex number as it is.
            Dim rawHexNumber As String = c.RawHexNumber
            If c.Type = CredentialType.Valvivio OrElse c.Type = CredentialType.ValvivioSmartMobile Then
                ' Valvivio and ValvivioSmartMobile cards are sent as "384" plus the last six hex
                ' digits of the raw number, left-padded with zeros to 16 characters. For example,
                ' "00AB12CD34" keeps "12CD34", becomes "38412CD34", and is sent as
                ' "000000038412CD34". A raw number shorter than six characters makes Substring
                ' throw. Other card types are sent unchanged.
                rawHexNumber = String.Format("384{0}", c.RawHexNumber.Substring(c.RawHexNumber.Length - 6, 6)).PadLeft(16, "0"c)
            End If
            ' Card identities fill id, not textId, and take their type from the site settings, so
            ' every card of a site shares one identity type.
            accessDTO.identity.Add(New IdentityDTO() With {
                .id = rawHexNumber,
                .type = site.JalvaroSettings.CredentialIdentity
            })
        Next
        ' Template names follow the same credential, site and group path as the cards,
        ' deduplicated by name. A person with no qualifying credential gets an empty list, which
        ' is still sent as [] because only null values are dropped.
        accessDTO.template = New List(Of String)()
        For Each t In person.Credentials.Where(Function(c) c.IsActive) _
            .SelectMany(Function(cred) cred.SettingsBySite.Where(Function(s) s.Site.ID.Equals(site.ID)), Function(cred, sbs) New With {.cred = cred, sbs}) _
            .SelectMany(Function(a) a.sbs.AssignedGroups.Where(Function(g) g.AccessTemplate IsNot Nothing), Function(a, group) group.AccessTemplate.Name) _
            .Distinct()
            accessDTO.template.Add(t)
        Next
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(site.JalvaroSettings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(site.JalvaroSettings.APIUrl)
            ' Ignoring nulls keeps each identity to the one field it sets, textId or id, with the
            ' other omitted. Indented formatting changes only whitespace in the body.
            Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(accessDTO, Formatting.Indented, New JsonSerializerSettings() With {
                .NullValueHandling = NullValueHandling.Ignore
            }), Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = client.PostAsync("/access/", content).Result
            ' On failure the person's name and the response body are logged together, separated by
            ' a newline.
            If Not response.IsSuccessStatusCode Then Call ErrorManagement.LogError(String.Format("{0}{1}{2}", person.Name, Environment.NewLine, response.Content.ReadAsStringAsync().Result))
            ' Failure is reported through the return value rather than an exception, unlike the
            ' read calls.
            Return response.IsSuccessStatusCode
        End Using
    End Function

    ''' <summary>
    ''' Fetches one access record by the person-number identity. The enum's EnumMember value fills
    ''' the identity segment, and the uppercased GUID fills the textId segment.
    ''' </summary>
    Friend Shared Function GetAccessUser(settings As JalvaroSettingsBySite, personID As Guid) As AccessDTO
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            ' For example, a GUID 3f2504e0-... yields "/access/<EnumMember value of
            ' Number>/textId/3F2504E0-.../".
            Dim response As HttpResponseMessage = client.GetAsync(String.Format("/access/{0}/textId/{1}/", GetEnumMemberAttrValue(GetType(Jalvaro.Enums.IdentityType), Jalvaro.Enums.IdentityType.Number), personID.ToString().ToUpper())).Result
            If response.IsSuccessStatusCode Then
                Dim task As Task(Of String) = response.Content.ReadAsStringAsync()
                task.Wait()
                Return JsonConvert.DeserializeObject(Of AccessDTO)(task.Result)
            Else
                ' A missing record arrives as a non-success status and therefore throws here,
                ' whereas DeleteAccessUser accepts 404.
                Throw New Exception(response.Content.ReadAsStringAsync().Result)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Deletes the record addressed by the same path that GetAccessUser reads.
    ''' </summary>
    Friend Shared Function DeleteAccessUser(settings As JalvaroSettingsBySite, personID As Guid) As Boolean
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim response As HttpResponseMessage = client.DeleteAsync(String.Format("/access/{0}/textId/{1}/", GetEnumMemberAttrValue(GetType(Jalvaro.Enums.IdentityType), Jalvaro.Enums.IdentityType.Number), personID.ToString().ToUpper())).Result
            ' A 404 means the record is already absent, so it is neither logged nor counted as a
            ' failure.
            If Not response.IsSuccessStatusCode AndAlso Not response.StatusCode = Net.HttpStatusCode.NotFound Then Call ErrorManagement.LogError(String.Format("{0}", response.Content.ReadAsStringAsync().Result))
            ' Returns True for success or 404. For example, deleting a person the API never held
            ' returns True.
            Return response.IsSuccessStatusCode OrElse response.StatusCode = Net.HttpStatusCode.NotFound
        End Using
    End Function

    ''' <summary>
    ''' Re-sends every person that the DAL query returns for the settings' parent, one at a time,
    ''' through CreateUpdateAccessByPersonRow.
    ''' </summary>
    Friend Shared Sub SendAllPeople(settings As JalvaroSettingsBySite)
        ' Without an API URL or a certificate the whole sync is skipped silently.
        If String.IsNullOrWhiteSpace(settings.APIUrl) OrElse settings.Certificate Is Nothing Then Return
        For Each row In DAL.Person.JalvaroPeopleInSite(settings.Parent).Rows
            ' Each row gets its own connection and transaction, so the DAL reads for one person
            ' never share a transaction with another.
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                connection.Open()
                Using transaction As DbTransaction = connection.BeginTransaction()
                    CreateUpdateAccessByPersonRow(settings, row, transaction)
                End Using
            End Using
        Next
    End Sub

#End Region

#Region " Access template table changes "

    ''' <summary>
    ''' Re-sends every person assigned to any of the given groups after their template changed,
    ''' using the caller's transaction for the DAL reads.
    ''' </summary>
    Friend Shared Sub UpdateOnGroupAccessTemplateChange(settings As JalvaroSettingsBySite, groups As List(Of Group), transaction As DbTransaction)
        ' Unlike SendAllPeople, this also tolerates settings being Nothing, which happens when a
        ' site has no such configuration.
        If settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.APIUrl) OrElse settings.Certificate Is Nothing Then Return
        ' Only group IDs reach the query, so the group objects need no other populated fields.
        For Each row In DAL.Person.JalvaroPeopleAssignedToChangedGroup(groups.Select(Function(g) g.ID).ToList(), transaction).Rows
            CreateUpdateAccessByPersonRow(settings, row, transaction)
        Next
    End Sub

    ''' <summary>
    ''' Row-based twin of CreateUpdateAccess. Fields come from the IsActive, ID, GivenName, Surname
    ''' and Email columns, and cards and templates come from DAL queries inside the given
    ''' transaction. Nothing is returned, so failures are visible only in the error log.
    ''' </summary>
    Friend Shared Sub CreateUpdateAccessByPersonRow(settings As JalvaroSettingsBySite, personRow As DataRow, transaction As DbTransaction)
        ' The delete result is discarded, so a failed delete for an inactive person is not
        ' reported to the caller.
        If Not personRow("IsActive") Then
            DeleteAccessUser(settings, personRow("ID"))
            Return
        End If
        Dim accessDTO As AccessDTO = New AccessDTO()
        accessDTO.userData = New UserDataDTO() With {
            .firstName = personRow("GivenName").ToString(),
            .familyName = personRow("Surname").ToString()
        }
        accessDTO.identity = New List(Of IdentityDTO)()
        accessDTO.identity.Add(New IdentityDTO() With {
            .textId = personRow("ID").ToString().ToUpper(),
            .type = Jalvaro.Enums.IdentityType.Number
        })
        ' IsDBNull is tested first so that a database null never reaches the string check.
        If Not IsDBNull(personRow("Email")) AndAlso Not String.IsNullOrWhiteSpace(personRow("Email")) Then accessDTO.identity.Add(New IdentityDTO() With {
            .textId = personRow("Email").ToString(),
            .type = Jalvaro.Enums.IdentityType.Email
        })
        ' settings.Parent is cast to Site, so settings passed here must belong to a Site or the
        ' cast throws.
        Dim credentials As DataTable = DAL.Credential.JalvaroPersonCredentialsInSite(personRow("ID"), CType(settings.Parent, Site).ID, transaction)
        For Each credential In credentials.Rows
            Dim rawHexNumber As String = credential("HexNumber")
            ' Applies the same "384" plus last six hex digits, padded to 16 characters, to the
            ' HexNumber column as CreateUpdateAccess does to RawHexNumber.
            If credential("Type") = CredentialType.Valvivio OrElse credential("Type") = CredentialType.ValvivioSmartMobile Then
                rawHexNumber = String.Format("384{0}", credential("HexNumber").Substring(credential("HexNumber").Length - 6, 6)).PadLeft(16, "0"c)
            End If
            accessDTO.identity.Add(New IdentityDTO() With {
                .id = rawHexNumber,
                .type = settings.CredentialIdentity
            })
        Next
        ' No Distinct is applied here, so template names are sent exactly as the query returns
        ' them.
        Dim templates As DataTable = DAL.JalvaroAccessTemplate.JalvaroPersonAccessTemplatesInSite(personRow("ID"), CType(settings.Parent, Site).ID, transaction)
        accessDTO.template = New List(Of String)()
        For Each template In templates.Rows
            accessDTO.template.Add(template("Name").ToString())
        Next
        Dim handler As HttpClientHandler = New HttpClientHandler()
        handler.SslProtocols = SslProtocols.Tls12
        Dim certificates As X509Certificate2Collection = GetCertificates(settings)
        For Each certificate As X509Certificate2 In certificates
            handler.ClientCertificates.Add(certificate)
        Next
        handler.ServerCertificateCustomValidationCallback = AddressOf ServerCertificateCustomValidation
        Using client As HttpClient = New HttpClient(handler)
            client.BaseAddress = New Uri(settings.APIUrl)
            Dim content As StringContent = New StringContent(JsonConvert.SerializeObject(accessDTO, Formatting.Indented, New JsonSerializerSettings() With {
                .NullValueHandling = NullValueHandling.Ignore
            }), Encoding.UTF8, "application/json")
            Dim response As HttpResponseMessage = client.PostAsync("/access/", content).Result
            ' The log entry joins first and family name with a space, then a newline and the
            ' response body.
            If Not response.IsSuccessStatusCode Then Call ErrorManagement.LogError(String.Format("{0} {1}{2}{3}", accessDTO.userData.firstName, accessDTO.userData.familyName, Environment.NewLine, response.Content.ReadAsStringAsync().Result))
        End Using
    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Accepts the server certificate only when the platform reports no SSL policy errors. A name
    ''' mismatch, an untrusted chain or a missing certificate each make the handshake fail.
    ''' </summary>
    Private Shared Function ServerCertificateCustomValidation(requestMessage As HttpRequestMessage, certificate As X509Certificate2, chain As X509Chain, sslErrors As Net.Security.SslPolicyErrors) As Boolean
        Return sslErrors = Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Returns the EnumMember attribute's Value for the named enum member, or an empty string when
    ''' the member has no such attribute.
    ''' </summary>
    Private Shared Function GetEnumMemberAttrValue(enumType As Type, enumVal As Object) As String
        Dim memInfo = enumType.GetMember(enumVal.ToString())
        ' GetMember is looked up by the value's name, so a value with no declared member gives an
        ' empty array and indexing it throws.
        Dim attr = memInfo(0).GetCustomAttributes(False).OfType(Of EnumMemberAttribute)().FirstOrDefault()
        If attr IsNot Nothing Then Return attr.Value
        Return String.Empty
    End Function

    ''' <summary>
    ''' If the certificate data cannot be imported, the import error is logged and the collection
    ''' comes back empty. The request is then sent with no client certificate.
    ''' </summary>
    Private Shared Function GetCertificates(settings As JalvaroSettingsBySite) As X509Certificate2Collection
        Dim certificates As X509Certificate2Collection = New X509Certificate2Collection()
        Try
            ' The certificate data is imported without a password or storage flags, so data that
            ' needs a password lands in the catch block.
            certificates.Import(settings.CertificateData)
        Catch ex As Exception
            Call ErrorManagement.LogError(ex.ToString())
        End Try
        Return certificates
    End Function

#End Region

End Class
End Namespace
