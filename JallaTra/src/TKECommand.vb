' Builds and parses fixed-layout binary messages for elevator dispatch commands. Each class holds
' message fields as properties, copies them into a private structure packed with no padding, and
' hands that structure and its marshaled size to the base class Serialize; each constructor passes
' the command code to the base. Two classes also decode received bytes: they split the buffer into
' a header part and a body part, unmarshal each through the base DeSerialize, and copy the values
' back into their properties. The card swipe command also reads a database to find the floors a
' credential may reach from a panel, and encodes them as a 32-byte landing matrix.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Data.Common
Imports JallaTra.Enums
Imports JallaTra.DAL

#End Region

#Region "TKE Classes"

''' <summary>
''' Outgoing call registration message. The constructor fills only the origin fields; destination,
''' user and preference fields stay zero until the caller sets them before serializing.
''' </summary>
Class TKERegisterCallCommand : Inherits TKECommandBase

#Region "Attributes & Properties"

    Public Property GroupNumber As Byte
    Public Property LandingNumber As Byte
    Public Property ObjectNumber As Byte
    Public Property SideFlags As Byte
    Public Property SwipeValidity As Byte
    Public Property UserID As Integer
    Public Property DestinationLanding As Byte
    Public Property DestinationSide As Byte
    Public Property SpecialFeatures As Byte
    Public Property SelectedElevator As Byte
    Public Property WalkTime As Byte
    Public Property CarPreference As Short
    Public Property SubGroup As Byte

    ''' <summary>
    ''' Pack:=1 removes all padding, so field order alone fixes the byte layout. Five single bytes,
    ''' the 4-byte userID, five more bytes, the 2-byte carPreference and subGroup give a 17-byte
    ''' body. Reordering or retyping a field changes the wire format.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure RegisterCallStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public swipeValidity As Byte
        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer
        <MarshalAs(UnmanagedType.U1)>
        Public destinationLanding As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public destinationSide As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public specialFeatures As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public selectedElevator As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public walkTime As Byte
        <MarshalAs(UnmanagedType.U2)>
        Public carPreference As Short
        <MarshalAs(UnmanagedType.U1)>
        Public subGroup As Byte
    End Structure

#End Region

    ''' <summary>
    ''' Group number and side flags are fixed at 1. Landing and object number come from the panel's
    ''' floor number and kiosk, and both are narrowed to Byte.
    ''' </summary>
    Public Sub New(p As Panel)

        MyBase.New(TKECommands.RegisterCall)
        Me.GroupNumber = 1
        Me.LandingNumber = p.Floor_Number
        Me.ObjectNumber = p.Kiosk
        Me.SideFlags = 1

    End Sub

#Region "Serialize"

    ''' <summary>
    ''' Every property is copied into the struct. The marshaled size, 17 bytes, is passed along so
    ''' the base Serialize writes exactly the packed body.
    ''' </summary>
    Protected Overrides Function MapToStruct() As Byte()

        Dim s As New RegisterCallStruct

        s.groupNumber = Me.GroupNumber
        s.landingNumber = Me.LandingNumber
        s.objectNumber = Me.ObjectNumber
        s.sideFlags = Me.SideFlags
        s.swipeValidity = Me.SwipeValidity
        s.userID = Me.UserID
        s.destinationLanding = Me.DestinationLanding
        s.destinationSide = Me.DestinationSide
        s.specialFeatures = Me.SpecialFeatures
        s.selectedElevator = Me.SelectedElevator
        s.walkTime = Me.WalkTime
        s.carPreference = Me.CarPreference
        s.subGroup = Me.SubGroup

        Return Serialize(s, Marshal.SizeOf(s))

    End Function

#End Region

End Class

''' <summary>
''' Status message that can be built for sending or decoded from received bytes. Its five fields
''' mirror the first five of the other messages.
''' </summary>
Class TKEESStatusCommand : Inherits TKECommandBase

#Region "Attributes & Properties"

    Public Property GroupNumber As Byte
    Public Property LandingNumber As Byte
    Public Property ObjectNumber As Byte
    Public Property SideFlags As Byte
    Public Property Status As Byte

    ''' <summary>
    ''' Five single-byte fields with no padding give a 5-byte body.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure ESStatusStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public status As Byte
    End Structure

#End Region

    Sub New()

        MyBase.New(TKECommands.DispatchEvent)

    End Sub


