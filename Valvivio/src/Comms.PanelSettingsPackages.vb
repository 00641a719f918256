' Builds the command packages that carry panel settings, callback times, floor hold timers,
' version requests and lockdown actions to panels, each handed to ServerPackage as a payload
' string plus type, code, length and priority. Methods named Row return the object from
' ServerPackage.NewPackageRow, while the others return the Guid from ServerPackage.NewPackage.
' KC2A, KC4A and KC8A panels get one payload from SetPanelConfig.Serialize, written as hex. Other
' panels get strings built character by character. The methods keep no shared state, so they may
' be called in any order.
Imports System.Runtime.InteropServices
Imports System.Timers
Imports SolusCommunicationLibrary
Imports SolusCommunicationLibrary.Commands
Imports SolusCommunicationLibrary.Enums
Imports Valvivio.DAL

Partial Public Class Comms


#Region "Packages"

    ''' <summary>
    ''' Returns a List(Of DataRow) typed as Object, so callers must cast it. It holds one row for
    ''' the three ACU types and one to three rows for other panels.
    ''' </summary>
    Public Shared Function CreateNewPanelPasswordPackageRow(p As Panel) As Object

        Dim pkgList As List(Of DataRow) = New List(Of DataRow)
        Dim actualPkg As SolusCommunicationLibrary.Commands.SetPanelConfig
        Dim acuPanel As ACU

        'get the salient info from the panel, then pass on to SolusCommunicationLibrary to serialize and return a byte array that we enter into S_PACKAGE
        If p.PanelType = Enums.PanelType.KC2A OrElse p.PanelType = Enums.PanelType.KC4A OrElse p.PanelType = Enums.PanelType.KC8A Then
            acuPanel = CType(p, ACU)
            actualPkg = New SetPanelConfig()

            actualPkg.Name = acuPanel.Name
            ' Missing values become 0. CByte throws OverflowException above 255, so these settings
            ' must fit in a byte.
            actualPkg.PowerFailureDelay = CByte(If(acuPanel.PowerFailureDelay, 0))
            actualPkg.PowerFailureOutput = CByte(If(acuPanel.PowerFailureOutput Is Nothing, 0, acuPanel.PowerFailureOutput.Number))
            actualPkg.InvalidCredentialOutput = CByte(If(acuPanel.InvalidCredentialOutput Is Nothing, 0, acuPanel.InvalidCredentialOutput.Number))
            actualPkg.KeypadDuressOutput = CByte(If(acuPanel.KeypadDuressOutput Is Nothing, 0, acuPanel.KeypadDuressOutput.Number))
            actualPkg.SupervisonMode = CByte(acuPanel.SupervisionMode)
            actualPkg.ReaderFormat = CUInt(acuPanel.ReaderJumpers)

            ' Without anti-passback settings, the anti-passback fields keep whatever
            ' SetPanelConfig starts with.
            If Not acuPanel.AntiPassbackSettings Is Nothing Then
                actualPkg.AntiPassbackMode = CByte(acuPanel.AntiPassbackSettings.Mode)

                If Not acuPanel.AntiPassbackSettings.ExecutiveGroups Is Nothing Then
                    actualPkg.AntiPassbackExecutiveGroupBegin = CShort(If(acuPanel.AntiPassbackSettings.ExecutiveGroups.BeginningGroup Is Nothing,
                                                                     0, acuPanel.AntiPassbackSettings.ExecutiveGroups.BeginningGroup.Number))
                    actualPkg.AntiPassbackExecutiveGroupEnd = CShort(If(acuPanel.AntiPassbackSettings.ExecutiveGroups.EndingGroup Is Nothing,
                                                                   0, acuPanel.AntiPassbackSettings.ExecutiveGroups.EndingGroup.Number))
                End If

                actualPkg.AntiPassbackTimed = CByte(If(acuPanel.AntiPassbackSettings.TimedMinutes, 0))
            End If

            ' Runs before Serialize, so any fields it sets are part of the payload.
            FillOutPanelInfo(acuPanel, actualPkg)

            ' The payload is the serialized bytes as hex without dashes, for example bytes 0A 1F
            ' become "0A1F". The length argument is the byte count, not the hex string's length.
            pkgList.Add(ServerPackage.NewPackageRow(acuPanel.Parent.id, acuPanel.ID, 1, acuPanel.ID, BitConverter.ToString(actualPkg.Serialize()).Replace("-", ""),
                                    actualPkg.CommandType, String.Empty, 0, actualPkg.Serialize().Length, String.Empty, Enums.PackagePriority.Normal))
        Else
            ' Carriage return ends the password. The trailing Chr(3) then makes eight characters
            ' when PadN yields seven, matching the length 8 given below.
            Dim pkg As String = PadN(RTrim(p.Password) & Chr(13), 7) + Chr(3)
            pkgList.Add(ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, New Guid, pkg, Enums.PackageType.Password, 1288, 0, 8, Nothing, Enums.PackagePriority.Normal))

            If Not TypeOf p Is ICU Then
                'names for acu's are sent as part of the set panel configuration package created above
                Select Case p.PanelType
                    ' Name is the first nine characters after leading asterisks are removed,
                    ' padded to nine. Then come "K1", the kiosk, "F", the floor and a carriage
                    ' return. Name "*Lift A", kiosk 2 and floor 3 give "Lift A   K12F03". A COP
                    ' subtype sends "00" as the floor.
                    Case Enums.PanelType.KC7, Enums.PanelType.KC8 'custom elevator command
                        Dim ECU1 As ECU = CType(p, ECU)
                        pkg = String.Format("{0}K{1}{2}F{3}",
                                        Mid(p.Name.TrimStart("*"c), 1, 9).PadRight(9, CType(" ", Char)), 1, ECU1.Kiosk, If(ECU1.SubType = Enums.ECUSubType.COP, "00", ECU1.Floor.Number.ToString.PadLeft(2, "0"c))) & Chr(13)
                    Case Else
                        pkg = Padblank(15, p.Name.TrimStart("*"c) & Chr(13))

                End Select

                pkgList.Add(ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, New Guid, pkg, Enums.PackageType.PanelName, 192, 0, 16, Nothing, Enums.PackagePriority.Normal))
            End If

            'CA100 don't accept this command
            'CA150EVKX don't accept this command
            If p.PanelType <> Enums.PanelType.CA100 AndAlso p.PanelType <> Enums.PanelType.CA8WLS AndAlso p.PanelType <> Enums.PanelType.CA150WLN AndAlso p.PanelType <> Enums.PanelType.CA150EVKX AndAlso p.PanelType <> Enums.PanelType.CA150EVTX Then
                ' cmd starts at zero and each bit is toggled at most once, so each Xor simply sets
                ' its flag bit.
                Dim cmd As Byte = 0
                If p.IOCBComms Then cmd = cmd Xor &H80 'enable LocalIO
                If p.CardCountdown Then cmd = cmd Xor &H40
                If p.LockdownLED Then cmd = cmd Xor &H20
                If p.ReaderLED Then cmd = cmd Xor &H10
                If p.ExtendedEntryRelay Then cmd = cmd Xor &H8 ' extend door opens
                If p.CardLockoutSkip Then cmd = cmd Xor &H4  ' card lockout skip
                Select Case p.SupervisionMode
                    ' Non-supervised sets both low bits, single-supervised sets only bit 1, and
                    ' any other mode leaves both clear.
                    Case Enums.SupervisionMode.NonSupervised
                        cmd = cmd Xor &H1  'remove End of Line resitors
                        cmd = cmd Xor &H2 ' disable Tampler?
                    Case Enums.SupervisionMode.SingleSupervised
                        cmd = cmd Xor &H2 ' disable Tampler?
                End Select
                Dim RJ As String = ZPad(CInt(p.ReaderJumpers), 6)
                ' Swaps each "0" and "1" digit in place with the Mid statement and leaves other
                ' characters alone. "000101" becomes "111010".
                For i As Integer = 1 To 6
                    If Mid(RJ, i, 1) = "0" Then
                        Mid(RJ, i, 1) = "1"
                    ElseIf Mid(RJ, i, 1) = "1" Then
                        Mid(RJ, i, 1) = "0"
                    End If
                Next
                ' With the "01" prefix the string has eight characters, for example "01111010".
                ' That string becomes the second payload character.
                RJ = "01" + RJ
                pkg = ChrW(cmd) + ChrW(calcbin2den(RJ))

                pkgList.Add(ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, New Guid, pkg, Enums.PackageType.Password, 246, 0, 2, Nothing, Enums.PackagePriority.Normal))
            End If
        End If

        Return pkgList

    End Function

    ''' <summary>
    ''' Writes the package through NewPackage and returns nothing, so callers get no Guid.
    ''' </summary>
    Public Shared Sub CreateCallbackTimePackage(p As Panel)
        ' No callback package is made for KC2A, KC4A or KC8A panels, for ICU panels, or under a
        ' CYVORIA licence.
        If p.PanelType <> Enums.PanelType.KC2A AndAlso p.PanelType <> Enums.PanelType.KC4A AndAlso p.PanelType <> Enums.PanelType.KC8A AndAlso Not TypeOf p Is ICU AndAlso Not SoftwareRegistration.IsCYVORIALicense Then
            ServerPackage.NewPackage(p.Parent.id, p.ID, 0, Nothing, p.CallbackTime, Enums.PackageType.CallbackTime, 150, 0, 1, Nothing, Enums.PackagePriority.Normal)

        End If
    End Sub

    Public Shared Function CreateCallbackTimePackageRow(p As Panel) As Object
        ' Callers must handle Nothing for ICU panels and under a CYVORIA licence.
        If TypeOf p Is ICU OrElse SoftwareRegistration.IsCYVORIALicense Then
            Return Nothing
        Else
            ' The callback time is passed straight through as the payload, with length 1.
            Return ServerPackage.NewPackageRow(p.Parent.id, p.ID, 0, Nothing, p.CallbackTime, Enums.PackageType.CallbackTime, 150, 0, 1, Nothing, Enums.PackagePriority.Normal)
        End If

    End Function

    ''' <summary>
    ''' Payload is two characters: the telephone selection time and then the floor selection time.
    ''' Times 10 and 3 give ChrW(10) &amp; ChrW(3), the two characters the length argument counts.
    ''' </summary>
    Public Shared Function CreateSetFloorHoldTimerPackage(e As ECU) As Guid
        Dim HoldTime As String = Chr(5)
        Dim FloorTime As String = Chr(2)

        HoldTime = ChrW(e.TelephoneSelectionTime)
        FloorTime = ChrW(e.FloorSelectionTime)
        HoldTime = HoldTime & FloorTime
        Return ServerPackage.NewPackage(e.Parent.ID, e.ID, 0, Nothing, HoldTime, Enums.PackageType.DoorName, 785, 0, 2, Nothing, Enums.PackagePriority.Normal)
    End Function

    ''' <summary>
    ''' Builds the same two-character payload as CreateSetFloorHoldTimerPackage, but returns the row
    ''' instead of a Guid.
    ''' </summary>
    Public Shared Function CreateSetFloorHoldTimerPackageRow(e As ECU) As Object
        Dim HoldTime As String = Chr(5)
        Dim FloorTime As String = Chr(2)

        HoldTime = ChrW(e.TelephoneSelectionTime)
        FloorTime = ChrW(e.FloorSelectionTime)
        HoldTime = HoldTime & FloorTime
        Return ServerPackage.NewPackageRow(e.Parent.ID, e.ID, 0, Nothing, HoldTime, Enums.PackageType.DoorName, 785, 0, 2, Nothing, Enums.PackagePriority.Normal)
    End Function

#End Region

#Region "Panel"

    Public Shared Function CreatePanelVersionPackage(p As Panel) As Guid
        ' Request only: empty payload and zero lengths.
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, Enums.PackageType.FirmwareVersion, 0, 0, 0, Nothing, Enums.PackagePriority.Normal)
    End Function

    ''' <summary>
    ''' The caller's RequestedAction becomes the package type. The request has no payload and is the
    ''' only one here sent at High priority.
    ''' </summary>
    Public Shared Function CreateLockDownPackage(p As Panel, RequestedAction As Enums.PackageType) As Guid
        Return ServerPackage.NewPackage(p.Parent.ID, p.ID, 0, Nothing, String.Empty, RequestedAction, 0, 0, 0, Nothing, Enums.PackagePriority.High)
    End Function

#End Region

End Class
