' Holds XML-serializable snapshots of a principal's preferences. The Friend constructors copy a
' live ValvivioPrincipalPreferences into strings, Guids, enums and flags that XmlSerializer can
' write, and the empty constructors let it rebuild the objects on read. Two snapshot shapes share
' the Preferences root element: a full one, and a remembered one that keeps only the preview
' optional fields. Each of those fields is stored as a field ID plus an optional site ID.
Imports System.Xml.Serialization

Namespace SerializerClasses
<XmlRoot("Preferences")>
Public Class SerializedValvivioPrincipalPreferences

	Public Property PreferredVideoDeviceType As String

	Public Property VideoDeviceUserName As String

	Public Property CardTemplateFrontID As String

	Public Property CardTemplateBackID As String

	Public Property VisitCardTemplateFrontID As String

	Public Property VisitCardTemplateBackID As String

	Public Property VideoDevicePassword As String

	Public Property HealthProblemSoundMuted As Boolean

	''' <summary>
	''' Each entry is written as a PreviewOptionalField element. The full snapshot's constructor
	''' leaves this list empty, and only the remembered snapshot fills it.
	''' </summary>
	<XmlArrayItem("PreviewOptionalField", Type:=GetType(SerializedPreviewOptionalField))>
	Public Property PreviewOptionalFields As New List(Of SerializedPreviewOptionalField)

	<XmlArrayItem("PreferredSites", Type:=GetType(Guid))>
	Public Property PreferredSites As New List(Of Guid)

	Public Property PreferredPersonType As Guid?

	Public Property PreferredCulture As String

	Public Property DefaultSearchCriteria As SearchCriteria

	''' <summary>
	''' XmlSerializer creates the object through New() before reading elements, so this True stays
	''' when the element is absent; EnrollCredentialToAllPersonsSites works the same way.
	''' </summary>
	Public Property NewPersonAddedToAllSites As Boolean = True

	Public Property UseAdvancedSearch As Boolean

	Public Property DefaultUsersSelectedOnCreateSite As Enums.CreateSiteDefaultSelectedUsers

	Public Property EnrollCredentialToAllPersonsSites As Boolean = True

	Public Property CorporateID As String

	Public Sub New()
		' Do Nothing
	End Sub

	Friend Sub New(sender As ValvivioPrincipalPreferences)
		' Stores the device type as its text, or Nothing when the preference is unset.
		PreferredVideoDeviceType = If(sender.PreferredVideoDeviceType?.ToString, Nothing)
		VideoDeviceUserName = sender.VideoDeviceUserName
		CardTemplateFrontID = sender.CardTemplateFrontID
		CardTemplateBackID = sender.CardTemplateBackID
		VisitCardTemplateFrontID = sender.VisitCardTemplateFrontID
		VisitCardTemplateBackID = sender.VisitCardTemplateBackID
		VideoDevicePassword = sender.VideoDevicePassword.ToUnsecureString
		HealthProblemSoundMuted = sender.HealthProblemsMuteAlarmSound

		' Only each site's ID is kept, one Guid per PreferredSites element.
		For Each site In sender.PreferredSites
			PreferredSites.Add(site.ID)
		Next

		PreferredCulture = sender.PreferredCulture.ToString
		' Assigns the same SearchCriteria instance, so the snapshot shares it with the live
		' preferences.
		DefaultSearchCriteria = sender.DefaultSearchCriteria
		NewPersonAddedToAllSites = sender.NewPersonAddedToAllSites
		UseAdvancedSearch = sender.UseAdvancedSearch
		DefaultUsersSelectedOnCreateSite = sender.DefaultUsersSelectedOnCreateSite
		EnrollCredentialToAllPersonsSites = sender.AutoEnrollCredToAllPersonsSites
		CorporateID = sender.CorporateID
		MultiSyncType = sender.MultiSyncType
		MultiSyncTimeout = sender.MultiSyncTimeout
		BypassPasswordResetRequirement = sender.BypassPasswordResetRequirement
		EnableManualPeopleSearch = sender.EnableManualPeopleSearch
	End Sub

	Public Property MultiSyncType As Enums.EPlexSyncTypes

	Public Property MultiSyncTimeout As Integer

	Public Property BypassPasswordResetRequirement As Boolean

	Public Property EnableManualPeopleSearch As Boolean
End Class

<XmlRoot("Preferences")>
Public Class SerializedValvivioPrincipalRememberedPreferences
	<XmlArrayItem("PreviewOptionalField", Type:=GetType(SerializedPreviewOptionalField))>
	Public Property PreviewOptionalFields As New List(Of SerializedPreviewOptionalField)

	Public Sub New()
		' Do Nothing
	End Sub

	Friend Sub New(sender As ValvivioPrincipalPreferences)
		For Each pOptionalField In sender.PreviewOptionalFields
			PreviewOptionalFields.Add(New SerializedPreviewOptionalField(pOptionalField))
		Next
	End Sub
End Class

Public Class SerializedPreviewOptionalField
	Public Property PreviewOptionalFieldID As Guid
	Public Property PreviewOptionalFieldSiteID As Guid?

	Public Sub New()
		' Do Nothing
	End Sub

	Friend Sub New(sender As PreviewOptionalField)
		PreviewOptionalFieldID = sender.OptionalField.ID

		' A site-less field keeps PreviewOptionalFieldSiteID as Nothing, so the XML tells it apart
		' from a site-bound entry for the same field.
		If sender.Site IsNot Nothing Then
			PreviewOptionalFieldSiteID = sender.Site.ID
		End If
	End Sub
End Class
End Namespace
