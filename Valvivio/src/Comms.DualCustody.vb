' Builds the reader-settings package that carries a panel's dual custody settings for up to eight
' doors. Seven fixed-width strings are filled in place with Mid, one character per value at a
' position set by the door number. They are then joined into one 80-character payload and handed
' to ServerPackage.NewPackage, whose Guid is returned. Panels of types KC2A, KC4A and KC8A are
' skipped and get Guid.Empty. Doors missing from the panel's Doors collection keep character code
' 0 in every slot.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Valvivio.Data
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.Security
Imports Microsoft.SqlServer.Management.Smo
Imports SolusCommunicationLibrary.Dtos

Partial Public Class Comms

    ''' <summary>
    ''' Returns the Guid of the queued package, or Guid.Empty when the panel type is excluded.
    ''' Nothing is sent from here; the package only goes into the server's package store.
    ''' </summary>
    Public Shared Function CreateDualCustodyPackage(ByVal p As Panel) As Guid
        If p.PanelType = PanelType.KC2A OrElse p.PanelType = PanelType.KC4A OrElse p.PanelType = PanelType.KC8A Then
            ' Callers must treat Guid.Empty as meaning no package was created.
            Return Guid.Empty
        End If
        ' CInt("0") is 0, so each buffer below starts as ChrW(0) repeated. Every door slot
        ' therefore defaults to code 0 unless a door in the loop overwrites it.
        Dim TaskNum = "0"
        Dim DCTimeoutBits As String = New String(ChrW(CInt(TaskNum)), 8)
        Dim DCOnModeBits As String = New String(ChrW(CInt(TaskNum)), 8)
        Dim DCTimeZoneBits As String = New String(ChrW(CInt(TaskNum)), 8)
        Dim DCOffModeBits As String = New String(ChrW(CInt(TaskNum)), 8)
        ' The three range buffers are 16 characters, two per door (beginning group, then ending
        ' group), while the four per-door buffers above are 8 characters, one per door.
        Dim DCMasterRange As String = New String(ChrW(CInt(TaskNum)), 16)
        Dim DCSupervisorRange As String = New String(ChrW(CInt(TaskNum)), 16)
        Dim DCAnyCardRange As String = New String(ChrW(CInt(TaskNum)), 16) 'Use any 2 cards
        Dim BLOB As String = ""

        ' CType throws InvalidCastException if the panel is not an ACU. Door.Number is used as a
        ' 1-based string position. With the Mid statement, a number of 0 or above the buffer
        ' length throws rather than being ignored, so door numbers must stay within 1 to 8.
        For Each RDR As Door In CType(p, ACU).Doors
            ' Each value is stored as the character whose code equals it. For example, a timeout
            ' of 10 on door 3 puts ChrW(10) at position 3 of DCTimeoutBits.
            Mid(DCTimeoutBits, RDR.Number, 1) = ChrW(RDR.DualCustody.Timeout)
            Mid(DCOnModeBits, RDR.Number, 1) = ChrW(RDR.DualCustody.OnMode)
            'DC Mode OFF
            If RDR.DualCustody.DualCustodyTimeZone Is TimeZone.NotApplicable Then
                ' Writes code 0 explicitly, the same as the untouched default.
                Mid(DCTimeZoneBits, RDR.Number, 1) = ChrW(0)
            ElseIf RDR.DualCustody.DualCustodyTimeZone Is TimeZone.AllDay Then 'This is always on
                ' AllDay is encoded as code 255 rather than as a time zone number.
                Mid(DCTimeZoneBits, RDR.Number, 1) = ChrW(255)
            Else 'USE Timezone
                ' The door's grandparent must be a Site. The match is by reference (Is), so the
                ' door's zone must be the very object held in that site's TimeZones list. If it is
                ' not found, FirstOrDefault gives Nothing and reading TZone.Number throws.
                Dim TZone As TimeZoneSettingsBySite =
                        (CType(RDR.Parent.Parent, Site).TimeZones.FirstOrDefault(Function(t) t Is RDR.DualCustody.DualCustodyTimeZone))
                ' Stores the site's zone number, so the 1 to 254 codes refer to the site's own
                ' numbering.
                Mid(DCTimeZoneBits, RDR.Number, 1) = ChrW(TZone.Number)
            End If

            ' Same one-character-per-door layout as the timeout and on-mode buffers.
            Mid(DCOffModeBits, RDR.Number, 1) = ChrW(RDR.DualCustody.OffMode)

            'Judging by the manual the masters can be group to group range
            'While the supervisor is switch passage cards.
            'Setup the master range if required
            If (RDR.DualCustody.MasterRange.BeginningGroup IsNot Nothing) And (RDR.DualCustody.MasterRange.EndingGroup IsNot Nothing) Then
                ' A door owns positions 2*Number-1 and 2*Number, holding the beginning group then
                ' the ending group. For example, door 3 with groups 4 to 9 writes ChrW(4) at
                ' position 5 and ChrW(9) at position 6. A door number outside 1 to 8 matches no
                ' Case, so its range is silently left at zeros. A range is written only when both
                ' ends are set; a half-filled range stays zero.
                Select Case CInt(RDR.Number)
                    Case 1
                        Mid(DCMasterRange, 1, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                      & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 2
                        Mid(DCMasterRange, 3, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 3
                        Mid(DCMasterRange, 5, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 4
                        Mid(DCMasterRange, 7, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 5
                        Mid(DCMasterRange, 9, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 6
                        Mid(DCMasterRange, 11, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 7
                        Mid(DCMasterRange, 13, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                    Case 8
                        Mid(DCMasterRange, 15, 2) = ChrW(CInt(RDR.DualCustody.MasterRange.BeginningGroup.Number)) _
                                                       & ChrW(CInt(RDR.DualCustody.MasterRange.EndingGroup.Number))
                End Select
            End If

            'Setup the supervisor range if required
            If (RDR.DualCustody.SupervisorRange.BeginningGroup IsNot Nothing) And (RDR.DualCustody.SupervisorRange.EndingGroup IsNot Nothing) Then
                ' Uses the same two-slot layout and the same skip rules as the master range, but
                ' writes into DCSupervisorRange.
                Select Case CInt(RDR.Number)
                    Case 1
                        Mid(DCSupervisorRange, 1, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 2
                        Mid(DCSupervisorRange, 3, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 3
                        Mid(DCSupervisorRange, 5, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 4
                        Mid(DCSupervisorRange, 7, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 5
                        Mid(DCSupervisorRange, 9, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 6
                        Mid(DCSupervisorRange, 11, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 7
                        Mid(DCSupervisorRange, 13, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                    Case 8
                        Mid(DCSupervisorRange, 15, 2) = ChrW(CInt(RDR.DualCustody.SupervisorRange.BeginningGroup.Number)) _
                                                           & ChrW(CInt(RDR.DualCustody.SupervisorRange.EndingGroup.Number))
                End Select
            End If
            'Range of cards that can be used.
            ' Use this if you wish everyone to have access.

            If (RDR.DualCustody.AnyCardRange.BeginningGroup IsNot Nothing) And (RDR.DualCustody.AnyCardRange.EndingGroup IsNot Nothing) Then
                ' Uses the same two-slot layout and skip rules again, for the any-card range. A
                ' door with no groups set keeps 0,0 here.
                Select Case CInt(RDR.Number)
                    Case 1
                        Mid(DCAnyCardRange, 1, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 2
                        Mid(DCAnyCardRange, 3, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 3
                        Mid(DCAnyCardRange, 5, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 4
                        Mid(DCAnyCardRange, 7, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 5
                        Mid(DCAnyCardRange, 9, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 6
                        Mid(DCAnyCardRange, 11, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 7
                        Mid(DCAnyCardRange, 13, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                    Case 8
                        Mid(DCAnyCardRange, 15, 2) = ChrW(CInt(RDR.DualCustody.AnyCardRange.BeginningGroup.Number)) _
                                                        & ChrW(CInt(RDR.DualCustody.AnyCardRange.EndingGroup.Number))
                End Select
            End If
        Next

        'Print Dual Custody Settings
        ' D148 Rdr1Timeout,Rdr2Timeout,Rdr3Timeout,Rdr4Timeout,Rdr5Timeout,Rdr6Timeout,Rdr7Timeout,Rdr8Timeout 
        ' D149 Rdr1OnMode,Rdr2OnMode,Rdr3OnMode,Rdr4OnMode,Rdr5OnMode,Rdr6OnMode,Rdr7OnMode,Rdr8OnMode 
        ' D150 Rdr1OnTz,Rdr2OnTz,Rdr3OnTz,Rdr4OnTz,Rdr5OnTz,Rdr6OnTz,Rdr7OnTz,Rdr8OnTz 
        ' D151 Rdr1OffMode,Rdr2OffMode,Rdr3OffMode,Rdr4OffMode,Rdr5OffMode,Rdr6OffMode,Rdr7OffMode,Rdr8OffMode 
        ' D152-D155  Master range
        ' Master1G1,Master1G2,Master2G1,Master2G2,Master3G1,Master3G2,Master4G1,Master4G2,Master5G1,Master5G2,
        '   Master6G1,Master6G2,Master7G1,Master7G2,Master8G1,Master8G2
        ' D156-159  Supervisor range
        ' Supervisor1G1,Supervisor1G2,Supervisor2G1,Supervisor2G2,Supervisor3G1,Supervisor3G2,Supervisor4G1,Supervisor4G2,
        '   Supervisor5G1,Supervisor5G2,Supervisor6G1,Supervisor6G2,Supervisor7G1,Supervisor7G2,Supervisor8G1,Supervisor8G2
        ' D160-163 - Any card range
        ' AnyCard1G1,AnyCard1G2,AnyCard2G1,AnyCard2G2,AnyCard3G1,AnyCard3G2,AnyCard4G1,AnyCard4G2,
        '   AnyCard5G1,AnyCard5G2,AnyCard6G1,AnyCard6G2,AnyCard7G1,AnyCard7G2,AnyCard8G1,AnyCard8G2,
        BLOB = DCTimeoutBits & DCOnModeBits & DCTimeZoneBits & DCOffModeBits & DCMasterRange & DCSupervisorRange & DCAnyCardRange
        ' The payload is built in the D148 to D163 order listed above: four 8-character blocks,
        ' then three 16-character blocks, 80 characters in all, equal to the 80 passed here. The
        ' site ID comes from the panel's parent and must convert to a Guid. The package is queued
        ' as ReaderSettings at Normal priority.
        Return Valvivio.DAL.ServerPackage.NewPackage(CType(p.Parent.ID, Guid), p.ID, 0, Nothing, BLOB, PackageType.ReaderSettings, CStr(11712), 0, 80, Nothing, PackagePriority.Normal)
    End Function

End Class
