Imports System.Runtime.InteropServices
Imports JallaTra.Enums

''' <summary>
''' Header in front of every TKE message body: the command, then the body length in bytes.
''' Packed, so it is 4 bytes on the wire.
''' </summary>
<StructLayout(LayoutKind.Sequential, Pack:=1)>
Friend Structure HeaderStruct
    <MarshalAs(UnmanagedType.U2)>
    Public command As UShort
    <MarshalAs(UnmanagedType.U2)>
    Public length As UShort
End Structure

''' <summary>
''' Base of the TKE messages: each class maps its properties to a packed structure (the body);
''' XSerialize puts the header in front of it.
''' </summary>
MustInherit Class TKECommandBase

    Public Property Command As TKECommands
    Public Property Length As UShort

    Protected Sub New(command As TKECommands)
        Me.Command = command
    End Sub

    Protected MustOverride Function MapToStruct() As Byte()

    ''' <summary>
    ''' The message as sent: header (command, body length) and body.
    ''' </summary>
    Public Function XSerialize() As Byte()
        Dim body As Byte() = MapToStruct()
        Dim header As New HeaderStruct With {.command = Command, .length = CUShort(body.Length)}
        Return Serialize(header, Marshal.SizeOf(header)).Concat(body).ToArray
    End Function

    Protected Shared Function Serialize(s As Object, size As Integer) As Byte()
        Dim data(size - 1) As Byte
        Dim ptr As IntPtr = Marshal.AllocHGlobal(size)
        Try
            Marshal.StructureToPtr(s, ptr, False)
            Marshal.Copy(ptr, data, 0, size)
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try
        Return data
    End Function

    Protected Shared Sub DeSerialize(data As Byte(), size As Integer, type As Type, ByRef s As Object)
        Dim ptr As IntPtr = Marshal.AllocHGlobal(size)
        Try
            Marshal.Copy(data, 0, ptr, size)
            s = Marshal.PtrToStructure(ptr, type)
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try
    End Sub

    Protected Sub HeaderMapToAttributs(header As HeaderStruct)
        Command = header.command
        Length = header.length
    End Sub

End Class

''' <summary>
''' Sends a TKE lift I/O panel its configuration: group, landing (Floor_Number), object (Kiosk)
''' and side, as the register-call message does.
''' </summary>
Class TKEESConfigurationCommand : Inherits TKECommandBase

    Public Property GroupNumber As Byte
    Public Property LandingNumber As Byte
    Public Property ObjectNumber As Byte
    Public Property SideFlags As Byte

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure ESConfigurationStruct
        <MarshalAs(UnmanagedType.U1)>
        Public groupNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public landingNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public objectNumber As Byte
        <MarshalAs(UnmanagedType.U1)>
        Public sideFlags As Byte
    End Structure

    Public Sub New(p As Panel)
        MyBase.New(TKECommands.ESConfiguration)
        GroupNumber = 1
        LandingNumber = p.Floor_Number
        ObjectNumber = p.Kiosk
        SideFlags = 1
    End Sub

    Protected Overrides Function MapToStruct() As Byte()
        Dim s As New ESConfigurationStruct With {.groupNumber = GroupNumber, .landingNumber = LandingNumber, .objectNumber = ObjectNumber, .sideFlags = SideFlags}
        Return Serialize(s, Marshal.SizeOf(s))
    End Function

End Class
