' Builds the configuration packages that carry a panel's door settings. CreateDoorPackageRows
' walks the ACU's doors once, packing each setting into its own character string, then wraps each
' string in a DataRow through ServerPackage.NewPackageRow. That gives six rows, each with its own
' package type, address and length. Panels of type KC2A, KC4A and KC8A get an empty list.
Imports System.Timers

Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.Net.Sockets
Imports Microsoft.VisualBasic.Logging

Partial Public Class Comms

#Region "Configuration System Packages"

    ''' <summary>
    ''' Creates Packages to send Panel Door information
    ''' </summary>
    ''' <param name="p">Panel to create Packages for</param>
    ''' <returns>Returns a DataRow for each Package created.</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateDoorPackageRows(p As Panel) As List(Of DataRow)

        Dim packages As New List(Of DataRow)

        ' KC2A Special Door Management
        ' Door Management for Other ACUs

        If p.PanelType = PanelType.KC2A OrElse
                p.PanelType = PanelType.KC4A OrElse
                p.PanelType = PanelType.KC8A Then

            ' These panel types get no rows at all, so callers must handle an empty list.
            Return packages

        End If

        ' These start as Nothing. With no doors DoorNames stays Nothing, and Len below gives
        ' 0 for it.
        Dim DoorNames As String = Nothing
        ' Unlock time, mode and the two accessibility strings get one character per door, added in
        ' the order of the Doors collection, whatever each door's Number is.
        Dim DoorUnlockTime As String = Nothing
        ' The held-open blocks are pre-filled with eight "0" characters because the Mid statement
        ' only overwrites and cannot lengthen a string. Door slots that are never written keep
        ' that character.
        Dim DoorHeldOpenHiByte As String = New String("0"c, 8)
        Dim DoorHeldOpenLoByte As String = New String("0"c, 8)
        Dim DoorMode As String = Nothing
        Dim DoorHandicapTime As String = Nothing
        Dim DoorHeldOpenHandicap As String = Nothing

        ' The CType cast fails for a panel that is not an ACU.
        For Each d As Door In CType(p, ACU).Doors

            ' Names - Strings - Pad Blank and Trim *
            DoorNames += Padblank(15, d.Name.TrimStart("*"c) & vbCr)

            ' unlock time - just decimal
            DoorUnlockTime += ChrW(d.RelayUnlockTime)

            ' held open time - convert secs to Hex
            Dim timeHex As String = ZPad(Hex(d.DoorHeldOpenTime), 4)

            ' Mid writes at position d.Number (1-based). A number past 8 makes the Mid statement
            ' throw. For a 4-character hex text such as 012C (300 seconds), this first block gets
            ' the last two digits, 2C = 44.
            Mid(DoorHeldOpenHiByte, d.Number) = ChrW(CInt(HexToDecimal(Mid(timeHex, 3, 2))))

            ' The second block gets the first two digits, so 012C puts 01 = 1 here.
            Mid(DoorHeldOpenLoByte, d.Number) = ChrW(CInt(HexToDecimal(Mid(timeHex, 1, 2))))

            ' The quoted codes are converted to integers before ChrW, so "128" adds the character
            ' with code 128. A mode not listed adds nothing, which shifts the later doors' mode
            ' characters one place left.
            Select Case d.OperationMode

                Case DoorOperationMode.UnlocksDoorAndShuntsDoorContact
                    DoorMode += ChrW("000")
                Case DoorOperationMode.ShuntsDoorContactOnly
                    DoorMode += ChrW("001")
                Case DoorOperationMode.FreeEgressDoorHeldOpenAlarmOnly
                    DoorMode += ChrW("128")
                Case DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRTE
                    DoorMode += ChrW("002")
                Case DoorOperationMode.ShuntsDoorContactOnlyNoRTE
                    DoorMode += ChrW("003")
                Case DoorOperationMode.UnlocksDoorAndShuntsDoorContactNoRelock
                    DoorMode += ChrW("004")

            End Select

            DoorHandicapTime += ChrW(d.AccessibilityRelayUnlockTime)

            DoorHeldOpenHandicap += ChrW(d.AccessibilityDoorHeldOpenTime)

        Next

        ' Add Door Packages:
        '   2560 : Door Name
        '   785  : Relay Unlock Time
        '   1025 : Door Held Open
        '   1041 : Door Mode
        '   1760 : Handicap Relay Unlock Time
        '   1768 : Handicap Door Held Open Time
        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorNames, _
            PackageType.DoorName, _
            2560, _
            0, _
            Len(DoorNames), _
            Nothing, _
            PackagePriority.Normal))

        ' The length is fixed at 8 and does not follow the actual door count or string length. The
        ' same holds for the mode and accessibility rows.
        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorUnlockTime, _
            PackageType.DoorTimerUnlock, _
            785, _
            0, _
            8, _
            Nothing, _
            PackagePriority.Normal))

        ' The length of 16 covers the two 8-character held-open blocks joined together.
        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorHeldOpenHiByte & DoorHeldOpenLoByte, _
            PackageType.DoorHeldOpen, _
            1025, _
            0, _
            16, _
            Nothing, _
            PackagePriority.Normal))

        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorMode, _
            PackageType.DoorMode, _
            1041, _
            0, _
            8, _
            Nothing, _
            PackagePriority.Normal))

        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorHandicapTime, _
            PackageType.HandicapDoorTimeUnlock, _
            1760, _
            0, _
            8, _
            Nothing, _
            PackagePriority.Normal))

        packages.Add(ServerPackage.NewPackageRow( _
            p.Parent.id, _
            p.ID, _
            0, _
            Nothing, _
            DoorHeldOpenHandicap, _
            PackageType.HandicapDoorHeldOpenTimer, _
            1768, _
            0, _
            8, _
            Nothing, _
            PackagePriority.Normal))

        ' The six rows are in the order name, unlock, held open, mode, accessibility unlock,
        ' accessibility held open.
        Return packages

    End Function

#End Region


End Class