#Region "De-Serialize"

    ''' <summary>
    ''' The Boolean result of XDeSerialize is ignored. When the input is rejected, the properties
    ''' keep their zero defaults.
    ''' </summary>
    Sub New(data() As Byte)

        MyBase.New(TKECommands.DispatchEvent)

        XDeSerialize(data)

    End Sub

    ''' <summary>
    ''' Needs at least header size H plus 5 bytes. Bytes 0 to H-1 form the header and bytes H onward
    ''' form the body. Any exception, from unmarshaling or from oversized input, is caught and
    ''' reported as False.
    ''' </summary>
    Private Function XDeSerialize(data() As Byte) As Boolean

        Try
            Dim header As New HeaderStruct
            Dim s As New ESStatusStruct

            If data.Length < Marshal.SizeOf(header) + Marshal.SizeOf(s) Then Return False

            Dim hData(Marshal.SizeOf(header) - 1) As Byte
            Dim arrayData(Marshal.SizeOf(s) - 1) As Byte

            For x = 0 To Marshal.SizeOf(header) - 1
                hData(x) = data(x)
            Next

            ' This copies up to the end of data, not just 5 bytes. With input of H+5 bytes it
            ' fills arrayData exactly. A longer buffer indexes past arrayData and throws before
            ' any property is set, so the method returns False.
            For x = hData.Length To data.Length - 1
                arrayData(x - hData.Length) = data(x)
            Next

            ' The header is decoded and mapped to the base before the body, in the same order the
            ' bytes arrive in the buffer.
            DeSerialize(hData, hData.Length, header.GetType, header)
            HeaderMapToAttributs(header)

            DeSerialize(arrayData, arrayData.Length, s.GetType, s)
            MapToAttributs(s)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

#End Region

#Region "Serialize"

    Protected Overrides Function MapToStruct() As Byte()

        Dim s As New ESStatusStruct

        s.groupNumber = Me.GroupNumber
        s.landingNumber = Me.LandingNumber
        s.objectNumber = Me.ObjectNumber
        s.sideFlags = Me.SideFlags
        s.status = Me.Status

        Return Serialize(s, Marshal.SizeOf(s))

    End Function

    ''' <summary>
    ''' Writes the auto-property backing fields directly, setting the same storage the public
    ''' properties expose.
    ''' </summary>
    Private Sub MapToAttributs(status As ESStatusStruct)

        _GroupNumber = status.groupNumber
        _LandingNumber = status.landingNumber
        _ObjectNumber = status.objectNumber
        _SideFlags = status.sideFlags
        _Status = status.status

    End Sub

#End Region

End Class

''' <summary>
''' Dispatch event message, built for sending or decoded from received bytes with the same
''' header-then-body split as the status message.
''' </summary>
Class TKEDispatchEventCommand : Inherits TKECommandBase

#Region "Attributes & Properties"

    Public Property GroupNumber As Byte
    Public Property LandingNumber As Byte
    Public Property ObjectNumber As Byte
    Public Property SideFlags As Byte
    Public Property UserID As Integer
    Public Property DestinationLanding As Byte
    Public Property DestinationSide As Byte
    Public Property Allocation As Byte

    ''' <summary>
    ''' Four bytes, the 4-byte userID and three more bytes make an 11-byte packed body.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure DispatchEventStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte
        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer
        <MarshalAs(UnmanagedType.U1)>
        Public destinationLanding As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public destinationSide As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public allocation As Byte
    End Structure

#End Region

    Sub New()

        MyBase.New(TKECommands.DispatchEvent)

    End Sub


#Region "De-Serialize"

    Sub New(data() As Byte)

        MyBase.New(TKECommands.DispatchEvent)

        XDeSerialize(data)

    End Sub

    Private Function XDeSerialize(data() As Byte) As Boolean

        Try
            Dim header As New HeaderStruct
            Dim s As New DispatchEventStruct

            ' Input must hold the header plus at least 11 bytes. Example: with header size H,
            ' exactly H+11 bytes decodes fully.
            If data.Length < Marshal.SizeOf(header) + Marshal.SizeOf(s) Then Return False

            Dim hData(Marshal.SizeOf(header) - 1) As Byte
            Dim arrayData(Marshal.SizeOf(s) - 1) As Byte

            For x = 0 To Marshal.SizeOf(header) - 1
                hData(x) = data(x)
            Next

            ' A buffer longer than H+11 overruns arrayData. The exception is caught below and the
            ' method returns False without mapping anything.
            For x = hData.Length To data.Length - 1
                arrayData(x - hData.Length) = data(x)
            Next

            DeSerialize(hData, hData.Length, header.GetType, header)
            HeaderMapToAttributs(header)

            DeSerialize(arrayData, arrayData.Length, s.GetType, s)
            MapToAttributs(s)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

#End Region

#Region "Serialize"

    Protected Overrides Function MapToStruct() As Byte()

        Dim s As New DispatchEventStruct

        s.groupNumber = Me.GroupNumber
        s.landingNumber = Me.LandingNumber
        s.objectNumber = Me.ObjectNumber
        s.sideFlags = Me.SideFlags
        s.userID = Me.UserID
        s.destinationLanding = Me.DestinationLanding
        s.destinationSide = Me.DestinationSide
        s.allocation = Me.Allocation

        Return Serialize(s, Marshal.SizeOf(s))

    End Function

    ''' <summary>
    ''' Copies every decoded field into the backing fields, including the 4-byte userID.
    ''' </summary>
    Private Sub MapToAttributs(dispatch As DispatchEventStruct)

        _GroupNumber = dispatch.groupNumber
        _LandingNumber = dispatch.landingNumber
        _ObjectNumber = dispatch.objectNumber
        _SideFlags = dispatch.sideFlags
        _UserID = dispatch.userID
        _DestinationLanding = dispatch.destinationLanding
        _DestinationSide = dispatch.destinationSide
        _Allocation = dispatch.allocation

    End Sub

