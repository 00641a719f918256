Imports Valvivio.Enums
Imports Valvivio.DAL
Imports Valvivio.Tables
Imports System.Data.SqlClient
Imports System.Runtime
Imports Valvivio.Utilities.DAL.SQL
Imports Valvivio.Common
Imports GenericToolBox
Imports Valvivio.GenericClasses
Imports System.Text

Partial Public Class Comms

    Public Shared Function CreateIOCBOutputStatusPackage(ByVal p As Panel) As Guid
        ' These four panel types get no output status package. Nothing here is Guid.Empty, so
        ' callers must test for an empty Guid rather than for Nothing.
        If p.PanelType = PanelType.CA100 OrElse p.PanelType = PanelType.CA200 OrElse p.PanelType = PanelType.CA8WLS OrElse p.PanelType = PanelType.CA150WLN Then
            Return Nothing
        End If

        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, "", PackageType.IOCBOutputStatus, 9632, 0, 64, Nothing, PackagePriority.Normal)

    End Function


    Public Shared Function CreateIOCBInputStatusPackage(ByVal p As Panel) As Guid
        ' These four panel types get no input status package. The returned value is Guid.Empty.
        If p.PanelType = PanelType.CA100 OrElse p.PanelType = PanelType.CA200 OrElse p.PanelType = PanelType.CA8WLS OrElse p.PanelType = PanelType.CA150WLN Then
            Return Nothing
        End If

        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, "", PackageType.IOCBInputStatus, 6848, 0, 8, Nothing, PackagePriority.Normal)
    End Function

    ''' <summary>
    ''' A card count package is queued for every panel type, with no type check.
    ''' </summary>
    Public Shared Function CreatePanelCardCountPackage(ByVal p As Panel) As Guid
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Nothing, PackageType.CardCount, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    ''' <summary>
    ''' A jumper settings package is queued for every panel type, with no type check.
    ''' </summary>
    Public Shared Function CreateJumperSettingsPackage(ByVal p As Panel) As Guid
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Nothing, PackageType.RetrieveJumpers, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateDSCUpdateAllUsersPackage(ByVal intru As ICU) As Guid
        Dim NewServerPackageID As Guid = Nothing
        ' For DSCMaxsys nothing is queued, and Nothing returns Guid.Empty to the caller.
        If intru.PanelType <> PanelType.DSCMaxsys Then
            ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
            Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
            NewServerPackageID = ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PackageType.UpdateAllUsers, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)
        End If

        Return NewServerPackageID
    End Function

    Public Shared Function CreateDSCUpdateAllUsersPackageRow(ByVal intru As ICU) As DataRow

        ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PackageType.UpdateAllUsers, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)

    End Function

    Public Shared Function CreateDSCUpdateUserPackageRow(ByVal intru As ICU, UserNumber As Integer) As DataRow

        ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, Nothing, Nothing, Nothing, PackageType.UpdateUser, UserNumber, 1, MasterPIN, Nothing, PackagePriority.Normal)

    End Function

    Public Shared Function CreateDSCDeleteUserPackageRow(ByVal intru As ICU, UserNumber As Integer) As DataRow

        ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, Nothing, Nothing, Nothing, PackageType.DeleteUser, UserNumber, 1, MasterPIN, Nothing, PackagePriority.Normal)

    End Function


    '  Create The proper package (at the server) to tell a DSC panel that
    '  we want the time from it's internal clock / calender
    Public Shared Function CreateDSCClockSyncPackage(ByVal intru As ICU) As Guid
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        ' The package type is chosen by panel: DMPXR550 gets DMPClockSync (403) and every other
        ' panel gets ClockSync (209). Keep this in step with the Row version below.
        Dim PT As PackageType = If(intru.PanelType = PanelType.DMPXR550, PackageType.DMPClockSync, PackageType.ClockSync)
        Return ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PT, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function
    Public Shared Function CreateDSCClockSyncPackageRow(ByVal intru As ICU) As DataRow
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Dim PT As Integer = If(intru.PanelType = PanelType.DMPXR550, PackageType.DMPClockSync, PackageType.ClockSync)
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PT, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)

    End Function

    '  Create The proper package (at the server) to tell a DSC panel / partition
    '  to ARM unless a fault exists
    Public Shared Function CreateArmPartitionPackage(ByVal partition As IntrusionPartition, Optional ByVal PowSerWMaster As Boolean = False) As Guid

        ' The master PIN comes from user 40 of the partition's parent unit. List.Find returns the
        ' first match, so if several users carry number 40, the earliest in the list supplies the
        ' PIN.
        Dim MasterPIN As Integer = partition.Parent.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Dim PT As PackageType

        ' The PIN variant is used only when the flag is set. DMPXR550 and DSCMaxsys always get
        ' plain ArmPartition, even when the flag is set.
        If PowSerWMaster AndAlso partition.Parent.PanelType <> PanelType.DMPXR550 AndAlso partition.Parent.PanelType <> PanelType.DSCMaxsys Then
            PT = PackageType.ArmPartitionWithPIN
        Else
            PT = PackageType.ArmPartition
        End If
        ' The first two arguments are the unit's parent ID followed by the unit ID, the same order
        ' as intru.Parent.ID, intru.ID elsewhere.
        Return ServerPackage.NewPackage(partition.Parent.Parent.ID, partition.Parent.ID, 0, Nothing, Nothing, PT, partition.Number, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel / partition
    '  to disarm itself
    Public Shared Function CreateDisarmPartitionPackage(ByVal partition As IntrusionPartition) As Guid
        Dim MasterPIN As Integer = partition.Parent.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Return ServerPackage.NewPackage(partition.Parent.Parent.ID, partition.Parent.ID, 0, Nothing, Nothing, PackageType.DisarmPartition, partition.Number, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we need to Bypass a zone
    Public Shared Function CreateByPassZonePackage(ByVal zone As IntrusionZone) As Guid
        ' Bypass packages send 0 instead of the user 40 PIN.
        Dim MasterPIN As Integer = 0
        Dim PT As PackageType
        ' Only DSCMaxsys and DMPXR550 pick a bypass type. For any other panel, PT keeps the
        ' PackageType default of zero and the package is still queued.
        If zone.Parent.PanelType = PanelType.DSCMaxsys Then
            PT = PackageType.ZoneBypass
        ElseIf zone.Parent.PanelType = PanelType.DMPXR550 Then
            PT = PackageType.DMPZoneBypass
        End If
        Return ServerPackage.NewPackage(zone.Parent.Parent.ID, zone.Parent.ID, 0, Nothing, Nothing, PT, zone.Number, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we need to UnBypass a zone
    Public Shared Function CreateUnByPassZonePackage(ByVal zone As IntrusionZone) As Guid
        ' Unbypass packages send 0 instead of the user 40 PIN.
        Dim MasterPIN As Integer = 0
        Dim PT As PackageType
        ' Only DSCMaxsys and DMPXR550 pick an unbypass type. For any other panel, PT keeps the
        ' PackageType default of zero and the package is still queued.
        If zone.Parent.PanelType = PanelType.DSCMaxsys Then
            PT = PackageType.ZoneUnbypass
        ElseIf zone.Parent.PanelType = PanelType.DMPXR550 Then
            PT = PackageType.DMPZoneUnbypass
        End If
        Return ServerPackage.NewPackage(zone.Parent.Parent.ID, zone.Parent.ID, 0, Nothing, Nothing, PT, zone.Number, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we want the intrusion System Status Package
    Public Shared Function CreateDSCStatusRequestPackage(ByVal intru As ICU) As Guid
        ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        Return ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PackageType.IntrusionTest, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function
    Public Shared Function CreateDSCStatusRequestPackageRow(ByVal intru As ICU) As DataRow
        ' for DMP Panel , subsitue 2 byte form of  "User" from pg 64  to bytes 2 +3  in the cneter , bytes 4 + 5 are the pin
        Dim MasterPIN As Integer = intru.Users.ToList.Find(Function(x) x.Number = ICU.MasterUserNumber).PIN
        ' This passes a raw code rather than a PackageType member. Keep it in step with any change
        ' to the Guid version above.
        Dim PT As Integer = 205
        Return ServerPackage.NewPackageRow(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PT, 1, 1, MasterPIN, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateAreaArnAllPackage(ByVal intru As ICU, ArmAll As Boolean) As Guid
        ' Only DMPXR550 panels get an all-area package. Other panels get Guid.Empty.
        If intru.PanelType = PanelType.DMPXR550 Then
            Dim PT As PackageType
            If ArmAll = True Then
                PT = PackageType.ArmArea
            Else
                PT = PackageType.DisarmArea
            End If

            ' Area number 0 is passed where single-area packages pass area.Number.
            Return ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PT, 0, 1, 0, Nothing, PackagePriority.Normal)
        End If
        Return Nothing
    End Function

    Public Shared Function CreateArmAreaPackage(ByVal area As IntrusionArea) As Guid

        Return ServerPackage.NewPackage(area.Parent.Parent.ID, area.Parent.ID, 0, Nothing, Nothing, PackageType.ArmArea, area.Number, 1, 0, Nothing, PackagePriority.Normal)
    End Function
    Public Shared Function CreateDisarmAreaPackage(ByVal area As IntrusionArea) As Guid
        Return ServerPackage.NewPackage(area.Parent.Parent.ID, area.Parent.ID, 0, Nothing, Nothing, PackageType.DisarmArea, area.Number, 1, 0, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we want partiotn to arm or disarm is current status
    Public Shared Function CreateAreaStatusPackage(ByVal Area As IntrusionArea) As Guid
        Return ServerPackage.NewPackage(Area.Parent.Parent.ID, Area.Parent.ID, 0, Nothing, Nothing, PackageType.AreaStatus, Area.Number, 1, 0, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we want partiotn to arm or disarm is current status
    Public Shared Function CreateSystemStatusPackage(ByVal intru As ICU) As Guid
        ' Only DMPXR550 panels get a system status package. Other panels get Guid.Empty.
        If intru.PanelType = PanelType.DMPXR550 Then
            Return ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PackageType.SystemStatus, 0, 1, 0, Nothing, PackagePriority.Normal)
        End If
        Return Nothing
    End Function

    '  Create The proper package (at the server) to tell a DSC panel that
    '  we want partiotn to arm or disarm is current status
    Public Shared Function CreateZonetatusPackage(ByVal Zone As IntrusionZone) As Guid
        Return ServerPackage.NewPackage(Zone.Parent.Parent.ID, Zone.Parent.ID, 0, Nothing, Nothing, PackageType.ZoneStatus, Zone.Number, 1, 0, Nothing, PackagePriority.Normal)
    End Function

    '  Create The proper package (at the server) to tell a DSC panel 
    '  to rest its sensor

    Public Shared Function CreateSensorResetPackage(ByVal intru As ICU) As Guid

        Return ServerPackage.NewPackage(intru.Parent.ID, intru.ID, 0, Nothing, Nothing, PackageType.SensorReset, Nothing, 1, 0, Nothing, PackagePriority.Normal)
    End Function
    Public Shared Function CreateConnectedMaskPackageRow(ByVal p As Panel) As DataRow
        ' Only CA150EVKX gets a connected-mask row. Other panels get Nothing.
        If p.PanelType <> PanelType.CA150EVKX Then
            Return Nothing
        End If

        Return ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, String.Empty, PackageType.KONESpecificConnectedMask, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateConnectedMaskPackage(ByVal p As Panel) As Guid
        ' Only CA150EVKX gets a connected-mask package. Other panels get Guid.Empty.
        If p.PanelType <> PanelType.CA150EVKX Then
            Return Nothing
        End If

        Return ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, String.Empty, PackageType.KONESpecificConnectedMask, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateDisconnectedMaskPackageRow(ByVal p As Panel) As DataRow
        ' Only CA150EVKX gets a disconnected-mask row. Other panels get Nothing.
        If p.PanelType <> PanelType.CA150EVKX Then
            Return Nothing
        End If

        Return ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, String.Empty, PackageType.KONESpecificDisconnectedMask, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function CreateDisconnectedMaskPackage(ByVal p As Panel) As Guid
        ' Only CA150EVKX gets a disconnected-mask package. Other panels get Guid.Empty.
        If p.PanelType <> PanelType.CA150EVKX Then
            Return Nothing
        End If

        Return ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, String.Empty, PackageType.KONESpecificDisconnectedMask, 0, 0, 0, Nothing, PackagePriority.Normal)
    End Function

    Public Shared Function ZPad(iVal As String, newLen As Integer) As String


        ' newLen zeros are prefixed and the rightmost newLen characters are kept. ZPad("42", 5)
        ' gives "00042", and a longer input loses its leftmost characters: ZPad("123456", 4) gives
        ' "3456".
        Return Right(StrDup(newLen, "0") & Format(iVal), newLen)

    End Function

    Public Shared Function Padblank(swidth As Integer, pstr As String) As String
        ' Trailing spaces are dropped first, so the width check counts only the text that is kept.
        Dim pstr_ As String = RTrim(pstr)
        ' Short text is padded with spaces and long text is cut from the right. Padblank(5, "ab
        ' ") gives "ab   ", and Padblank(3, "abcdef") gives "abc".
        Padblank = If(Len(pstr_) < swidth, pstr_ & Space(swidth - Len(pstr_)), Left(pstr_, swidth))
    End Function

    Public Shared Function PadN(processString As String, newlen As Short) As String
        ' The string is padded with NUL characters, not spaces, to exactly newlen characters.
        ' PadN("AB", 4) gives "AB" plus two NULs, and longer input is cut from the right.
        PadN = Left(processString + StrDup(newlen, vbNullChar), newlen)
    End Function
    '+++++++++++++++++++++++++++++++++++++
    ' Convert Binary Array to Decimal

    Public Shared Function calcbin2den(bin As String) As String
        ' Any character CDbl cannot convert makes its addition fail, and the failure is skipped,
        ' so that position adds nothing to the total. An empty string returns "0".
        On Error Resume Next
        Dim Id As Integer, MM As Integer = 0, Raized As Integer
        Dim PV As String = ""
        Raized = 0
        Id = 1

        ' Digits are read from the rightmost end, each weighted by the next power of two. For
        ' example, "1011" gives 1 + 2 + 0 + 8 = 11.
        While Raized < Len(bin)
            Raized += 1
            If Raized > 1 Then Id *= 2
            PV = Left(Right(bin, Raized), 1)
            MM = MM + Id * CDbl(PV)
        End While

        calcbin2den = CStr(MM)

    End Function

    Public Shared Function AscB(value As Char) As Byte
        ' Encoding.Unicode is UTF-16 little-endian, so the first byte is the low byte of the
        ' character code. 'A' gives 65, and U+0100 gives 0 because the high byte is dropped.
        Return System.Text.Encoding.Unicode.GetBytes(value).First()
    End Function

End Class
