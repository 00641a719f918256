' Restores a site's holiday list in the database from data polled from a device. DRHolidays polls
' one memory block, soft-deletes every holiday linked to the site, then decodes four-byte records
' into Holiday rows and SiteHolidays link rows. It then passes its open transaction and the next
' name number to DRBlockHolidays, which decodes eight-byte date-range records from a second block
' and inserts them the same way. All writes share one connection and transaction, which DRHolidays
' commits only after the block step returns, so an exception from either method leaves the
' database unchanged. Each read writes an Attempt entry to the system log, then Finished or
' Failed.
Imports System.Math
Imports System.ServiceProcess
Imports GalriVex.DAL
Imports GalriVex.DAL.Common

Partial Class Service1
	Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns nothing, so the outcome shows only in the system log and the database. When the poll
    ''' fails, no connection is opened and existing holidays stay as they were.
    ''' </summary>
    Public Sub DRHolidays(Site_ID As Guid, SerialNumber As String)

        Dim RxData As String = Nothing
        Dim ChkSum As String = Nothing
        ' These hold the fields of one decoded record and are overwritten on each pass of the
        ' loop.
        Dim YEAR As Integer
        Dim Month As Integer
        Dim Day As Integer
        Dim Recurring As Integer
        Dim Holidaytype As Integer

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Holidays")

        ' RxData is filled by this call and is decoded by the loop below. Only a True result lets
        ' the delete and inserts run.
        If PollEpromStatus(SerialNumber, ChkSum, &H1F00, &H100, 2, 0, RxData) = True Then

            Using deleteHolidays = GetNewConnection()
                deleteHolidays.Open()
                Using holidaysTransaction = deleteHolidays.BeginTransaction()
                ' Rows are marked Deleted rather than removed, and the old SiteHolidays links are
                ' left in place. The new rows are then added beside them.
                Using com = GetNewCommand("UPDATE Holiday SET Holiday.Deleted = 1 " &
                                          "FROM Holiday " &
                                          "INNER JOIN SiteHolidays " &
                                          "ON SiteHolidays.Holiday_ID = Holiday.ID " &
                                          " WHERE SiteHolidays.Site_ID = @Site_ID", deleteHolidays)
                    com.Transaction = holidaysTransaction
                    com.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                    com.ExecuteNonQuery()
                End Using

            ' Becomes the number in each holiday's name. Its final value is passed to the block
            ' step so numbering carries on.
            Dim HolidayNumber As Integer = 1
            ' Records are four bytes: day, month, year and type. The scan stops at the end of
            ' RxData or at the first day or month byte whose conversion is empty.
            For i = 1 To Len(RxData) Step 4

                ' An empty result ends the whole scan, so no record after it is read, even one
                ' that holds data.
                If DecimalDoubleToHex(AscB(Mid(RxData, i, 1))) = "" Then
                    Exit For
                Else
                    ' The converted text is assigned to an Integer, so it is parsed as a number
                    ' here.
                    Day = DecimalDoubleToHex(AscB(Mid(RxData, i, 1)))
                End If
                If DecimalDoubleToHex(AscB(Mid(RxData, i + 1, 1))) = "" Then
                    Exit For
                Else
                    Month = DecimalDoubleToHex(AscB(Mid(RxData, i + 1, 1)))
                End If
                ' An empty year byte marks a recurring holiday, which is stored with the current
                ' year, or the next leap year for 29 February. Otherwise the converted year is an
                ' offset from 2000, so "24" gives 2024.
                If DecimalDoubleToHex(AscB(Mid(RxData, i + 2, 1))) = "" Then
                    Recurring = 1
                    YEAR = DateTime.Now.Year
                    ' For 29 February the year moves forward to the next leap year so the date can
                    ' be built. In the year just after a leap year, the loop adds three years.
                    If Month = 2 AndAlso Day = 29 Then
                        Do While Not DateTime.IsLeapYear(YEAR)
                            YEAR += 1
                        Loop
                    End If
                Else
                    Recurring = 0
                    YEAR = 2000 + DecimalDoubleToHex(AscB(Mid(RxData, i + 2, 1)))
                End If
                ' The type byte is not converted. Its raw value less one is stored, so byte 1
                ' gives type 0.
                Holidaytype = AscB(Mid(RxData, i + 3, 1)) - 1

                ' An impossible day or month throws here. That ends the method, and the delete and
                ' the records written so far are rolled back with the transaction.
                Dim HolidayDate As New DateTime(YEAR, Month, Day, 0, 0, 0)

                ' This ID is shared by the Holiday row and its SiteHolidays link.
                Dim holidayID As Guid = Guid.NewGuid()

                ' The Holiday row goes in before its link row, which refers to it by ID. Both
                ' inserts run in the transaction of the delete above.
                    Using com = GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, RecurrenceMode, RecurrenceMonth, " &
                                              "RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) VALUES " &
                                              "(@Holiday_ID, @IsMaster, @Name, @HolidayDate, @RecurrenceMode, NULL, " &
                                              "NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", deleteHolidays)
                        com.Transaction = holidaysTransaction

                        com.Parameters.Add(CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, holidayID))
                        com.Parameters.Add(CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        ' The first record is named "Site Holiday #1", the second "#2", and so on.
                        com.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, "Site Holiday #" & HolidayNumber))
                        ' The date is passed as formatted text with a midnight time.
                        com.Parameters.Add(CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(HolidayDate, "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@RecurrenceMode", DbDataType.[Int], 4, Recurring))
                        com.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.[Int], 4, 0))
                        ' LastUpdate uses UTC, while the recurring year above comes from local
                        ' time.
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        ' Every row this file writes records the same fixed Guid as LastUpdateBy.
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                        com.Parameters.Add(CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        com.ExecuteNonQuery()
                    End Using

                    Using com = GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) VALUES " &
                                              "(@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", deleteHolidays)
                        com.Transaction = holidaysTransaction


                        com.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        com.Parameters.Add(CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, holidayID))
                        com.Parameters.Add(CreateParameterWithValue("@HolidayType", DbDataType.[Int], 4, Holidaytype))
                        com.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.[Int], 4, 0))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

                        com.ExecuteNonQuery()
                    End Using

                ' Counts only records that were inserted, because an empty byte exits before this
                ' line.
                HolidayNumber += 1

            Next

            ' This is written before the block step and the commit, so it is logged even if the
            ' block step later throws and the transaction is not committed.
            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Holidays")

            ' Block holidays are read only when the single-day read succeeded. They continue the
            ' name numbering from there, in the same transaction.
            DRBlockHolidays(Site_ID, SerialNumber, HolidayNumber, holidaysTransaction)
                ' Runs even when the block poll fails, because DRBlockHolidays only logs that
                ' failure. The delete and the single-day holidays are still saved.
                holidaysTransaction.Commit()
                End Using
            End Using

        Else
            ' Nothing is deleted or inserted on this path.
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Holidays")
        End If
    End Sub

    ''' <summary>
    ''' Needs an open transaction from the caller and runs its commands on that transaction's
    ''' connection. It deletes nothing and relies on the caller's earlier delete. NumberOfHolidays
    ''' is passed by value, so its increments do not reach the caller.
    ''' </summary>
    Private Sub DRBlockHolidays(Site_ID As Guid, SerialNumber As String, NumberOfHolidays As Integer, holidaysTransaction As Data.Common.DbTransaction)
        Dim RxData As String = String.Empty
        Dim ChkSum As String = String.Empty
        Dim HD, HM, HY As Integer
        Dim HEYear As Integer
        Dim RM, HT As Integer

        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Block Holidays")

        If PollEpromStatus(SerialNumber, ChkSum, &H1E00, &H100, 2, 0, RxData) = True Then
            ' Records are eight bytes: start day, end day, month, year and type. The last three
            ' bytes are not read. An empty conversion in any of the first three bytes ends the
            ' scan.
            For HCnt As Integer = 1 To Len(RxData) Step 8
                'This gets the Holiday date data out of the Block holidays area.
                If DecimalDoubleToHex(AscB(Mid(RxData, HCnt, 1))) = "" Then
                    Exit For
                Else
                    HD = DecimalDoubleToHex(AscB(Mid(RxData, HCnt, 1)))
                End If
                If DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 1, 1))) = "" Then
                    Exit For
                Else
                    HM = DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 1, 1)))
                End If
                If DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 2, 1))) = "" Then
                    Exit For
                Else
                    HY = DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 2, 1)))
                End If

                ' An empty fourth byte marks a recurring block, which is stored with the current
                ' year, or the next leap year when the block includes 29 February. Otherwise the
                ' year is 2000 plus the converted value.
                If DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 3, 1))) = "" Then
                    RM = 1
                    HEYear = DateTime.Now.Year
                    ' A recurring February block moves to a leap year when either its start day or
                    ' its end day is 29.
                    If HY = 2 AndAlso (HD = 29 OrElse HM = 29) Then
                        Do While Not DateTime.IsLeapYear(HEYear)
                            HEYear += 1
                        Loop
                    End If
                Else
                    RM = 0
                    HEYear = 2000 + DecimalDoubleToHex(AscB(Mid(RxData, HCnt + 3, 1)))
                End If
                ' As in DRHolidays, the raw type byte less one is stored, without conversion.
                HT = AscB(Mid(RxData, HCnt + 4, 1)) - 1

                ' Links this block's Holiday row to its SiteHolidays row.
                Dim holidayID As Guid = Guid.NewGuid()

                    Using com = GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, HolidayEndDate, RecurrenceMode, RecurrenceMonth, " &
                                              "RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) VALUES " &
                                              "(@Holiday_ID, @IsMaster, @Name, @HolidayDate, @HolidayEndDate, @RecurrenceMode, NULL, " &
                                              "NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", holidaysTransaction.Connection)
                        com.Transaction = holidaysTransaction

                        com.Parameters.Add(CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, holidayID))
                        com.Parameters.Add(CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        ' Continues the caller's numbering. After three single-day holidays, the
                        ' first block is "Site Holiday #4".
                        com.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, $"Site Holiday #{NumberOfHolidays}"))
                        ' The start and end dates share one month and year and differ only in the
                        ' day. For example, converted bytes 24, 26, 12 give 24 to 26 December. An
                        ' invalid day throws out of this method, and the caller's transaction is
                        ' then not committed.
                        com.Parameters.Add(CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(New DateTime(HEYear, HY, HD, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@HolidayEndDate", DbDataType.DateTime, 8, Format(New DateTime(HEYear, HY, HM, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@RecurrenceMode", DbDataType.[Int], 4, RM))
                        com.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.[Int], 4, 0))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                        com.Parameters.Add(CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        com.ExecuteNonQuery()
                    End Using

                    Using com = GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) VALUES " &
                                              "(@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", holidaysTransaction.Connection)
                        com.Transaction = holidaysTransaction

                        com.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        com.Parameters.Add(CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, holidayID))
                        com.Parameters.Add(CreateParameterWithValue("@HolidayType", DbDataType.[Int], 4, HT))
                        com.Parameters.Add(CreateParameterWithValue("@SecurityLevel", DbDataType.[Int], 4, 0))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        com.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

                        com.ExecuteNonQuery()
                    End Using

                ' Advances only the local copy, which the caller does not see.
                NumberOfHolidays += 1
            Next

            ' Logged before the caller commits, so the data may still be rolled back if a later
            ' step throws.
            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Block Holidays")

        Else
            ' A failed block poll leaves the single-day inserts in place, and the caller still
            ' commits them.
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Block Holidays")
        End If
    End Sub

End Class