#End Region

End Class

''' <summary>
''' Card swipe message that carries the user's permitted floors as a bit matrix built at
''' construction.
''' </summary>
Class TKECardSwipeCommand : Inherits TKECommandBase

#Region "Attributes & Properties"

    Public Property GroupNumber As Byte
    Public Property LandingNumber As Byte
    Public Property ObjectNumber As Byte
    Public Property SideFlags As Byte
    Public Property SwipeValidity As Byte
    Public Property UserID As Integer
    Public ReadOnly Property LandingMatrix As Byte()
        Get
            Return mLandingMatrix
        End Get
    End Property
    Public Property SpecialFeatures As Byte
    Public Property SelectedElevator As Byte
    Public Property CarPreference As Short

    ''' <summary>
    ''' 32 bytes. Indices 0 to 15 hold the bits for the DF column and indices 16 to 31 hold the bits
    ''' for the DR column, so each half covers 128 floors at one bit each.
    ''' </summary>
    Private mLandingMatrix(31) As Byte
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure CardSwipeStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public swipeValidity As Byte
        <MarshalAs(UnmanagedType.U4)>
        Public userID As Integer
        ''' <summary>
        ''' The marshaler expects exactly 32 elements here, so the array assigned before serializing
        ''' must keep that length. The whole body is 5+4+32+1+1+2 = 45 bytes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public landingMatrix As Byte()
        <MarshalAs(UnmanagedType.U1)>
        Public specialFeatures As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public selectedElevator As Byte
        <MarshalAs(UnmanagedType.U2)>
        Public carPreference As Short
    End Structure

#End Region

    ''' <summary>
    ''' Starts with every matrix byte at 255 (all bits set). It then clears one bit per permitted
    ''' floor and side returned by the stored procedure, so bits left at 1 are floors the query did
    ''' not return.
    ''' </summary>
    Public Sub New(Cred_ID As Guid, ByVal userID As Integer, ByVal p As Panel)

        MyBase.New(TKECommands.CardSwipe)

        GroupNumber = 1
        LandingNumber = p.Floor_Number
        ObjectNumber = p.Kiosk
        SideFlags = 1
        Me.UserID = userID

        ' For KONE Panels, we must pass a landinmatrix for this user ID,
        ' to tell KONE which floors to allow the user to Go. Panel Access
        ' and User are set in Aurora (Panel & User should be set to ALL for KONE as 
        ' a panel does not need to belong to Aurora or KONE.

        mLandingMatrix = Enumerable.Repeat(Of Byte)(255, mLandingMatrix.Length).ToArray

        ' The stored procedure is keyed by the panel's site, the credential and the panel. Each
        ' row supplies Number, DF and DR.
        Dim dt As New DataTable
        Using cmd As DbCommand = DAL.Common.GetNewCommand("sp_GetKONEAccess")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Cred_ID", DbDataType.UniqueIdentifier, 16, Cred_ID))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, p.ID))
            DAL.Common.FillDataTable(cmd, dt)
        End Using

        For Each row In dt.Rows

            ' Floor numbers from the row start at 1 and are shifted to 0-based. Example: Number 11
            ' gives FloorNumber 10, idx 1, idxUpOffset 17 and bitNo 2. Numbers 1 to 128 keep idx
            ' within 0 to 15.
            Dim FloorNumber As Integer = (row("Number") - 1) ' 0 based numbers
            Dim idx As Integer = FloorNumber \ 8
            Dim idxUpOffset As Integer = (idx + 16)
            Dim bitNo As Integer = (FloorNumber - (idx * 8))

            If CBool(row("DF")) = True Then
                ' Clears only bit bitNo in the DF half. Example: 255 And Not 4 yields 251, while
                ' the other seven bits are unchanged.
                mLandingMatrix(idx) = mLandingMatrix(idx) And (Not (Math.Pow(2, bitNo)))
            End If

            If CBool(row("DR")) = True Then
                ' Clears the same bit position, offset by 16 bytes, in the DR half.
                mLandingMatrix(idxUpOffset) = mLandingMatrix(idxUpOffset) And (Not (Math.Pow(2, bitNo)))
            End If

        Next


    End Sub

#Region "Serialize"

    ''' <summary>
    ''' Passes the matrix array itself, not a copy, into the struct. The marshaled size is 45 bytes.
    ''' </summary>
    Protected Overrides Function MapToStruct() As Byte()

        Dim s As New CardSwipeStruct

        s.groupNumber = Me.GroupNumber
        s.landingNumber = Me.LandingNumber
        s.objectNumber = Me.ObjectNumber
        s.sideFlags = Me.SideFlags
        s.swipeValidity = Me.SwipeValidity
        s.userID = Me.UserID
        s.landingMatrix = Me.LandingMatrix
        s.specialFeatures = Me.SpecialFeatures
        s.selectedElevator = Me.SelectedElevator
        s.carPreference = Me.CarPreference

        Return Serialize(s, Marshal.SizeOf(s))

    End Function

#End Region

End Class

#End Region
