' Builds per-panel time-zone tables from the database and passes each one to CreatePackage,
' choosing which tables to build from the ACU type. Each section queries one kind of device on the
' panel and looks up that device's site time-zone number through a subquery. It then writes one
' character per device into a fixed-length string indexed by the device's Number, and passes that
' string to CreatePackage with a command code, a numeric code and a length. The sections run
' strictly one after another, because each one replaces the shared command and
' adapter.SelectCommand before filling its own DataTable.
Imports System.Data.Common

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Public Const READERDIAG_ENTRY As Integer = 64

    ''' <summary>
    ''' Types 4 and 5 send floors and readers. Types 0 to 3 and SETPANEL_ACUNAME send doors and
    ''' readers, and some of them also send inputs, outputs and IOCB tables. Any other ACUType
    ''' matches neither branch, so nothing is queried or sent. NewData starts as Nothing, is never
    ''' assigned again here, and is passed to every CreatePackage call.
    ''' </summary>
    Public Sub AssignTimeZones(ByVal Site_ID As System.Guid, ByVal Panel_ID As Guid, ByVal ACUType As Integer)

        Dim TimeZones As String
        Dim TCPData As String
        Dim NewData As String = Nothing
        Dim row As DataRow

        ' Floor rows come from the floors in the banks joined to the panel's ECU rows.
        ' TimeZone_Number is Null when no SiteTimeZones row matches the floor's TimeZone_ID, and
        ' only in that case are the two fixed GUIDs below compared.
        If ACUType >= 4 And ACUType <= 5 Then

            '''''''''''''''''
            ' ASSIGN TIMEZONE TO FLOORS
            '''''''''''''''''

            command = DAL.Common.GetNewCommand("SELECT Floor.Number, Floor.TimeZone_ID, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Floor.TimeZone_ID) AS TimeZone_Number " & _
                                       " FROM ECU INNER JOIN BankFloors ON BankFloors.Bank_ID = ECU.Bank_ID INNER JOIN Floor ON Floor.ID = BankFloors.Floor_ID WHERE ECU.Panel_ID = @Panel_ID ORDER BY Floor.Number ", DAL.Common.GetNewConnection)
            ' Each section builds a new command object, so the same Panel_ID binding is repeated
            ' in every section.
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            adapter.SelectCommand = command

            Dim floorTZTable As New DataTable
            adapter.Fill(floorTZTable)

            ' ChrW(CInt("000")) is ChrW(0), so every floor slot starts at character 0. A floor
            ' whose TimeZone_ID is Null or unmatched keeps that 0.
            TimeZones = New String(ChrW(CInt("000")), SETPANEL_TZ)

            For Each row In floorTZTable.Rows

                ' The mapping rule is the same in every section. A matched site time zone writes
                ' the character whose code is its TimeZoneNumber, so number 5 becomes ChrW(5).
                ' With no match, the first fixed GUID writes 0, the second writes 255, and any
                ' other ID leaves the slot as it was initialised.
                If IsDBNull(row("TimeZone_Number")) Then
                    If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                        ' Mid replaces one character in place at the 1-based position Number, so
                        ' floor 1 is the first character. Mid never changes the string's length,
                        ' and a Number below 1 makes it raise an error.
                        Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                    Else
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                        End If

                    End If
                Else
                    ' ChrW uses the number directly as a character code; no range check is applied
                    ' here.
                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))

                End If

            Next

            ' The floor string goes out with code 924 and a fixed length argument of 40, which
            ' does not follow TimeZones.Length.
            CreatePackage(SETPANEL_ELVTZFLOORS, 924, 0, 40, NewData, TimeZones, Panel_ID, Site_ID)

            TimeZones = ChrW(255)
            ' A second, one-character package with code 191 always follows, carrying ChrW(255)
            ' whatever the floor rows contained.
            CreatePackage(SETPANEL_ELVTZFLOORS, 191, 0, 1, NewData, TimeZones, Panel_ID, Site_ID)
            floorTZTable.Dispose()

            '''''''''''''''''
            ' END OF ELEVATOR FLOORS TIMEZONE
            '''''''''''''''''
            '''''''''''''''''
            ' ASSIGN TIMEZONE TO READERS
            '''''''''''''''''
            command = DAL.Common.GetNewCommand("SELECT Reader.Number, Reader.TimeZone_ID, Reader.TimeZoneOnMode, Reader.TimeZoneOffMode, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) AS TimeZone_Number " & _
                                      " FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number ", DAL.Common.GetNewConnection)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

            adapter.SelectCommand = command

            Dim readerTZTable As New DataTable
            adapter.Fill(readerTZTable)

            ' There are 8 timezone slots for readers 1 to 8, plus 16 mode slots in TCPData. The
            ' first 8 mode slots hold each reader's on-mode and the next 8 its off-mode.
            TimeZones = New String(Chr(0), 8)

            TCPData = New String(Chr(0), 16)
            For Each row In readerTZTable.Rows

                If IsDBNull(row("TimeZone_Number")) Then
                    If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                        Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                    Else
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                        End If

                    End If
                Else
                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                End If
                ' Modes are stored one higher than the database value, so a stored 0 still differs
                ' from an absent reader. Example: reader 3 with TimeZoneOnMode 0 and
                ' TimeZoneOffMode 2 writes ChrW(1) at position 3 and ChrW(3) at position 3 + 8 =
                ' 11.
                Mid(TCPData, CInt(row("Number")), 1) = ChrW(row("TimeZoneOnMode") + 1)
                Mid(TCPData, CInt(row("Number") + 8), 1) = ChrW(row("TimeZoneOffMode") + 1)
            Next

            ' Both reader packages use SETPANEL_TZREADERS. Code 4656 carries the 8 timezone slots,
            ' then code 4608 carries the 16 mode slots.
            CreatePackage(SETPANEL_TZREADERS, 4656, 0, 8, NewData, TimeZones, Panel_ID, Site_ID)
            CreatePackage(SETPANEL_TZREADERS, 4608, 0, 16, NewData, TCPData, Panel_ID, Site_ID)

            readerTZTable.Dispose()

        ElseIf (ACUType >= 0 And ACUType <= 3 Or ACUType = SETPANEL_ACUNAME) Then

            '''''''''
            ' ASSIGN TIMEZONE TO DOORS (ELEVATOR ACUS)
            '''''''''
            Dim ShuntString As String = New String("0"c, 8)

            ' This branch runs for types 0 to 3 or SETPANEL_ACUNAME; And binds tighter than Or, so
            ' the test reads as (0 to 3) Or SETPANEL_ACUNAME. Doors are read with their ShuntOnly
            ' flag as well as their time zone.
            command = DAL.Common.GetNewCommand("SELECT Door.Number, Door.TimeZone_ID, Door.ShuntOnly, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Door.TimeZone_ID) AS TimeZone_Number " & _
                                       " FROM Door WHERE Door.Panel_ID = @Panel_ID ORDER BY Door.Number ", DAL.Common.GetNewConnection)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            adapter.SelectCommand = command

            Dim DoorTimeZoneTable As New DataTable
            adapter.Fill(DoorTimeZoneTable)

            ' The door buffer has 8 positions, one per door, and starts at 0, so doors without a
            ' row or with an unmapped ID send 0. With the shunt byte in front it fills the 9-byte
            ' block.
            TimeZones = New String(Chr(0), 8)
            ' ShuntString holds eight '0'/'1' characters, one per door, and is reset to all '0'
            ' before the loop.
            ShuntString = New String("0"c, 8)
            For Each row In DoorTimeZoneTable.Rows

                If IsDBNull(row("TimeZone_Number")) Then
                    If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                        Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                    Else
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                        End If
                    End If
                Else
                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                End If
                If row("ShuntOnly") Then                                   'only the ELEVATORS are compatible with SHUNT_ONLY DOORS, READER DOORS don't use this FIFTH BYTE
                    ' All three branches set position 9 - Number. Door 1 goes to position 8, door
                    ' 4 to position 5, door 5 to (8 - 5) + 1 = 4, and door 8 to position 1. So the
                    ' leftmost character is door 8 and the rightmost is door 1. A shunt-only door
                    ' numbered 9 or more would give position 0 or less, which Mid rejects.
                    If row("Number") < 5 Then
                        If row("Number") = 1 Then
                            Mid(ShuntString, 8, 1) = "1"
                        Else
                            Mid(ShuntString, 9 - row("Number"), 1) = "1"
                        End If
                    Else
                        Mid(ShuntString, (8 - row("Number")) + 1, 1) = "1"
                    End If

                End If
            Next

            ' calcbin2den receives the eight-character ShuntString, and its result, used as a
            ' character code, is what precedes the door slots.
            TimeZones = ChrW(calcbin2den(ShuntString)) & TimeZones                               ' ARCHISTRATOR IS SENDING THE SHUNT BYTE FIRST! MISTAKE! SHOULD BE LAST BYTE, AFTER THE TIMEZONES  COMMAND 40
            CreatePackage(SETPANEL_TZDOORS, 912, 0, 9, NewData, TimeZones, Panel_ID, Site_ID)
            DoorTimeZoneTable.Dispose()

            '''''''''''''''''
            ' ASSIGN TIMEZONE TO READERS (ELEVATOR ACUS)
            '''''''''''''''''
            command = DAL.Common.GetNewCommand("SELECT Reader.Number, Reader.TimeZone_ID, Reader.TimeZoneOnMode, Reader.TimeZoneOffMode, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Reader.TimeZone_ID) AS TimeZone_Number " & _
                                    " FROM Reader WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number ", DAL.Common.GetNewConnection)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            adapter.SelectCommand = command

            Dim AIReaderTimeZoneTable As New DataTable
            adapter.Fill(AIReaderTimeZoneTable)
            ' This section is the same as the reader section for types 4 and 5: same query, same
            ' buffer sizes, and the same 4656 and 4608 packages in the same order.
            TimeZones = New String(Chr(0), 8)
            TCPData = New String(Chr(0), 16)
            For Each row In AIReaderTimeZoneTable.Rows

                If IsDBNull(row("TimeZone_Number")) Then
                    If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                        Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                    Else
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                        End If
                    End If
                Else
                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                End If

                ' Off-modes go eight positions after on-modes, so reader 2's off-mode lands at
                ' position 10.
                Mid(TCPData, CInt(row("Number")), 1) = ChrW(row("TimeZoneOnMode") + 1)
                Mid(TCPData, CInt(row("Number") + 8), 1) = ChrW(row("TimeZoneOffMode") + 1)
            Next

            CreatePackage(SETPANEL_TZREADERS, 4656, 0, 8, NewData, TimeZones, Panel_ID, Site_ID)
            CreatePackage(SETPANEL_TZREADERS, 4608, 0, 16, NewData, TCPData, Panel_ID, Site_ID)
            AIReaderTimeZoneTable.Dispose()
            ' Inputs and outputs are skipped for SETPANEL_ACUNAME and for type 12, so only doors
            ' and readers have been sent for those types.
            If ACUType <> SETPANEL_ACUNAME And ACUType <> 12 Then

                '''''''''''''''
                ' INPUTS TIMEZONE (716 ACUS)
                '''''''''''''''''
                command = DAL.Common.GetNewCommand("SELECT Input.Number, Input.TimeZone_ID, Input.Mode, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = Input.TimeZone_ID) AS TimeZone_Number " & _
                                     " FROM Input WHERE Input.Panel_ID = @Panel_ID ORDER BY Input.Number ", DAL.Common.GetNewConnection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command

                Dim InputTZTable As New DataTable
                adapter.Fill(InputTZTable)

                ' Types 2 and 3 get 8 input slots, and the others get 16. The packages below pass
                ' TimeZones.Length and TCPData.Length, so their lengths follow this choice.
                If ACUType = 2 Or ACUType = 3 Then
                    TimeZones = New String(Chr(0), 8)
                    TCPData = New String(Chr(0), 8)
                Else
                    TimeZones = New String(Chr(0), 16)
                    TCPData = New String(Chr(0), 16)
                End If

                For Each row In InputTZTable.Rows
                    If IsDBNull(row("TimeZone_Number")) Then
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                        Else
                            If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                            End If
                        End If
                    Else
                        Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                    End If

                    ' Input Mode is recoded: 1 becomes 2, 0 becomes 1, and any other value becomes
                    ' 0. An unrecognised mode therefore sends the same 0 as an input that has no
                    ' row.
                    Select Case row("Mode")

                        Case Is = 1

                            Mid(TCPData, CInt(row("Number")), 1) = Chr(2)

                        Case Is = 0

                            Mid(TCPData, CInt(row("Number")), 1) = Chr(1)

                        Case Else

                            Mid(TCPData, CInt(row("Number")), 1) = Chr(0)

                    End Select

                Next
                ' Both input packages use SETPANEL_TZAI. Code 1056 carries the timezone slots,
                ' then code 1184 carries the recoded modes.
                CreatePackage(SETPANEL_TZAI, 1056, 0, TimeZones.Length, NewData, TimeZones, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_TZAI, 1184, 0, TCPData.Length, NewData, TCPData, Panel_ID, Site_ID)

                InputTZTable.Dispose()

                '''''''''''''''
                ' OUTPUT TIMEZONE (716 ACUS)
                '''''''''''''''''
                command = DAL.Common.GetNewCommand("SELECT AuxiliaryOutput.Number, AuxiliaryOutput.TimeZone_ID, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = AuxiliaryOutput.TimeZone_ID) AS TimeZone_Number " & _
                                            " FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ORDER BY AuxiliaryOutput.Number ", DAL.Common.GetNewConnection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command

                Dim AOTimeZoneTable As New DataTable
                adapter.Fill(AOTimeZoneTable)

                ' Output buffers have 16 slots for every type that reaches here, including types 2
                ' and 3, unlike the input buffers above. No mode data is sent for outputs.
                TimeZones = New String(Chr(0), 16)


                For Each row In AOTimeZoneTable.Rows
                    If IsDBNull(row("TimeZone_Number")) Then
                        If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                            Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                        Else
                            If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                            End If
                        End If
                    Else
                        Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                    End If

                Next
                ' The length argument is a fixed 16, which matches the buffer built above.
                CreatePackage(SETPANEL_TZAO, 1361, 0, 16, NewData, TimeZones, Panel_ID, Site_ID)
                AOTimeZoneTable.Dispose()

                ' By this point ACUType can only be 0 to 3, so the two IOCB sections run only for
                ' types 0 and 1. The first section takes IOCB rows with Type 1, and the second
                ' takes rows with Type 0.
                If ACUType <> 2 And ACUType <> 3 Then
                    '''''''''''''''''
                    ' DS CSW INPUT
                    '''''''''''''''''
                    command = DAL.Common.GetNewCommand("SELECT IOCB.Number, IOCB.TimeZone_ID, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) AS TimeZone_Number " & _
                                          " FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = 1 ORDER BY IOCB.Number ", DAL.Common.GetNewConnection)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    adapter.SelectCommand = command

                    Dim DSITimeZoneTable As New DataTable
                    adapter.Fill(DSITimeZoneTable)

                    ' There are 64 slots, so IOCB Numbers 1 to 64 map to positions. Like the floor
                    ' buffer, it starts filled with character 0.
                    TimeZones = New String(ChrW(CInt("000")), 64)

                    For Each row In DSITimeZoneTable.Rows

                        If IsDBNull(row("TimeZone_Number")) Then
                            If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                            Else
                                If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                                End If
                            End If
                        Else
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                        End If

                    Next
                    ' The command code 24 is a literal rather than a named constant. Code 9488
                    ' carries the Type 1 table.
                    CreatePackage(24, 9488, 0, 64, NewData, TimeZones, Panel_ID, Site_ID)
                    DSITimeZoneTable.Dispose()

                    '''''''''''''''''
                    ' CS CSW INPUT
                    '''''''''''''''''
                    command = DAL.Common.GetNewCommand("SELECT IOCB.Number, IOCB.TimeZone_ID, (SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones WHERE SiteTimeZones.TimeZone_ID = IOCB.TimeZone_ID) AS TimeZone_Number " & _
                                          " FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = 0 ORDER BY IOCB.Number ", DAL.Common.GetNewConnection)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    adapter.SelectCommand = command

                    Dim CSITimeZoneTable As New DataTable
                    adapter.Fill(CSITimeZoneTable)

                    ' A fresh 64-slot buffer is built here, so no Type 1 values carry over into
                    ' the Type 0 package.
                    TimeZones = New String(ChrW(CInt("000")), 64)

                    For Each row In CSITimeZoneTable.Rows

                        If IsDBNull(row("TimeZone_Number")) Then
                            If row("TimeZone_ID").Equals(New System.Guid("846E966E-0000-0000-0000-0000846E966E")) Then
                                Mid(TimeZones, CInt(row("Number")), 1) = Chr(0)
                            Else
                                If row("TimeZone_ID").Equals(New System.Guid("846E966E-2400-2400-2400-2400846E966E")) Then
                                    Mid(TimeZones, CInt(row("Number")), 1) = ChrW(255)
                                End If
                            End If
                        Else
                            Mid(TimeZones, CInt(row("Number")), 1) = ChrW(row("TimeZone_Number"))
                        End If

                    Next
                    ' Code 9728 carries the Type 0 table, with the same command code and length as
                    ' the Type 1 package.
                    CreatePackage(24, 9728, 0, 64, NewData, TimeZones, Panel_ID, Site_ID)
                    CSITimeZoneTable.Dispose()

                End If

            End If
        End If
    End Sub

End Class
