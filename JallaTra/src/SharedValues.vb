' Holds program-wide state in shared fields and declares the native entry points of the
' cbx_enc_2_0 library. Fields without ThreadStatic, such as the serial port object, the timing and
' integration flags and the key strings, have one copy for the whole process. ThreadStatic fields,
' such as the socket, the packet buffers and the encryption handle and vectors, exist separately
' on each thread. VB_Init returns a handle through ptrHandle, and the encrypt, decrypt and cleanup
' functions take that handle as their first argument.
Imports System.Net.Sockets
Imports Comm64

Public Class SharedValues
    'Create a new Comm Object
    Public Shared valvivioSerialPort As Comm = New Comm()
    Public Shared SerialCheckInactive As Boolean
    <ThreadStatic()>
    Public Shared NICCheckInactive As Boolean
    Public Shared SendRecWaitTimer As Integer = 175
    Public Shared Debug As Boolean = False
    Public Shared isKONEIntegration As Boolean
    Public Shared isTKEIntegration As Boolean
    ''' <summary>
    ''' A ThreadStatic initializer runs only on the thread that initializes the class, so other
    ''' threads read DateTime.MinValue here until they assign a value.
    ''' </summary>
    <ThreadStatic()>
    Public Shared TryInactivePanelsCOM As DateTime = DateTime.UtcNow
    <ThreadStatic()>
    Public Shared Socket As Socket
    <ThreadStatic()>
    Public Shared reverseNetworking As Boolean
    <ThreadStatic()>
    Public Shared usingnic As Boolean
    <ThreadStatic()>
    Public Shared RecPkg() As Byte
    ''' <summary>
    ''' A bound of 255 gives 256 elements, indices 0 to 255. Like any ThreadStatic initializer,
    ''' these arrays exist only on the initializing thread, and other threads see Nothing until they
    ''' allocate their own.
    ''' </summary>
    <ThreadStatic()>
    Public Shared Pstate(255) As Short
    <ThreadStatic()>
    Public Shared Pstatd(255) As Short

    Public Shared encryptionkey128 As String
    Public Shared encryptionkey192 As String
    Public Shared encryptionkey256 As String


#Region "Encryption variables declaration"

    ''' <summary>
    ''' In stdcall decorated names, the number after @ is the argument byte count: six four-byte
    ''' parameters give 24, five give 20 and one gives 4.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("cbx_enc_2_0", EntryPoint:="_VB_Init@24", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Shared Function VB_Init(ByVal mode As Int32, ByRef initVector As Byte, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef Key As String, ByVal keyLength As Int32, ByVal encryptionType As Int32, ByRef ptrHandle As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("cbx_enc_2_0", EntryPoint:="_VB_Encrypt@20", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Shared Function VB_Encrypt(ByVal handle_Renamed As Int32, ByRef initVector As Byte, ByRef plainText As Byte, ByRef cipherText As Byte, ByRef textLen As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("cbx_enc_2_0", EntryPoint:="_VB_Decrypt@20", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Shared Function VB_Decrypt(ByVal handle_Renamed As Int32, ByRef initVector As Byte, ByRef cipherText As Byte, ByRef plainText As Byte, ByRef textLen As Int32) As Int32
    End Function

    <System.Runtime.InteropServices.DllImport("cbx_enc_2_0", EntryPoint:="_VB_Cleanup@4", ExactSpelling:=True, CharSet:=System.Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)>
    Public Shared Function VB_Cleanup(ByVal handle_Renamed As Int32) As Int32
    End Function

    ''' <summary>
    ''' Receives the value VB_Init writes to ptrHandle; a thread that has not stored one reads 0.
    ''' </summary>
    <ThreadStatic()>
    Public Shared encHandle As Int32
    <ThreadStatic()>
    Public Shared ThreadEncryptVector() As Byte
    <ThreadStatic()>
    Public Shared ThreadDecryptVector() As Byte
#End Region
End Class
