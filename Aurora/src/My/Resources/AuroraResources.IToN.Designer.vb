Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    Partial Public Class AuroraResources
        
        Public Shared ReadOnly Property IOCBDevices() As String
            Get
                Return ResourceManager.GetString("IOCBDevices", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBInNames() As String
            Get
                Return ResourceManager.GetString("IOCBInNames", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBInput() As String
            Get
                Return ResourceManager.GetString("IOCBInput", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property IOCBInputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IOCBInputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBInputs() As String
            Get
                Return ResourceManager.GetString("IOCBInputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBInputSchedules() As String
            Get
                Return ResourceManager.GetString("IOCBInputSchedules", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBInputStatus() As String
            Get
                Return ResourceManager.GetString("IOCBInputStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBNum() As String
            Get
                Return ResourceManager.GetString("IOCBNum", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBOutNames() As String
            Get
                Return ResourceManager.GetString("IOCBOutNames", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBOutput() As String
            Get
                Return ResourceManager.GetString("IOCBOutput", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property IOCBOutputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("IOCBOutputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBOutputs() As String
            Get
                Return ResourceManager.GetString("IOCBOutputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBOutputSchedules() As String
            Get
                Return ResourceManager.GetString("IOCBOutputSchedules", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBOutputStatus() As String
            Get
                Return ResourceManager.GetString("IOCBOutputStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBRules() As String
            Get
                Return ResourceManager.GetString("IOCBRules", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBs() As String
            Get
                Return ResourceManager.GetString("IOCBs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IOCBSetup() As String
            Get
                Return ResourceManager.GetString("IOCBSetup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IPAddress() As String
            Get
                Return ResourceManager.GetString("IPAddress", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsActive() As String
            Get
                Return ResourceManager.GetString("IsActive", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsRecurring() As String
            Get
                Return ResourceManager.GetString("IsRecurring", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsRegistered() As String
            Get
                Return ResourceManager.GetString("IsRegistered", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsRequired() As String
            Get
                Return ResourceManager.GetString("IsRequired", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsVisitorGroup() As String
            Get
                Return ResourceManager.GetString("IsVisitorGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsWebEnabled() As String
            Get
                Return ResourceManager.GetString("IsWebEnabled", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IsWireless() As String
            Get
                Return ResourceManager.GetString("IsWireless", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ItemDeleted() As String
            Get
                Return ResourceManager.GetString("ItemDeleted", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property January() As String
            Get
                Return ResourceManager.GetString("January", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property JoinOff() As String
            Get
                Return ResourceManager.GetString("JoinOff", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property JoinOn() As String
            Get
                Return ResourceManager.GetString("JoinOn", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property JoinStatus() As String
            Get
                Return ResourceManager.GetString("JoinStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property July() As String
            Get
                Return ResourceManager.GetString("July", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property June() As String
            Get
                Return ResourceManager.GetString("June", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SymelorIntegratedMode() As String
            Get
                Return ResourceManager.GetString("SymelorIntegratedMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SymelorMaxGroups() As String
            Get
                Return ResourceManager.GetString("SymelorMaxGroups", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KeepAspectRatio() As String
            Get
                Return ResourceManager.GetString("KeepAspectRatio", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KeepPackageHistory() As String
            Get
                Return ResourceManager.GetString("KeepPackageHistory", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KeypadReader() As String
            Get
                Return ResourceManager.GetString("KeypadReader", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValvivioAurora() As String
            Get
                Return ResourceManager.GetString("ValvivioAurora", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ValvivioAuroraEliteEditionLogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ValvivioAuroraEliteEditionLogo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValvivioAuroraReportViewer() As String
            Get
                Return ResourceManager.GetString("ValvivioAuroraReportViewer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ValvivioEnterpriseLogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ValvivioEnterpriseLogo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValvivioExtendedFormat() As String
            Get
                Return ResourceManager.GetString("ValvivioExtendedFormat", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValvivioIdentity() As String
            Get
                Return ResourceManager.GetString("ValvivioIdentity", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ValvivioLogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ValvivioLogo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property Kiosk() As String
            Get
                Return ResourceManager.GetString("Kiosk", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEBackupHost() As String
            Get
                Return ResourceManager.GetString("KONEBackupHost", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEBackupPort() As String
            Get
                Return ResourceManager.GetString("KONEBackupPort", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEGlobalMaskSetup() As String
            Get
                Return ResourceManager.GetString("KONEGlobalMaskSetup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEMask() As String
            Get
                Return ResourceManager.GetString("KONEMask", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEPrimaryHost() As String
            Get
                Return ResourceManager.GetString("KONEPrimaryHost", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KONEPrimaryPort() As String
            Get
                Return ResourceManager.GetString("KONEPrimaryPort", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Label() As String
            Get
                Return ResourceManager.GetString("Label", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Labels() As String
            Get
                Return ResourceManager.GetString("Labels", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Last() As String
            Get
                Return ResourceManager.GetString("Last", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastBackup() As String
            Get
                Return ResourceManager.GetString("LastBackup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastCommunicated() As String
            Get
                Return ResourceManager.GetString("LastCommunicated", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastLogIn() As String
            Get
                Return ResourceManager.GetString("LastLogIn", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastManualBackup() As String
            Get
                Return ResourceManager.GetString("LastManualBackup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastNumberOfDays() As String
            Get
                Return ResourceManager.GetString("LastNumberOfDays", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastPage() As String
            Get
                Return ResourceManager.GetString("LastPage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastPolled() As String
            Get
                Return ResourceManager.GetString("LastPolled", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastRefresh() As String
            Get
                Return ResourceManager.GetString("LastRefresh", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastRefreshed() As String
            Get
                Return ResourceManager.GetString("LastRefreshed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastSeen() As String
            Get
                Return ResourceManager.GetString("LastSeen", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastUpdate1() As String
            Get
                Return ResourceManager.GetString("LastUpdate1", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastUpdated() As String
            Get
                Return ResourceManager.GetString("LastUpdated", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastUpdatedBy() As String
            Get
                Return ResourceManager.GetString("LastUpdatedBy", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property leftAlign() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftAlign", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property Legacy() As String
            Get
                Return ResourceManager.GetString("Legacy", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Limited() As String
            Get
                Return ResourceManager.GetString("Limited", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LimitedNumberUses() As String
            Get
                Return ResourceManager.GetString("LimitedNumberUses", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LimitedToGroup() As String
            Get
                Return ResourceManager.GetString("LimitedToGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LimitedToGroupStartStop() As String
            Get
                Return ResourceManager.GetString("LimitedToGroupStartStop", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LimitedUses() As String
            Get
                Return ResourceManager.GetString("LimitedUses", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Line() As String
            Get
                Return ResourceManager.GetString("Line", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property LineImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LineImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineThicknessSizeDescription() As String
            Get
                Return ResourceManager.GetString("LineThicknessSizeDescription", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ListAllVisitors() As String
            Get
                Return ResourceManager.GetString("ListAllVisitors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ListeningPort() As String
            Get
                Return ResourceManager.GetString("ListeningPort", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadError() As String
            Get
                Return ResourceManager.GetString("LoadError", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Loading() As String
            Get
                Return ResourceManager.GetString("Loading", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadingPage() As String
            Get
                Return ResourceManager.GetString("LoadingPage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadOrCreateCard() As String
            Get
                Return ResourceManager.GetString("LoadOrCreateCard", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoadOrCreateMap() As String
            Get
                Return ResourceManager.GetString("LoadOrCreateMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Location() As String
            Get
                Return ResourceManager.GetString("Location", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Lock() As String
            Get
                Return ResourceManager.GetString("Lock", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockAll() As String
            Get
                Return ResourceManager.GetString("LockAll", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Lockdown() As String
            Get
                Return ResourceManager.GetString("Lockdown", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockdownDisableFailed() As String
            Get
                Return ResourceManager.GetString("LockdownDisableFailed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockdownEnableFailed() As String
            Get
                Return ResourceManager.GetString("LockdownEnableFailed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockdownFailed() As String
            Get
                Return ResourceManager.GetString("LockdownFailed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockdownReaderLEDEnabled() As String
            Get
                Return ResourceManager.GetString("LockdownReaderLEDEnabled", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockdownSetup() As String
            Get
                Return ResourceManager.GetString("LockdownSetup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Locker() As String
            Get
                Return ResourceManager.GetString("Locker", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockModel() As String
            Get
                Return ResourceManager.GetString("LockModel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LockToHub() As String
            Get
                Return ResourceManager.GetString("LockToHub", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoggingFilter() As String
            Get
                Return ResourceManager.GetString("LoggingFilter", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property LoggingFilterImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LoggingFilterImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoggingFilters() As String
            Get
                Return ResourceManager.GetString("LoggingFilters", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoggingLevel() As String
            Get
                Return ResourceManager.GetString("LoggingLevel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoginCredentials() As String
            Get
                Return ResourceManager.GetString("LoginCredentials", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property LoginImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("LoginImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property LoginInformation() As String
            Get
                Return ResourceManager.GetString("LoginInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LogOff() As String
            Get
                Return ResourceManager.GetString("LogOff", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LookBackDays() As String
            Get
                Return ResourceManager.GetString("LookBackDays", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LostRouters() As String
            Get
                Return ResourceManager.GetString("LostRouters", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LowBatteryStatusReport() As String
            Get
                Return ResourceManager.GetString("LowBatteryStatusReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LowBatteryStatusReportError() As String
            Get
                Return ResourceManager.GetString("LowBatteryStatusReportError", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MACAddress() As String
            Get
                Return ResourceManager.GetString("MACAddress", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MachineKey() As String
            Get
                Return ResourceManager.GetString("MachineKey", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MainPage() As String
            Get
                Return ResourceManager.GetString("MainPage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainPageBackground() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainPageBackground", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainPageBackground1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainPageBackground1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainWindowGlobe() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainWindowGlobe", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainWindowGlobeOrange() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainWindowGlobeOrange", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainWindowGlobeRed() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainWindowGlobeRed", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MainWindowGlobeYellow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MainWindowGlobeYellow", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManageGlobalCardTemplates() As String
            Get
                Return ResourceManager.GetString("ManageGlobalCardTemplates", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManageMasterHolidays() As String
            Get
                Return ResourceManager.GetString("ManageMasterHolidays", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManagerPIN() As String
            Get
                Return ResourceManager.GetString("ManagerPIN", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManageSystemUser() As String
            Get
                Return ResourceManager.GetString("ManageSystemUser", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManualDatabaseBackup() As String
            Get
                Return ResourceManager.GetString("ManualDatabaseBackup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ManualImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ManualImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManualPassageDuration() As String
            Get
                Return ResourceManager.GetString("ManualPassageDuration", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Manufacturer() As String
            Get
                Return ResourceManager.GetString("Manufacturer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ManufacturerCodes() As String
            Get
                Return ResourceManager.GetString("ManufacturerCodes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Map() As String
            Get
                Return ResourceManager.GetString("Map", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MapAction() As String
            Get
                Return ResourceManager.GetString("MapAction", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MapLink() As String
            Get
                Return ResourceManager.GetString("MapLink", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MapName() As String
            Get
                Return ResourceManager.GetString("MapName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MapProperties() As String
            Get
                Return ResourceManager.GetString("MapProperties", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Maps() As String
            Get
                Return ResourceManager.GetString("Maps", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MapTemplateName() As String
            Get
                Return ResourceManager.GetString("MapTemplateName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property March() As String
            Get
                Return ResourceManager.GetString("March", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Master() As String
            Get
                Return ResourceManager.GetString("Master", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MasterHoliday() As String
            Get
                Return ResourceManager.GetString("MasterHoliday", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MasterHolidays() As String
            Get
                Return ResourceManager.GetString("MasterHolidays", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MasterPanelSerial() As String
            Get
                Return ResourceManager.GetString("MasterPanelSerial", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MasterRange() As String
            Get
                Return ResourceManager.GetString("MasterRange", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MasterSerial() As String
            Get
                Return ResourceManager.GetString("MasterSerial", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MaxDisplayedEntries() As String
            Get
                Return ResourceManager.GetString("MaxDisplayedEntries", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MaxMemoryLocation() As String
            Get
                Return ResourceManager.GetString("MaxMemoryLocation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property May() As String
            Get
                Return ResourceManager.GetString("May", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MeasurementUnits() As String
            Get
                Return ResourceManager.GetString("MeasurementUnits", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MemLocHex() As String
            Get
                Return ResourceManager.GetString("MemLocHex", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MemoryBank() As String
            Get
                Return ResourceManager.GetString("MemoryBank", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MemoryLocation() As String
            Get
                Return ResourceManager.GetString("MemoryLocation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MemoryViewer() As String
            Get
                Return ResourceManager.GetString("MemoryViewer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MemoryViewerReport() As String
            Get
                Return ResourceManager.GetString("MemoryViewerReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property MenuImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property MiddleName() As String
            Get
                Return ResourceManager.GetString("MiddleName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Minutes() As String
            Get
                Return ResourceManager.GetString("Minutes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Mode() As String
            Get
                Return ResourceManager.GetString("Mode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Monday() As String
            Get
                Return ResourceManager.GetString("Monday", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MondayAbbr() As String
            Get
                Return ResourceManager.GetString("MondayAbbr", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveBack() As String
            Get
                Return ResourceManager.GetString("MoveBack", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveDown() As String
            Get
                Return ResourceManager.GetString("MoveDown", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveLeft() As String
            Get
                Return ResourceManager.GetString("MoveLeft", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveRight() As String
            Get
                Return ResourceManager.GetString("MoveRight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveUp() As String
            Get
                Return ResourceManager.GetString("MoveUp", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MultiSegment() As String
            Get
                Return ResourceManager.GetString("MultiSegment", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MultiSync() As String
            Get
                Return ResourceManager.GetString("MultiSync", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustRegisterFullSQL() As String
            Get
                Return ResourceManager.GetString("MustRegisterFullSQL", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSaveContactInfo() As String
            Get
                Return ResourceManager.GetString("MustSaveContactInfo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSelectAVisit() As String
            Get
                Return ResourceManager.GetString("MustSelectAVisit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustWorkWitAtLeastOneSite() As String
            Get
                Return ResourceManager.GetString("MustWorkWitAtLeastOneSite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustWorkWithLimitedSites() As String
            Get
                Return ResourceManager.GetString("MustWorkWithLimitedSites", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MuteAlarmReminder() As String
            Get
                Return ResourceManager.GetString("MuteAlarmReminder", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MuteAlarmTransaction() As String
            Get
                Return ResourceManager.GetString("MuteAlarmTransaction", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NameMissing() As String
            Get
                Return ResourceManager.GetString("NameMissing", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NavigationCancelledDBConnection() As String
            Get
                Return ResourceManager.GetString("NavigationCancelledDBConnection", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NavigationHistory() As String
            Get
                Return ResourceManager.GetString("NavigationHistory", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NetworkConnections() As String
            Get
                Return ResourceManager.GetString("NetworkConnections", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Never() As String
            Get
                Return ResourceManager.GetString("Never", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewandPending() As String
            Get
                Return ResourceManager.GetString("NewandPending", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewCardTemplate() As String
            Get
                Return ResourceManager.GetString("NewCardTemplate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewMap() As String
            Get
                Return ResourceManager.GetString("NewMap", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property NewMapImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NewMapImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewPassword() As String
            Get
                Return ResourceManager.GetString("NewPassword", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewPasswordRequired() As String
            Get
                Return ResourceManager.GetString("NewPasswordRequired", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewTimeBlocksWillMergeWithExisting() As String
            Get
                Return ResourceManager.GetString("NewTimeBlocksWillMergeWithExisting", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NextCredential() As String
            Get
                Return ResourceManager.GetString("NextCredential", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property NextImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NextImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property NextPage() As String
            Get
                Return ResourceManager.GetString("NextPage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoActiveMaps() As String
            Get
                Return ResourceManager.GetString("NoActiveMaps", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoACUsInSite() As String
            Get
                Return ResourceManager.GetString("NoACUsInSite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoBanks() As String
            Get
                Return ResourceManager.GetString("NoBanks", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCameraFound() As String
            Get
                Return ResourceManager.GetString("NoCameraFound", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCardTemplates() As String
            Get
                Return ResourceManager.GetString("NoCardTemplates", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCommonOptionalFields() As String
            Get
                Return ResourceManager.GetString("NoCommonOptionalFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoComms() As String
            Get
                Return ResourceManager.GetString("NoComms", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoContacts() As String
            Get
                Return ResourceManager.GetString("NoContacts", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCredentials() As String
            Get
                Return ResourceManager.GetString("NoCredentials", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCredentialsFoundWithinSelectedReportPeriod() As String
            Get
                Return ResourceManager.GetString("NoCredentialsFoundWithinSelectedReportPeriod", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCustomLogoFound() As String
            Get
                Return ResourceManager.GetString("NoCustomLogoFound", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoCustomNamedTransactions() As String
            Get
                Return ResourceManager.GetString("NoCustomNamedTransactions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoDevicesAndTransactions() As String
            Get
                Return ResourceManager.GetString("NoDevicesAndTransactions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoDisablingReason() As String
            Get
                Return ResourceManager.GetString("NoDisablingReason", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoDuplicatesAllowed() As String
            Get
                Return ResourceManager.GetString("NoDuplicatesAllowed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEditUserPermission() As String
            Get
                Return ResourceManager.GetString("NoEditUserPermission", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEmergencyContacts() As String
            Get
                Return ResourceManager.GetString("NoEmergencyContacts", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEndTimeTimeBlock() As String
            Get
                Return ResourceManager.GetString("NoEndTimeTimeBlock", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEPlexDoors() As String
            Get
                Return ResourceManager.GetString("NoEPlexDoors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEPlexDoorsInSite() As String
            Get
                Return ResourceManager.GetString("NoEPlexDoorsInSite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEPlexGroups() As String
            Get
                Return ResourceManager.GetString("NoEPlexGroups", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEscalationAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("NoEscalationAuxiliaryOutputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEscalations() As String
            Get
                Return ResourceManager.GetString("NoEscalations", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoEventActions() As String
            Get
                Return ResourceManager.GetString("NoEventActions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoGroups() As String
            Get
                Return ResourceManager.GetString("NoGroups", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoInternet() As String
            Get
                Return ResourceManager.GetString("NoInternet", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoInternetMsg() As String
            Get
                Return ResourceManager.GetString("NoInternetMsg", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoJumpersInDB() As String
            Get
                Return ResourceManager.GetString("NoJumpersInDB", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoLockdownAccess() As String
            Get
                Return ResourceManager.GetString("NoLockdownAccess", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoLockDownPermissions() As String
            Get
                Return ResourceManager.GetString("NoLockDownPermissions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoMapsToLinkTo() As String
            Get
                Return ResourceManager.GetString("NoMapsToLinkTo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoMasterHoliday() As String
            Get
                Return ResourceManager.GetString("NoMasterHoliday", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property nonDefault() As String
            Get
                Return ResourceManager.GetString("nonDefault", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoOptionalFields() As String
            Get
                Return ResourceManager.GetString("NoOptionalFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoPeopleToWatch() As String
            Get
                Return ResourceManager.GetString("NoPeopleToWatch", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoPersonToPrint() As String
            Get
                Return ResourceManager.GetString("NoPersonToPrint", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoReaders() As String
            Get
                Return ResourceManager.GetString("NoReaders", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoRecordsFound() As String
            Get
                Return ResourceManager.GetString("NoRecordsFound", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NormalAlarms() As String
            Get
                Return ResourceManager.GetString("NormalAlarms", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NormalStatus() As String
            Get
                Return ResourceManager.GetString("NormalStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NormalStatusAll() As String
            Get
                Return ResourceManager.GetString("NormalStatusAll", resourceCulture)
            End Get
        End Property
        
    End Class
End Namespace
