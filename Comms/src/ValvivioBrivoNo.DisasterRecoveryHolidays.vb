' Rebuilds a site's holiday records from data read off a panel during disaster recovery.
' DRHolidays reads the single-day holiday table and marks the site's existing holidays deleted. It
' then inserts one Holiday row and one SiteHolidays link for each record it parses. Next it passes
' its open transaction and running name counter to DRBlockHolidays, which reads a second table of
' date ranges and inserts those the same way. DRHolidays commits only after both have run, so the
' site's holidays change as a single unit.
Imports System.Data.Common
Imports Comms.DatabaseOperations
Imports Comms.DeviceOnlineEventArgs
Imports Comms.AeroComm
Imports Comms.DAL
Imports Microsoft.VisualBasic.Logging

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region " Constants "

    Public Const DOORALARM_STATUS As Integer = 50

#End Region

#Region " Disaster Recovery - Retrieve Holidays "

    ''' <summary>
    ''' Runs the whole recovery for one site. Site_ID keys every row written and SerialNumber
    ''' selects the panel to poll. Nothing is returned: the outcome shows only in the Attempt,
    ''' Finished or Failed log entries, and exceptions from parsing or SQL pass to the caller.
    ''' </summary>
    Public Sub DRHolidays(ByVal Site_ID As Guid,
                                    ByVal SerialNumber As String)

        Dim sDataReceived As String = Nothing
        Dim sPanelNumberString As String = Nothing
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iYear As Integer
        Dim RelayNumber As Integer
        Dim RecordCounter As Integer
        Dim RecurrenceMode As Integer

        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Holidays")
        ' The panel reply is parsed from sDataReceived below. If the reply is empty, Len gives 0
        ' and the loop runs no times, so the site ends with its old holidays marked deleted and
        ' only block holidays, if any.
        If PollEpromStatus(SerialNumber, sPanelNumberString, 7936, 256, 2, 0, sDataReceived) = True Then

            ' delete/recreate here
            Using cn As DbConnection = Common.GetNewConnection()
                ' One connection serves the delete, the inserts here and, through tr.Connection,
                ' the inserts in DRBlockHolidays.
                cn.Open()
                Using tr As DbTransaction = cn.BeginTransaction()
                ' This is a soft delete of every holiday linked to the site, done before any
                ' record is parsed. It, each later insert and the block holidays run in one
                ' transaction, so an exception partway rolls all of them back and the old
                ' holidays stay as they were.
                Using cmd As DbCommand = Common.GetNewCommand("UPDATE Holiday SET Holiday.Deleted = 1 FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID  WHERE SiteHolidays.Site_ID = @Site_ID", cn)
                    cmd.Transaction = tr
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cmd.ExecuteNonQuery()
                End Using

            RecordCounter = 1 'used so we can have unique names for each holiday date, this is not a record number!!!
            ' Each single holiday takes 4 characters: day, month, year, relay. i is the first
            ' character of a record, so i = 5 reads characters 5 to 8 as the second record.
            For i As Integer = 1 To Len(sDataReceived) Step 4

                ' An empty value for day or month ends parsing, and records after that point are
                ' never read.
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, i, 1))) = "" Then Exit For
                ' Assigning the returned string to an Integer converts it implicitly, so a value
                ' that is not numeric throws here and the transaction is rolled back.
                iDay = DecimalDoubleToHex(AscB(Mid(sDataReceived, i, 1)))
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 1), 1))) = "" Then Exit For
                iMonth = DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 1), 1)))

                ' An empty year means the holiday repeats every year. The current year, or the next
                ' leap year for 29 February, is stored only so HolidayDate is not null.
                ' RecurrenceMonth, RecurrenceWeek and RecurrenceDay are inserted as NULL.
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 2), 1))) = "" Then
                    'no Year assumes recurring holiday on this day each year
                    RecurrenceMode = 1
                    iYear = Date.Now.Year  'leaves off year so fix nulls when inserting into database
                    ' Example: run in 2025 with day 29 and month 2, the loop tries 2025, 2026 and
                    ' 2027 and stops at 2028, the first leap year, so New Date below does not
                    ' throw.
                    If iMonth = 2 AndAlso iDay = 29 Then
                        Do While Not Date.IsLeapYear(iYear)
                            iYear += 1
                        Loop
                    End If

                Else
                    RecurrenceMode = 0
                    ' A stored year is an offset from 2000, so a value of 24 gives 2024.
                    ' RecurrenceMode 0 marks a one-off date.
                    iYear = 2000 + DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 2), 1)))

                End If

                ' Uses the byte value directly, not the converted string, and lowers it by one
                ' before storing it as HolidayType: a byte of 1 gives 0.
                RelayNumber = AscB(Mid(sDataReceived, (i + 3), 1)) - 1

                ' New Date throws for an impossible day or month, such as 30 February. Nothing
                ' here catches it, so the transaction rolls back and no record is written.
                Dim d As Date = New Date(iYear, iMonth, iDay, 0, 0, 0)

                ' A new Guid for each record is the key that joins the Holiday row to its
                ' SiteHolidays link below.
                Dim HolidayGuid As Guid = Guid.NewGuid()

                    ' The Holiday row is inserted before its link, and both carry the same
                    ' HolidayGuid.
                    Using cmd As DbCommand = Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, " &
                                                                    "RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, " &
                                                                    "SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " &
                                                                    "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, " &
                                                                    "@RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", cn)
                        cmd.Transaction = tr

                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, HolidayGuid))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        ' Names come from RecordCounter, so the first parsed record is "Site
                        ' Holiday #1" and the third is "Site Holiday #3".
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, "Site Holiday #" & RecordCounter))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(d, "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@RecurrenceMode", DbDataType.Int, 4, RecurrenceMode))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        ' LastUpdate is read from the clock for each command, so the two rows of
                        ' one holiday can differ by the time between the inserts.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        ' The same fixed Guid is written as LastUpdateBy in every row of both
                        ' methods.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("AFCBA8CA-6327-4E6B-b7a5-dc04c7df884b")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        cmd.ExecuteNonQuery()

                    End Using


                    ' Links the new holiday to the site. The soft delete at the top of the next
                    ' recovery joins through SiteHolidays, so a holiday without this row would not
                    ' be marked deleted by it.
                    Using cmd As DbCommand = Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, " &
                                                                   "SecurityLevel, LastUpdate, LastUpdateBy) " &
                                                                   "VALUES (@Site_ID, @Holiday_ID, @HolidayType, " &
                                                                   "@SecurityLevel, @LastUpdate, @LastUpdateBy)", cn)
                        cmd.Transaction = tr

                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, HolidayGuid))
                        ' The relay value from the record is stored as HolidayType, so a relay
                        ' byte of 1 is stored here as 0.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayType", DbDataType.Int, 4, RelayNumber))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("AFCBA8CA-6327-4E6B-b7a5-dc04c7df884b")))

                        cmd.ExecuteNonQuery()

                    End Using

                ' After the loop, RecordCounter is one past the last number used, so it can be
                ' passed on as the next free name number.
                RecordCounter = RecordCounter + 1

            Next

            ' Part 2 is to determine if the holidays entered are set to be blocks
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Holidays")
            ' Block recovery runs only after a successful single-holiday read, in the same
            ' transaction, so an exception there also undoes the rows written above.
            DRBlockHolidays(Site_ID, SerialNumber, RecordCounter, tr)
                ' Commit still runs when DRBlockHolidays logs Failed, because a failed block read
                ' does not throw. The single holidays are then kept without any blocks.
                tr.Commit()
                End Using
            End Using
        Else
            ' Reached only when the first panel read fails. No connection was opened, so the
            ' database is unchanged.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Holidays")
        End If
    End Sub

    ''' <summary>
    ''' Recovers multi-day holiday blocks. It adds Holiday and SiteHolidays rows and deletes nothing
    ''' itself, relying on DRHolidays having already marked the old ones deleted in the transaction tr.
    ''' </summary>
    Private Sub DRBlockHolidays(ByVal Site_ID As Guid,
                                          ByVal SerialNumber As String,
                                          ByVal NumberOfHolidays As Integer,
                                          ByVal tr As DbTransaction)

        Dim sDataReceived As String = String.Empty
        Dim sPanelNumberString As String = String.Empty

        Dim iMonth As Integer
        Dim iDay As Integer
        Dim HolidayDay As Integer
        Dim HolidayYear As Integer
        Dim RecurrenceMode As Integer
        Dim HolidayType As Integer

        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Block Holidays")
        ' A second panel read with its own arguments. If it fails, the method logs Failed and
        ' returns normally, and the caller commits what it has already written.
        If PollEpromStatus(SerialNumber, sPanelNumberString, 7680, 256, 2, 0, sDataReceived) = True Then

            ' Block records take 8 characters: start day, end day, month, year, type. Characters
            ' i+5 to i+7 are not read. Example: the second record starts at i = 9.
            For i As Integer = 1 To Len(sDataReceived) Step 8

                ' Start day, end day and month each end parsing when empty. The year may be empty,
                ' with the same meaning as in DRHolidays.
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, i, 1))) = "" Then Exit For
                iDay = DecimalDoubleToHex(AscB(Mid(sDataReceived, i, 1)))
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 1), 1))) = "" Then Exit For
                HolidayDay = DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 1), 1)))
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 2), 1))) = "" Then Exit For
                iMonth = DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 2), 1)))

                ' Same rule as single holidays: an empty year means recurring, stored with the
                ' current year, or the next leap year when the block includes 29 February.
                If DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 3), 1))) = "" Then
                    RecurrenceMode = 1
                    HolidayYear = Date.Now.Year  'leaves off year so fix nulls when inserting into database
                    ' A 29 in February on either the start or the end day forces a leap year,
                    ' because both dates below are built with the same HolidayYear.
                    If iMonth = 2 AndAlso (iDay = 29 OrElse HolidayDay = 29) Then
                        Do While Not Date.IsLeapYear(HolidayYear)
                            HolidayYear += 1
                        Loop
                    End If
                Else
                    RecurrenceMode = 0
                    HolidayYear = 2000 + DecimalDoubleToHex(AscB(Mid(sDataReceived, (i + 3), 1)))
                End If

                ' As in DRHolidays, the byte value is lowered by one, so a byte of 1 is stored as
                ' HolidayType 0.
                HolidayType = AscB(Mid(sDataReceived, (i + 4), 1)) - 1

                Dim BlockHolidayGuid As Guid = Guid.NewGuid()

                    ' The connection comes from tr because only the transaction is passed in. It
                    ' is the connection DRHolidays opened.
                    Using cmd As DbCommand = Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, HolidayEndDate, " &
                                                                    "RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, " &
                                                                    "SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " &
                                                                    "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, @HolidayEndDate, " &
                                                                    "@RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", tr.Connection)
                        cmd.Transaction = tr

                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, BlockHolidayGuid))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        ' Names continue the caller's numbering: after three single holidays
                        ' NumberOfHolidays is 4, so the first block is "Site Holiday #4" and names
                        ' stay distinct within one run.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, String.Format("Site Holiday #{0}", NumberOfHolidays)))
                        ' Start and end share one month and year, so a stored block stays within a
                        ' single month. New Date throws on an impossible day, which undoes the
                        ' whole recovery, single holidays included.
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(New Date(HolidayYear, iMonth, iDay, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayEndDate", DbDataType.DateTime, 8, Format(New Date(HolidayYear, iMonth, HolidayDay, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@RecurrenceMode", DbDataType.Int, 4, RecurrenceMode))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("AFCBA8CA-6327-4E6B-b7a5-dc04c7df884b")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        cmd.ExecuteNonQuery()

                    End Using

                    Using cmd As DbCommand = Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, " &
                                                                   "SecurityLevel, LastUpdate, LastUpdateBy) " &
                                                                   "VALUES (@Site_ID, @Holiday_ID, @HolidayType, " &
                                                                   "@SecurityLevel, @LastUpdate, @LastUpdateBy)", tr.Connection)
                        cmd.Transaction = tr

                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, BlockHolidayGuid))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayType", DbDataType.Int, 4, HolidayType))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("AFCBA8CA-6327-4E6B-b7a5-dc04c7df884b")))

                        cmd.ExecuteNonQuery()

                    End Using

                ' NumberOfHolidays is passed ByVal, so these increments do not reach the caller.
                NumberOfHolidays = NumberOfHolidays + 1

            Next
            ' Logged after the loop ends, whether parsing stopped at an empty field or at the end
            ' of the reply.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Block Holidays")

        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Block Holidays")
        End If
    End Sub
#End Region

End Class
