Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Partial Public Class AuroraResources

        '''<summary>
        '''  Looks up a localized string similar to Selected items will appear in the report..
        '''</summary>
        Public Shared ReadOnly Property SelectedItemsWillAppearInReport() As String
            Get
                Return ResourceManager.GetString("SelectedItemsWillAppearInReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SelectImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SelectImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select None.
        '''</summary>
        Public Shared ReadOnly Property SelectNone() As String
            Get
                Return ResourceManager.GetString("SelectNone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select or create import....
        '''</summary>
        Public Shared ReadOnly Property SelectOrCreateImport() As String
            Get
                Return ResourceManager.GetString("SelectOrCreateImport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select or create report.
        '''</summary>
        Public Shared ReadOnly Property SelectOrCreateReport() As String
            Get
                Return ResourceManager.GetString("SelectOrCreateReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select Principle.
        '''</summary>
        Public Shared ReadOnly Property SelectPrincipal() As String
            Get
                Return ResourceManager.GetString("SelectPrincipal", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select....
        '''</summary>
        Public Shared ReadOnly Property SelectPrompt() As String
            Get
                Return ResourceManager.GetString("SelectPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select report settings to update:.
        '''</summary>
        Public Shared ReadOnly Property SelectReportSettingsToUpdate() As String
            Get
                Return ResourceManager.GetString("SelectReportSettingsToUpdate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select sites to work in:.
        '''</summary>
        Public Shared ReadOnly Property SelectSitesToWorkIn() As String
            Get
                Return ResourceManager.GetString("SelectSitesToWorkIn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select transaction type(s).
        '''</summary>
        Public Shared ReadOnly Property SelectTransactionType() As String
            Get
                Return ResourceManager.GetString("SelectTransactionType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select view and edit permissions.
        '''</summary>
        Public Shared ReadOnly Property SelectViewAndEditPermissions() As String
            Get
                Return ResourceManager.GetString("SelectViewAndEditPermissions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Select view permissions.
        '''</summary>
        Public Shared ReadOnly Property SelectViewPermissions() As String
            Get
                Return ResourceManager.GetString("SelectViewPermissions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Send Email To All People.
        '''</summary>
        Public Shared ReadOnly Property SendAllPeople() As String
            Get
                Return ResourceManager.GetString("SendAllPeople", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Send Email.
        '''</summary>
        Public Shared ReadOnly Property SendEmail() As String
            Get
                Return ResourceManager.GetString("SendEmail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to September.
        '''</summary>
        Public Shared ReadOnly Property September() As String
            Get
                Return ResourceManager.GetString("September", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Serial.
        '''</summary>
        Public Shared ReadOnly Property Serial() As String
            Get
                Return ResourceManager.GetString("Serial", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Serial No..
        '''</summary>
        Public Shared ReadOnly Property SerialNo() As String
            Get
                Return ResourceManager.GetString("SerialNo", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Serial Number.
        '''</summary>
        Public Shared ReadOnly Property SerialNumber() As String
            Get
                Return ResourceManager.GetString("SerialNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Server.
        '''</summary>
        Public Shared ReadOnly Property Server() As String
            Get
                Return ResourceManager.GetString("Server", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Server IP Address:.
        '''</summary>
        Public Shared ReadOnly Property ServerIPAddress() As String
            Get
                Return ResourceManager.GetString("ServerIPAddress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Server Listening Port:.
        '''</summary>
        Public Shared ReadOnly Property ServerListeningPort() As String
            Get
                Return ResourceManager.GetString("ServerListeningPort", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Server Name:.
        '''</summary>
        Public Shared ReadOnly Property ServerName() As String
            Get
                Return ResourceManager.GetString("ServerName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Server Settings.
        '''</summary>
        Public Shared ReadOnly Property ServerSettings() As String
            Get
                Return ResourceManager.GetString("ServerSettings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Session no longer valid.
        '''</summary>
        Public Shared ReadOnly Property SessionNoLongerValid() As String
            Get
                Return ResourceManager.GetString("SessionNoLongerValid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Your session is no longer valid. An administrator may have updated your account.
        '''Please log out and log back in to continue..
        '''</summary>
        Public Shared ReadOnly Property SessionNoLongerValidPrompt() As String
            Get
                Return ResourceManager.GetString("SessionNoLongerValidPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set 1.
        '''</summary>
        Public Shared ReadOnly Property Set1() As String
            Get
                Return ResourceManager.GetString("Set1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set as Default.
        '''</summary>
        Public Shared ReadOnly Property SetAsDefault() As String
            Get
                Return ResourceManager.GetString("SetAsDefault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set Completed.
        '''</summary>
        Public Shared ReadOnly Property SetCompleted() As String
            Get
                Return ResourceManager.GetString("SetCompleted", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set On Hold.
        '''</summary>
        Public Shared ReadOnly Property SetOnHold() As String
            Get
                Return ResourceManager.GetString("SetOnHold", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set optional parameter(s)....
        '''</summary>
        Public Shared ReadOnly Property SetOptionalParameters() As String
            Get
                Return ResourceManager.GetString("SetOptionalParameters", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Set Sound....
        '''</summary>
        Public Shared ReadOnly Property SetSound() As String
            Get
                Return ResourceManager.GetString("SetSound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Settings.
        '''</summary>
        Public Shared ReadOnly Property Settings() As String
            Get
                Return ResourceManager.GetString("Settings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Shapes.
        '''</summary>
        Public Shared ReadOnly Property Shapes() As String
            Get
                Return ResourceManager.GetString("Shapes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ShortcutImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ShortcutImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Action Details.
        '''</summary>
        Public Shared ReadOnly Property ShowActionDetails() As String
            Get
                Return ResourceManager.GetString("ShowActionDetails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Expand Site View.
        '''</summary>
        Public Shared ReadOnly Property ShowAdvancedView() As String
            Get
                Return ResourceManager.GetString("ShowAdvancedView", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Lite View.
        '''</summary>
        Public Shared ReadOnly Property ShowBasicView() As String
            Get
                Return ResourceManager.GetString("ShowBasicView", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Grid Description.
        '''</summary>
        Public Shared ReadOnly Property ShowGridDescription() As String
            Get
                Return ResourceManager.GetString("ShowGridDescription", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Hidden Widgets.
        '''</summary>
        Public Shared ReadOnly Property ShowHiddenWidgets() As String
            Get
                Return ResourceManager.GetString("ShowHiddenWidgets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Inactive Groups.
        '''</summary>
        Public Shared ReadOnly Property ShowInactiveGroups() As String
            Get
                Return ResourceManager.GetString("ShowInactiveGroups", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Showing {0} Transactions.
        '''</summary>
        Public Shared ReadOnly Property ShowingTransactions() As String
            Get
                Return ResourceManager.GetString("ShowingTransactions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Map.
        '''</summary>
        Public Shared ReadOnly Property ShowMap() As String
            Get
                Return ResourceManager.GetString("ShowMap", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Photos.
        '''</summary>
        Public Shared ReadOnly Property ShowPhotos() As String
            Get
                Return ResourceManager.GetString("ShowPhotos", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Photos When Searching.
        '''</summary>
        Public Shared ReadOnly Property ShowPhotosWhenSearching() As String
            Get
                Return ResourceManager.GetString("ShowPhotosWhenSearching", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show PIN.
        '''</summary>
        Public Shared ReadOnly Property ShowPin() As String
            Get
                Return ResourceManager.GetString("ShowPin", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Readers Access Control Unit.
        '''</summary>
        Public Shared ReadOnly Property ShowReadersAccessControlUnit() As String
            Get
                Return ResourceManager.GetString("ShowReadersAccessControlUnit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Show Video.
        '''</summary>
        Public Shared ReadOnly Property ShowVideo() As String
            Get
                Return ResourceManager.GetString("ShowVideo", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Shunt.
        '''</summary>
        Public Shared ReadOnly Property Shunt() As String
            Get
                Return ResourceManager.GetString("Shunt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Shunt Door Contact Only.
        '''</summary>
        Public Shared ReadOnly Property ShuntDoorContactOnly() As String
            Get
                Return ResourceManager.GetString("ShuntDoorContactOnly", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ShuntImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ShuntImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sides.
        '''</summary>
        Public Shared ReadOnly Property Sides() As String
            Get
                Return ResourceManager.GetString("Sides", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SignalGoodImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalGoodImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Signal Strength.
        '''</summary>
        Public Shared ReadOnly Property SignalStrength() As String
            Get
                Return ResourceManager.GetString("SignalStrength", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SignalUnacceptableImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalUnacceptableImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SignalVeryGoodImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SignalVeryGoodImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sign in to sites.
        '''</summary>
        Public Shared ReadOnly Property SignInToSites() As String
            Get
                Return ResourceManager.GetString("SignInToSites", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sign out of sites.
        '''</summary>
        Public Shared ReadOnly Property SignOutOfSites() As String
            Get
                Return ResourceManager.GetString("SignOutOfSites", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Single Visit.
        '''</summary>
        Public Shared ReadOnly Property SingleVisit() As String
            Get
                Return ResourceManager.GetString("SingleVisit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Single Visit Report.
        '''</summary>
        Public Shared ReadOnly Property SingleVisitReport() As String
            Get
                Return ResourceManager.GetString("SingleVisitReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site.
        '''</summary>
        Public Shared ReadOnly Property Site() As String
            Get
                Return ResourceManager.GetString("Site", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Assignment.
        '''</summary>
        Public Shared ReadOnly Property SiteAssignment() As String
            Get
                Return ResourceManager.GetString("SiteAssignment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sites Assignment Error.
        '''</summary>
        Public Shared ReadOnly Property SiteAssignmentError() As String
            Get
                Return ResourceManager.GetString("SiteAssignmentError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Contract Info.
        '''</summary>
        Public Shared ReadOnly Property SiteContractInfo() As String
            Get
                Return ResourceManager.GetString("SiteContractInfo", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Description.
        '''</summary>
        Public Shared ReadOnly Property SiteDescription() As String
            Get
                Return ResourceManager.GetString("SiteDescription", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Enrollment.
        '''</summary>
        Public Shared ReadOnly Property SiteEnrollment() As String
            Get
                Return ResourceManager.GetString("SiteEnrollment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sites has no intrusion areas.
        '''</summary>
        Public Shared ReadOnly Property SiteHasNoIntrusionAreas() As String
            Get
                Return ResourceManager.GetString("SiteHasNoIntrusionAreas", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site has no intrusion partitions.
        '''</summary>
        Public Shared ReadOnly Property SiteHasNoIntrusionPartitions() As String
            Get
                Return ResourceManager.GetString("SiteHasNoIntrusionPartitions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site has no people.
        '''</summary>
        Public Shared ReadOnly Property SiteHasNoPeople() As String
            Get
                Return ResourceManager.GetString("SiteHasNoPeople", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Holiday.
        '''</summary>
        Public Shared ReadOnly Property SiteHoliday() As String
            Get
                Return ResourceManager.GetString("SiteHoliday", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to There was a problem adding the holiday. No holidays were added or amended..
        '''</summary>
        Public Shared ReadOnly Property SiteHolidayGeneralAddError() As String
            Get
                Return ResourceManager.GetString("SiteHolidayGeneralAddError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Holidays.
        '''</summary>
        Public Shared ReadOnly Property SiteHolidays() As String
            Get
                Return ResourceManager.GetString("SiteHolidays", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Image.
        '''</summary>
        Public Shared ReadOnly Property SiteImage() As String
            Get
                Return ResourceManager.GetString("SiteImage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Information.
        '''</summary>
        Public Shared ReadOnly Property SiteInformation() As String
            Get
                Return ResourceManager.GetString("SiteInformation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Information Setup.
        '''</summary>
        Public Shared ReadOnly Property SiteInformationSetup() As String
            Get
                Return ResourceManager.GetString("SiteInformationSetup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Name.
        '''</summary>
        Public Shared ReadOnly Property SiteName() As String
            Get
                Return ResourceManager.GetString("SiteName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Notes.
        '''</summary>
        Public Shared ReadOnly Property SiteNotes() As String
            Get
                Return ResourceManager.GetString("SiteNotes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Optional Field Labels.
        '''</summary>
        Public Shared ReadOnly Property SiteOptionalFieldLabels() As String
            Get
                Return ResourceManager.GetString("SiteOptionalFieldLabels", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Optional Field Placeholders.
        '''</summary>
        Public Shared ReadOnly Property SiteOptionalFieldPlaceholders() As String
            Get
                Return ResourceManager.GetString("SiteOptionalFieldPlaceholders", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Optional Fields.
        '''</summary>
        Public Shared ReadOnly Property SiteOptionalFields() As String
            Get
                Return ResourceManager.GetString("SiteOptionalFields", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Optional Fields Export Columns.
        '''</summary>
        Public Shared ReadOnly Property SiteOptionalFieldsExportColumns() As String
            Get
                Return ResourceManager.GetString("SiteOptionalFieldsExportColumns", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Property.
        '''</summary>
        Public Shared ReadOnly Property SiteProperty() As String
            Get
                Return ResourceManager.GetString("SiteProperty", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sites.
        '''</summary>
        Public Shared ReadOnly Property Sites() As String
            Get
                Return ResourceManager.GetString("Sites", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Search: {0}.
        '''</summary>
        Public Shared ReadOnly Property SiteSearch() As String
            Get
                Return ResourceManager.GetString("SiteSearch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SiteSearchPage() As String
            Get
                Return ResourceManager.GetString("SiteSearchPage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Setup.
        '''</summary>
        Public Shared ReadOnly Property SiteSetup() As String
            Get
                Return ResourceManager.GetString("SiteSetup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site Setup Report.
        '''</summary>
        Public Shared ReadOnly Property SiteSetupReport() As String
            Get
                Return ResourceManager.GetString("SiteSetupReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SitesImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SitesImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Your user can access 1 site. To view more than one site, upgrade licence..
        '''</summary>
        Public Shared ReadOnly Property SitesLimitedTo1ICU() As String
            Get
                Return ResourceManager.GetString("SitesLimitedTo1ICU", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Site(s) selected: .
        '''</summary>
        Public Shared ReadOnly Property SitesSelected() As String
            Get
                Return ResourceManager.GetString("SitesSelected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Size.
        '''</summary>
        Public Shared ReadOnly Property Size() As String
            Get
                Return ResourceManager.GetString("Size", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to SMTP.
        '''</summary>
        Public Shared ReadOnly Property SMTP() As String
            Get
                Return ResourceManager.GetString("SMTP", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to SMTP Authentication.
        '''</summary>
        Public Shared ReadOnly Property SMTPAuthentication() As String
            Get
                Return ResourceManager.GetString("SMTPAuthentication", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to SMTP Settings:.
        '''</summary>
        Public Shared ReadOnly Property SMTPSettings() As String
            Get
                Return ResourceManager.GetString("SMTPSettings", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to SMTP Settings Test.
        '''</summary>
        Public Shared ReadOnly Property SMTPSettingsTest() As String
            Get
                Return ResourceManager.GetString("SMTPSettingsTest", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Snapshot.
        '''</summary>
        Public Shared ReadOnly Property Snapshot() As String
            Get
                Return ResourceManager.GetString("Snapshot", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Snap to Grid.
        '''</summary>
        Public Shared ReadOnly Property SnapToGrid() As String
            Get
                Return ResourceManager.GetString("SnapToGrid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Automatically align graphics to grid positions.
        '''</summary>
        Public Shared ReadOnly Property SnapToGridDescription() As String
            Get
                Return ResourceManager.GetString("SnapToGridDescription", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Software.
        '''</summary>
        Public Shared ReadOnly Property Software() As String
            Get
                Return ResourceManager.GetString("Software", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Software Connections.
        '''</summary>
        Public Shared ReadOnly Property SoftwareConnectionsWidget() As String
            Get
                Return ResourceManager.GetString("SoftwareConnectionsWidget", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SoftwareImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SoftwareImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Software Unregistered.
        '''</summary>
        Public Shared ReadOnly Property SoftwareIsUnregistered() As String
            Get
                Return ResourceManager.GetString("SoftwareIsUnregistered", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Aurora.
        '''</summary>
        Public Shared ReadOnly Property SoftwareName() As String
            Get
                Return ResourceManager.GetString("SoftwareName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Software Registration.
        '''</summary>
        Public Shared ReadOnly Property SoftwareRegistration() As String
            Get
                Return ResourceManager.GetString("SoftwareRegistration", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to You are currently using an unregistered version of .
        '''</summary>
        Public Shared ReadOnly Property SoftwareUnregistered() As String
            Get
                Return ResourceManager.GetString("SoftwareUnregistered", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SoftwareVersion() As String
            Get
                Return ResourceManager.GetString("SoftwareVersion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sort By.
        '''</summary>
        Public Shared ReadOnly Property SortBy() As String
            Get
                Return ResourceManager.GetString("SortBy", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sort by Credential.
        '''</summary>
        Public Shared ReadOnly Property SortByCredential() As String
            Get
                Return ResourceManager.GetString("SortByCredential", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sort By Surname.
        '''</summary>
        Public Shared ReadOnly Property SortBySurname() As String
            Get
                Return ResourceManager.GetString("SortBySurname", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sort Direction.
        '''</summary>
        Public Shared ReadOnly Property SortDirection() As String
            Get
                Return ResourceManager.GetString("SortDirection", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sound.
        '''</summary>
        Public Shared ReadOnly Property Sound() As String
            Get
                Return ResourceManager.GetString("Sound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sounds.
        '''</summary>
        Public Shared ReadOnly Property Sounds() As String
            Get
                Return ResourceManager.GetString("Sounds", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sound Setup.
        '''</summary>
        Public Shared ReadOnly Property SoundSetup() As String
            Get
                Return ResourceManager.GetString("SoundSetup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Source Front Credential.
        '''</summary>
        Public Shared ReadOnly Property SourceFront() As String
            Get
                Return ResourceManager.GetString("SourceFront", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Source Rear Credential.
        '''</summary>
        Public Shared ReadOnly Property SourceRear() As String
            Get
                Return ResourceManager.GetString("SourceRear", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Specific Mask.
        '''</summary>
        Public Shared ReadOnly Property SpecificMask() As String
            Get
                Return ResourceManager.GetString("SpecificMask", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Specified time overlaps with other sunitables on same day.
        '''</summary>
        Public Shared ReadOnly Property SpecifiedTimeOverlaps() As String
            Get
                Return ResourceManager.GetString("SpecifiedTimeOverlaps", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Square.
        '''</summary>
        Public Shared ReadOnly Property Square() As String
            Get
                Return ResourceManager.GetString("Square", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property SquareImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SquareImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Standard.
        '''</summary>
        Public Shared ReadOnly Property Standard() As String
            Get
                Return ResourceManager.GetString("Standard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Standard Colors.
        '''</summary>
        Public Shared ReadOnly Property StandardColors() As String
            Get
                Return ResourceManager.GetString("StandardColors", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Standard Licenses.
        '''</summary>
        Public Shared ReadOnly Property StandardLicenses() As String
            Get
                Return ResourceManager.GetString("StandardLicenses", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property Stared() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Stared", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Start.
        '''</summary>
        Public Shared ReadOnly Property Start() As String
            Get
                Return ResourceManager.GetString("Start", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Start Camera.
        '''</summary>
        Public Shared ReadOnly Property StartCamera() As String
            Get
                Return ResourceManager.GetString("StartCamera", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Start Immediately.
        '''</summary>
        Public Shared ReadOnly Property StartImmediately() As String
            Get
                Return ResourceManager.GetString("StartImmediately", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Starting date is.
        '''</summary>
        Public Shared ReadOnly Property StartingDate() As String
            Get
                Return ResourceManager.GetString("StartingDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Start Time.
        '''</summary>
        Public Shared ReadOnly Property StartTime() As String
            Get
                Return ResourceManager.GetString("StartTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to State.
        '''</summary>
        Public Shared ReadOnly Property State() As String
            Get
                Return ResourceManager.GetString("State", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status.
        '''</summary>
        Public Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusAuxiliaryOutput() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusAuxiliaryOutput", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Dock.
        '''</summary>
        Public Shared ReadOnly Property StatusDock() As String
            Get
                Return ResourceManager.GetString("StatusDock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusDoor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusDoor", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusEPlexDoor() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusEPlexDoor", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusInput() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusInput", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusIOCBInput() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusIOCBInput", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusIOCBOutput() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusIOCBOutput", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status of All Devices.
        '''</summary>
        Public Shared ReadOnly Property StatusofAllDevices() As String
            Get
                Return ResourceManager.GetString("StatusofAllDevices", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status of All Locks.
        '''</summary>
        Public Shared ReadOnly Property StatusofAllLocks() As String
            Get
                Return ResourceManager.GetString("StatusofAllLocks", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status of All Routers.
        '''</summary>
        Public Shared ReadOnly Property StatusofAllRouters() As String
            Get
                Return ResourceManager.GetString("StatusofAllRouters", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status of Gateway.
        '''</summary>
        Public Shared ReadOnly Property StatusofGateway() As String
            Get
                Return ResourceManager.GetString("StatusofGateway", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StatusReader() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StatusReader", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Status (Widgets).
        '''</summary>
        Public Shared ReadOnly Property StatusWidgets() As String
            Get
                Return ResourceManager.GetString("StatusWidgets", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Stop.
        '''</summary>
        Public Shared ReadOnly Property Stop1() As String
            Get
                Return ResourceManager.GetString("Stop1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property StopImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("StopImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Unit of caculated speed.
        '''</summary>
        Public Shared ReadOnly Property StringPrompt() As String
            Get
                Return ResourceManager.GetString("StringPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Subnet Mask.
        '''</summary>
        Public Shared ReadOnly Property SubnetMask() As String
            Get
                Return ResourceManager.GetString("SubnetMask", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sunday.
        '''</summary>
        Public Shared ReadOnly Property Sunday() As String
            Get
                Return ResourceManager.GetString("Sunday", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Su.
        '''</summary>
        Public Shared ReadOnly Property SundayAbbr() As String
            Get
                Return ResourceManager.GetString("SundayAbbr", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supervised Inputs.
        '''</summary>
        Public Shared ReadOnly Property SupervisedInputs() As String
            Get
                Return ResourceManager.GetString("SupervisedInputs", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supervision Mode.
        '''</summary>
        Public Shared ReadOnly Property SupervisionMode() As String
            Get
                Return ResourceManager.GetString("SupervisionMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supervisor Range.
        '''</summary>
        Public Shared ReadOnly Property SupervisorRange() As String
            Get
                Return ResourceManager.GetString("SupervisorRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Avigilon Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedAvigilonVersions() As String
            Get
                Return ResourceManager.GetString("SupportedAvigilonVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Exaq Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedExaqVersions() As String
            Get
                Return ResourceManager.GetString("SupportedExaqVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Hikvision Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedHikvisionVersions() As String
            Get
                Return ResourceManager.GetString("SupportedHikvisionVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported i3 International Versions.
        '''</summary>
        Public Shared ReadOnly Property Supportedi3InternationalVersions() As String
            Get
                Return ResourceManager.GetString("Supportedi3InternationalVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Valvivio Spec Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedValvivioSpecVersions() As String
            Get
                Return ResourceManager.GetString("SupportedValvivioSpecVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported March Networks Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedMarchNetworksVersions() As String
            Get
                Return ResourceManager.GetString("SupportedMarchNetworksVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Milestone Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedMilestoneVersions() As String
            Get
                Return ResourceManager.GetString("SupportedMilestoneVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Onssi Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedONSSIVersions() As String
            Get
                Return ResourceManager.GetString("SupportedONSSIVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported OpenEye E Series Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedOpenEyeESeriesVersions() As String
            Get
                Return ResourceManager.GetString("SupportedOpenEyeESeriesVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported OpenEye OWS Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedOpenEyeOWSVersions() As String
            Get
                Return ResourceManager.GetString("SupportedOpenEyeOWSVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported OpenEye Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedOpenEyeVersions() As String
            Get
                Return ResourceManager.GetString("SupportedOpenEyeVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Salient Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedSalientVersions() As String
            Get
                Return ResourceManager.GetString("SupportedSalientVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Sound Files.
        '''</summary>
        Public Shared ReadOnly Property SupportedSoundFiles() As String
            Get
                Return ResourceManager.GetString("SupportedSoundFiles", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Toshiba E Series Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedToshibaESeriesVersions() As String
            Get
                Return ResourceManager.GetString("SupportedToshibaESeriesVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Toshiba Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedToshibaVersions() As String
            Get
                Return ResourceManager.GetString("SupportedToshibaVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Vivotek Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedVivotekVersions() As String
            Get
                Return ResourceManager.GetString("SupportedVivotekVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Supported Wavestore Versions.
        '''</summary>
        Public Shared ReadOnly Property SupportedWavestoreVersions() As String
            Get
                Return ResourceManager.GetString("SupportedWavestoreVersions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Surname.
        '''</summary>
        Public Shared ReadOnly Property Surname() As String
            Get
                Return ResourceManager.GetString("Surname", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Switch Language.
        '''</summary>
        Public Shared ReadOnly Property SwitchLanguage() As String
            Get
                Return ResourceManager.GetString("SwitchLanguage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sync.
        '''</summary>
        Public Shared ReadOnly Property Sync() As String
            Get
                Return ResourceManager.GetString("Sync", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sync All.
        '''</summary>
        Public Shared ReadOnly Property SyncAll() As String
            Get
                Return ResourceManager.GetString("SyncAll", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sync Clock.
        '''</summary>
        Public Shared ReadOnly Property SyncClock() As String
            Get
                Return ResourceManager.GetString("SyncClock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sync Group.
        '''</summary>
        Public Shared ReadOnly Property SyncGroup() As String
            Get
                Return ResourceManager.GetString("SyncGroup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Synchronize.
        '''</summary>
        Public Shared ReadOnly Property Synchronize() As String
            Get
                Return ResourceManager.GetString("Synchronize", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Sync Required.
        '''</summary>
        Public Shared ReadOnly Property SyncRequired() As String
            Get
                Return ResourceManager.GetString("SyncRequired", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to System Armed.
        '''</summary>
        Public Shared ReadOnly Property SystemArmed() As String
            Get
                Return ResourceManager.GetString("SystemArmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to System Log Entries.
        '''</summary>
        Public Shared ReadOnly Property SystemLogEntries() As String
            Get
                Return ResourceManager.GetString("SystemLogEntries", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to System Log Report.
        '''</summary>
        Public Shared ReadOnly Property SystemLogReport() As String
            Get
                Return ResourceManager.GetString("SystemLogReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to System User Information.
        '''</summary>
        Public Shared ReadOnly Property SystemUserInformation() As String
            Get
                Return ResourceManager.GetString("SystemUserInformation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Tamper Count.
        '''</summary>
        Public Shared ReadOnly Property TamperCount() As String
            Get
                Return ResourceManager.GetString("TamperCount", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Tamper Lockout.
        '''</summary>
        Public Shared ReadOnly Property TamperLockout() As String
            Get
                Return ResourceManager.GetString("TamperLockout", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Telephone Interface Floor Button Selection Time.
        '''</summary>
        Public Shared ReadOnly Property TelephoneInterfaceFloorButtonSelectionTime() As String
            Get
                Return ResourceManager.GetString("TelephoneInterfaceFloorButtonSelectionTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Template.
        '''</summary>
        Public Shared ReadOnly Property Template() As String
            Get
                Return ResourceManager.GetString("Template", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Template Missing.
        '''</summary>
        Public Shared ReadOnly Property TemplateMissing() As String
            Get
                Return ResourceManager.GetString("TemplateMissing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Temporary.
        '''</summary>
        Public Shared ReadOnly Property Temporary() As String
            Get
                Return ResourceManager.GetString("Temporary", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Temporary options.
        '''</summary>
        Public Shared ReadOnly Property TemporaryOptions() As String
            Get
                Return ResourceManager.GetString("TemporaryOptions", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Test Email Sent Successfully.
        '''</summary>
        Public Shared ReadOnly Property TestEmailSentSuccessfully() As String
            Get
                Return ResourceManager.GetString("TestEmailSentSuccessfully", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text.
        '''</summary>
        Public Shared ReadOnly Property Text() As String
            Get
                Return ResourceManager.GetString("Text", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Bottom.
        '''</summary>
        Public Shared ReadOnly Property TextBottom() As String
            Get
                Return ResourceManager.GetString("TextBottom", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Color.
        '''</summary>
        Public Shared ReadOnly Property TextColor() As String
            Get
                Return ResourceManager.GetString("TextColor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Horizontally Center.
        '''</summary>
        Public Shared ReadOnly Property TextHorizontalCentre() As String
            Get
                Return ResourceManager.GetString("TextHorizontalCentre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property TextImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TextImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Left.
        '''</summary>
        Public Shared ReadOnly Property TextLeft() As String
            Get
                Return ResourceManager.GetString("TextLeft", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Right.
        '''</summary>
        Public Shared ReadOnly Property TextRight() As String
            Get
                Return ResourceManager.GetString("TextRight", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Top.
        '''</summary>
        Public Shared ReadOnly Property TextTop() As String
            Get
                Return ResourceManager.GetString("TextTop", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Text Vertically Center.
        '''</summary>
        Public Shared ReadOnly Property TextVerticalCentre() As String
            Get
                Return ResourceManager.GetString("TextVerticalCentre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Theme Colours.
        '''</summary>
        Public Shared ReadOnly Property ThemeColors() As String
            Get
                Return ResourceManager.GetString("ThemeColors", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to There are.
        '''</summary>
        Public Shared ReadOnly Property ThereAre() As String
            Get
                Return ResourceManager.GetString("ThereAre", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to There are no holidays in the selected date range.
        '''</summary>
        Public Shared ReadOnly Property ThereAreNoHolidaysInSelectedDateRange() As String
            Get
                Return ResourceManager.GetString("ThereAreNoHolidaysInSelectedDateRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Third.
        '''</summary>
        Public Shared ReadOnly Property Third() As String
            Get
                Return ResourceManager.GetString("Third", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Three Minutes.
        '''</summary>
        Public Shared ReadOnly Property ThreeMinutes() As String
            Get
                Return ResourceManager.GetString("ThreeMinutes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Theshold Limit Number.
        '''</summary>
        Public Shared ReadOnly Property ThresholdLimitNumber() As String
            Get
                Return ResourceManager.GetString("ThresholdLimitNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Thursday.
        '''</summary>
        Public Shared ReadOnly Property Thursday() As String
            Get
                Return ResourceManager.GetString("Thursday", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Th.
        '''</summary>
        Public Shared ReadOnly Property ThursdayAbbr() As String
            Get
                Return ResourceManager.GetString("ThursdayAbbr", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to thyssenkruppHost.
        '''</summary>
        Public Shared ReadOnly Property thyssenkruppHost() As String
            Get
                Return ResourceManager.GetString("thyssenkruppHost", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property TimedImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("TimedImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Timed Unlock.
        '''</summary>
        Public Shared ReadOnly Property TimedUnlock() As String
            Get
                Return ResourceManager.GetString("TimedUnlock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Property has to be in seconds..
        '''</summary>
        Public Shared ReadOnly Property TimedUnlockError() As String
            Get
                Return ResourceManager.GetString("TimedUnlockError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time (hh:mm).
        '''</summary>
        Public Shared ReadOnly Property Timehhmm() As String
            Get
                Return ResourceManager.GetString("Timehhmm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Limited.
        '''</summary>
        Public Shared ReadOnly Property TimeLimited() As String
            Get
                Return ResourceManager.GetString("TimeLimited", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Timeout.
        '''</summary>
        Public Shared ReadOnly Property Timeout() As String
            Get
                Return ResourceManager.GetString("Timeout", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Timeout Minutes.
        '''</summary>
        Public Shared ReadOnly Property TimeoutMinutes() As String
            Get
                Return ResourceManager.GetString("TimeoutMinutes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Timeout Seconds.
        '''</summary>
        Public Shared ReadOnly Property TimeoutSeconds() As String
            Get
                Return ResourceManager.GetString("TimeoutSeconds", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Timer.
        '''</summary>
        Public Shared ReadOnly Property Timer() As String
            Get
                Return ResourceManager.GetString("Timer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone.
        '''</summary>
        Public Shared ReadOnly Property TimeZone() As String
            Get
                Return ResourceManager.GetString("TimeZone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone Assigned to.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneAssignedTo() As String
            Get
                Return ResourceManager.GetString("TimeZoneAssignedTo", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone Assignment.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneAssignment() As String
            Get
                Return ResourceManager.GetString("TimeZoneAssignment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone Details.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneDetails() As String
            Get
                Return ResourceManager.GetString("TimeZoneDetails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zones cannot overlap..
        '''</summary>
        Public Shared ReadOnly Property TimeZoneDraggingOverlap() As String
            Get
                Return ResourceManager.GetString("TimeZoneDraggingOverlap", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone Management.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneManagement() As String
            Get
                Return ResourceManager.GetString("TimeZoneManagement", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Time Zone Name.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneName() As String
            Get
                Return ResourceManager.GetString("TimeZoneName", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
