' Builds outgoing command packages for panels: relay on/off for auxiliary outputs, arm/disarm and
' override changes for IOCB outputs and inputs, time-zone flips, and status requests for doors,
' readers, inputs, outputs, floors and time zones. Each function packs its payload as a string of
' characters and passes it, with a package type, command code and payload length, to
' ServerPackage.NewPackage. The functions are Shared and independent, so they can be called in any
' order. Most return the Guid from NewPackage, or an empty Guid when the panel type or IOCB type
' is not handled; the relay builders always return True.
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports SolusCommunicationLibrary.Commands

Partial Public Class Comms


#Region "Create Outgoing Packages"

    ''' <summary>
    ''' Outputs 1–8 use command &amp;H6C0 and outputs 9–16 use &amp;H6C8, with the bit offset taken
    ''' within that group of eight. For example, number 10 gives offset 1, command &amp;H6C8 and
    ''' character value 2. Across these relay builders the first character holds the on/off bits and
    ''' the second marks which outputs are affected, so "on" repeats the same mask in both
    ''' characters.
    ''' </summary>
    Public Shared Function CreateAuxiliaryOutputFlipOnRelayPackage(ByVal ID As Guid, ByVal number As Integer, ByVal siteID As Guid, ByVal panelID As Guid) As Boolean
        Dim tmpOffset As Integer = number - 1
        Dim tmpCommand As String = &H6C0
        If number > 8 Then
            tmpOffset = tmpOffset - 8
            tmpCommand = &H6C8
        End If
        Dim c As String = ChrW(Math.Pow(2, tmpOffset)) & ChrW(Math.Pow(2, tmpOffset))
        ' The site ID and panel ID address the package, ID names the device, and the final 2 is
        ' the two-character payload length.
        ServerPackage.NewPackage(siteID, panelID, 0, ID, c, Enums.PackageType.DeviceToggle, tmpCommand, 0, 2)
        Return True
    End Function

    Public Shared Function CreateAuxiliaryOutputFlipOffRelayPackage(ByVal ID As Guid, ByVal number As Integer, ByVal siteID As Guid, ByVal panelID As Guid) As Boolean
        Dim tmpOffset As Integer = number - 1
        Dim tmpCommand As String = &H6C0
        If number > 8 Then
            tmpOffset = tmpOffset - 8
            tmpCommand = &H6C8
        End If
        ' "Off" keeps the second character as the selection mask and sets the state character to
        ' zero.
        Dim c As String = vbNullChar & ChrW(Math.Pow(2, tmpOffset))
        ServerPackage.NewPackage(siteID, panelID, 0, ID, c, Enums.PackageType.DeviceToggle, tmpCommand, 0, 2)
        Return True

    End Function

    ''' <summary>
    ''' Builds at most one package per group of eight outputs and returns True even when nothing is
    ''' sent. Because bits are combined with Xor, a number listed twice cancels itself. For example,
    ''' [3, 3] leaves both masks at 0 and creates no package, while [2, 10] sets mask 2 in both
    ''' groups.
    ''' </summary>
    Public Shared Function CreateAuxiliaryOutputsFlipOffRelayPackage(ByVal aoNumbers As List(Of Integer), ByVal siteID As Guid, ByVal panelID As Guid) As Boolean
        Dim firstByteParity As Long = 0
        Dim secondByteParity As Long = 0

        For Each num As Integer In aoNumbers
            If num <= 8 Then firstByteParity = firstByteParity Xor Math.Pow(2, num - 1) Else secondByteParity = secondByteParity Xor Math.Pow(2, num - 8 - 1)
        Next

        ' The panel ID is used both as the panel and as the device ID, because no single output
        ' owns this package.
        If firstByteParity > 0 Then ServerPackage.NewPackage(siteID, panelID, 0, panelID, vbNullChar & ChrW(firstByteParity), Enums.PackageType.DeviceToggle, &H6C0, 0, 2)
        If secondByteParity > 0 Then ServerPackage.NewPackage(siteID, panelID, 0, panelID, vbNullChar & ChrW(secondByteParity), Enums.PackageType.DeviceToggle, &H6C8, 0, 2)
        Return True
    End Function

    ''' <summary>
    ''' Panel types CA8WLS and CA150WLN return an empty Guid. The Xor masks select every listed
    ''' output; duplicate numbers cancel out.
    ''' </summary>
    Public Shared Function CreateAuxOutputFlipAllPackage(ByVal A As ACU, ByVal AllOn As Boolean) As Guid
        If A.PanelType = PanelType.CA8WLS OrElse A.PanelType = PanelType.CA150WLN Then
            Return Nothing
        Else
            Dim First8 As Long
            Dim Second8 As Long
            Dim Upper8 As Long
            For Each Aux As AuxiliaryOutput In A.AuxiliaryOutputs
                If Aux.Number < 9 Then
                    Second8 = Second8 Xor Math.Pow(2, Aux.Number - 1)
                Else
                    Upper8 = Upper8 Xor Math.Pow(2, Aux.Number - 9)
                End If
            Next

            ' A state of 255 turns all selected outputs on and 0 turns them off. The mask in the
            ' second character decides which of them actually change.
            If AllOn Then
                First8 = 255
            Else
                First8 = 0
            End If

            ' With more than eight outputs, the package for outputs 9–16 is created first. Only
            ' the Guid of the package for outputs 1–8 is returned to the caller.
            If A.AuxiliaryOutputs.Count > 8 Then
                ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, A.ID, ChrW(First8) & ChrW(Upper8), Enums.PackageType.DeviceToggle, &H6C8, 0, 2)
            End If
            Return ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, A.ID, ChrW(First8) & ChrW(Second8), Enums.PackageType.DeviceToggle, &H6C0, 0, 2)
        End If
    End Function

    ''' <summary>
    ''' Only output IOCBs are pulsed. The payload is empty, and the IOCB number is passed where
    ''' other builders pass the payload length. Site and panel come from the grandparent and parent.
    ''' </summary>
    Public Shared Function CreateIOCBPulsePackage(ByVal i As IOCB) As Guid

        If i.Type = Enums.IOCBType.Output Then
            Return ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, Nothing, Enums.PackageType.IOCBPulse, 0, 0, i.Number)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Sends one character per output position, 64 in all, at a 1-based index given by the output's
    ''' Number. The target output gets 0. Other outputs resend their current state so it is not
    ''' lost: a manual output gets 128 when armed and 64 otherwise, and an automatic output gets
    ''' &amp;H10 when armed and 0 otherwise.
    ''' </summary>
    Public Shared Function CreateIOCBRevertPackage(ByVal i As IOCB) As Guid
        Dim strBits As String
        If i.Type = Enums.IOCBType.Output Then
            strBits = New String(ChrW(0), 64)

            For Each a As IOCB In i.Parent.IOCBOutputs
                If a = i Then
                    Mid(strBits, a.Number) = ChrW(0)
                ElseIf a.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                    If a.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(strBits, a.Number) = (ChrW(128))
                    Else
                        Mid(strBits, a.Number) = (ChrW(64))
                    End If
                Else
                    If a.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(strBits, a.Number) = ChrW(&H10)
                    Else
                        Mid(strBits, a.Number) = ChrW(0)
                    End If
                End If
            Next
            Return ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, strBits, Enums.PackageType.DeviceToggle, &H25A0, 0, 64)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function CreateIOCBTogglePackage(ByVal i As IOCB) As Guid
        ' strBits is created before the type check because the input branch below writes into it
        ' as well.
        Dim strBits As String = New String(ChrW(0), 64)
        If i.Type = Enums.IOCBType.Output Then

            For Each a As IOCB In i.Parent.IOCBOutputs
                ' The target output gets the opposite of its current state: 64 if it is armed now,
                ' 128 if it is not. Every other output resends its state in the same way as the
                ' revert builder.
                If a = i Then
                    If a.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(strBits, a.Number) = (ChrW(64))
                    Else
                        Mid(strBits, a.Number) = (ChrW(128))
                    End If
                Else
                    If a.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        If a.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                            Mid(strBits, a.Number) = (ChrW(128))
                        Else
                            Mid(strBits, a.Number) = (ChrW(64))
                        End If
                    Else
                        If a.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                            Mid(strBits, a.Number) = ChrW(&H10)
                        Else
                            Mid(strBits, a.Number) = ChrW(0)
                        End If
                    End If
                End If
            Next
            Return ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, strBits, Enums.PackageType.DeviceToggle, &H25A0, 0, 64)
        ElseIf i.Type = Enums.IOCBType.Input Then
            ' For inputs, strBits holds the arm state and InputOverrideBits holds the override
            ' flags. The two are merged per input at the end of each pass through the loop.
            Dim InputOverrideBits As String = New String(ChrW(0), 64)
            For Each u As IOCB In i.Parent.IOCBInputs
                If u = i Then
                    If u.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                        Mid(strBits, u.Number) = (ChrW(64))
                    ElseIf u.ArmedStatus.ToString = Enums.ArmedStatus.Armed.ToString Then
                        Mid(strBits, u.Number) = ChrW(192)
                    End If
                Else
                    If u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        If u.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                            Mid(strBits, u.Number) = ChrW(192)
                        End If
                    End If
                    If u.ArmedStatusReason = Enums.ArmedStatusReason.Auto Then
                        If u.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                            Mid(strBits, u.Number) = ChrW(64)
                        End If
                    End If
                End If

                ' On a panel with 32 or fewer inputs, input numbers above 32 get no override
                ' flags. Because And is not short-circuited, both comparisons are always
                ' evaluated.
                If u.Number > 32 And i.Parent.IOCBInputs.Count < 33 Then
                    Mid(InputOverrideBits, u.Number) = ChrW(0)
                ElseIf u = i Then
                    If u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        Mid(InputOverrideBits, u.Number) = ChrW(32)
                    Else
                        Mid(InputOverrideBits, u.Number) = ChrW(128)
                    End If
                ElseIf u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                    Mid(InputOverrideBits, u.Number) = ChrW(160)
                Else
                    Mid(InputOverrideBits, u.Number) = ChrW(0)
                End If
                ' Keeps the low seven bits of the state character and ORs in the override
                ' character, so bit 7 comes only from the override. For example, an armed
                ' automatic target has state 192 and override 128, giving (192 And &H7F) Or 128 =
                ' 192. A manual input that is not the target and is disarmed has state 192 and
                ' override 160, giving 64 Or 160 = 224.
                Dim iOR As Integer = (AscB(Mid(strBits, u.Number, 1)) And &H7F) Or AscB(Mid(InputOverrideBits, u.Number, 1))
                Mid(strBits, u.Number) = ChrW(iOR)
            Next
            Return ServerPackage.NewPackage(i.Parent.Parent.ID, i.Parent.ID, 0, i.ID, strBits, Enums.PackageType.DeviceToggle, &H2550, 0, 64)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Panel types CA100, CA200, CA8WLS and CA150WLN return an empty Guid. The output branch fills
    ''' all 64 positions whatever the number of outputs; "@" is character 64, the same value used
    ''' elsewhere for disarm.
    ''' </summary>
    Public Shared Function CreateIOCBToggleAllPackage(ByVal A As ACU, ByVal Output As Boolean, ByVal AllOn As Boolean) As Guid
        If A.PanelType = PanelType.CA100 OrElse A.PanelType = PanelType.CA200 OrElse A.PanelType = PanelType.CA8WLS OrElse A.PanelType = PanelType.CA150WLN Then
            Return Nothing
        Else
            Dim strBits As String
            If Output Then
                If AllOn Then
                    strBits = New String(ChrW(128), 64)
                Else
                    strBits = New String("@"c, 64)
                End If
                Return ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, A.ID, strBits, Enums.PackageType.DeviceToggle, &H25A0, 0, 64)
            Else
                ' Inputs keep their current disarmed states. AllOn sets an override of 32 for
                ' manual inputs and 0 for the rest; otherwise manual inputs get 160 and the rest
                ' get 128. The two strings are merged as in the single-input toggle.
                Dim InputOverrideBits As String = New String(ChrW(0), 64)
                strBits = New String(ChrW(0), 64)
                For Each u As IOCB In A.IOCBInputs
                    If u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                        If u.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                            Mid(strBits, u.Number) = ChrW(192)
                        End If
                    End If
                    If u.ArmedStatusReason = Enums.ArmedStatusReason.Auto Then
                        If u.ArmedStatus.ToString = Enums.ArmedStatus.Disarmed.ToString Then
                            Mid(strBits, u.Number) = ChrW(64)
                        End If
                    End If
                    If AllOn Then
                        If u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                            Mid(InputOverrideBits, u.Number) = ChrW(32)
                        Else
                            Mid(InputOverrideBits, u.Number) = ChrW(0)
                        End If
                    Else
                        If u.ArmedStatusReason = Enums.ArmedStatusReason.Manual Then
                            Mid(InputOverrideBits, u.Number) = ChrW(160)
                        Else
                            Mid(InputOverrideBits, u.Number) = ChrW(128)
                        End If
                    End If
                    Dim iOR As Integer = (AscB(Mid(strBits, u.Number, 1)) And &H7F) Or AscB(Mid(InputOverrideBits, u.Number, 1))
                    Mid(strBits, u.Number) = ChrW(iOR)
                Next
                ' Unlike the output branch, this package passes an empty device ID.
                Return ServerPackage.NewPackage(A.Parent.ID, A.ID, 0, Nothing, strBits, Enums.PackageType.DeviceToggle, &H2550, 0, 64)
            End If
        End If
    End Function

    ''' <summary>
    ''' Packs time zones 0–253 into 32 characters, eight per character, with bit (i Mod 8). A byte
    ''' is flushed at each multiple of 8 before that zone is handled: 31 flushes from 8 to 248, plus
    ''' the final byte that holds zones 248–253. A listed zone's bit is set when its current status
    ''' is False, so it flips; an unlisted zone's bit copies its current status. A zone with no
    ''' status entry, or a panel that is neither ACU nor ECU, leaves the bit 0. For example, listing
    ''' zone 3 while it is off sets value 8 in the first character.
    ''' </summary>
    Public Shared Function CreateTimeZoneTogglePackage(ByVal p As Panel, ByVal TZNumber As List(Of Integer)) As Guid
        Dim Timezones As String = Nothing
        Dim tmpByte As Integer = 0
        For i = 0 To 253
            If i > 0 And i Mod 8 = 0 Then
                Timezones &= ChrW(tmpByte)
                tmpByte = 0
            End If
            Dim tImeZ As TimeZoneStatus = Nothing


            If TypeOf p Is ACU Then
                tImeZ = CType(p, ACU).TimeZonesStatus.FirstOrDefault(Function(w) w.Number = i)
            End If
            If TypeOf p Is ECU Then
                tImeZ = CType(p, ECU).TimeZonesStatus.FirstOrDefault(Function(w) w.TimeZoneNumber = i)
            End If

            If tImeZ IsNot Nothing Then

                If TZNumber.Contains(i) Then
                    If tImeZ.Status = False Then tmpByte = tmpByte Or Math.Pow(2, (i Mod 8))
                Else
                    If tImeZ.Status Then tmpByte = tmpByte Or Math.Pow(2, (i Mod 8))
                End If
            End If
        Next
        Timezones &= ChrW(tmpByte)
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, Timezones, Enums.PackageType.DeviceToggle, &H200, 2, 32)
    End Function

    Public Shared Function CreateDoorStatusPackage(ByVal p As Panel) As Guid
        If p.PanelType = PanelType.KC2A OrElse p.PanelType = PanelType.KC4A OrElse p.PanelType = PanelType.KC8A Then
            Dim P_Door_Status_Request As New DoorStatus
            FillOutPanelInfo(p, P_Door_Status_Request)
            ' KC2A, KC4A and KC8A panels send a serialized DoorStatus command as a hex string with
            ' BitConverter's dashes removed. The length passed is the byte count, which is half
            ' the number of hex characters. If the panel has no parent, the null-conditional
            ' access passes Nothing as the site ID.
            Return ServerPackage.NewPackage(p.Parent?.id, p.ID, 1, p.ID, BitConverter.ToString(P_Door_Status_Request.Serialize).Replace("-", ""), P_Door_Status_Request.CommandType, String.Empty, 0, P_Door_Status_Request.Serialize.Length)
        Else
            ' All other panel types send an empty &H301 request with length 8.
            Return ServerPackage.NewPackage(p.Parent?.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.DoorStatus, &H301, 0, 8)
        End If
    End Function

    Public Shared Function CreateReaderStatusModePackage(ByVal p As Panel) As Guid
        ' Requests reader modes with an empty payload, command &H1210 and length 8.
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.ReaderModeStatus, &H1210, 0, 8)
    End Function

    Public Shared Function CreateInputStatusPackage(ByVal p As Panel) As Guid
        ' CA8WLS and CA150WLN panels get no input status request; others get command &HA0 with
        ' length 4.
        If p.PanelType = PanelType.CA8WLS OrElse p.PanelType = PanelType.CA150WLN Then
            Return Nothing
        Else
            Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.InputStatus, &HA0, 0, 4)
        End If
    End Function

    Public Shared Function CreateAuxOutStatusPackage(ByVal p As Panel) As Guid
        ' Uses the same panel exclusion as the input status request. The two-character length
        ' matches the two relay groups used by the output builders.
        If p.PanelType = PanelType.CA8WLS OrElse p.PanelType = PanelType.CA150WLN Then
            Return Nothing
        Else
            Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.AuxOutputFloorStatus, &H6B0, 0, 2)
        End If
    End Function

    Public Shared Function CreateFloorStatusPackage(ByVal p As Panel) As Guid
        ' CA150EVKX and CA150EVTX panels are excluded. Floor status shares the
        ' AuxOutputFloorStatus package type with the auxiliary output request but uses its own
        ' command and length.
        If p.PanelType = PanelType.CA150EVKX OrElse p.PanelType = PanelType.CA150EVTX Then
            Return Nothing
        Else
            Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.AuxOutputFloorStatus, &H396, 0, 5)
        End If
    End Function

    Public Shared Function CreateTimeZoneStatusPackage(ByVal p As Panel) As Guid
        ' Uses the same command, extra argument and 32-character length as the time-zone toggle,
        ' but with the TimeZoneStatus package type and no payload.
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.TimeZoneStatus, &H200, 2, 32)
    End Function

#End Region

End Class
