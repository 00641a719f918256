Imports System.Security
Imports System.Threading
Imports Valvivio.DAL
Imports Valvivio.DAL.Person
Imports Valvivio.Enums

Public Class CreateReport

    '*** CommunicationBusReport Begin***
    Public Shared Function CommunicationBus(ByRef notAllSitesAssigned As Boolean, ByRef panelsNo As Integer) As DataTable

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Hardware") Then Throw New SecurityException

        Return DAL.CreateReport.CommunicationBus(notAllSitesAssigned, panelsNo)

    End Function
    '*** CommunicationBusReport End***

    Public Shared Function CredentialActiveOrExpired(siteIDs As List(Of Guid), reportPeriod As Integer) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials")) Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        Return DAL.CreateReport.CredentialActiveOrExpired(siteIDs, reportPeriod, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function CredentialUnusedSince(siteIDs As List(Of Guid), reportPeriod As Integer, includePictures As Boolean) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials")) Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))
        If reportPeriod < 7 OrElse reportPeriod > 180 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReportPeriod"))

        Return DAL.CreateReport.CredentialUnusedSince(siteIDs, reportPeriod, includePictures, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function CumulativeHours(siteIDs As List(Of Guid), peopleIDs As List(Of Guid), readerIDs As List(Of Guid), startTime As DateTime, endTime As DateTime) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People")) Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))
        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPeople"))
        If readerIDs.Count < 2 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReaders"))
        If startTime > endTime Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        If peopleIDs.Count > 1000 Then
            Return DAL.CreateReport.CumulativeHours1000(siteIDs, peopleIDs, readerIDs, startTime, endTime,
                                                        ApplicationSettings.AppSettings.MiddleNameEnabled)
        Else
            Return DAL.CreateReport.CumulativeHours(siteIDs, peopleIDs, readerIDs, startTime, endTime,
                                                    ApplicationSettings.AppSettings.MiddleNameEnabled)
        End If
    End Function

    Public Shared Function DeletedPeople(peopleIDs As List(Of Guid)) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People")) Then Throw New SecurityException

        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPeople"))

        Return DAL.CreateReport.DeletedPeople(peopleIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function DoorAccessGrantedSummary(siteIDs As List(Of Guid), reportPeriod As Integer) As DataTable
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))
        If reportPeriod < 7 OrElse reportPeriod > 180 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReportPeriod"))

        Return DAL.CreateReport.DoorAccessGrantedSummary(siteIDs, reportPeriod)
    End Function

    Public Shared Function DoorInOutSummary(readerIDs As List(Of Guid), startTime As DateTime, endTime As DateTime) As DataTable
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If readerIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReaders"))
        If startTime > endTime Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        Return DAL.CreateReport.DoorInOutSummary(readerIDs, startTime, endTime)
    End Function

    Public Shared Function DoorAccessSummary(readerIDs As List(Of Guid), startTime As DateTime, endTime As DateTime) As DataTable
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If startTime > endTime Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        Return DAL.CreateReport.DoorAccessSummary(readerIDs, startTime, endTime)
    End Function


    Public Shared Function FirstUsage(readerID As Guid, ByRef startDate As Date, ByRef endDate As Date) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials")) Then Throw New SecurityException
        If startDate > endDate Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        Return DAL.CreateReport.FirstUsage(readerID, startDate, endDate)
    End Function

    Public Shared Function GroupAccess(siteID As Guid, groupIDs As List(Of Guid), allGroupsSelected As Boolean,
                                       includeReaders As Boolean,
                                       includeSchedule As Boolean,
                                       includePersonType As Boolean, includeOptionalField As Boolean,
                                       optionalFieldID As Guid, sortBySurname As Boolean, isExport As Boolean) As DataSet

        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups")) Then Throw New SecurityException

        If Not allGroupsSelected And groupIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectGroup"))
        If includeOptionalField And (optionalFieldID = Nothing OrElse optionalFieldID = Guid.Empty) Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectOptionalField"))

        Return DAL.CreateReport.GroupAccess(siteID, groupIDs, allGroupsSelected, includeReaders, includeSchedule, includePersonType, includeOptionalField, optionalFieldID, sortBySurname, isExport, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function GroupStatus(siteIDs As List(Of Guid), showInactiveGroups As Boolean, includeGraph As Boolean) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups")) Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        Return DAL.CreateReport.GroupStatus(siteIDs, showInactiveGroups, includeGraph)
    End Function

    Public Shared Function Holidays(siteID As Guid, includePastHolidays As Boolean, ByRef addLegend As String) As DataTable
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Holidays") Then Throw New SecurityException

        Return DAL.CreateReport.Holidays(siteID, includePastHolidays, addLegend)
    End Function

    Public Shared Function HolidayDetails(siteID As Guid, holidayIDs As List(Of Guid), includePastHolidays As Boolean, includeNASchedules As Boolean) As DataSet

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Holidays") Then Throw New SecurityException

        If holidayIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectHoliday"))

        Return DAL.CreateReport.HolidayDetails(siteID, holidayIDs, includePastHolidays, includeNASchedules)
    End Function

    Public Shared Function GetPeople(psc As PersonSearchCriteria) As List(Of Person)
        Return New List(Of Person)(PersonPool.GetPeople(psc))
    End Function

    Public Shared Function GetReportPeople(criteria As PersonSearchCriteria) As List(Of Person)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        Return GetPeople(criteria)
    End Function

    Public Shared Function GetDeletedPeople(psc As PersonSearchCriteria) As List(Of Person)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If psc.SelectedDates Then
            If psc.StartDate = Nothing OrElse psc.EndDate = Nothing Then Throw New ArgumentException(Utils.GetResource("PleaseEnterValidDates"))
            If psc.StartDate > psc.EndDate Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))
        End If

        Return New List(Of Person)(DAL.Person.GetDeletedPeopleForReport(psc))
    End Function

    Public Shared Function PeopleInformation(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid, includeOptionalFields As Boolean,
                                                                                                                includePictures As Boolean) As DataSet
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not (CreateReportPrincipal.IsInRole("CanRunReports") AndAlso CreateReportPrincipal.IsInRole("View-People")) Then Throw New SecurityException
        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPerson"))

        Return DAL.CreateReport.PeopleInformation(peopleIDs, noSite, siteID, CreateReportPrincipal, includeOptionalFields, includePictures, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function PeopleList(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid) As DataSet
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If Not (CreateReportPrincipal.IsInRole("CanRunReports") AndAlso CreateReportPrincipal.IsInRole("View-People")) Then Throw New SecurityException

        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPerson"))

        If peopleIDs.Count > 1000 Then
            Return DAL.CreateReport.PeopleList1000(peopleIDs, noSite, siteID, CreateReportPrincipal.ID, CreateReportPrincipal.SessionID, ApplicationSettings.AppSettings.MiddleNameEnabled)
        Else
            Return DAL.CreateReport.PeopleList(peopleIDs, noSite, siteID, CreateReportPrincipal.ID, CreateReportPrincipal.SessionID, ApplicationSettings.AppSettings.MiddleNameEnabled)
        End If


    End Function

    Public Shared Function PeopleList1000(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid) As DataSet
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not (CreateReportPrincipal.IsInRole("CanRunReports") AndAlso CreateReportPrincipal.IsInRole("View-People")) Then Throw New SecurityException
        Return DAL.CreateReport.PeopleList1000(peopleIDs, noSite, siteID, CreateReportPrincipal.ID, CreateReportPrincipal.SessionID, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function PeopleListForExport(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid) As DataTable
        Dim ds As DataSet = PeopleList(peopleIDs, noSite, siteID)
        Dim parentColumn(1) As DataColumn, childColumn(1) As DataColumn
        parentColumn(0) = ds.Tables("People").Columns("PersonID")
        parentColumn(1) = ds.Tables("People").Columns("SiteID")
        childColumn(0) = ds.Tables("Credentials").Columns("PersonID")
        childColumn(1) = ds.Tables("Credentials").Columns("SiteID")
        Dim dr As New DataRelation("PersonJoin", parentColumn, childColumn, False)
        ds.Relations.Add(dr)
        Dim dt As New DataTable("Person")
        dt.Columns.Add("Surname", GetType(String))
        dt.Columns.Add("GivenName", GetType(String))
        dt.Columns.Add("IsActive", GetType(Boolean))
        dt.Columns.Add("PersonType", GetType(String))
        dt.Columns.Add("CustomID", GetType(String))
        dt.Columns.Add("Site", GetType(String))
        dt.Columns.Add("Credential", GetType(String))
        dt.Columns.Add("CredentialIsActive", GetType(Boolean))
        dt.Columns.Add("CredentialType", GetType(String))
        dt.Columns.Add("CredentialDescription", GetType(String))
        dt.Columns.Add("ValidFrom", GetType(Date))
        dt.Columns.Add("ValidTo", GetType(Date))
        dt.Columns.Add("LimitedUses", GetType(Integer))
        dt.Columns.Add("OriginalLimitedUses", GetType(Integer))
        ds.Tables.Add(dt)
        For Each row As DataRow In ds.Tables("People").Rows
            Dim cs() As DataRow = row.GetChildRows("PersonJoin")
            If cs.Length > 0 Then
                For Each c As DataRow In cs
                    dt.Rows.Add({row.Item("Surname"),
                                 row.Item("GivenName"),
                                 row.Item("IsActive"),
                                 row.Item("PersonType"),
                                 row.Item("CustomID"),
                                 row.Item("SiteName"),
                                 c.Item("Number"),
                                 c.Item("IsActive"),
                                 Utils.GetEnumResource(DirectCast(c.Item("Type"), CredentialType)),
                                 c.Item("Name"),
                                 c.Item("ValidFrom"),
                                 c.Item("ValidTo"),
                                 c.Item("LimitedUses"),
                                 c.Item("OriginalLimitedUses")})
                Next
            Else
                dt.Rows.Add({row.Item("Surname"),
                             row.Item("GivenName"),
                             row.Item("IsActive"),
                             row.Item("PersonType"),
                             row.Item("CustomID"),
                             row.Item("SiteName"),
                             Nothing,
                             Nothing,
                             Nothing,
                             Nothing,
                             Nothing,
                             Nothing,
                             Nothing,
                             Nothing})
            End If
        Next
        Return dt
    End Function

    Public Shared Function PersonReaderAccess(personID As Guid, siteIDs As List(Of Guid),
                                                                 includeSheduleDetails As Boolean) As DataSet

        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-TimeZones") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups")) Then Throw New SecurityException

        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        Return DAL.CreateReport.PersonReaderAccess(personID, siteIDs, includeSheduleDetails, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function PeopleInOut(siteIDs As List(Of Guid), peopleIDs As List(Of Guid), fromDate As Date, toDate As Date,
                                       direction As Integer, includePersonType As Boolean, commonOptionalFieldIDs As List(Of Guid)) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials")) Then Throw New SecurityException
        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        Return DAL.CreateReport.PeopleInOut(siteIDs, peopleIDs, fromDate, toDate, direction, includePersonType, commonOptionalFieldIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function PeopleInOutStatus(siteIDs As List(Of Guid), lookbackTime As Date, psc As PersonSearchCriteria)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") Then Throw New SecurityException
        If siteIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        Return DAL.CreateReport.PeopleInOutStatus(siteIDs, lookbackTime, psc)
    End Function

    Public Shared Function ReaderAccess(siteID As Guid, siteName As String, readerIDs As List(Of Guid),
                                                              allReadersSelected As Boolean,
                                                              includeSchedules As Boolean, includeActiveGroups As Boolean,
                                                              includePeople As Boolean,
                                                              includePersonType As Boolean,
                                                              sortBySurname As Boolean,
                                                              isExport As Boolean) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-TimeZones") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups")) Then Throw New SecurityException

        If Not allReadersSelected And readerIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectReader"))

        Return DAL.CreateReport.ReaderAccess(siteID, siteName, readerIDs, allReadersSelected, includeSchedules,
                                             includeActiveGroups, includePeople, includePersonType, sortBySurname,
                                             isExport, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function SiteSetup(siteID As Guid, usersSelected As Boolean, panelsSelected As Boolean,
                                     doorsSelected As Boolean, readersSelected As Boolean, auxiliaryOutputsSelected As Boolean,
                                     inputsSelected As Boolean, iocbInputsSelected As Boolean, iocbOutputsSelected As Boolean,
                                     iocbRulesSelected As Boolean, globalIOsSelected As Boolean, banksSelected As Boolean,
                                     schedulesSelected As Boolean, doorSchedulesSelected As Boolean, readerSchedulesSelected As Boolean,
                                     auxiliaryOutputSchedulesSelected As Boolean, inputSchedulesSelected As Boolean, iocbInputSchedulesSelected As Boolean,
                                     iocbOutputSchedulesSelected As Boolean, floorSchedulesSelected As Boolean, groupsSelected As Boolean,
                                     doorGALsSelected As Boolean, elevatorGALsSelected As Boolean, present3Selected As Boolean,
                                     holidaysSelected As Boolean) As DataSet
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") OrElse Not ValvivioPrincipal.PrincipalIsInRole("CanRunReports") Then Throw New SecurityException

        Return DAL.CreateReport.SiteSetup(siteID, usersSelected, panelsSelected, doorsSelected, readersSelected, auxiliaryOutputsSelected,
                                          inputsSelected, iocbInputsSelected, iocbOutputsSelected, iocbRulesSelected, globalIOsSelected,
                                          banksSelected, schedulesSelected, doorSchedulesSelected, readerSchedulesSelected,
                                          auxiliaryOutputSchedulesSelected, inputSchedulesSelected, iocbInputSchedulesSelected,
                                          iocbOutputSchedulesSelected, floorSchedulesSelected, groupsSelected, doorGALsSelected, elevatorGALsSelected,
                                          present3Selected, holidaysSelected)
    End Function

    Public Shared Function SystemLog(siteIDs As List(Of Guid), includeSystemLogsAcrossSites As Boolean,
                                     searchByDateRange As Boolean,
                                     searchByUpdatedBy As Boolean, searchByWorkstation As Boolean,
                                     searchByTransactionType As Boolean, searchByObjectType As Boolean,
                                     searchByName As Boolean, searchByDetails As Boolean, maxNumber As Integer,
                                     Optional startTime As Date = Nothing, Optional endTime As Date = Nothing,
                                     Optional updatedByID As Guid = Nothing, Optional workstation As String = Nothing,
                                     Optional transactionType As Integer = -1, Optional objectType As ObjectType = -1,
                                     Optional name As String = Nothing, Optional details As String = Nothing) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator")) OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If siteIDs.Count = 0 AndAlso Not includeSystemLogsAcrossSites Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectSite"))

        If searchByDateRange Then
            If startTime = Nothing OrElse endTime = Nothing Then Throw New ArgumentException(Utils.GetResource("PleaseEnterValidDates"))
            If startTime > endTime Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))
        End If

        If searchByUpdatedBy Then
            If updatedByID = Nothing Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectUser"))
        End If

        If searchByWorkstation AndAlso workstation = Nothing Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectWorkstation"))

        If searchByTransactionType AndAlso transactionType < 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectAction"))
        If searchByObjectType AndAlso objectType < 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectType"))
        If maxNumber <= 0 OrElse maxNumber > 30000 Then Throw New ArgumentException(Utils.GetResource("PleaseCheckMaximumNumberOfSystemLogs"))

        Return DAL.CreateReport.SystemLog(siteIDs, includeSystemLogsAcrossSites,
                                          searchByDateRange, searchByUpdatedBy, searchByWorkstation,
                                          searchByTransactionType, searchByObjectType, searchByName, searchByDetails,
                                          maxNumber, startTime, endTime, updatedByID, workstation,
                                          transactionType, objectType, name, details)
    End Function

    Public Shared Function TimeZoneAssignment(siteID As Guid, timeZone As TimeZone) As DataView

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-TimeZones") Then Throw New SecurityException

        Return DAL.CreateReport.TimeZoneAssignment(siteID, timeZone.ID, timeZone.Type)
    End Function

    Public Shared Function TransactionsGetCredentials(siteID As Guid, activeOnly As Boolean, includeDeleted As Boolean, Optional credentialNumberFilter As String = Nothing, Optional groupNameFilter As String = Nothing) As List(Of Credential)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then Throw New SecurityException

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") AndAlso groupNameFilter IsNot Nothing Then
            groupNameFilter = String.Empty
        End If

        Dim principalID As Guid = Guid.Empty
        Dim sessionID As Guid = Guid.Empty

        If siteID = Nothing OrElse siteID = Guid.Empty Then
            principalID = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).ID
            sessionID = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).SessionID
        End If

        Return New List(Of Credential)(DAL.CreateReport.TransactionsGetCredentials(siteID, principalID, sessionID, activeOnly, includeDeleted, credentialNumberFilter, groupNameFilter))
    End Function

    Public Shared Function VisitorInformation(peopleIDs As List(Of Guid), includeCredentials As Boolean, includeOptionalFields As Boolean,
                                              includeVisits As Boolean, includeHistory As Boolean, includePictures As Boolean) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People")) Then Throw New SecurityException

        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPerson"))

        Return DAL.CreateReport.VisitorInformation(peopleIDs, includeCredentials, includeOptionalFields, includeVisits,
                                                   includeHistory, includePictures, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function GetVisitors(siteIDs As List(Of Guid), noSite As Boolean, visitStatus As VisitStatus, useDates As Boolean, startDate As Date, endDate As Date) As List(Of Person)
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People")) Then Throw New SecurityException

        Return New List(Of Person)(PersonPool.GetPeople(DAL.CreateReport.GetVisitors(siteIDs, noSite, visitStatus, useDates, startDate, endDate)))
    End Function

    Public Shared Function VisitorList(peopleIDs As List(Of Guid)) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People")) Then Throw New SecurityException

        If peopleIDs.Count = 0 Then Throw New ArgumentNullException(Nothing, Utils.GetResource("PleaseSelectPerson"))

        Return DAL.CreateReport.VisitorList(peopleIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function VisitInformation(reportType As Integer, visitStatus As Integer, startDate As DateTime, endDate As DateTime, givenName As String, surname As String, reportOptionalField As OptionalField) As DataTable
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People") Then Throw New SecurityException

        If startDate > endDate Then Throw New ArgumentException(Utils.GetResource("FromDateGreaterThanToDate"))

        Return DAL.CreateReport.VisitInformation(reportType, visitStatus, startDate, endDate, givenName, surname,
                                                 ApplicationSettings.AppSettings.MiddleNameEnabled, reportOptionalField)
    End Function

#Region "EPlex Reports"
    Public Shared Function GetEPlexDoors(selectedSite As Site) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Hardware")) Then Throw New SecurityException

        If selectedSite Is Nothing Then
            Return Nothing
        End If
        Return DAL.CreateReport.GetEPlexDoors(selectedSite.ID)
    End Function

    Public Shared Function EPlexDoorAccess(SiteID As Guid, DoorIDs As List(Of Guid), AllDoors As Boolean) As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-TimeZones") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups")) Then Throw New SecurityException
        Return DAL.CreateReport.EPlexDoorAccess(SiteID, DoorIDs, AllDoors)
    End Function

    Public Shared Function EPlexLowBatteries() As DataSet
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Hardware")) Then Throw New SecurityException
        Return DAL.CreateReport.EPlexLowBatteries()
    End Function

    Public Shared Function GetEPlexLiveDoors(selectedSite As Site) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Hardware")) Then Throw New SecurityException

        If selectedSite Is Nothing Then
            Return Nothing
        End If
        Return DAL.CreateReport.GetEPlexLiveDoors(selectedSite.ID)
    End Function

    Public Shared Function EPlexBatteryLevel(siteID As Guid, doorIDs As List(Of Guid), allDoors As Boolean) As DataTable
        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
               TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Hardware")) Then Throw New SecurityException
        Return DAL.CreateReport.EPlexBatteryLevel(siteID, doorIDs, allDoors)
    End Function
    Public Shared Function GatewayReport(GatewayIDs As List(Of Guid)) As DataSet

        If Not (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
                TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Gateways")) Then Throw New SecurityException
        Return DAL.CreateReport.GatewayInformation(GatewayIDs)
    End Function

#End Region

#Region "PanelBestDoors_Report"

    Public Shared Function GetReaders(reportName As String, siteIDs As List(Of Guid)) As DataTable

        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing AndAlso CreateReportPrincipal.IsInRole("CanRunReports") Then
            Select Case reportName
                Case "CumulativeHoursReport"
                    If CreateReportPrincipal.IsInRole("View-People") = False Then Throw New SecurityException
                Case "DoorInOutSummaryReport", "DoorAccessSummaryReport", "TotalPeopleByHourReport"
                    ' No Action
                Case "ReaderAccessReport"
                    If Not (CreateReportPrincipal.IsInRole("View-TimeZones") = True AndAlso CreateReportPrincipal.IsInRole("View-Groups") = True) Then Throw New SecurityException
                Case "AlarmWatchSetup"
                    If Not CreateReportPrincipal.IsInRole("View-AlarmWatch") = True Then Throw New SecurityException
                Case "FirstUsageReport"
                    If Not (CreateReportPrincipal.IsInRole("View-People") = True AndAlso CreateReportPrincipal.IsInRole("View-Credentials") = True) Then Throw New SecurityException
                Case Else
                    Throw New SecurityException
            End Select
        Else
            Throw New SecurityException
        End If

        If siteIDs.Count > 0 Then
            Return DAL.CreateReport.GetReaders(siteIDs)
        End If

        Return Nothing
    End Function
    Public Shared Function GetBestDoors(reportSite As Site, reportName As String) As DataTable

        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing AndAlso CreateReportPrincipal.IsInRole("CanRunReports") Then
            Select Case reportName
                Case "BestDoorAccessReport"
                    If CreateReportPrincipal.IsInRole("View-People") = False OrElse
                        CreateReportPrincipal.IsInRole("View-TimeZones") = False OrElse
                        CreateReportPrincipal.IsInRole("View-Groups") = False Then

                        Throw New SecurityException
                    End If
                Case "BestGuestDoorAccessReport"
                    If CreateReportPrincipal.IsInRole("View-People") = False OrElse
                        CreateReportPrincipal.IsInRole("View-Groups") = False Then

                        Throw New SecurityException
                    End If
                Case "BestAvailableGuestCardsReport", "BestAvailableGuestCredentialsReport"
                    If CreateReportPrincipal.IsInRole("View-Hardware") = False Then Throw New SecurityException
                Case Else
                    Return Nothing
            End Select
        Else
            Throw New SecurityException
        End If

        If reportSite Is Nothing Then
            Return Nothing
        End If
        Return DAL.CreateReport.GetBestDoors(reportSite.ID, reportName)
    End Function

    Public Shared Function BestDoorAccess(siteID As Guid, bestDoorIDs As List(Of Guid)) As DataSet

        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-People") = False OrElse
                CreateReportPrincipal.IsInRole("View-TimeZones") = False OrElse
             CreateReportPrincipal.IsInRole("View-Groups") = False Then

                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        Return DAL.CreateReport.BestDoorAccess(siteID, bestDoorIDs, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function BestGuestDoorAccess(siteID As Guid, bestDoors As DataTable) As DataTable

        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-People") = False OrElse
             CreateReportPrincipal.IsInRole("View-Groups") = False Then

                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        If bestDoors.Rows.Count = 0 Then
            Return Nothing
        End If
        Return DAL.CreateReport.BestGuestDoorAccess(siteID, bestDoors, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function BestAvailableGuestCredentials(bestDoorID As Guid) As DataTable
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-Doors") = False Then

                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        Return DAL.CreateReport.BestAvailableGuestCredentials(bestDoorID)
    End Function

    Public Shared Function BestDoorCredentialAssignment(siteID As Guid) As DataTable
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-Doors") = False Then

                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        Return DAL.CreateReport.BestDoorCredentialAssignment(siteID)
    End Function

#End Region

#Region "Alarmwatch Setup Report"

    Public Shared Function EnhancedLockdown(id As Guid) As DataSet
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not SoftwareRegistration.IsLicensedFor(LicenseType.EnhancedLockdown) Then Throw New SecurityException
        Return DAL.CreateReport.EnhancedLockdown(id)
    End Function

    Public Shared Function GetBestNumber(siteID As Guid, bestNumber As Integer) As DataTable

        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                 CreateReportPrincipal.IsInRole("View-People") = False OrElse
                CreateReportPrincipal.IsInRole("View-Credentials") = False Then
                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If

        If siteID.Equals(Guid.Empty) Then
            Return DAL.CreateReport.GetBestNumberBySession(CreateReportPrincipal.SessionID, bestNumber)
        Else
            Return DAL.CreateReport.GetBestNumberBySite(siteID, bestNumber)
        End If
    End Function

    Public Shared Function BestCredentialHistory(bestNumber As Integer, siteID As Guid) As DataTable
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-People") = False OrElse
                CreateReportPrincipal.IsInRole("View-Credentials") = False Then

                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        Return DAL.CreateReport.BestCredentialHistory(bestNumber, siteID, ApplicationSettings.AppSettings.MiddleNameEnabled)
    End Function

    Public Shared Function GetBestAvailableGuestRanges(siteID As Guid) As DataTable
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-Hardware") = False Then
                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If

        Dim dt As DataTable = DAL.CreateReport.GetBestAvailableGuestRanges(siteID)

        Dim returnDT As New DataTable
        returnDT.Columns.Add(New DataColumn("GuestCardNumberStart", GetType(Long)))
        returnDT.Columns.Add(New DataColumn("GuestCardNumberStop", GetType(Long)))
        returnDT.Columns.Add(New DataColumn("GuestCardRange", GetType(Long)))
        Dim lowestAvailable As Long = 1
        For Each row As DataRow In dt.Rows
            If lowestAvailable < row("FirstCardNumber") Then 'new range is available
                Dim newRange As DataRow = returnDT.NewRow
                newRange("GuestCardNumberStart") = lowestAvailable
                newRange("GuestCardNumberStop") = row("FirstCardNumber") - 1
                newRange("GuestCardRange") = newRange("GuestCardNumberStop") - newRange("GuestCardNumberStart") + 1
                returnDT.Rows.Add(newRange)
            End If
            lowestAvailable = row("EndCardNumber") + 1
        Next
        If lowestAvailable < 999999998 Then 'last range to 999999998
            Dim finalRange As DataRow = returnDT.NewRow
            finalRange("GuestCardNumberStart") = lowestAvailable
            finalRange("GuestCardNumberStop") = 999999998
            finalRange("GuestCardRange") = finalRange("GuestCardNumberStop") - finalRange("GuestCardNumberStart") + 1
            returnDT.Rows.Add(finalRange)
        End If
        Return returnDT
    End Function

    Public Shared Function GetBestUsedGuestRanges(siteID As Guid) As DataTable
        Dim CreateReportPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not CreateReportPrincipal Is Nothing Then
            If CreateReportPrincipal.IsInRole("CanRunReports") = False OrElse
                CreateReportPrincipal.IsInRole("View-Hardware") = False Then
                Throw New SecurityException
            End If
        Else
            Throw New SecurityException
        End If
        Return DAL.CreateReport.GetBestUsedGuestRanges(siteID)
    End Function

#End Region

End Class
