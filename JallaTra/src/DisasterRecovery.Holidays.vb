' Rebuilds a site's holiday records in the database from a block read through PollEpromStatus.
' Each routine logs an attempt, polls, and only when the poll returns True walks sReceive in
' fixed-size records. It turns the characters of each record into day, month and year values, then
' writes a Holiday row followed by a SiteHolidays row that links it to the site. DRHolidays reads
' 4-character single-day records, flags the site's existing holidays Deleted and does all its
' writes in one transaction. DRBlockHolidays reads 8-character day-range records, flags nothing
' and commits each insert separately on its own connection.
Option Strict Off
Option Explicit On

Imports Valvivio.DAL

Partial Class DisasterRecovery

#Region "RETRIEVE SITE HOLIDAYS"

    ''' <summary>
    ''' Reads single-day holiday records for the site given by Site_ID, polling with SerialNumber.
    ''' sReceive is parsed once PollEpromStatus returns True. An exception from the database or from
    ''' an invalid date leaves the method before the Finished log entry is written.
    ''' </summary>
    Private Shared Sub DRHolidays(ByVal Site_ID As Guid, ByVal SerialNumber As String)


        Dim Location As String = Nothing
        Dim sReceive As String = Nothing

        Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Holidays")

        If PollEpromStatus(SerialNumber, Location, 7936, 256, 2, sReceive) = True Then

            Dim HolidayDate As Integer
            Dim HolidayMonth As Integer
            Dim HolidayYear As Integer
            Dim RecurrenceMode As Integer
            Dim RecurrencePterm As Integer

            Dim HolID As Guid

            ' Existing site holidays are only flagged Deleted, not removed, so their SiteHolidays
            ' links stay. This runs only after a successful poll, so a failed read never wipes the
            ' current holidays. The flag and the inserts below run in one transaction, so an
            ' exception partway rolls them all back.
            Using DBC = Common.GetNewConnection
                DBC.Open()
                Using DBTrans = DBC.BeginTransaction()
                ' The join limits the flag to Holiday rows linked to this site through
                ' SiteHolidays. A Holiday row linked to this site and to other sites is flagged as
                ' well.
                Using DBCmd = Common.GetNewCommand("UPDATE Holiday SET Holiday.Deleted = 1 FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID " & _
                " WHERE SiteHolidays.Site_ID = @Site_ID", DBC)
                    DBCmd.Transaction = DBTrans

                    DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                    DBCmd.ExecuteNonQuery()

                End Using

            ' Counter numbers the written holidays from 1 for their Name and advances only after a
            ' record's two rows are inserted, so names run Site Holiday #1, #2 and so on in record
            ' order.
            Dim Counter As Integer = 1

            ' Each record takes 4 characters of sReceive: day at i, month at i+1, year at i+2 and
            ' holiday type at i+3. For the second record i is 5, so its characters are read at
            ' positions 5 to 8.
            For i = 1 To Len(sReceive) Step 4

                ' DecimalDoubleToHex returns a string. An empty result gives 0, and any other
                ' result is converted to Integer implicitly, which Option Strict Off permits. A
                ' result that is not numeric text raises InvalidCastException.
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i, 1)))) = "" Then
                    HolidayDate = 0
                Else
                    HolidayDate = DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i, 1))))
                End If

                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 1, 1)))) = "" Then
                    HolidayMonth = 0
                Else
                    HolidayMonth = DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 1, 1))))
                End If

                ' An empty year byte marks a holiday that recurs every year. It is dated in the
                ' current local year, or the next leap year for 29 February.
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 2, 1)))) = "" Then
                    RecurrenceMode = 1
                    HolidayYear = System.DateTime.Now.Year
                    ' For 29 February the loop moves forward to the next leap year. If the current
                    ' year is three after a leap year, one pass adds 1. Without this, New DateTime
                    ' below would throw in a non-leap year.
                    If HolidayMonth = 2 AndAlso HolidayDate = 29 Then
                        Do While Not System.DateTime.IsLeapYear(HolidayYear)
                            HolidayYear += 1
                        Loop
                    End If
                Else
                    RecurrenceMode = 0
                    ' The year byte goes through DecimalDoubleToHex, like the day and month bytes,
                    ' before 2000 is added.
                    HolidayYear = 2000 + DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 2, 1))))
                End If

                ' The fourth character's byte minus one becomes SiteHolidays.HolidayType, so a
                ' byte of 1 stores 0 and a byte of 0 stores -1. Unlike the other three, it does
                ' not go through DecimalDoubleToHex.
                RecurrencePterm = AscB(CChar(Mid(sReceive, i + 3, 1))) - 1

                ' A record with day and month both 0 ends the list. The check comes after the year
                ' and type are read but before any insert, so no row is written for that record
                ' and any later characters are ignored. A record with only one of the two at 0
                ' reaches New DateTime, which throws.
                If HolidayDate = 0 AndAlso HolidayMonth = 0 Then Exit For

                Dim HolidayDateTime As New DateTime(HolidayYear, HolidayMonth, HolidayDate, 0, 0, 0)

                HolID = Guid.NewGuid

                ' The Holiday row is inserted first so the SiteHolidays row can refer to HolID.
                ' Both statements run in the transaction of the flag above.
                    Using DBCmd = Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " & _
                    "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, @RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", DBC)
                        DBCmd.Transaction = DBTrans

                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, HolID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, "Site Holiday #" & Counter))
                        ' The date is sent as text in yyyy-MM-dd HH:mm:ss form. Its time part is
                        ' 00:00:00 because the DateTime was built with zero hours, minutes and
                        ' seconds.
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(HolidayDateTime, "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@RecurrenceMode", DbDataType.Int, 4, RecurrenceMode))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        ' Every row written in this file carries this same fixed LastUpdateBy
                        ' identifier.
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        DBCmd.ExecuteNonQuery()

                    End Using

                    Using DBCmd = Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) " & _
                      "VALUES (@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", DBC)
                        DBCmd.Transaction = DBTrans

                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, HolID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayType", DbDataType.Int, 4, RecurrencePterm))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

                        DBCmd.ExecuteNonQuery()

                    End Using

                Counter = Counter + 1

            Next i
                ' The commit runs when the zero-day, zero-month record or the end of sReceive
                ' stops the loop. The Deleted flag and all the inserts then become visible
                ' together.
                DBTrans.Commit()
                End Using
            End Using

            Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Holidays")

        Else : Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Holidays") : Exit Sub

        End If


    End Sub

#End Region

#Region "RETRIEVE BLOCK HOLIDAYS"

    ''' <summary>
    ''' Reads day-range holiday records for the site and adds them without touching the holidays
    ''' already stored. NumberOfHolidays is the number used in the first record's name. It is passed
    ''' ByVal, so the increments below are not seen by the caller.
    ''' </summary>
    Private Sub DRBlockHolidays(ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal NumberOfHolidays As Integer)

        Dim Location As String = String.Empty
        Dim sReceive As String = String.Empty

        Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Block Holidays")

        If PollEpromStatus(SerialNumber, Location, 7680, 256, 2, sReceive) = True Then


            Dim BlockFromDay As Integer
            Dim BlockToDay As Integer
            Dim BlockMonth As Integer
            Dim BlockYear As Integer
            Dim RecurrenceMode As Integer
            Dim RecurrenceType As Integer

            ' Each record takes 8 characters: from day, to day, month, year and type at offsets 0
            ' to 4. The characters at offsets 5 to 7 are never read. An empty result for from day,
            ' to day or month ends the loop, and records written before it stay in the database.
            For i = 1 To Len(sReceive) Step 8

                'From Day
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i, 1)))) = "" Then Exit For Else BlockFromDay = DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i, 1))))
                'To Day
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 1, 1)))) = "" Then Exit For Else BlockToDay = DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 1, 1))))
                'Month
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 2, 1)))) = "" Then Exit For Else BlockMonth = DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 2, 1))))
                'Year
                If DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 3, 1)))) = "" Then
                    'Recurrence Mode
                    RecurrenceMode = 1
                    ' A recurring block is dated in the current local year with no leap-year
                    ' adjustment. A block on 29 February in a non-leap year therefore makes New
                    ' DateTime throw.
                    BlockYear = System.DateTime.Now.Year
                Else
                    RecurrenceMode = 0
                    ' As in DRHolidays, the year byte here goes through DecimalDoubleToHex before
                    ' 2000 is added.
                    BlockYear = 2000 + DecimalDoubleToHex(AscB(CChar(Mid(sReceive, i + 3, 1))))
                End If

                'Recurrence Type
                RecurrenceType = AscB(CChar(Mid(sReceive, i + 4, 1))) - 1

                ' The identifier is created once per record so the Holiday row and its
                ' SiteHolidays link share it.
                Dim BlockHolID = Guid.NewGuid

                ' Each insert opens and closes its own connection with no transaction, so every
                ' row commits on its own. If the second insert or a later record fails, the rows
                ' already written stay in the database.
                Using DBC = Common.GetNewConnection
                    Using DBCmd = Common.GetNewCommand("INSERT INTO Holiday(ID, IsMaster, Name, HolidayDate, HolidayEndDate, RecurrenceMode, RecurrenceMonth, RecurrenceWeek, RecurrenceDay, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " & _
                    "VALUES (@Holiday_ID, @IsMaster, @Name, @HolidayDate, @HolidayEndDate, @RecurrenceMode, NULL, NULL, NULL, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted)", DBC)

                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, BlockHolID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@IsMaster", DbDataType.Bit, 1, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, String.Format("Site Holiday #{0}", NumberOfHolidays)))
                        ' The start and end dates share BlockMonth and BlockYear, so a block lies
                        ' within one month. Parameters are built before the connection opens, so
                        ' an invalid day for that month throws before any of this record's rows
                        ' are written.
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayDate", DbDataType.DateTime, 8, Format(New DateTime(BlockYear, BlockMonth, BlockFromDay, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayEndDate", DbDataType.DateTime, 8, Format(New DateTime(BlockYear, BlockMonth, BlockToDay, 0, 0, 0), "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@RecurrenceMode", DbDataType.Int, 4, RecurrenceMode))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Deleted", DbDataType.Bit, 1, 0))

                        DBC.Open()
                        DBCmd.ExecuteNonQuery()
                        DBC.Close()

                    End Using
                End Using


                Using DBC = Common.GetNewConnection
                    Using DBCmd = Common.GetNewCommand("INSERT INTO SiteHolidays(Site_ID, Holiday_ID, HolidayType, SecurityLevel, LastUpdate, LastUpdateBy) " & _
                      "VALUES (@Site_ID, @Holiday_ID, @HolidayType, @SecurityLevel, @LastUpdate, @LastUpdateBy)", DBC)

                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@Holiday_ID", DbDataType.UniqueIdentifier, 16, BlockHolID))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@HolidayType", DbDataType.Int, 4, RecurrenceType))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")))
                        DBCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

                        DBC.Open()
                        DBCmd.ExecuteNonQuery()
                        DBC.Close()

                    End Using
                End Using

                ' NumberOfHolidays advances for each written record, so the next name gets the
                ' next number. Starting at 3, two records are named Site Holiday #3 and #4.
                NumberOfHolidays = NumberOfHolidays + 1

            Next i


            Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Block Holidays")

        Else : Call WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Block Holidays") : Exit Sub

        End If


    End Sub

#End Region

End Class
