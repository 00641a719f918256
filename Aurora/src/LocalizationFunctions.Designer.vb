#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Valvivio.Enums
Imports System.Resources
Imports System.Threading
Imports Valvivio.ResourceTools

#End Region

#Region "Class Definition"

''' <summary>
''' Class containing localization functions.
''' </summary>
Public NotInheritable Class LocalizationFunctions

#Region "My Functions"

    <Telerik.Reporting.Expressions.Function(Description:="Returns localized string", Namespace:="My", Category:="My Functions")>
    Public Shared Function Localize(field As String) As String
        If String.IsNullOrWhiteSpace(field) Then Return String.Empty
        Dim localizedString As String = LocalizationExtension.GetResource(field, Nothing)
        Return If(localizedString IsNot Nothing, localizedString, field)
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns localized field name and field value", Namespace:="My", Category:="My Functions")>
    Public Shared Function Localize(fieldName As String, field As String) As String
        If String.IsNullOrWhiteSpace(field) Then Return String.Empty
        Return $"{GetResource(fieldName)}: {field}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns localized string with passed number", Namespace:="My", Category:="My Functions")>
    Public Shared Function LocalizeWithNumber(field As String, no As Object) As String
        If String.IsNullOrWhiteSpace(field) Then Return String.Empty
        If no Is Nothing Then Return $"{LocalizationExtension.GetResource(field, Nothing)}: 0"
        Return $"{LocalizationExtension.GetResource(field, Nothing)}: {no}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Aurora version", Namespace:="My", Category:="My Functions")>
    Public Shared Function AuroraVersion() As String
        Return String.Format(GetResource("Version"), FileAttributes.AssemblyVersion)
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns active or inactive", Namespace:="My", Category:="My Functions")>
    Public Shared Function ActiveInactive(field As Boolean) As String
        If field Then Return GetEnumResource("Active")
        Return GetEnumResource("Inactive")
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns active, inactive or an empty string", Namespace:="My", Category:="My Functions")>
    Public Shared Function ActiveInactiveNothing(field As Object) As String
        If field Is Nothing Then Return String.Empty
        If CType(field, Boolean) Then Return GetEnumResource("Active")
        Return GetEnumResource("Inactive")
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns AES Key Length", Namespace:="My", Category:="My Functions")>
    Public Shared Function AESKeyLength(field As Integer) As String
        Return GetEnumResource(CType(CType(field, Valvivio.Enums.AESKeyLength), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Anti pass-back mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function AntiPassbackMode(field As Object) As String
        Return GetEnumResource(CType(CType(field, Valvivio.Enums.AntiPassbackMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns formated date converted from UTC time", Namespace:="My", Category:="My Functions")>
    Public Shared Function ConvertDateFromUTC(field As Object) As String
        Dim result As String = String.Empty
        If field IsNot Nothing Then
            field = TimeZoneInfo.ConvertTimeFromUtc(CType(field, Date), TimeZoneInfo.FindSystemTimeZoneById(System.TimeZone.CurrentTimeZone.StandardName))
            result = Format(field, "dd-MM-yyyy HH:mm:ss")
        End If
        Return result
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns date converted from UTC time", Namespace:="My", Category:="My Functions")>
    Public Shared Function ConvertDateFromUTCDate(field As Object) As String
        If field Is Nothing Then Return Nothing
        Dim utcDate = DateTime.SpecifyKind(CType(field, Date), DateTimeKind.Utc)
        Return TimeZoneInfo.ConvertTimeFromUtc(utcDate, TimeZoneInfo.Local)
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns formated credential", Namespace:="My", Category:="My Functions")>
    Public Shared Function CredentialNumber(field As String) As String
        If field Is Nothing Then Return Nothing
        Return If(field.StartsWith("."), field.Substring(1), field)
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns credential type", Namespace:="My", Category:="My Functions")>
    Public Shared Function CredentialType(field As Integer) As String
        Return GetEnumResource(CType(CType(field, CredentialType), [Enum]))
    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns credential valid from and to date", Namespace:="My", Category:="My Functions")>
    Public Shared Function CredentialValid(ByVal validFrom As Object, validTo As Object) As String
        If (validFrom IsNot Nothing And validTo IsNot Nothing) Then
            Return $"{GetResource("Valid")}: {validFrom.ToString().Substring(0, validFrom.ToString().IndexOf(" "))} - {validTo.ToString().Substring(0, validTo.ToString().IndexOf(" "))}"
        End If
        Return String.Empty
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns credential limited number of uses", Namespace:="My", Category:="My Functions")>
    Public Shared Function CredentialLimited(ByVal limitedUses As Object, originalLimitedUses As Object) As String
        If (limitedUses IsNot Nothing And originalLimitedUses IsNot Nothing) Then
            Return $"{LocalizationExtension.GetResource("LimitedNumberUses", Nothing)} {limitedUses.ToString()} / {originalLimitedUses.ToString()}"
        End If
        Return String.Empty
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Person day total time used in cummulative hours report", Namespace:="My", Category:="My Functions")>
    Public Shared Function DayTotals(currentDate As Date, totalTime As String) As String
        Return $"{currentDate.ToShortDateString()}  {LocalizationExtension.GetResource("TotalTime", Nothing)}:   {totalTime}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Person total time used in cummulative hours report", Namespace:="My", Category:="My Functions")>
    Public Shared Function PersonTotalTime(personName As String, totalTime As String) As String
        Return $"{personName}  {LocalizationExtension.GetResource("TotalTime", Nothing)}:   {totalTime}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Check if user has image", Namespace:="My", Category:="My Functions")>
    Public Shared Function DefaultImage() As Object
        Dim componentResourceManager As New ComponentModel.ComponentResourceManager(GetType(PersonInformation))
        Return componentResourceManager.GetObject("DefaultImage")

    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns deleted on & by", Namespace:="My", Category:="My Functions")>
    Public Shared Function DeletedOn(field As Date, fieldBy As String) As String
        Return $"{LocalizationExtension.GetResource("DeletedOn", Nothing)}  {ConvertDateFromUTCDate(field)}  {LocalizationExtension.GetResource("By", Nothing)}  {fieldBy}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns reader direction: In, Out or Unknown", Namespace:="My", Category:="My Functions")>
    Public Shared Function Direction(field As Integer) As String
        Return If((field = 0 OrElse field = 1), GetEnumResource(CType(CType(field, Direction), [Enum])), GetEnumResource("Unknown"))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns reader direction: In, Out or Unknown", Namespace:="My", Category:="My Functions")>
    Public Shared Function DirectionInOutUnknown(field As Object) As String
        If field Is Nothing Then Return GetEnumResource("Unknown")
        Return If(field = 1, GetEnumResource("Out"), GetEnumResource("In1"))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns door operation mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function DoorOperationMode(field As Integer) As String
        Return GetEnumResource(CType(CType(field, Valvivio.Enums.DoorOperationMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns field value or Not Used", Namespace:="My", Category:="My Functions")>
    Public Shared Function FieldNotUsed(field As String) As String
        Return If(field Is Nothing, "-", field)
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns formated hours and minutes as hh:mm", Namespace:="My", Category:="My Functions")>
    Public Shared Function FormatTime(hour As Object, minute As Object) As String
        If hour Is Nothing Then Return String.Empty
        Return $"{CInt(hour).ToString("D2")}:{CInt(minute).ToString("D2")}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns active/inactive group count", Namespace:="My", Category:="My Functions")>
    Public Shared Function ActiveGroupCount(field As Boolean) As Object
        If field Then Return field
        Return Nothing
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns group's intrusion user number (if exists)", Namespace:="My", Category:="My Functions")>
    Public Shared Function GroupIntrusionUser(field As Object) As String
        If field Is Nothing Then Return String.Empty
        Return $"{GetEnumResource("User")} #{field.ToString()}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns holiday recurrence mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function HolidayRecurrenceMode(field As Integer) As String
        Return GetEnumResource(CType(CType(field, HolidayRecurrenceMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns holiday's time zone status", Namespace:="My", Category:="My Functions")>
    Public Shared Function HolidayStatus(field As Integer) As String
        Select Case field
            Case 0 : Return GetResource("On1")
            Case 1 : Return GetResource("Off")
            Case Else : Return GetResource("Unknown")
        End Select
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns holiday's time in format hh:mm", Namespace:="My", Category:="My Functions")>
    Public Shared Function HolidayTime(field As Object) As String
        Return If(field Is Nothing, New TimeSpan, CType(field, TimeSpan)).ToString("hh\:mm")
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns IOCB input operator", Namespace:="My", Category:="My Functions")>
    Public Shared Function InputOperator(field As Integer) As String
        Return If(field = 0, "-", GetEnumResource(CType(CType(field, InputOperator), [Enum])))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns input schedule mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function InputScheduleMode(field As Integer) As String
        Return GetEnumResource(CType(CType(field, Valvivio.Enums.InputTimeZoneMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns IOCB rule mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function IOCBRuleMode(field As Integer) As String
        Return If(field = 0, "-", GetEnumResource(CType(CType(field, IOCBRuleMode), [Enum])))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns last updated on & by", Namespace:="My", Category:="My Functions")>
    Public Shared Function LastUpdateOn(field As DateTime, fieldBy As String) As String
        Return $"{ConvertDateFromUTCDate(field)}  {LocalizationExtension.GetResource("By", Nothing)}  {fieldBy}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns last updated on & by without converting date", Namespace:="My", Category:="My Functions")>
    Public Shared Function LastUpdateOnNoDateConversion(field As DateTime, fieldBy As String) As String
        Return $"{field}  {LocalizationExtension.GetResource("By", Nothing)}  {fieldBy}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns No Access for N/A time zone", Namespace:="My", Category:="My Functions")>
    Public Shared Function NoAccessTimeZone(timeZoneName As String) As String
        If timeZoneName = "N/A" Then Return CType(LocalizationExtension.GetResource("NoAccess", Nothing), String)
        Return timeZoneName
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Not Assigned for N/A time zone", Namespace:="My", Category:="My Functions")>
    Public Shared Function NotAssigned(field As String) As String
        If field = "N/A" OrElse String.IsNullOrEmpty(field) Then Return CType(LocalizationExtension.GetResource("NotAssigned", Nothing), String)
        Return field
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns localized object type", Namespace:="My", Category:="My Functions")>
    Public Shared Function ObjectType(field As Object) As String
        Return If(field Is Nothing, String.Empty, GetResource(CType(field, String)))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns page number of pages", Namespace:="My", Category:="My Functions")>
    Public Shared Function ReportPages(pageNumber As Integer, numberOfPages As Integer) As String
        Return $"{pageNumber} {LocalizationExtension.GetResource("of1", Nothing)} {numberOfPages}"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns panel communication type", Namespace:="My", Category:="My Functions")>
    Public Shared Function PanelCommunicationType(field As Integer) As String
        Return GetEnumResource(CType(CType(field, PanelCommunicationType), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns panel type", Namespace:="My", Category:="My Functions")>
    Public Shared Function PanelType(field As Integer) As String
        Return GetEnumResource(CType(CType(field, PanelType), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns person comment", Namespace:="My", Category:="My Functions")>
    Public Shared Function PersonComment(field As Object) As String
        Dim result As String = String.Empty
        If field IsNot Nothing Then
            result = System.Text.Encoding.UTF8.GetString(CType(field, Byte()))
        End If

        Return result
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns group filter column for people information report", Namespace:="My", Category:="My Functions")>
    Public Shared Function PersonInformationGroupTableFilter(sender As Object, filterType As String) As String
        If sender.RawData Is Nothing Then Return String.Empty
        Select Case filterType
            Case "Site" : Return sender.RawData("SiteID").ToString()
            Case "Credential" : Return sender.RawData("CredentialID").ToString()
        End Select
        Return String.Empty
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns filter column for people information report", Namespace:="My", Category:="My Functions")>
    Public Shared Function PersonListCredentialTableFilter(sender As Object, filterType As String) As String
        If sender.RawData Is Nothing Then Return String.Empty
        Select Case filterType
            Case "Site" : Return sender.RawData("SiteID").ToString()
            Case "Person" : Return sender.RawData("PersonID").ToString()
        End Select
        Return String.Empty
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns present3 mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function Present3Mode(field As Integer) As String
        Return GetEnumResource(CType(CType(field, Present3Mode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns the recurrence mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function Recurrence(Optional hDay As Object = Nothing, Optional hWeek As Object = Nothing, Optional hMonth As Object = Nothing) As Object

        If hDay IsNot Nothing And hWeek IsNot Nothing And hMonth IsNot Nothing Then
            Dim day As Integer = CInt(hDay)
            Dim week As Integer = CInt(hWeek)
            Dim month As Integer = CInt(hMonth)
            Dim occurence As String = String.Empty
            Select Case week
                Case 1
                    occurence = LocalizationExtension.GetResource("First", Nothing)

                Case 2
                    occurence = LocalizationExtension.GetResource("Second", Nothing)

                Case 3
                    occurence = LocalizationExtension.GetResource("Third", Nothing)

                Case 4
                    occurence = LocalizationExtension.GetResource("Fourth", Nothing)

                Case 5
                    occurence = LocalizationExtension.GetResource("Last", Nothing)
            End Select

            Return $"{occurence} {Thread.CurrentThread.CurrentCulture.DateTimeFormat.GetDayName(CType(day, DayOfWeek))} {GetResource("In1")} {MonthName(month)}"
        End If

        Return Nothing
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns reader name with direction", Namespace:="My", Category:="My Functions")>
    Public Shared Function ReaderName(field As String, direction As Integer) As String
        Return $"{field} ({GetEnumResource(CType(CType(direction, Direction), [Enum]))})"
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns system transaction type", Namespace:="My", Category:="My Functions")>
    Public Shared Function SystemTransactionType(field As Integer) As String
        Return GetEnumResource(CType(CType(field, SystemTransactionType), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns time zone mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function TimeZoneMode(field As Integer) As String
        Return GetEnumResource(CType(CType(field, TimeZoneMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns user name", Namespace:="My", Category:="My Functions")>
    Public Shared Function UserName(identityName As String, identityType As Integer) As String
        If identityName Is Nothing Then Return String.Empty
        Dim idType As IdentityType = CType(identityType, IdentityType)
        If identityType = 1 Or identityType = 2 Then
            Dim value As Dictionary(Of System.Security.Principal.SecurityIdentifier, String)

            If identityType = 1 Then
                Dim machine As New Dictionary(Of System.Security.Principal.SecurityIdentifier, String)
                Try
                    Using context As New DirectoryServices.AccountManagement.PrincipalContext(DirectoryServices.AccountManagement.ContextType.Machine)
                        Using searcher As New DirectoryServices.AccountManagement.PrincipalSearcher(New DirectoryServices.AccountManagement.UserPrincipal(context))
                            For Each result As DirectoryServices.AccountManagement.Principal In searcher.FindAll()
                                machine.Add(result.Sid, $"{Environment.MachineName}\{result.SamAccountName}")
                            Next
                        End Using
                    End Using
                Catch ex As Exception
                End Try
                value = machine
            Else
                Dim domain As New Dictionary(Of System.Security.Principal.SecurityIdentifier, String)
                Try
                    Using context As New DirectoryServices.AccountManagement.PrincipalContext(DirectoryServices.AccountManagement.ContextType.Domain)
                        Using searcher As New DirectoryServices.AccountManagement.PrincipalSearcher(New DirectoryServices.AccountManagement.UserPrincipal(context))
                            For Each result As DirectoryServices.AccountManagement.Principal In searcher.FindAll()
                                domain.Add(result.Sid, result.DisplayName)
                            Next
                        End Using
                    End Using
                Catch ex As Exception
                End Try
                value = domain
            End If
            Dim sid As New System.Security.Principal.SecurityIdentifier(identityName)
            Dim name As String = String.Empty
            Return If(value.TryGetValue(sid, name), name, identityName)
        Else
            Return identityName
        End If
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns user type", Namespace:="My", Category:="My Functions")>
    Public Shared Function UserType(field As String) As String
        If field Is Nothing Then
            Return GetEnumResource("User")
        ElseIf field = "Administrator" OrElse field = "Master" Then
            Return GetEnumResource(field)
        Else
            Return GetEnumResource("Unknown")
        End If
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns visit status", Namespace:="My", Category:="My Functions")>
    Public Shared Function VisitStatus(field As Integer) As String
        Return GetEnumResource(CType(CType(field, VisitStatus), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Counts visits", Namespace:="My", Category:="My Functions")>
    Public Shared Function VisitCount(field As String) As Object
        Return field
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Yes or No", Namespace:="My", Category:="My Functions")>
    Public Shared Function YesNo(field As Boolean) As String
        Return If(field, GetResource("Yes"), GetResource("No"))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Yes or Nothing", Namespace:="My", Category:="My Functions")>
    Public Shared Function YesNothing(field As Boolean) As String
        Return If(field, GetResource("Yes"), String.Empty)
    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns True or False", Namespace:="My", Category:="My Functions")>
    Public Shared Function ADLicense() As Boolean
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.EnableADIntergration) Then
            Return True
        Else
            Return False
        End If

    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Site Reset Anti-Passback Time", Namespace:="My", Category:="My Functions")>
    Public Shared Function SiteResetAntiPassback(field As Object) As String

        Select Case field
            Case 0 : Return GetEnumResource("AM12")
            Case 1 : Return GetEnumResource("AM1")
            Case 2 : Return GetEnumResource("AM2")
            Case 3 : Return GetEnumResource("AM3")
            Case 4 : Return GetEnumResource("AM4")
            Case 5 : Return GetEnumResource("AM5")
            Case 6 : Return GetEnumResource("AM6")

            Case Else : Return GetEnumResource("NotSet")
        End Select

    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns lock model", Namespace:="My", Category:="My Functions")>
    Public Shared Function LockModel(field As Integer) As String

        Return GetEnumResource(CType(CType(field, EPlexLocks), [Enum]))

    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Best lock model", Namespace:="My", Category:="My Functions")>
    Public Shared Function BestLockModel(field As Integer) As String

        Return GetEnumResource(CType(CType(field, BESTLocks), [Enum]))

    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns Best chassis type", Namespace:="My", Category:="My Functions")>
    Public Shared Function BestChassisType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, BESTChassisType), [Enum]))

    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns type of schedule", Namespace:="My", Category:="My Functions")>
    Public Shared Function BestScheduleMode(field As Object) As String

        Return GetEnumResource(CType(CType(field, BestReaderScheduleModes), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns default door mode for the Best doors", Namespace:="My", Category:="My Functions")>
    Public Shared Function BestDefaultDoorMode(field As Object) As String

        Return GetEnumResource(CType(CType(field, BestReaderDefaultModes), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns door function Type", Namespace:="My", Category:="My Functions")>
    Public Shared Function EPlexDoorFunctionType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.FunctionType), [Enum]))
    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns type of schedule", Namespace:="My", Category:="My Functions")>
    Public Shared Function ScheduleType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.ScheduleTypes), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns type of passage mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function PassageModeType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.PassageMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns type of E-Plex time zone mode", Namespace:="My", Category:="My Functions")>
    Public Shared Function EPlexTimeZoneModeType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.EPlexTimeZoneMode), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns battery status type", Namespace:="My", Category:="My Functions")>
    Public Shared Function BatteryStatusType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.BatteryStatus), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns battery voltage or 0.0 if no voltage is available", Namespace:="My", Category:="My Functions")>
    Public Shared Function BatteryVoltage(field As Object) As String

        If field Is Nothing Then
            field = "0.00"
        Else
            If String.IsNullOrWhiteSpace(CType(field, String)) Then field = "0.00"
        End If
        Return $"{field}V"

    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns network status type", Namespace:="My", Category:="My Functions")>
    Public Shared Function NetworkStatusType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, NetworkStatus), [Enum]))
    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns signal strength type", Namespace:="My", Category:="My Functions")>
    Public Shared Function SignalStrengthType(field As Integer) As String

        Return GetEnumResource(CType(CType(field, Valvivio.Enums.SignalStrengthDecibels), [Enum]))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns if E-Plex Door Group exists in Aurora", Namespace:="My", Category:="My Functions")>
    Public Shared Function EPlexVisible() As Boolean

        Return If(ApplicationSettings.AppSettings IsNot Nothing, ApplicationSettings.AppSettings.EPlexVisible, False)
    End Function


    <Telerik.Reporting.Expressions.Function(Description:="Returns toggling of the time zone's in lockdown", Namespace:="My", Category:="My Functions")>
    Public Shared Function Toggle(field As Boolean) As String
        Return If(field, GetResource("On1"), GetResource("Off"))
    End Function

    <Telerik.Reporting.Expressions.Function(Description:="Returns custom person ID name and value", Namespace:="My", Category:="My Functions")>
    Public Shared Function CustomPersonIDValue(field As Object) As String
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso CType(ApplicationSettings.AppSettings.CustomPersonIdentifier, CustomUniqueIdentifier).IsEnabled Then
            Dim name As String = $"{CType(ApplicationSettings.AppSettings.CustomPersonIdentifier, CustomUniqueIdentifier).Name}: "
            If field Is Nothing Then
                Return name
            Else
                Return name & field
            End If
        End If
        Return Nothing
    End Function
#End Region


End Class

#End Region
