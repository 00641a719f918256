Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Opens a video recorder's camera in the recorder maker's own viewer: each Show... writes a small
''' request file (recorder, host, port, user, camera, start time; no password) into a folder of the
''' user's temp files and opens it, so the viewer registered for it shows the camera. The files are
''' removed by CleanUpOldXMLFiles (older than a day, at start) and CleanUpXMLFiles (all, on close).
''' </summary>
Friend Module DisplayDVRHelper

    Private ReadOnly RequestFolder As String = Path.Combine(Path.GetTempPath(), "AuroraDVR")

    Private Sub ShowDVR(ByVal viewer As String, ByVal device As VideoDevice, ByVal camera As Object, ByVal startTime As Date)
        If device Is Nothing Then Return
        Directory.CreateDirectory(RequestFolder)
        Dim request As New XElement("DVRRequest",
            New XElement("Viewer", viewer),
            New XElement("Recorder", device.Name),
            New XElement("Host", device.Host),
            New XElement("Port", device.Port),
            New XElement("UserName", device.UserName),
            New XElement("Camera", If(camera, 1)),
            New XElement("StartTime", If(startTime = Date.MinValue, String.Empty, startTime.ToString("o"))))
        Dim fileName As String = Path.Combine(RequestFolder, $"{viewer}_{Guid.NewGuid():N}.xml")
        request.Save(fileName)
        Try
            Process.Start(fileName)
        Catch ex As ComponentModel.Win32Exception
            ErrorManagement.LogError(ex.ToString())
            MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorOpening", Nothing)), device.Name), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub ShowAvigilonDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Avigilon", device, camera, startTime)
    End Sub

    Public Sub ShowExacqDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Exacq", device, camera, startTime)
    End Sub

    Public Sub ShowMilestone(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Milestone", device, camera, startTime)
    End Sub

    Public Sub ShowOpenEye(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("OpenEye", device, camera, startTime)
    End Sub

    Public Sub ShowOpenEyeOwsDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("OpenEyeOWS", device, camera, startTime)
    End Sub

    Public Sub Showi3InternationalDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("i3International", device, camera, startTime)
    End Sub

    Public Sub ShowONSSIDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("ONSSI", device, camera, startTime)
    End Sub

    Public Sub ShowValvivioSpecDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("ValvivioSpec", device, camera, startTime)
    End Sub

    Public Sub ShowSalientDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Salient", device, camera, startTime)
    End Sub

    Public Sub ShowHikvisionDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Hikvision", device, camera, startTime)
    End Sub

    Public Sub ShowWavestoreDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Wavestore", device, camera, startTime)
    End Sub

    Public Sub ShowMarchNetworksDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("MarchNetworks", device, camera, startTime)
    End Sub

    Public Sub ShowVivotekDVR(ByVal device As VideoDevice, Optional ByVal camera As Object = Nothing, Optional ByVal startTime As Date = Nothing)
        ShowDVR("Vivotek", device, camera, startTime)
    End Sub

    ''' <summary>Removes the request files older than a day (left by an earlier session).</summary>
    Public Sub CleanUpOldXMLFiles()
        CleanUp(Date.Now.AddDays(-1))
    End Sub

    ''' <summary>Removes every request file.</summary>
    Public Sub CleanUpXMLFiles()
        CleanUp(Date.MaxValue)
    End Sub

    Private Sub CleanUp(ByVal olderThan As Date)
        If Not Directory.Exists(RequestFolder) Then Return
        For Each file In Directory.GetFiles(RequestFolder, "*.xml")
            Try
                If IO.File.GetLastWriteTime(file) < olderThan Then IO.File.Delete(file)
            Catch ex As IOException
                ' A file still open in a viewer is left for the next clean-up.
            End Try
        Next
    End Sub

End Module
