' Builds the configuration packages sent to a newly added panel: elevator floor time-zone tables,
' default auxiliary outputs, and the password, name and option bytes. Each package carries a
' target address, an offset and a byte length. Some methods pass each package straight to
' ServerPackage.NewPackage. Others collect the results of ServerPackage.NewPackageRow into a list
' and return it to the caller. KC2A, KC4A and KC8A panels instead get one serialized
' SetPanelConfig command as a hex string. That block is written out three times, so a change to it
' must be made in all three places.
Imports System.Runtime.CompilerServices
Imports System.Net.Sockets
Imports Valvivio.DAL
Imports System.Collections.Generic
Imports System.ServiceProcess
Imports System.Reflection.Assembly
Imports System.Linq
Imports Telerik.Reporting
Imports System.Xml.Serialization



Partial Public Class Comms


    ''' <summary>
    ''' Returns two rows: a 40-byte floor table at address 308*3 = 924, then a single 255 byte at
    ''' 191. Each floor writes one character at position floor.Number, so floor numbers are 1-based
    ''' and the table holds floors 1 to 40. For example, floor 3 assigned to a site zone numbered 5
    ''' puts ChrW(5) in character 3.
    ''' </summary>
    Public Shared Function CreateAssignTZFloorPackageRowsOnNewECU(ByVal e As ECU)
        Dim assignTZtoFloorList As New List(Of DataRow)
        ' Starts every floor at 0, so floors the loop does not set, or whose zone is not found,
        ' stay 0.
        Dim PackageData As String = New String((Chr(0)), 40)
        For Each floor In e.Bank.Floors


            Dim tz As TimeZone = floor.AssignedTimeZone
            If tz = TimeZone.AllDay Then
                Mid(PackageData, floor.Number, 1) = ChrW(255)
            ElseIf tz = TimeZone.NotApplicable Then
                Mid(PackageData, floor.Number, 1) = Chr(0)
            Else
                ' Assumes the ECU's parent is a Site. The lookup matches zones by ID and skips
                ' site entries with no time zone. If nothing matches, the floor keeps its 0 byte.
                Dim timeZoneAddress As TimeZoneSettingsBySite = CType(e.Parent, Site).TimeZones.FirstOrDefault(Function(z) z.TimeZone IsNot Nothing AndAlso z.TimeZone.ID = floor.AssignedTimeZone.ID)
                If timeZoneAddress IsNot Nothing Then
                    Mid(PackageData, floor.Number, 1) = ChrW(timeZoneAddress.Number)
                End If
            End If
        Next
        'new update floor zone info
        assignTZtoFloorList.Add(ServerPackage.NewPackageRow(e.Parent.ID, e.ID, 0, Nothing, PackageData, Enums.PackageType.AssignTZToFloor, 308 * 3, 0, 40, Nothing, Enums.PackagePriority.Normal))
        'new enable floor zone
        PackageData = ChrW(255)
        assignTZtoFloorList.Add(ServerPackage.NewPackageRow(e.Parent.ID, e.ID, 0, Nothing, PackageData, Enums.PackageType.AssignTZToFloor, 191, 0, 1, Nothing, Enums.PackagePriority.Normal))

        Return assignTZtoFloorList
    End Function

    ''' <summary>
    ''' Queues the power-failure, invalid-credential and keypad-duress output settings for an access
    ''' panel. CA150WLN and CA8WLS panels get nothing.
    ''' </summary>
    Public Shared Sub CreateACUDefaultOutputsPackage(ByVal a As ACU)
        If a.PanelType = Enums.PanelType.CA150WLN Or a.PanelType = Enums.PanelType.CA8WLS Then
            Return
        End If
        If a.PanelType = Enums.PanelType.KC2A OrElse
           a.PanelType = Enums.PanelType.KC4A OrElse
            a.PanelType = Enums.PanelType.KC8A Then

            ' Any setting left as Nothing on the panel becomes 0 in the command. FillOutPanelInfo
            ' runs last so it sees the fields filled in here.
            Dim cmd As SolusCommunicationLibrary.Commands.SetPanelConfig = New SolusCommunicationLibrary.Commands.SetPanelConfig
            cmd.Name = a.Name
            cmd.PowerFailureDelay = CByte(If(a.PowerFailureDelay Is Nothing, 0, a.PowerFailureDelay))
            cmd.PowerFailureOutput = CByte(If(a.PowerFailureOutput Is Nothing, 0, a.PowerFailureOutput.Number))
            cmd.InvalidCredentialOutput = CByte(If(a.InvalidCredentialOutput Is Nothing, 0, a.InvalidCredentialOutput.Number))
            cmd.KeypadDuressOutput = CByte(If(a.KeypadDuressOutput Is Nothing, 0, a.KeypadDuressOutput.Number))
            cmd.SupervisonMode = a.SupervisionMode
            cmd.ReaderFormat = a.ReaderJumpers
            If a.AntiPassbackSettings IsNot Nothing Then
                cmd.AntiPassbackMode = a.AntiPassbackSettings.Mode
                If a.AntiPassbackSettings.ExecutiveGroups IsNot Nothing Then
                    cmd.AntiPassbackExecutiveGroupBegin = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number))
                    cmd.AntiPassbackExecutiveGroupEnd = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number))
                End If
                cmd.AntiPassbackTimed = CByte(If(a.AntiPassbackSettings.TimedMinutes, 0))
            End If
            FillOutPanelInfo(a, cmd)
            ' Serialize is called twice, once for the payload and once for the length. The payload
            ' is the byte array as hex with the dashes removed, so bytes 0A FF become "0AFF" with
            ' length 2.
            ServerPackage.NewPackage(a.Parent.id, a.ID, 1, a.ID, BitConverter.ToString(cmd.Serialize).Replace("-", ""), cmd.CommandType, String.Empty, 0, cmd.Serialize.Length, String.Empty,
                                     Enums.PackagePriority.Normal)
            Return
        End If

        ' Defaults used when the panel has no value: a delay of 2 and output 0.
        Dim powerFailureDelay As String = Chr(2)
        Dim powerFailureOutput As String = Chr(0)
        Dim invalidCredentialOutput As String = Chr(0)
        Dim keypadDuressOutput As String = Chr(0)

        If a.PowerFailureDelay IsNot Nothing Then
            ' The number is written as a single character whose code is the value, so a delay of 5
            ' becomes ChrW(5).
            powerFailureDelay = ChrW(CInt(Val(a.PowerFailureDelay)))
        End If

        If a.PowerFailureOutput IsNot Nothing Then
            powerFailureOutput = ChrW(CInt(Val(a.PowerFailureOutput.Number)))
        End If

        If a.InvalidCredentialOutput IsNot Nothing Then
            invalidCredentialOutput = ChrW(CInt(Val(a.InvalidCredentialOutput.Number)))
        End If

        If a.KeypadDuressOutput IsNot Nothing Then
            keypadDuressOutput = ChrW(CInt(Val(a.KeypadDuressOutput.Number)))
        End If

        ' Four separate one-byte packages go to addresses 1171, 1168, 1170 and 1169. All four use
        ' the AuxOutputPowerFailure type.
        ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, powerFailureDelay, Enums.PackageType.AuxOutputPowerFailure, 1171, 0, 1, Nothing, Enums.PackagePriority.Normal)
        ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, powerFailureOutput, Enums.PackageType.AuxOutputPowerFailure, 1168, 0, 1, Nothing, Enums.PackagePriority.Normal)
        ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, invalidCredentialOutput, Enums.PackageType.AuxOutputPowerFailure, 1170, 0, 1, Nothing, Enums.PackagePriority.Normal)
        ServerPackage.NewPackage(a.Parent.ID, a.ID, 0, a.ID, keypadDuressOutput, Enums.PackageType.AuxOutputPowerFailure, 1169, 0, 1, Nothing, Enums.PackagePriority.Normal)
    End Sub


    ''' <summary>
    ''' Builds the same packages as CreateACUDefaultOutputsPackage but returns them as rows.
    ''' CA150WLN and CA8WLS get an empty list. KC panels get a one-row list.
    ''' </summary>
    Public Shared Function CreateACUDefaultOutputsPackageRows(ByVal a As ACU)
        Dim rowsList As New List(Of DataRow)
        If a.PanelType = Enums.PanelType.CA150WLN Or a.PanelType = Enums.PanelType.CA8WLS Then
            Return rowsList
        End If
        If a.PanelType = Enums.PanelType.KC2A OrElse
           a.PanelType = Enums.PanelType.KC4A OrElse
            a.PanelType = Enums.PanelType.KC8A Then

            Dim cmd As SolusCommunicationLibrary.Commands.SetPanelConfig = New SolusCommunicationLibrary.Commands.SetPanelConfig
            cmd.Name = a.Name
            ' The If coalescing form has the same result as the Is Nothing test in the other two
            ' copies.
            cmd.PowerFailureDelay = CByte(If(a.PowerFailureDelay, 0))
            cmd.PowerFailureOutput = CByte(If(a.PowerFailureOutput Is Nothing, 0, a.PowerFailureOutput.Number))
            cmd.InvalidCredentialOutput = CByte(If(a.InvalidCredentialOutput Is Nothing, 0, a.InvalidCredentialOutput.Number))
            cmd.KeypadDuressOutput = CByte(If(a.KeypadDuressOutput Is Nothing, 0, a.KeypadDuressOutput.Number))
            cmd.SupervisonMode = a.SupervisionMode
            cmd.ReaderFormat = a.ReaderJumpers
            If a.AntiPassbackSettings IsNot Nothing Then
                cmd.AntiPassbackMode = a.AntiPassbackSettings.Mode
                If a.AntiPassbackSettings.ExecutiveGroups IsNot Nothing Then

                    cmd.AntiPassbackExecutiveGroupBegin = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number))
                    cmd.AntiPassbackExecutiveGroupEnd = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number))
                End If
                cmd.AntiPassbackTimed = CByte(If(a.AntiPassbackSettings.TimedMinutes, 0))
            End If
            FillOutPanelInfo(a, cmd)
            rowsList.Add(ServerPackage.NewPackageRow(a.Parent.id, a.ID, 1, a.ID, BitConverter.ToString(cmd.Serialize).Replace("-", ""), cmd.CommandType, String.Empty, 0, cmd.Serialize.Length, String.Empty,
                                     Enums.PackagePriority.Normal))
            Return rowsList
        End If

        Dim powerFailureDelay As String = Chr(2)
        Dim powerFailureOutput As String = Chr(0)
        Dim invalidCredentialOutput As String = Chr(0)
        Dim keypadDuressOutput As String = Chr(0)

        If a.PowerFailureDelay IsNot Nothing Then
            powerFailureDelay = ChrW(CInt(Val(a.PowerFailureDelay)))
        End If

        If a.PowerFailureOutput IsNot Nothing Then
            powerFailureOutput = ChrW(CInt(Val(a.PowerFailureOutput.Number)))
        End If

        If a.InvalidCredentialOutput IsNot Nothing Then
            invalidCredentialOutput = ChrW(CInt(Val(a.InvalidCredentialOutput.Number)))
        End If

        If a.KeypadDuressOutput IsNot Nothing Then
            keypadDuressOutput = ChrW(CInt(Val(a.KeypadDuressOutput.Number)))
        End If

        rowsList.Add(ServerPackage.NewPackageRow(a.Parent.ID, a.ID, 0, a.ID, powerFailureDelay, Enums.PackageType.AuxOutputPowerFailure, 1171, 0, 1, Nothing, Enums.PackagePriority.Normal))
        rowsList.Add(ServerPackage.NewPackageRow(a.Parent.ID, a.ID, 0, a.ID, powerFailureOutput, Enums.PackageType.AuxOutputPowerFailure, 1168, 0, 1, Nothing, Enums.PackagePriority.Normal))
        rowsList.Add(ServerPackage.NewPackageRow(a.Parent.ID, a.ID, 0, a.ID, invalidCredentialOutput, Enums.PackageType.AuxOutputPowerFailure, 1170, 0, 1, Nothing, Enums.PackagePriority.Normal))
        rowsList.Add(ServerPackage.NewPackageRow(a.Parent.ID, a.ID, 0, a.ID, keypadDuressOutput, Enums.PackageType.AuxOutputPowerFailure, 1169, 0, 1, Nothing, Enums.PackagePriority.Normal))
        Return rowsList
    End Function

    ''' <summary>
    ''' Sends the panel's initial settings. KC panels get only a SetPanelConfig command. Every other
    ''' type gets a password package and, where the rules below allow, a name package and a two-byte
    ''' option package.
    ''' </summary>
    Public Shared Sub CreateNewPanelPasswordPackage(ByVal p As Panel)


        If p.PanelType = Enums.PanelType.KC2A OrElse
           p.PanelType = Enums.PanelType.KC4A OrElse
            p.PanelType = Enums.PanelType.KC8A Then
            ' DirectCast throws InvalidCastException if a panel of a KC type is not an ACU.
            Dim a As ACU = DirectCast(p, ACU)
            Dim cmd As SolusCommunicationLibrary.Commands.SetPanelConfig = New SolusCommunicationLibrary.Commands.SetPanelConfig
            cmd.Name = a.Name
            cmd.PowerFailureDelay = CByte(If(a.PowerFailureDelay Is Nothing, 0, a.PowerFailureDelay))
            cmd.PowerFailureOutput = CByte(If(a.PowerFailureOutput Is Nothing, 0, a.PowerFailureOutput.Number))
            cmd.InvalidCredentialOutput = CByte(If(a.InvalidCredentialOutput Is Nothing, 0, a.InvalidCredentialOutput.Number))
            cmd.KeypadDuressOutput = CByte(If(a.KeypadDuressOutput Is Nothing, 0, a.KeypadDuressOutput.Number))
            cmd.SupervisonMode = a.SupervisionMode
            cmd.ReaderFormat = a.ReaderJumpers
            If a.AntiPassbackSettings IsNot Nothing Then
                cmd.AntiPassbackMode = a.AntiPassbackSettings.Mode
                If a.AntiPassbackSettings.ExecutiveGroups IsNot Nothing Then
                    cmd.AntiPassbackExecutiveGroupBegin = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number))
                    cmd.AntiPassbackExecutiveGroupEnd = CShort(If(a.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing, 0, a.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number))
                End If
                cmd.AntiPassbackTimed = CByte(If(a.AntiPassbackSettings.TimedMinutes, 0))
            End If

            FillOutPanelInfo(a, cmd)
            ServerPackage.NewPackage(a.Parent.id, a.ID, 1, a.ID, BitConverter.ToString(cmd.Serialize).Replace("-", ""), cmd.CommandType, String.Empty, 0, cmd.Serialize.Length, String.Empty, Enums.PackagePriority.Normal)
            Return
        End If

        ' The password is right-trimmed and ended with Chr(13), brought to 7 characters by PadN,
        ' then closed with Chr(3). The 8 characters go to address 8*161 = 1288.
        Dim PackageData As String = PadN(RTrim(p.Password) & Chr(13), 7) & Chr(3)
        ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, PackageData, Enums.PackageType.Password, 8 * 161, 0, 8, Nothing, Enums.PackagePriority.Normal)

        ' ICU panels get no name package.
        If Not TypeOf p Is ICU Then
            Select Case p.PanelType
                Case Enums.PanelType.ECU_303,
                     Enums.PanelType.ECU_304
                    Dim e As ECU = p
                    ' For ECUs the name is rebuilt as 9 padded characters of the name without
                    ' leading asterisks, then "K1", the Kiosk value, "F" and a two-digit floor.
                    ' COP sub-types use "00" for the floor. For example, "*Lift A" with kiosk 2 on
                    ' floor 7 gives "Lift A   K12F07" plus Chr(13). That is 16 characters when
                    ' Kiosk prints as one digit.
                    PackageData = String.Format("{0}K{1}{2}F{3}", Mid(p.Name.TrimStart("*"c), 1, 9).PadRight(9, " "c), 1, e.Kiosk, If(e.SubType = Enums.ECUSubType.COP, "00", e.Floor.Number.ToString.PadLeft(2, "0"c))) & Chr(13)
                Case Else
                    ' Other panels send the name without leading asterisks, ended with Chr(13),
                    ' sized by Padblank.
                    PackageData = Padblank(15, p.Name.TrimStart("*"c) & Chr(13))
            End Select
            ' The name package is always declared as 16 bytes at address 12*16 = 192.
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, PackageData, Enums.PackageType.PanelName, 12 * 16, 0, 16, Nothing, Enums.PackagePriority.Normal)
        End If

        ' CA100, CA8WLS, CA150WLN and CA150EVKX panels skip the option bytes.
        If Not p.PanelType = Enums.PanelType.CA100 AndAlso Not p.PanelType = Enums.PanelType.CA8WLS AndAlso Not p.PanelType = Enums.PanelType.CA150WLN AndAlso Not p.PanelType = Enums.PanelType.CA150EVKX Then
            Dim Config As Byte = 0
            Dim ReaderJumpers As String

            ' Config starts at 0 and each flag has its own bit, so Xor here only sets bits. The
            ' flags use bits 7 down to 2. Supervision uses the low two bits: NonSupervised gives
            ' 3, SingleSupervised gives 2, and any other mode leaves 0. For example, IOCBComms
            ' plus ReaderLED with SingleSupervised gives 128+16+2 = 146.
            If p.IOCBComms Then Config = Config Xor 128
            If p.CardCountdown Then Config = Config Xor 64
            If p.LockdownLED Then Config = Config Xor 32
            If p.ReaderLED Then Config = Config Xor 16
            If p.ExtendedEntryRelay Then Config = Config Xor 8
            If p.CardLockoutSkip Then Config = Config Xor 4

            Select Case p.SupervisionMode
                Case Enums.SupervisionMode.NonSupervised
                    Config = Config Xor 1
                    Config = Config Xor 2
                Case Enums.SupervisionMode.SingleSupervised
                    Config = Config Xor 2
            End Select

            ' The six-character string from ZPad has each "0" and "1" swapped; other characters
            ' are left as they are. "01" is then put in front to make eight digits, so "000101"
            ' becomes "01111010" before calcbin2den turns it into the second byte.
            ReaderJumpers = ZPad(CInt(p.ReaderJumpers), 6)
            For i As Integer = 1 To 6
                If Mid(ReaderJumpers, i, 1) = "0" Then
                    Mid(ReaderJumpers, i, 1) = "1"
                ElseIf Mid(ReaderJumpers, i, 1) = "1" Then
                    Mid(ReaderJumpers, i, 1) = "0"
                End If
            Next
            ReaderJumpers = "01" & ReaderJumpers

            PackageData = ChrW(Config) & ChrW(calcbin2den(ReaderJumpers))

            ' The two option bytes go to address 123*2 = 246 under the Password package type.
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, PackageData, Enums.PackageType.Password, 123 * 2, 0, 2, Nothing, Enums.PackagePriority.Normal)
        End If
    End Sub

End Class
