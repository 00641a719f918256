Imports System.IO
Imports System.Windows.Forms

Namespace Aurora_Update_Process

    ''' <summary>
    ''' The update process: writes the program files embedded in My.Resources into the folder it runs from.
    ''' </summary>
    Public Class Form1
        Inherits Form

        ''' <summary>Resource name and the file it is written to.</summary>
        Friend Shared ReadOnly ProgramFiles As String(,) = {
            {"AuroraBaseClassLibrary", "BaseClassLibrary.dll"},
            {"AuroraClientEXE", "Aurora.exe"},
            {"AuroraStandardComms", "Comms.exe"},
            {"AuroraReverseComms", "GalriVex.exe"},
            {"JallaTra", "JallaTra.dll"},
            {"Aurora_Virtual_Elevator_Communications", "ElevatorCommsService.exe"},
            {"AuroraDSCComms", "AuroraIntrusionComms.exe"},
            {"AuroraDBMaintenance", "AuroraDatabaseMaintenance.exe"},
            {"AuroraAgent", "AuroraAgent.exe"},
            {"Valvivio_Cryptography", "Valvivio.Cryptography.dll"},
            {"Device_ClientService", "Symelor.Lodging.Device.ClientService.exe"},
            {"Symelor_DeviceMessage_Lib", "Symelor.Framework.DeviceMessage.Lib.dll"},
            {"Symelor_Lodging_Common_Encoding", "Symelor.Lodging.Common.Encoding.dll"},
            {"Symelor_Lodging_Common_SignalR", "Symelor.Lodging.Common.SignalR.dll"},
            {"Symelor_Lodging_Common_Logging", "Symelor.Lodging.Common.Logging.dll"},
            {"Symelor_Lodging_Mifare_Common", "Symelor.Lodging.Mifare.Common.dll"},
            {"Symelor_Serialization_Helper", "Symelor.Serialization.dll"},
            {"Symelor_USBDevices_Lib", "Symelor.Framework.USBDevices.Lib.dll"},
            {"usbLib", "usblib.HID.dll"},
            {"WirelessTools", "Symelor.Wireless.BLayer.WirelessTools.dll"}}

        Private ReadOnly StatusList As New ListBox With {.Dock = DockStyle.Fill}

        Public Sub New()
            Text = "Aurora Update Process"
            ClientSize = New Drawing.Size(420, 300)
            Controls.Add(StatusList)
        End Sub

        Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
            For Each written As String In WriteProgramFiles(Application.StartupPath)
                StatusList.Items.Add(written)
            Next
            StatusList.Items.Add("Update complete.")
        End Sub

        ''' <summary>Writes every embedded program file into the folder and returns the files written.</summary>
        Public Shared Function WriteProgramFiles(folder As String) As List(Of String)
            Dim written As New List(Of String)
            For i As Integer = 0 To ProgramFiles.GetUpperBound(0)
                Dim content = TryCast(My.Resources.ResourceManager.GetObject(ProgramFiles(i, 0)), Byte())
                If content Is Nothing Then Continue For
                Dim target = Path.Combine(folder, ProgramFiles(i, 1))
                File.WriteAllBytes(target, content)
                written.Add(target)
            Next
            Return written
        End Function

    End Class

End Namespace
