' Builds one panel's time-zone settings from the database and hands each block to CreatePackage.
' ACUType picks the blocks. Types 4 and 5 get elevator-floor and reader blocks. Types 0 to 3 and
' SETPANEL_ACUNAME get door, reader, input and auxiliary-output blocks, plus named input and
' output blocks except on types 2 and 3. Every block is a fixed-length string in which the 1-based
' position of an item's Number holds its time-zone code. Each query runs through the class-level
' command and adapter, so a new SelectCommand is set before every Fill.
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports Comms.DAL
Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region "Static Objects"

#End Region

#Region "Time Zone Section"
    ''' <summary>
    ''' Panel_ID filters every query and is passed on to every package, while Site_ID is only passed
    ''' on. An ACUType outside the Case labels builds nothing.
    ''' </summary>
    Public Sub AssignTimeZones(Site_ID As Guid, Panel_ID As Guid, ACUType As Integer)

        ' The time-zone code rule is the same in every loop below. If SiteTimeZones has a number
        ' for the row's TimeZone_ID, that number becomes the character code. Otherwise the first
        ' fixed GUID writes 0, the second writes 255, and any other ID, including a null one,
        ' leaves the slot at its initial value.
        Select Case ACUType
            'For ACUTYPE 4 and 5 Set Lift Cards Timezones
            Case 4 To 5 'AAC520

                ' Floors are reached through the ECUs on this panel and their banks. A floor
                ' shared by two banks comes back twice and just rewrites the same slot. The
                ' correlated sub-select gives NULL when no SiteTimeZones row matches.
                command = Common.GetNewCommand("SELECT Floor.Number, Floor.TimeZone_ID, " _
                        & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Floor.TimeZone_ID) " _
                        & "AS TimeZone_Number  " _
                        & "FROM ECU INNER JOIN BankFloors ON BankFloors.Bank_ID = ECU.Bank_ID INNER JOIN Floor ON Floor.ID = BankFloors.Floor_ID " _
                        & "WHERE ECU.Panel_ID = @Panel_ID " _
                        & "ORDER BY Floor.Number ", Common.GetNewConnection)

                ' Size 16 is the byte length of a Guid.
                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_ElvatorTimeZones As New DataTable
                adapter.Fill(dt_ElvatorTimeZones)
                Dim TZs As String
                Dim TZ_String As String 'For Blank Information
                ' "000" converts implicitly to the integer 0, so TZs starts as READERDIAG_ENTRY
                ' zero characters. Every floor Number must lie between 1 and that length, or the
                ' Mid assignment fails.
                TZs = New String(Chr("000"), READERDIAG_ENTRY) 'Change the number of Elevator Timezone entries here.
                For Each dr As DataRow In dt_ElvatorTimeZones.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            ' Floor.Number is used directly as the 1-based position in the block.
                            Mid(TZs, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZs, dr("Number"), 1) = ChrW(255)
                        End If
                    Else
                        ' The number is stored as a raw character code, so time zone 5 becomes
                        ' ChrW(5) at the floor's position.
                        Mid(TZs, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If


                Next
                ' TZ_String is never assigned, so it is passed as Nothing here and in every later
                ' call.
                CreatePackage(SETPANEL_ELVTZFLOORS, 924, Nothing, 40, TZ_String, TZs, Panel_ID, Site_ID)
                ' TZs is reused as a one-character block, so it must only change after the floor
                ' block above has been packaged.
                TZs = ChrW(255) 'Default Elvator Setting
                CreatePackage(SETPANEL_ELVTZFLOORS, 191, Nothing, 1, TZ_String, TZs, Panel_ID, Site_ID)

                dt_ElvatorTimeZones.Dispose()

                ' Same reader query as in the default branch, giving each reader's time zone and
                ' its on and off modes.
                command = Common.GetNewCommand("SELECT Reader.Number, Reader.TimeZone_ID, Reader.TimeZoneOnMode, Reader.TimeZoneOffMode, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM Reader WHERE Reader.Panel_ID = @Panel_ID " _
                    & "ORDER BY Reader.Number ", Common.GetNewConnection)

                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_Readers As New DataTable
                adapter.Fill(dt_Readers)

                ' Readers 1 to 8 index the 8-character block. The 16-character block keeps on
                ' modes in positions 1 to 8 and off modes in positions 9 to 16.
                Dim TZsReadersMode As String = New String(Chr(&H0), 8)
                Dim TZ_Input As String = New String(Chr(&H0), 16)
                For Each dr As DataRow In dt_Readers.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TZsReadersMode, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZsReadersMode, dr("Number"), 1) = ChrW(&HFF)
                        End If
                    Else
                        Mid(TZsReadersMode, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If
                    ' Modes are stored plus one, so byte 0 marks a reader with no row. For
                    ' example, reader 3 with on mode 0 and off mode 2 puts ChrW(1) at position 3
                    ' and ChrW(3) at position 11.
                    Mid(TZ_Input, dr("Number"), 1) = ChrW(dr("TimeZoneOnMode") + 1)
                    Mid(TZ_Input, (dr("Number") + 8), 1) = ChrW(dr("TimeZoneOffMode") + 1)

                Next
                ' The reader time-zone block goes to offset 4656 and the mode block to 4608, with
                ' lengths matching the 8- and 16-character strings.
                CreatePackage(SETPANEL_TZREADERS, 4656, Nothing, 8, TZ_String, TZsReadersMode, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_TZREADERS, 4608, Nothing, 16, TZ_String, TZ_Input, Panel_ID, Site_ID)
                dt_Readers.Dispose()

            ' Types 10 and 12 can reach this branch only through the SETPANEL_ACUNAME label, and
            ' they leave after the reader blocks.
            Case 0 To 3, SETPANEL_ACUNAME   'Default Cases

                Dim TZ_String As String 'For Blank Information
                ' One character per door, with position 1 for door 8 and position 8 for door 1.
                Dim TZsSHUNTTIMER As String = New String("0", 8)
                command = Common.GetNewCommand("SELECT Door.Number, Door.TimeZone_ID, Door.ShuntOnly, " _
                        & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Door.TimeZone_ID) " _
                        & "AS TimeZone_Number  " _
                        & "FROM Door WHERE Door.Panel_ID = @Panel_ID " _
                        & "ORDER BY Door.Number ", Common.GetNewConnection)

                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_Door_TimeZones As New DataTable
                adapter.Fill(dt_Door_TimeZones)
                ' Door numbers 1 to 8 index this string from 1; with the shunt character in front
                ' it fills the 9-byte block.
                Dim TZsDoorMode As String = New String(Chr(0), 8) 'Change the number of TimeZone entries here.
                ' The shunt string is reset before the loop, so only doors flagged in this query
                ' are set.
                TZsSHUNTTIMER = New String("0", 8)
                For Each dr As DataRow In dt_Door_TimeZones.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TZsDoorMode, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZsDoorMode, dr("Number"), 1) = ChrW(255)
                        End If
                    Else
                        Mid(TZsDoorMode, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If

                    ' Both branches reduce to position 9 minus the door number. For example,
                    ' shunt-only doors 1 and 3 turn the string into "00000101". Door numbers must
                    ' be 1 to 8, or the position falls outside the string.
                    If CBool(dr("ShuntOnly")) = True Then
                        If dr("Number") < 5 Then
                            If dr("Number") = 1 Then
                                Mid(TZsSHUNTTIMER, 8, 1) = "1"
                            Else
                                Mid(TZsSHUNTTIMER, 9 - dr("Number"), 1) = "1"
                            End If
                        Else
                            Mid(TZsSHUNTTIMER, 8 - dr("Number") + 1, 1) = "1"
                        End If
                    End If

                Next
                ' The shunt string goes through calcbin2den, and the result becomes one leading
                ' character. This gives the 9-character door block described above.
                TZsDoorMode = ChrW(calcbin2den(TZsSHUNTTIMER)) & TZsDoorMode
                CreatePackage(SETPANEL_TZDOORS, 912, Nothing, 9, TZ_String, TZsDoorMode, Panel_ID, Site_ID)
                dt_Door_TimeZones.Dispose()

                command = Common.GetNewCommand("SELECT Reader.Number, Reader.TimeZone_ID, Reader.TimeZoneOnMode, Reader.TimeZoneOffMode, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM Reader WHERE Reader.Panel_ID = @Panel_ID " _
                    & "ORDER BY Reader.Number ", Common.GetNewConnection)

                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_Reader_TimeZones As New DataTable
                adapter.Fill(dt_Reader_TimeZones)
                ' Reader blocks are built exactly as in the elevator branch, with the same offsets
                ' and the plus-one mode encoding.
                Dim TZsReaderMode As String = New String(Chr(0), 8)
                Dim TZsReader As String = New String(Chr(0), 16)
                For Each dr As DataRow In dt_Reader_TimeZones.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TZsReaderMode, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZsReaderMode, dr("Number"), 1) = ChrW(255)
                        End If
                    Else
                        Mid(TZsReaderMode, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If
                    Mid(TZsReader, dr("Number"), 1) = ChrW(dr("TimeZoneOnMode") + 1)
                    Mid(TZsReader, (dr("Number") + 8), 1) = ChrW(dr("TimeZoneOffMode") + 1)

                Next
                CreatePackage(SETPANEL_TZREADERS, 4656, Nothing, 8, TZ_String, TZsReaderMode, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_TZREADERS, 4608, Nothing, 16, TZ_String, TZsReader, Panel_ID, Site_ID)
                dt_Reader_TimeZones.Dispose()
                ' Types 10 and 12 stop here, so they never receive input, auxiliary-output or
                ' named input and output blocks.
                If (ACUType = 10) Or (ACUType = 12) Then
                    Return
                End If
                ' The Input query also returns Mode, which becomes a second per-input block.
                command = Common.GetNewCommand("SELECT Input.Number, Input.TimeZone_ID, Input.Mode, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Input.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM Input WHERE Input.Panel_ID = @Panel_ID " _
                    & "ORDER BY Input.Number ", Common.GetNewConnection)

                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_Input_TimeZones As New DataTable
                adapter.Fill(dt_Input_TimeZones)
                Dim TZs_Input_Mode As String
                ' Types 2 and 3 use 8 input slots and the others use 16. The packages below take
                ' their lengths from .Length, so the byte count follows this choice.
                If (ACUType = 2) Or (ACUType = 3) Then
                    TZs_Input_Mode = New String(Chr(&H0), 8)
                    ' TZsDoorMode is reused for input time zones and reset here, so no door codes
                    ' from the earlier block carry over.
                    TZsDoorMode = New String(Chr(0), 8) 'Change the number of TimeZone entries here.
                Else
                    TZs_Input_Mode = New String(Chr(&H0), 16)
                    TZsDoorMode = New String(Chr(0), 16) 'Change the number of TimeZone entries here.
                End If
                For Each dr As DataRow In dt_Input_TimeZones.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TZsDoorMode, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZsDoorMode, dr("Number"), 1) = ChrW(255)
                        End If
                    Else
                        Mid(TZsDoorMode, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If
                    ' Mode 1 is sent as 2, mode 0 as 1, and any other value as 0, which is also
                    ' the value of inputs with no row.
                    Select Case dr("Mode")
                        Case 1
                            Mid(TZs_Input_Mode, dr("Number"), 1) = Chr(2)
                        Case 0
                            Mid(TZs_Input_Mode, dr("Number"), 1) = Chr(1)
                        Case Else
                            Mid(TZs_Input_Mode, dr("Number"), 1) = Chr(0)
                    End Select
                Next
                ' The input time-zone block goes to offset 1056 and the input mode block to 1184.
                CreatePackage(SETPANEL_TZAI, 1056, Nothing, TZsDoorMode.Length, TZ_String, TZsDoorMode, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_TZAI, 1184, Nothing, TZs_Input_Mode.Length, TZ_String, TZs_Input_Mode, Panel_ID, Site_ID)
                dt_Input_TimeZones.Dispose()

                command = Common.GetNewCommand("SELECT AuxiliaryOutput.Number, AuxiliaryOutput.TimeZone_ID, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = AuxiliaryOutput.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID " _
                    & "ORDER BY AuxiliaryOutput.Number ", Common.GetNewConnection)

                command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim dt_AO_TimeZones As New DataTable
                adapter.Fill(dt_AO_TimeZones)
                ' Auxiliary outputs always use 16 slots, whatever the ACU type, and follow the
                ' same code rule.
                Dim TZsAO As String = New String(Chr(0), 16) 'Change the number of TimeZone entries here.
                For Each dr As DataRow In dt_AO_TimeZones.Rows
                    If IsDBNull(dr("TimeZone_Number")) Then
                        If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TZsAO, dr("Number"), 1) = Chr(0)
                        ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TZsAO, dr("Number"), 1) = ChrW(255)
                        End If
                    Else
                        Mid(TZsAO, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                    End If
                Next
                CreatePackage(SETPANEL_TZAO, 1361, Nothing, 16, TZ_String, TZsAO, Panel_ID, Site_ID)
                dt_AO_TimeZones.Dispose()

                ' For types 2 and 3 the named IOCB blocks are skipped entirely, so only the other
                ' types send offsets 9488 and 9728.
                If (ACUType = 2) Or (ACUType = 3) Then
                    'Block Not Available to ACU50
                Else

                    ' IOCB rows with Type 1 fill the named-input block, and those with Type 0 fill
                    ' the named-output block below.
                    command = Common.GetNewCommand("SELECT IOCB.Number, IOCB.TimeZone_ID, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = 1 " _
                    & "ORDER BY IOCB.Number ", Common.GetNewConnection)

                    command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    adapter.SelectCommand = command
                    Dim dt_NamedInput_TimeZones As New DataTable
                    adapter.Fill(dt_NamedInput_TimeZones)
                    ' This is a new TZs local, separate from the elevator branch's TZs, and it
                    ' starts as READERDIAG_ENTRY zero characters.
                    Dim TZs As String = New String(Chr("000"), READERDIAG_ENTRY) 'Change the number of Elevator Timezone entries here.
                    For Each dr As DataRow In dt_NamedInput_TimeZones.Rows
                        If IsDBNull(dr("TimeZone_Number")) Then
                            If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(TZs, dr("Number"), 1) = Chr(0)
                            ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(TZs, dr("Number"), 1) = ChrW(255)
                            End If
                        Else
                            Mid(TZs, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                        End If
                    Next
                    ' The package length is fixed at 64, so the IOCB Numbers this block can carry
                    ' are bounded by both 64 and READERDIAG_ENTRY.
                    CreatePackage(24, 9488, Nothing, 64, TZ_String, TZs, Panel_ID, Site_ID)
                    dt_NamedInput_TimeZones.Dispose()

                    command = Common.GetNewCommand("SELECT IOCB.Number, IOCB.TimeZone_ID, " _
                    & "(SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) " _
                    & "AS TimeZone_Number  " _
                    & "FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = 0 " _
                    & "ORDER BY IOCB.Number ", Common.GetNewConnection)

                    command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    adapter.SelectCommand = command
                    Dim dt_NamedOutput_TimeZones As New DataTable
                    adapter.Fill(dt_NamedOutput_TimeZones)
                    ' TZs is reset before the output rows, so no named-input codes from the
                    ' previous block leak into the output block.
                    TZs = New String(Chr("000"), READERDIAG_ENTRY) 'Change the number of Elevator Timezone entries here.
                    For Each dr As DataRow In dt_NamedOutput_TimeZones.Rows
                        If IsDBNull(dr("TimeZone_Number")) Then
                            If Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(TZs, dr("Number"), 1) = Chr(0)
                            ElseIf Object.Equals(dr("TimeZone_ID"), New Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(TZs, dr("Number"), 1) = ChrW(255)
                            End If
                        Else
                            Mid(TZs, dr("Number"), 1) = ChrW(dr("TimeZone_Number"))

                        End If
                    Next
                    ' The named-output block goes to offset 9728 with the same fixed length of 64.
                    CreatePackage(24, 9728, Nothing, 64, TZ_String, TZs, Panel_ID, Site_ID)
                    dt_NamedOutput_TimeZones.Dispose()

                End If

        End Select

        Return
    End Sub


#End Region

End Class
