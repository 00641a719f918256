' Declares enumerations for package state and priority, object kinds, output transaction codes and
' output field kinds. Most members carry a LocalizedDescription attribute that pairs a key string
' with the EnumResource type, which keeps display text apart from the member name. PackagePriority
' and OutputModuleTypes.Unknown carry no such attribute. A member without an explicit value takes
' 0 if it is first and otherwise one more than the member before it, so its integer depends on its
' position. PackageStatus and OutputTransactions assign explicit, gapped values instead, so their
' numbers do not follow declaration order.
Namespace Enums

    ''' <summary>
    ''' The values are explicit and out of declaration order. Sorted by number the members run
    ''' NewPackage 1, Successful 10, Failed 20, Processing 30, so sorting or comparing statuses by
    ''' number does not follow the order listed here. No member has the value 0, so an uninitialized
    ''' PackageStatus field or variable holds a value with no name, and Enum.IsDefined returns False
    ''' for it.
    ''' </summary>
    Public Enum PackageStatus
        ''' <summary> Initial staus when package is created. </summary>
        <LocalizedDescription("NewPackage", GetType(My.Resources.EnumResource))> NewPackage = 1
        <LocalizedDescription("Failed", GetType(My.Resources.EnumResource))> Failed = 20
        ''' <summary>
        ''' Successful and Failed both sit between NewPackage and Processing by number, so a test
        ''' such as status &gt; NewPackage is true for Successful, Failed and Processing alike.
        ''' </summary>
        <LocalizedDescription("Successful", GetType(My.Resources.EnumResource))> Successful = 10
        <LocalizedDescription("Processing", GetType(My.Resources.EnumResource))> Processing = 30
    End Enum

    ''' <summary>
    ''' The implicit values are High 0, Normal 1 and Low 2. A lower number therefore means a higher
    ''' named priority, an ascending sort lists High first, and a default-initialized
    ''' PackagePriority is High rather than Normal. Unlike the other enums here, these members carry
    ''' no LocalizedDescription attribute.
    ''' </summary>
    Public Enum PackagePriority
        High
        Normal
        Low
    End Enum

    ''' <summary>
    ''' Every member takes an implicit value from its position, from ACU at 0 up to
    ''' AutoExportSchedule at 81. Inserting or removing a member anywhere but the end shifts the
    ''' integer of each member after it, so any code that stores or compares these values as numbers
    ''' would then read different members. All is an ordinary member at 74, not a sentinel at either
    ''' end, so it cannot serve as a bound for a range over the values.
    ''' </summary>
    Public Enum ObjectType
        <LocalizedDescription("ACU", GetType(My.Resources.EnumResource))> ACU
        <LocalizedDescription("ADAgent", GetType(My.Resources.EnumResource))> ADAgent
        <LocalizedDescription("Agent", GetType(My.Resources.EnumResource))> Agent
        <LocalizedDescription("AlarmWatch", GetType(My.Resources.EnumResource))> AlarmWatch
        <LocalizedDescription("AntiPassback", GetType(My.Resources.EnumResource))> AntiPassback
        <LocalizedDescription("ApplicationContact", GetType(My.Resources.EnumResource))> ApplicationContact
        <LocalizedDescription("AppSettings", GetType(My.Resources.EnumResource))> AppSettings
        <LocalizedDescription("AuxiliaryOutput", GetType(My.Resources.EnumResource))> AuxiliaryOutput
        <LocalizedDescription("Bank", GetType(My.Resources.EnumResource))> Bank
        <LocalizedDescription("BestDoor", GetType(My.Resources.EnumResource))> BestDoor
        <LocalizedDescription("BestDoorGroup", GetType(My.Resources.EnumResource))> BestDoorGroup
        <LocalizedDescription("BestGroupAccessLevel", GetType(My.Resources.EnumResource))> BestGroupAccessLevel
        <LocalizedDescription("Camera", GetType(My.Resources.EnumResource))> Camera
        <LocalizedDescription("CardFormat", GetType(My.Resources.EnumResource))> CardFormat
        <LocalizedDescription("CardTemplate", GetType(My.Resources.EnumResource))> CardTemplate
        <LocalizedDescription("CommandAction", GetType(My.Resources.EnumResource))> CommandAction
        <LocalizedDescription("Comms", GetType(My.Resources.EnumResource))> Comms
        <LocalizedDescription("CommunicationServer", GetType(My.Resources.EnumResource))> CommunicationServer
        <LocalizedDescription("Credential", GetType(My.Resources.EnumResource))> Credential
        <LocalizedDescription("CustomerContact", GetType(My.Resources.EnumResource))> CustomerContact
        <LocalizedDescription("CustomTransactionName", GetType(My.Resources.EnumResource))> CustomTransactionName
        <LocalizedDescription("Database", GetType(My.Resources.EnumResource))> Database
        <LocalizedDescription("DealerContact", GetType(My.Resources.EnumResource))> DealerContact
        <LocalizedDescription("DeviceTransaction", GetType(My.Resources.EnumResource))> DeviceTransaction
        <LocalizedDescription("Door", GetType(My.Resources.EnumResource))> Door
        <LocalizedDescription("DoorGroupAccessLevel", GetType(My.Resources.EnumResource))> DoorGroupAccessLevel
        ''' <summary>
        ''' The resource key differs from the member name here and for ValvivioImage, ICU and
        ''' PanelName. A key cannot be turned into a member name by matching text.
        ''' </summary>
        <LocalizedDescription("ElevatorACU", GetType(My.Resources.EnumResource))> ECU
        <LocalizedDescription("ElevatorGroupAccessLevel", GetType(My.Resources.EnumResource))> ElevatorGroupAccessLevel
        <LocalizedDescription("EmailAction", GetType(My.Resources.EnumResource))> EmailAction
        <LocalizedDescription("EPlexDoor", GetType(My.Resources.EnumResource))> EPlexDoor
        <LocalizedDescription("EPlexGroupAccessLevel", GetType(My.Resources.EnumResource))> EPlexGroupAccessLevel
        <LocalizedDescription("Escalation", GetType(My.Resources.EnumResource))> Escalation
        <LocalizedDescription("Floor", GetType(My.Resources.EnumResource))> Floor
        <LocalizedDescription("Group", GetType(My.Resources.EnumResource))> Group
        <LocalizedDescription("Image", GetType(My.Resources.EnumResource))> ValvivioImage
        <LocalizedDescription("Input", GetType(My.Resources.EnumResource))> Input
        <LocalizedDescription("Intrusion", GetType(My.Resources.EnumResource))> ICU
        <LocalizedDescription("IntrusionPartition", GetType(My.Resources.EnumResource))> IntrusionPartition
        <LocalizedDescription("IntrusionUser", GetType(My.Resources.EnumResource))> IntrusionUser
        <LocalizedDescription("IntrusionZone", GetType(My.Resources.EnumResource))> IntrusionZone
        <LocalizedDescription("IOCB", GetType(My.Resources.EnumResource))> IOCB
        <LocalizedDescription("IOCBRule", GetType(My.Resources.EnumResource))> IOCBRule
        <LocalizedDescription("License", GetType(My.Resources.EnumResource))> License
        <LocalizedDescription("Lockdown", GetType(My.Resources.EnumResource))> Lockdown
        <LocalizedDescription("LockdownDevice", GetType(My.Resources.EnumResource))> LockdownDevice
        <LocalizedDescription("LoggingFilter", GetType(My.Resources.EnumResource))> LoggingFilter
        <LocalizedDescription("LoggingReason", GetType(My.Resources.EnumResource))> LoggingReason
        <LocalizedDescription("LoggingSettings", GetType(My.Resources.EnumResource))> LoggingSettings
        <LocalizedDescription("Map", GetType(My.Resources.EnumResource))> Map
        <LocalizedDescription("MapAction", GetType(My.Resources.EnumResource))> MapAction
        <LocalizedDescription("MasterHoliday", GetType(My.Resources.EnumResource))> MasterHoliday
        <LocalizedDescription("OptionalField", GetType(My.Resources.EnumResource))> OptionalField
        <LocalizedDescription("Person", GetType(My.Resources.EnumResource))> Person
        <LocalizedDescription("PersonType", GetType(My.Resources.EnumResource))> PersonType
        <LocalizedDescription("Priority", GetType(My.Resources.EnumResource))> Priority
        <LocalizedDescription("Report", GetType(My.Resources.EnumResource))> Report
        <LocalizedDescription("Reader", GetType(My.Resources.EnumResource))> Reader
        <LocalizedDescription("ResponseInstruction", GetType(My.Resources.EnumResource))> ResponseInstruction
        <LocalizedDescription("TimeZone", GetType(My.Resources.EnumResource))> TimeZone
        <LocalizedDescription("TimeZoneSettingsBySite", GetType(My.Resources.EnumResource))> TimeZoneSettingsBySite
        <LocalizedDescription("Site", GetType(My.Resources.EnumResource))> Site
        <LocalizedDescription("SiteHoliday", GetType(My.Resources.EnumResource))> SiteHoliday
        <LocalizedDescription("SMTP", GetType(My.Resources.EnumResource))> SMTP
        <LocalizedDescription("Sound", GetType(My.Resources.EnumResource))> Sound
        <LocalizedDescription("SystemLog", GetType(My.Resources.EnumResource))> SystemLog
        <LocalizedDescription("Transactions", GetType(My.Resources.EnumResource))> Transactions
        <LocalizedDescription("TransactionSettings", GetType(My.Resources.EnumResource))> TransactionSettings
        ''' <summary>
        ''' ValvivioPrincipal and ValvivioIdentity share the display key "User". Both show the same
        ''' text, so that text cannot identify a single member.
        ''' </summary>
        <LocalizedDescription("User", GetType(My.Resources.EnumResource))> ValvivioPrincipal
        <LocalizedDescription("User", GetType(My.Resources.EnumResource))> ValvivioIdentity
        <LocalizedDescription("VideoAction", GetType(My.Resources.EnumResource))> VideoAction
        <LocalizedDescription("VideoDevice", GetType(My.Resources.EnumResource))> VideoDevice
        <LocalizedDescription("ViewFilter", GetType(My.Resources.EnumResource))> ViewFilter
        <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))> Visit
        ''' <summary>
        ''' The members from here on do not follow the alphabetical order of those above. Their
        ''' values, 73 to 81, still come from position, so a new member belongs after
        ''' AutoExportSchedule to keep every earlier value unchanged.
        ''' </summary>
        <LocalizedDescription("SoftwareRegistration", GetType(My.Resources.EnumResource))> SoftwareRegistration
        <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All
        <LocalizedDescription("AgentAction", GetType(My.Resources.EnumResource))> AgentAction
        <LocalizedDescription("DatabaseMaintenance", GetType(My.Resources.EnumResource))> DatabaseMaintenance
        <LocalizedDescription("Installer", GetType(My.Resources.EnumResource))> Installer
        <LocalizedDescription("PersonAccess", GetType(My.Resources.EnumResource))> PersonAccess
        <LocalizedDescription("Export", GetType(My.Resources.EnumResource))> Export
        <LocalizedDescription("Configuration", GetType(My.Resources.EnumResource))> Configuration
        <LocalizedDescription("AutoExportSchedule", GetType(My.Resources.EnumResource))> AutoExportSchedule
    End Enum

    ''' <summary>
    ''' The values are explicit and gapped: 6 and 7 for manual on and off, 18 and 19 for automatic
    ''' off and on. The on/off order is reversed between the two pairs, so On minus Off is -1 for
    ''' manual but +1 for automatic, and no single arithmetic rule maps a state to its opposite
    ''' across both pairs. Casting any other integer, such as 8, yields a value with no name.
    ''' </summary>
    Public Enum OutputTransactions
        <LocalizedDescription("AuxiliaryOutputOnManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnManual = 6
        <LocalizedDescription("AuxiliaryOutputOffManual", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffManual = 7
        <LocalizedDescription("AuxiliaryOutputOffAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOffAuto = 18
        <LocalizedDescription("AuxiliaryOutputOnAuto", GetType(My.Resources.EnumResource))> AuxiliaryOutputOnAuto = 19
    End Enum


    ''' <summary>
    ''' Unknown takes 0 and has no LocalizedDescription, so a default-initialized value is Unknown.
    ''' The described members run from TransactionType at 1 to Email at 17 in the order listed, and
    ''' inserting a member shifts the value of each one after it.
    ''' </summary>
    Public Enum OutputModuleTypes

        Unknown
        <LocalizedDescription("TransactionType", GetType(My.Resources.EnumResource))> TransactionType
        <LocalizedDescription("TimeStamp", GetType(My.Resources.EnumResource))> TimeStamp
        <LocalizedDescription("DeviceID", GetType(My.Resources.EnumResource))> DeviceID
        <LocalizedDescription("DeviceNumber", GetType(My.Resources.EnumResource))> DeviceNumber
        <LocalizedDescription("DeviceName", GetType(My.Resources.EnumResource))> DeviceName
        <LocalizedDescription("PanelID", GetType(My.Resources.EnumResource))> PanelID
        <LocalizedDescription("AccessControlUnitName", GetType(My.Resources.EnumResource))> PanelName
        <LocalizedDescription("SiteID", GetType(My.Resources.EnumResource))> SiteID
        <LocalizedDescription("SiteCustomID", GetType(My.Resources.EnumResource))> SiteCustomID
        <LocalizedDescription("SiteName", GetType(My.Resources.EnumResource))> SiteName
        <LocalizedDescription("CredentialID", GetType(My.Resources.EnumResource))> CredentialID
        <LocalizedDescription("CredentialNumber", GetType(My.Resources.EnumResource))> CredentialNumber
        <LocalizedDescription("PersonID", GetType(My.Resources.EnumResource))> PersonID
        <LocalizedDescription("PersonCustomID", GetType(My.Resources.EnumResource))> PersonCustomID
        <LocalizedDescription("GivenName", GetType(My.Resources.EnumResource))> GivenName
        <LocalizedDescription("Surname", GetType(My.Resources.EnumResource))> Surname
        ''' <summary>
        ''' Email is the highest value at 17, so a member added after it would take 18 and leave
        ''' every existing value unchanged.
        ''' </summary>
        <LocalizedDescription("Email", GetType(My.Resources.EnumResource))> Email

    End Enum

End Namespace
