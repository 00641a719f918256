Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Xml
Imports Microsoft.Win32
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

''' <summary>
''' Launches external viewer programs to show live or recorded video for a video device, one group
''' of Show methods per device type. Most groups follow one pattern: short overloads supply a -1
''' channel, a default DateTime meaning live, or a five-minute playback window, then forward to a
''' fuller overload that picks credentials, finds the executable, builds switch-style arguments and
''' calls Process.Start. One group instead writes an XML start-up file and records process and path
''' in the shared dictionary, so the Exited handler and the two cleanup methods can delete it.
''' Win32Exception launch failures become error messages.
''' </summary>
Public Class DisplayDVRHelper
    ''' <summary>
    ''' Each Process key owns exactly one XML path. Every read or write locks the dictionary's
    ''' ICollection.SyncRoot, because the Exited handler runs on a thread other than the one that
    ''' adds entries. Entries leave only through the Exited handler or through CleanUpXMLFiles.
    ''' </summary>
    Private Shared ExacqVisionLaunchXML As New Dictionary(Of Process, String)          ' Holds all running ExacqVision processes that were launched and gives the xml file name that was loaded into it.

    ''' <summary>
    ''' Live view of one channel. The viewer sits at a fixed install path, and credentials are
    ''' resolved here from the device or from the user's preferences.
    ''' </summary>
    Friend Shared Sub ShowAvigilonDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ' When the thread principal is not of this type, TryCast gives Nothing and the whole
        ' method does nothing, not even calling Show.
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            ' Device credentials take priority. The device value is rejected when it is
            ' whitespace-only, but the preference value is rejected only when it is null or empty,
            ' so a preference made of spaces is still used. If neither is set, the empty default
            ' stays and the switch is sent with no value.
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            ' The password fallback checks only that the preference object exists. Its converted
            ' string is then placed on the command line.
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' No registry lookup is made. A missing viewer therefore shows up only as the
            ' Win32Exception caught below.
            exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\ValvivioAvigilon\ValvivioAvigilonViewer.exe"}"
            ' Each switch is joined to its value with no space. For example, port 38880 and
            ' channel 3 produce -shost:38880 -c3 -dlive followed by -u and -p. The -d switch
            ' carries the literal word live instead of a date.
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -c{CType(channel, String)} -d{"live"} -u{userName} -p{password}"

            Try
                ' The returned Process is not kept, so nothing is tracked or cleaned up when this
                ' viewer exits.
                Process.Start(exePath, programArguments)
            Catch ex As Win32Exception
                ' Only Win32Exception is caught, which is what Process.Start raises when the file
                ' cannot be found or started. Any other exception passes to the caller.
                MessageBox.Show(GetResource("CannotFindAvigilonDVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try

            ' Runs whether the launch succeeded or the error box was shown.
            videoDeviceToDisplay.Show()
        End If
    End Sub

    ''' <summary>
    ''' Playback of one channel for a five-minute window starting at playbackTime. The window is
    ''' expressed as a day plus begin and end times of day.
    ''' </summary>
    Friend Shared Sub ShowAvigilonDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If


            ' The end is the start plus five minutes, capped at 23:59:59 so it stays on the
            ' start's day. A start of 14:30:00 gives 14:35:00. A start of 23:57:00 gives the
            ' TimeSpan 1.00:02:00, which is not below the cap, so 23:59:59 is kept.
            Dim endTime As New TimeSpan(23, 59, 59)
            Dim tmpTime As TimeSpan = playbackTime.TimeOfDay.Add(New TimeSpan(0, 5, 0))
            If tmpTime < endTime Then
                endTime = tmpTime
            End If

            exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\ValvivioAvigilon\ValvivioAvigilonViewer.exe"}"
            ' -d is month, day and four-digit year with no separators. -b and -e use TimeSpan's
            ' default text, such as 14:30:00, and a start with fractions of a second gains a
            ' seven-digit fraction. Because TimeOfDay drops the date, both times refer to the -d
            ' day.
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -c{CType(channel, String)} -d{playbackTime.Date.ToString("MMddyyyy")} -b{playbackTime.TimeOfDay.ToString} -e{endTime.ToString} -u{userName} -p{password}"

            Try
                Process.Start(exePath, programArguments)
            Catch ex As Win32Exception
                MessageBox.Show(GetResource("CannotFindAvigilonDVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try

            videoDeviceToDisplay.Show()
        End If
    End Sub

    ''' <summary>
    ''' Channel 0 routes to the all-cameras XML layout in the overload below.
    ''' </summary>
    Friend Shared Sub ShowExacqDVR(videoDeviceToDisplay As VideoDevice)
        ShowExacqDVR(videoDeviceToDisplay, 0)
    End Sub

    ''' <summary>
    ''' Writes a uniquely named XML start-up file, starts the viewer with -F pointing at it, and
    ''' records the process and path so the file can be deleted when the viewer exits. Channel 0
    ''' means every mapped camera; any other value is a 1-based camera index.
    ''' </summary>
    Friend Shared Sub ShowExacqDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            ' Set whenever the XML writer returns False. That happens when the save fails, or, for
            ' a single channel, when the device is of another type.
            Dim invalidCameraChannel As Boolean = False
            Dim exePath As String = ""
            ' A new GUID in each generated name keeps concurrent launches from sharing or
            ' overwriting one file in the common application data folder.
            Dim pathFile As String = ""
            Dim xmlFilepath As String = ""
            Dim exeArg1 As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            ' First, determine the user name to be used

            If Not String.IsNullOrEmpty(videoDeviceToDisplay.UserName) AndAlso Not String.IsNullOrEmpty(videoDeviceToDisplay.Password) Then
                userName = videoDeviceToDisplay.UserName
                password = videoDeviceToDisplay.Password
            ElseIf Not String.IsNullOrEmpty(currentPrincipal.Preferences.VideoDeviceUserName) AndAlso currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If

            ' First obtain the registry key for running the exacqVision executable
            exePath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\exacq.xdvFile\DefaultIcon", Nothing, Nothing))

            ' Create a path/filepath to store the xml file; this will be a temp file that is deleted after the exacqVision program is closed
            pathFile = $"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}/Valvivio/Aurora/ValvivioExacq-{Guid.NewGuid.ToString}.xml"
            ' Next create the combined exeArg (combination of filepaths and execution arguments)
            exeArg1 = $"-F""{pathFile}"""
            ' Now determine is more than one camera is listed (camera channel 0 means there is more than 1 camera selected for viewing)
            If channel = 0 Then
                ' More than one camera is listed, only pass one parameter, the filepath leading to the xml file.
                invalidCameraChannel = Not CreateExacqVisionXML(videoDeviceToDisplay, pathFile)
            Else
                ' If only one camera is being selected, create the ExacqVision XML file that will autoload it to be viewed
                invalidCameraChannel = Not CreateExacqVisionXML(videoDeviceToDisplay, channel, pathFile)
            End If

            ' Launches only when the XML was written and the registry value for the executable was
            ' found; Registry.GetValue returns Nothing for a missing key. A file written here for
            ' which no viewer starts never enters the dictionary, so only CleanUpOldXMLFiles
            ' removes it.
            If Not invalidCameraChannel And exePath IsNot Nothing Then
                ' A New Process is used instead of the shared Process.Start call, so the object
                ' can be kept as a dictionary key and can raise Exited.
                Try
                    Dim exacqVisionProcess As New Process
                    exacqVisionProcess.StartInfo.FileName = exePath
                    exacqVisionProcess.StartInfo.Arguments = exeArg1
                    ' Must be True before the process ends; otherwise Exited is never raised and
                    ' the recorded file is never removed by the handler.
                    exacqVisionProcess.EnableRaisingEvents = True
                    ' Start returns False when no new process resource was started. In that case
                    ' nothing is recorded and no handler is attached.
                    If exacqVisionProcess.Start Then
                        SyncLock CType(ExacqVisionLaunchXML, ICollection).SyncRoot
                            ' Recording the path before the handler is attached ensures the
                            ' handler finds the entry when the event fires. A freshly created
                            ' Process cannot already be a key, so Add does not meet a duplicate.
                            ExacqVisionLaunchXML.Add(exacqVisionProcess, pathFile)
                        End SyncLock
                        ' Add the exited event only after successful attempt to open the exacqVision player
                        AddHandler exacqVisionProcess.Exited, AddressOf ExacqVision_Exited
                    End If
                Catch ex As Win32Exception
                    ' The system error text follows the resource message on its own line, which
                    ' helps tell a missing executable from another start failure.
                    MessageBox.Show($"{GetResource("CannotFindExacqDVR")} {Environment.NewLine} {ex.Message}", GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' Display message that dvr is invalid for playback
                MessageBox.Show(GetResource("CannotFindExacqDVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            ' Called on every path, including after either error message.
            videoDeviceToDisplay.Show()
        End If
    End Sub

    ''' <summary>
    ''' Single-camera playback. The XML carries a five-minute search window in Unix seconds instead
    ''' of a live layout, and the channel is 1-based.
    ''' </summary>
    Friend Shared Sub ShowExacqDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            ' Receives the inverse of the playback XML writer's result. Besides save failures, a
            ' device of another type also makes it True.
            Dim invalidCameraChannel As Boolean = False
            Dim exePath As String = ""
            Dim pathFile As String = ""
            Dim xmlFilepath As String = ""
            Dim exeArg1 As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            ' First, determine the user name to be used
            If Not String.IsNullOrEmpty(videoDeviceToDisplay.UserName) AndAlso Not String.IsNullOrEmpty(videoDeviceToDisplay.Password) Then
                userName = videoDeviceToDisplay.UserName
                password = videoDeviceToDisplay.Password
            ElseIf Not String.IsNullOrEmpty(currentPrincipal.Preferences.VideoDeviceUserName) AndAlso currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If

            ' First obtain the registry key for running the exacqVision executable
            exePath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\exacq.xdvFile\DefaultIcon", Nothing, Nothing))

            ' Create a path/filepath to store the xml file; this will be a temp file that is deleted after the exacqVision program is closed
            pathFile = $"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}/Valvivio/Aurora/ValvivioExacq-{Guid.NewGuid.ToString}.xml"
            ' Next create the combined exeArg (combination of filepaths and execution arguments)
            exeArg1 = $"-F""{pathFile}"""

            ' Next create the ExacqVision XML file that will autoload it to be viewed
            invalidCameraChannel = Not CreateExacqVisionXML(videoDeviceToDisplay, channel, playbackTime, pathFile)

            ' Same gate as the live overload. Both a written XML file and a found executable are
            ' needed before anything starts.
            If Not invalidCameraChannel And exePath IsNot Nothing Then
                Try
                    Dim exacqVisionProcess As New Process
                    exacqVisionProcess.StartInfo.FileName = exePath
                    exacqVisionProcess.StartInfo.Arguments = exeArg1
                    ' As in the live overload, this enables the Exited event that later deletes
                    ' this launch's file.
                    exacqVisionProcess.EnableRaisingEvents = True
                    If exacqVisionProcess.Start Then
                        SyncLock CType(ExacqVisionLaunchXML, ICollection).SyncRoot
                            ' The lock matches the one the Exited handler and CleanUpXMLFiles
                            ' take, so this insert cannot interleave with their reads or their
                            ' Clear.
                            ExacqVisionLaunchXML.Add(exacqVisionProcess, pathFile)
                        End SyncLock
                        ' Add the exited event only after successful attempt to open the exacqVision player
                        AddHandler exacqVisionProcess.Exited, AddressOf ExacqVision_Exited
                    End If
                Catch ex As Win32Exception
                    ' Message format matches the live overload, with the exception text on a new
                    ' line.
                    MessageBox.Show($"{GetResource("CannotFindExacqDVR")} {Environment.NewLine} {ex.Message}", GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ' Display message that dvr is invalid for playback
                MessageBox.Show(GetResource("CannotFindExacqDVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If

            ' Runs even when the viewer could not be started.
            videoDeviceToDisplay.Show()
        End If
    End Sub

    ''' <summary>
    ''' Builds the all-cameras live layout and returns True when the file was saved, or False when
    ''' Save throws. The device type is checked inside rather than up front.
    ''' </summary>
    Private Shared Function CreateExacqVisionXML(dvr As VideoDevice, filepath As String) As Boolean
        ' This function will create the xml file that will be used to automatic load Exacq to the most
        ' recent playlist containing all cameras; it will load using live view.
        Dim exacqVisionInitDoc As New XmlDocument
        Dim rootElement As XmlElement = exacqVisionInitDoc.CreateElement("exacqVisionInit")
        ' Index of the next free tile. It advances only while below 16, so later cameras get no
        ' position.
        Dim currentCameraPosition As Integer = 0

        rootElement.SetAttribute("Maximize", "1")
        rootElement.SetAttribute("KeepAspectRatio", "1")

        ' The Live element is created and appended regardless of device type. A device of another
        ' type therefore still gets a saved file with an empty Live section and a True result.
        Dim liveElement As XmlElement = exacqVisionInitDoc.CreateElement("Live")


        ' For this function mode, list all the cameras that have been previously mapped for this dvr
        If dvr.Type = VideoDeviceManufacturerEnum.Exacq Then
            Dim systemElement As XmlElement = exacqVisionInitDoc.CreateElement("System")
            Dim videoElement As XmlElement = exacqVisionInitDoc.CreateElement("Video")
            ' The system is identified as host:port, built the same way as the -s switch of the
            ' command-line viewers.
            systemElement.SetAttribute("Name", $"{dvr.Host}:{dvr.Port}")
            ' Cameras are written in collection order, each identified by its Name. An empty
            ' collection leaves an empty Video element.
            For Each cam In dvr.Cameras
                Dim inputElement As XmlElement = exacqVisionInitDoc.CreateElement("Input")
                inputElement.SetAttribute("Name", cam.Name)
                ' exacqVision will only allow each of the 16 cameras to be identified in exacqVision's smallest mode
                If currentCameraPosition < 16 Then
                    ' Worked example: with 20 cameras, the first 16 get Position 0 to 15 and the
                    ' remaining 4 are listed without a Position attribute.
                    inputElement.SetAttribute("Position", CStr(currentCameraPosition))
                    currentCameraPosition += 1
                End If
                videoElement.AppendChild(inputElement)
            Next
            systemElement.AppendChild(videoElement)
            liveElement.AppendChild(systemElement)
        End If

        rootElement.AppendChild(liveElement)
        exacqVisionInitDoc.AppendChild(rootElement)

        ' Now try to save the xml file in temp folder
        Try
            ' Save overwrites any existing file at the path. The folder is not created here, so a
            ' missing folder or denied access throws and becomes a False result.
            exacqVisionInitDoc.Save(filepath)
            Return True
        Catch ex As Exception
            ' exception where file cannot be saved
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Single-camera live layout. Unlike the all-cameras writer, a device of another type returns
    ''' False before any XML is built, so no file is written.
    ''' </summary>
    Private Shared Function CreateExacqVisionXML(dvr As VideoDevice, channel As Integer, filepath As String) As Boolean
        ' This function will create the xml file that will be used to automatic load Exacq to the most
        ' recent playlist containing all cameras; it will load using live view

        ' First, if device is not a DVR, cancel this sub
        If dvr.Type <> VideoDeviceManufacturerEnum.Exacq Then
            Return False
        End If

        Dim exacqVisionInitDoc As New XmlDocument
        Dim rootElement As XmlElement = exacqVisionInitDoc.CreateElement("exacqVisionInit")

        rootElement.SetAttribute("Maximize", "1")
        rootElement.SetAttribute("KeepAspectRatio", "1")

        ' For this function mode, only list the camera that meet the matching channel to the shortcut value
        Dim liveElement As XmlElement = exacqVisionInitDoc.CreateElement("Live")
        Dim systemElement As XmlElement = exacqVisionInitDoc.CreateElement("System")
        Dim videoElement As XmlElement = exacqVisionInitDoc.CreateElement("Video")
        systemElement.SetAttribute("Name", $"{dvr.Host}:{dvr.Port}")

        Dim inputElement As XmlElement = exacqVisionInitDoc.CreateElement("Input")
        ' channel - 1 turns the 1-based channel into the collection index. Channel 3 picks the
        ' third camera, Item(2).
        inputElement.SetAttribute("Name", dvr.Cameras.Item(channel - 1).Name)
        ' The single camera always takes the first tile.
        inputElement.SetAttribute("Position", "0")
        videoElement.AppendChild(inputElement)

        systemElement.AppendChild(videoElement)
        liveElement.AppendChild(systemElement)

        rootElement.AppendChild(liveElement)
        exacqVisionInitDoc.AppendChild(rootElement)

        ' Now try to save the xml file in temp folder
        Try
            ' Only the save is inside the Try. Failures while building the document, such as the
            ' camera lookup, are not turned into False here.
            exacqVisionInitDoc.Save(filepath)
            Return True
        Catch ex As Exception
            ' exception where file cannot be saved
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a playback file for one camera over a fixed window starting at playbackTime. A device
    ''' of another type returns False with no file written.
    ''' </summary>
    Private Shared Function CreateExacqVisionXML(dvr As VideoDevice, channel As Integer, playbackTime As DateTime, filepath As String) As Boolean
        ' This function will create the xml file that will be used to automatic load Exacq to a specific camera at a specific time playing only that video.

        ' First, if device is not a DVR, cancel this sub
        If dvr.Type <> VideoDeviceManufacturerEnum.Exacq Then
            Return False
        End If

        Dim exacqVisionInitDoc As New XmlDocument
        Dim rootElement As XmlElement = exacqVisionInitDoc.CreateElement("exacqVisionInit")
        rootElement.SetAttribute("Maximize", "1")
        rootElement.SetAttribute("KeepAspectRatio", "1")

        ' In the case, a 5 minute time period of video will be selected for playback
        Dim searchElement As XmlElement = exacqVisionInitDoc.CreateElement("Search")

        ' Convert the playback time to actual unix time
        ' This should actually start 2.5 minutes before incident, but is disabled due to "secret" device settings that exacq has in their DVRs that prohibit accurate time to video sync
        ' Thus a temporary workaround is to play the entire 5 minutes of footage
        Dim playbackTimeS As Long = CLng((playbackTime.ToUniversalTime - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
        searchElement.SetAttribute("Start", CStr(playbackTimeS))
        ' Adding 300 seconds gives the five-minute window. There is no end-of-day cap here,
        ' because a Unix range can cross midnight: Start 90 gives End 390.
        searchElement.SetAttribute("End", CStr(playbackTimeS + 300))

        Dim systemElement As XmlElement = exacqVisionInitDoc.CreateElement("System")
        Dim videoElement As XmlElement = exacqVisionInitDoc.CreateElement("Video")

        systemElement.SetAttribute("Name", $"{dvr.Host}:{dvr.Port}")

        ' For this function mode, only list the camera that meet the matching channel to the shortcut value
        Dim inputElement As XmlElement = exacqVisionInitDoc.CreateElement("Input")
        ' Same 1-based lookup as the live single-camera writer. Channel 1 reads Cameras.Item(0).
        inputElement.SetAttribute("Name", dvr.Cameras.Item(channel - 1).Name)
        inputElement.SetAttribute("Position", "0")
        videoElement.AppendChild(inputElement)

        systemElement.AppendChild(videoElement)
        ' The system sits under Search rather than Live, and that placement is what marks this
        ' file as playback.
        searchElement.AppendChild(systemElement)

        rootElement.AppendChild(searchElement)
        exacqVisionInitDoc.AppendChild(rootElement)

        ' Now try to save the xml file in temp folder
        Try
            exacqVisionInitDoc.Save(filepath)
            Return True
        Catch ex As Exception
            ' exception where file cannot be saved
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread other than the launching one when a tracked viewer exits. It deletes that
    ''' viewer's XML file, removes the dictionary entry and disposes the Process, all under the
    ''' dictionary lock.
    ''' </summary>
    Private Shared Sub ExacqVision_Exited(sender As Object, e As EventArgs)
        Dim exacqProcess As Process = TryCast(sender, Process)
        If exacqProcess IsNot Nothing Then
            SyncLock CType(ExacqVisionLaunchXML, ICollection).SyncRoot
                ' Acts only when the process reports that it has ended.
                If exacqProcess.HasExited Then
                    Dim pathAndFilename As String = String.Empty
                    ' The stored path replaces the initial empty string only when the process is a
                    ' key.
                    ExacqVisionLaunchXML.TryGetValue(exacqProcess, pathAndFilename)
                    If Not pathAndFilename.Equals(String.Empty) Then
                        Try
                            ' File.Delete does not throw when the file is already gone, for
                            ' example after CleanUpOldXMLFiles swept the folder.
                            File.Delete(pathAndFilename)
                        Finally
                            ' The Finally drops the entry and releases the Process even when
                            ' Delete throws, for example on a locked file. The exception still
                            ' leaves the handler afterwards.
                            ExacqVisionLaunchXML.Remove(exacqProcess)
                            exacqProcess.Dispose()
                        End Try
                    End If
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Deletes every tracked file and detaches each Exited handler, so a later exit cannot reach
    ''' the emptied dictionary, then clears it. The viewer processes keep running and are not
    ''' disposed here.
    ''' </summary>
    Friend Shared Sub CleanUpXMLFiles()
        SyncLock CType(ExacqVisionLaunchXML, ICollection).SyncRoot
            ' Inside the loop the dictionary is only read. Clear comes after it, because changing
            ' a Dictionary during For Each throws.
            For Each kvp As KeyValuePair(Of Process, String) In ExacqVisionLaunchXML
                Try
                    ' The Finally detaches this entry's handler even when its file cannot be
                    ' deleted.
                    File.Delete(kvp.Value)
                Finally
                    RemoveHandler kvp.Key.Exited, AddressOf ExacqVision_Exited
                End Try
            Next
            Call ExacqVisionLaunchXML.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sweeps the folder both XML writers use and deletes every file whose full path contains the
    ''' fixed prefix. This includes files from earlier runs that the dictionary never tracked or no
    ''' longer holds.
    ''' </summary>
    Friend Shared Sub CleanUpOldXMLFiles()
        Dim xmlPath As String = $"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}/Valvivio/Aurora"
        ' Any exception, such as a missing folder or a file in use, is swallowed. The first
        ' failure also ends the sweep, so later matching files stay.
        Try
            For Each filePath In Directory.EnumerateFiles(xmlPath)
                ' The pattern has no regex metacharacters, so IsMatch works as a plain substring
                ' test on the full path, folder included.
                Dim reg As New Regex("ValvivioExacq-")
                If reg.IsMatch(filePath) Then
                    File.Delete(filePath)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

#Region "Milestone"
    ''' <summary>
    ''' Builds an @-separated argument string for a viewer at a fixed path. Only the device's own
    ''' credentials are used, with no preference fallback and no principal check. cameraShortcut
    ''' defaults to 1, and leaving playbackTime at its default selects live mode.
    ''' </summary>
    Friend Shared Sub ShowMilestone(videoDevice As VideoDevice, Optional cameraShortcut As Integer = 1, Optional playbackTime As DateTime = Nothing)
        ' A device of the wrong type gets an error message and returns before Show is called.
        If videoDevice.Type <> VideoDeviceManufacturerEnum.Milestone Then
            MessageBox.Show(GetResource("VideoDeviceTypeNotValid"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The default is written to the device object itself, so it stays set after this call.
        If videoDevice.Authentication Is Nothing Then
            videoDevice.Authentication = MilestoneAuthenticationTypeEnum.WindowsActiveDirectory
        End If

        Dim exePath As String

        ' Every version is different so don't look for a newer version you can just proceed with the path.
        ' Windows 10 updates usually add the folders to the registry in two places or none at all.
        exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\Valvivio\Valvivio Aurora Client\Valvivio Aurora Milestone Viewer.exe"}"

        ' Specify the command line arguments
        Dim programArguments As String = String.Empty
        ' Nothing for a DateTime means its default, DateTime.MinValue. Any real time selects
        ' playback.
        If playbackTime = Nothing Then
            ' Field order is authentication as an integer, user, password, a fixed key, host:port
            ' and camera shortcut. The closing @ leaves an empty last field where playback puts
            ' its time.
            programArguments = $"{CInt(videoDevice.Authentication)}@{videoDevice.UserName}@{videoDevice.Password}@{"VIEWER_KEY_PLACEHOLDER"}@{videoDevice.Host}:{videoDevice.Port}@{CStr(cameraShortcut)}@"
        Else
            ' The last field becomes the date as yyyy-MM-dd, a space, then the time of day in
            ' TimeSpan text, such as 14:30:00.
            programArguments = $"{CInt(videoDevice.Authentication)}@{videoDevice.UserName}@{videoDevice.Password}@{"VIEWER_KEY_PLACEHOLDER"}@{videoDevice.Host}:{videoDevice.Port}@{CStr(cameraShortcut)}@{playbackTime.Date.ToString("yyyy-MM-dd")} {playbackTime.TimeOfDay.ToString}"
        End If

        Try
            Process.Start(exePath, programArguments)
        Catch ex As Win32Exception
            MessageBox.Show(GetResource("CannotFindMilestone"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

        ' Called after both a successful launch and a launch error, but not after the type-check
        ' exit.
        videoDevice.Show()
    End Sub

#End Region

#Region "OpenEye"
    ''' <summary>
    ''' Handles four device types, split between two viewer executables. cameraNumber defaults to 1,
    ''' a default playbackTime selects live mode, and only device credentials are sent.
    ''' </summary>
    Friend Shared Sub ShowOpenEye(videoDevice As VideoDevice, Optional cameraNumber As Integer = 1, Optional playbackTime As DateTime = Nothing)
        ' Or evaluates every comparison. Any type outside these four returns with an error before
        ' Show.
        If Not (videoDevice.Type = VideoDeviceManufacturerEnum.OpenEye Or videoDevice.Type = VideoDeviceManufacturerEnum.OpenEyeESeries Or videoDevice.Type = VideoDeviceManufacturerEnum.OpenEye_HD_DVR Or videoDevice.Type = VideoDeviceManufacturerEnum.OpenEye_HD_NVR) Then
            MessageBox.Show(GetResource("VideoDeviceTypeNotValid"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Dim exePath As String
        ' E Series and Classic are launched differently
        Select Case videoDevice.Type
            ' This pair of types uses one executable and the other pair uses the second, both in
            ' the same folder.
            Case VideoDeviceManufacturerEnum.OpenEye, VideoDeviceManufacturerEnum.OpenEye_HD_NVR
                exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\OpenEye\Viewer\OpenEyeViewer.exe"}"
            Case VideoDeviceManufacturerEnum.OpenEyeESeries, VideoDeviceManufacturerEnum.OpenEye_HD_DVR
                exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\OpenEye\Viewer\E-SeriesViewer.exe"}"
            Case Else
                Exit Sub
        End Select


        ' Specify the command line arguments
        Dim programArguments As String = String.Empty
        If playbackTime = Nothing Then
            ' Live switches carry host:port, camera number, mode and credentials, each joined to
            ' its value with no space.
            programArguments = $"-s{videoDevice.Host}:{videoDevice.Port} -c{cameraNumber.ToString} -mlive -u{videoDevice.UserName} -p{videoDevice.Password}"
        Else
            ' Unlike the other windowed families, the end is a full DateTime, so the window may
            ' cross midnight. A start of 23:58:00 ends at 00:03:00, with -o set to the next day's
            ' date.
            Dim endTime As DateTime = playbackTime.AddMinutes(5)
            ' The hhmmss format renders the TimeSpan as six digits with no separators, so 09:05:03
            ' becomes 090503. -o carries the end's own date.
            programArguments = $"-s{videoDevice.Host}:{videoDevice.Port} -c{cameraNumber.ToString} -mplayback -d{playbackTime.Date.ToString("MMddyyyy")} -b{playbackTime.TimeOfDay.ToString("hhmmss")} -o{endTime.Date.ToString("MMddyyyy")} -e{endTime.TimeOfDay.ToString("hhmmss")} -u{videoDevice.UserName} -p{videoDevice.Password}"
        End If

        Try
            Process.Start(exePath, programArguments)

        Catch ex As Win32Exception
            MessageBox.Show(GetResource("CannotFindOpenEye"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

        ' Reached after a launch attempt whether it succeeded or not.
        videoDevice.Show()
    End Sub
#End Region

#Region "i3 International"

    ''' <summary>
    ''' Live view of the whole device. The executable folder comes from the AppPath registry value,
    ''' with video.exe appended. The -s value is host:port, a slash, then the device Name. Switches
    ''' and values are separated by spaces here, unlike most other groups.
    ''' </summary>
    Friend Shared Sub Showi3InternationalDVR(device As VideoDevice)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            ' Same device-first credential fallback as the other principal-based launchers.
            If Not String.IsNullOrWhiteSpace(device.UserName) Then
                userName = device.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(device.Password) Then
                password = device.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' Interpolating a missing registry value inserts an empty string, so the path then
            ' reads just \video.exe.
            exePath = $"{Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\i3 International Inc.\VPClient", "AppPath", Nothing)}\video.exe"
            programArguments = $"-s {device.Host}:{device.Port}/{device.Name} -m {"live"} -u {userName} -p {password}"

            If exePath Is Nothing Then
                MessageBox.Show(GetResource("CannotFindi3InternationalNVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    ' The viewer switches follow the -s, -m, -u, -p order, with no channel in this
                    ' overload.
                    Process.Start(exePath, programArguments)
                Catch ex As Win32Exception
                    MessageBox.Show($"{GetResource("CannotFindi3InternationalNVR")} {Environment.NewLine} {ex.Message}", GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            device.Show()
        End If
    End Sub

    ''' <summary>
    ''' Sends playback mode with a -c channel but no date or time switches.
    ''' </summary>
    Friend Shared Sub Showi3InternationalDVR(device As VideoDevice, channel As Integer)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            If Not String.IsNullOrWhiteSpace(device.UserName) Then
                userName = device.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(device.Password) Then
                password = device.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            exePath = $"{Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\i3 International Inc.\VPClient", "AppPath", Nothing)}\video.exe"
            ' The channel goes last, separated by a space like every other switch in this group.
            programArguments = $"-s {device.Host}:{device.Port}/{device.Name} -m {"playback"} -u {userName} -p {password} -c {CType(channel, String)}"

            If exePath Is Nothing Then
                MessageBox.Show(GetResource("CannotFindi3InternationalNVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    Process.Start(exePath, programArguments)
                Catch ex As Win32Exception
                    MessageBox.Show($"{GetResource("CannotFindi3InternationalNVR")} {Environment.NewLine} {ex.Message}", GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

            device.Show()
        End If
    End Sub

    ''' <summary>
    ''' Full playback overload. The end is start plus five minutes, capped at 23:59:59 on the same
    ''' day, using the same TimeSpan comparison as the first windowed overload in this class.
    ''' </summary>
    Friend Shared Sub Showi3InternationalDVR(device As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            If Not String.IsNullOrWhiteSpace(device.UserName) Then
                userName = device.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(device.Password) Then
                password = device.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' A start of 23:56:30 gives 24:01:30 as a TimeSpan, which is not below the cap, so the
            ' end stays 23:59:59.
            Dim endTime As New TimeSpan(23, 59, 59)
            Dim tmpTime As TimeSpan = playbackTime.TimeOfDay.Add(New TimeSpan(0, 5, 0))
            If tmpTime < endTime Then
                endTime = tmpTime
            End If

            exePath = $"{Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\i3 International Inc.\VPClient", "AppPath", Nothing)}\video.exe"
            ' -d is MMddyyyy, while -b and -e use TimeSpan's default hh:mm:ss text, each separated
            ' from its switch by a space.
            programArguments = $"-s {device.Host}:{device.Port}/{device.Name} -m {"playback"} -u {userName} -p {password} -c {CType(channel, String)} -d {playbackTime.Date.ToString("MMddyyyy")} -b {playbackTime.TimeOfDay.ToString} -e {endTime.ToString}"

            If exePath Is Nothing Then
                MessageBox.Show(GetResource("CannotFindi3InternationalNVR"), GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    Process.Start(exePath, programArguments)

                Catch ex As Win32Exception
                    MessageBox.Show($"{GetResource("CannotFindi3InternationalNVR")} {Environment.NewLine} {ex.Message}", GetResource("ViewVideo"), MessageBoxButton.OK, MessageBoxImage.Error)

                End Try
            End If

            ' Called after any launch attempt while a principal exists.
            device.Show()

        End If
    End Sub


#End Region

#Region "Dedicated MicroD bridge"

    ''' <summary>
    ''' Passing Nothing for both times gives DateTime.MinValue, which the full overload reads as
    ''' live mode.
    ''' </summary>
    Friend Shared Sub ShowONSSIDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowONSSIDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Five-minute window that stops at 23:59:59 for late starts. A start of 14:30:00 ends at
    ''' 14:35:00. Any start from 23:55:00 on ends at 23:59:59 of that day, so 23:58:30 gets an
    ''' 89-second window.
    ''' </summary>
    Friend Shared Sub ShowONSSIDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowONSSIDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' The -c switch carries the camera Name found by the 1-based channel, not the number. The
    ''' channel must point at an existing camera, and -1 has no special meaning in this group.
    ''' </summary>
    Friend Shared Sub ShowONSSIDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If
            ' The executable folder comes from a registry value named like the executable. If the
            ' value is missing, the path becomes just \K2OB.exe.
            exePath = $"{Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ConvergenceTP\CTP ValviVio Bridge", "K2OB", Nothing)}\K2OB.exe"
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -u{userName} -p{password} -c{videoDeviceToDisplay.Cameras.Item(channel - 1).Name}"
            ' Only the start is tested, so the end time is ignored in live mode.
            If playbackStartTime = Nothing Then
                programArguments &= $" -mlive"
            Else
                ' Dates are MMddyyyy and times are six-digit hhmmss. -o and -e may name a
                ' different day from -d only if the caller passed such an end.
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If

            Try
                Process.Start(exePath, programArguments)
            Catch ex As Win32Exception
                ' DisplayErrorMessage receives the resource text with the device name put in
                ' through String.Format.
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            ' Runs after the launch attempt whatever its result.
            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region

#Region "ValvivioSpec"

    ''' <summary>
    ''' -1 is the channel sentinel that makes the full overload leave out -c. Both Nothing times
    ''' select live mode.
    ''' </summary>
    Friend Shared Sub ShowValvivioSpecDVR(videoDeviceToDisplay As VideoDevice)
        ShowValvivioSpecDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowValvivioSpecDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowValvivioSpecDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Same five-minute, day-capped window rule as the other DateTime-based wrappers. A start of
    ''' 10:00:00 ends at 10:05:00.
    ''' </summary>
    Friend Shared Sub ShowValvivioSpecDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowValvivioSpecDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Credentials fall back to preferences, mode is decided by the start time, and -c is added
    ''' only for a real channel.
    ''' </summary>
    Friend Shared Sub ShowValvivioSpecDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If


            ' Fixed path under the 32-bit Program Files folder, with no registry lookup.
            exePath = $"{Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}{"\Valvivio\exampleViewer.exe"}"
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -u{userName} -p{password}"
            If playbackStartTime = Nothing Then
                programArguments &= $" -mlive"
            Else
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If
            ' Appended last. With -1 the viewer receives no channel at all; any other value,
            ' including 0, is passed through unchanged.
            If channel <> -1 Then
                programArguments &= $" -c{CType(channel, String)}"
            End If


            Try
                Process.Start(exePath, programArguments)

            Catch ex As Win32Exception
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            ' Reached after both success and the error message.
            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region

#Region "Salient"

    ''' <summary>
    ''' Whole-device live view. The -1 channel and default times mean no -c switch and live mode.
    ''' </summary>
    Friend Shared Sub ShowSalientDVR(videoDeviceToDisplay As VideoDevice)
        ShowSalientDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowSalientDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowSalientDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowSalientDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowSalientDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Finds the executable folder in an uninstall registry entry, then builds the same switch set
    ''' as the neighbouring groups.
    ''' </summary>
    Friend Shared Sub ShowSalientDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If


            ' The folder comes from the InstallLocation value of an uninstall entry, with
            ' DVRViewer.exe appended. A missing value leaves just \DVRViewer.exe.
            exePath = $"{Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\CompleteView - Valvivio Integration v 4.5", "InstallLocation", Nothing)}\DVRViewer.exe"
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -u{userName} -p{password}"
            If playbackStartTime = Nothing Then
                programArguments &= $" -mlive"
            Else
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If
            ' -1 leaves out the channel. Other values are sent as given, 1-based.
            If channel <> -1 Then
                programArguments &= $" -c{CType(channel, String)}"
            End If


            Try
                Process.Start(exePath, programArguments)

            Catch ex As Win32Exception
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region

#Region "Wavestore"

    Friend Shared Sub ShowWavestoreDVR(videoDeviceToDisplay As VideoDevice)
        ShowWavestoreDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowWavestoreDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowWavestoreDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowWavestoreDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowWavestoreDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Written with early returns. A missing principal or executable exits before Show. The
    ''' registry value here is the full executable path, not a folder.
    ''' </summary>
    Friend Shared Sub ShowWavestoreDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal Is Nothing Then
            Exit Sub
        End If

        Dim userName As String = ""
        If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
            userName = videoDeviceToDisplay.UserName
        ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
            userName = currentPrincipal.Preferences.VideoDeviceUserName
        End If

        Dim password As String = ""
        If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
            password = videoDeviceToDisplay.Password
        ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
            password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
        End If

        ' Lookup order is HKLM through the default view, then the explicit 64-bit view, then the
        ' current user, then the default user profile. Each step runs only when the earlier ones
        ' gave nothing but blanks.
        Dim executable = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wavestore Global Ltd.", "LatestExecutable", Nothing))
        If String.IsNullOrWhiteSpace(executable) Then
            Using hklm As RegistryKey =
                RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using subKey = hklm.OpenSubKey("SOFTWARE\Wavestore Global Ltd.")
                    ' OpenSubKey returns Nothing when the key is absent, and GetValue returns
                    ' Nothing for a missing value, so executable stays blank.
                    If subKey IsNot Nothing Then _
                    executable = CStr(subKey.GetValue("LatestExecutable"))
                End Using
            End Using
        End If

        If String.IsNullOrWhiteSpace(executable) Then
            executable = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Wavestore Global Ltd.", "LatestExecutable", Nothing))
        End If

        If String.IsNullOrWhiteSpace(executable) Then
            executable = CStr(Microsoft.Win32.Registry.GetValue("HKEY_USERS\.DEFAULT\Software\Wavestore Global Ltd.", "LatestExecutable", Nothing))
        End If

        Dim exePath = executable
        ' Shows the error and returns without calling Show.
        If exePath Is Nothing Then
            DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            Exit Sub
        End If

        ' The -s value is host:port with no space, like the other switches.
        Dim programArguments As String = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -u{userName} -p{password}"
        If playbackStartTime = Nothing Then
            programArguments &= $" -mlive"
        Else
            programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
        End If
        If channel <> -1 Then
            programArguments &= $" -c{CType(channel, String)}"
        End If

        Try
            Process.Start(exePath, programArguments)

        Catch ex As Win32Exception
            DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
        End Try

        ' Reached only when an executable path was found, whether or not it started.
        videoDeviceToDisplay.Show()
    End Sub

#End Region

#Region "OpenEyeOws"

    ''' <summary>
    ''' Whole-device live view through the default values of the full overload.
    ''' </summary>
    Friend Shared Sub ShowOpenEyeOwsDVR(videoDeviceToDisplay As VideoDevice)
        ShowOpenEyeOwsDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowOpenEyeOwsDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowOpenEyeOwsDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowOpenEyeOwsDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowOpenEyeOwsDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Locates the executable through a four-step registry search and sends host-only -s. It
    ''' returns early when the principal or the path is missing.
    ''' </summary>
    Friend Shared Sub ShowOpenEyeOwsDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal Is Nothing Then
            Exit Sub
        End If

        Dim userName As String = ""
        If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
            userName = videoDeviceToDisplay.UserName
        ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
            userName = currentPrincipal.Preferences.VideoDeviceUserName
        End If

        Dim password As String = ""
        If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
            password = videoDeviceToDisplay.Password
        ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
            password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
        End If

        ' The Path value holds the full executable path. The fallbacks below follow the same view
        ' and hive order as the group above.
        Dim exePath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\OpenEyeViewer", "Path", Nothing))
        If String.IsNullOrWhiteSpace(exePath) Then
            Using hklm As RegistryKey =
                RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using subKey = hklm.OpenSubKey("SOFTWARE\OpenEyeViewer")
                    If subKey IsNot Nothing Then _
                        exePath = CStr(subKey.GetValue("Path"))
                End Using
            End Using
        End If

        If String.IsNullOrWhiteSpace(exePath) Then
            exePath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\OpenEyeViewer", "Path", Nothing))
        End If

        If String.IsNullOrWhiteSpace(exePath) Then
            exePath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_USERS\.DEFAULT\Software\OpenEyeViewer", "Path", Nothing))
        End If

        If exePath Is Nothing Then
            DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            Exit Sub
        End If

        ' -s carries only the host; the device port is not passed.
        Dim programArguments As String = $"-s{videoDeviceToDisplay.Host} -u{userName} -p{password}"
        If playbackStartTime = Nothing Then
            programArguments &= $" -mlive"
        Else
            programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
        End If
        ' A real channel is passed unchanged as -c; -1 leaves it out.
        If channel <> -1 Then
            programArguments &= $" -c{CType(channel, String)}"
        End If

        Try
            Process.Start(exePath, programArguments)

        Catch ex As Win32Exception
            DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
        End Try

        ' Not reached when either early return fires.
        videoDeviceToDisplay.Show()
    End Sub

#End Region

#Region "MarchNetworks"

    ''' <summary>
    ''' Whole-device live view with the -1 channel and default times.
    ''' </summary>
    Friend Shared Sub ShowMarchNetworksDVR(videoDeviceToDisplay As VideoDevice)
        ShowMarchNetworksDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowMarchNetworksDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowMarchNetworksDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowMarchNetworksDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowMarchNetworksDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Starts the viewer by bare file name, with a host-only -s switch and the usual live or
    ''' playback switches.
    ''' </summary>
    Friend Shared Sub ShowMarchNetworksDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty(currentPrincipal.Preferences.VideoDeviceUserName) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If

            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' Only a file name is given, so Windows locates the executable at launch instead of a
            ' registry or Program Files path.
            exePath = "exampleviewer.exe"
            programArguments = $"-s{videoDeviceToDisplay.Host} -u{userName} -p{password}"

            If playbackStartTime = Nothing Then
                programArguments &= " -mlive"
            Else
                ' Playback switches use MMddyyyy dates and hhmmss times. A wrapper window starting
                ' at 23:57:00 sends -e235959 with -o equal to -d.
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If

            If channel <> -1 Then
                programArguments &= $" -c{CType(channel, String)}"
            End If

            Try
                Process.Start(exePath, programArguments)
            Catch ex As Win32Exception
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            ' Called after the launch attempt while a principal exists.
            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region

#Region "Hikvision"

    ''' <summary>
    ''' Whole-device live view. With -1 no channel switch is produced.
    ''' </summary>
    Friend Shared Sub ShowHikvisionDVR(videoDeviceToDisplay As VideoDevice)
        ShowHikvisionDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowHikvisionDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowHikvisionDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowHikvisionDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowHikvisionDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Looks up the install folder in three registry locations and converts the channel to
    ''' zero-based before sending it.
    ''' </summary>
    Friend Shared Sub ShowHikvisionDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""


            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty((currentPrincipal.Preferences.VideoDeviceUserName)) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If
            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' Searches the HKLM default view, then the current user, then the default user
            ' profile. No explicit 64-bit view is tried in this group.
            Dim InstallationPath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Hikvision\HikvisionClip", "InstallationPath", Nothing))
            If String.IsNullOrWhiteSpace(InstallationPath) Then
                InstallationPath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Hikvision\HikvisionClip", "InstallationPath", Nothing))
            End If
            If String.IsNullOrWhiteSpace(InstallationPath) Then
                InstallationPath = CStr(Microsoft.Win32.Registry.GetValue("HKEY_USERS\.DEFAULT\Software\Hikvision\HikvisionClip", "InstallationPath", Nothing))
            End If

            ' If every lookup is blank, this becomes just \Hikvision.Clip.exe, and a start failure
            ' is then shown by the catch below.
            exePath = $"{InstallationPath}\{"Hikvision.Clip.exe"}"
            programArguments = $"-s{videoDeviceToDisplay.Host}:{videoDeviceToDisplay.Port} -u{userName} -p{password}"
            If playbackStartTime = Nothing Then
                programArguments &= $" -mlive"
            Else
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If
            If channel <> -1 Then
                ' This group alone sends a zero-based channel: channel 1 goes out as -c0 and
                ' channel 4 as -c3.
                programArguments &= $" -c{CType(channel - 1, String)}"
            End If

            Try
                Process.Start(exePath, programArguments)

            Catch ex As Win32Exception
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            ' Runs after the launch attempt, successful or not.
            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region

#Region "Vivotek"

    ''' <summary>
    ''' Whole-device live view with no channel switch.
    ''' </summary>
    Friend Shared Sub ShowVivotekDVR(videoDeviceToDisplay As VideoDevice)
        ShowVivotekDVR(videoDeviceToDisplay, -1, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowVivotekDVR(videoDeviceToDisplay As VideoDevice, channel As Integer)
        ShowVivotekDVR(videoDeviceToDisplay, channel, Nothing, Nothing)
    End Sub

    Friend Shared Sub ShowVivotekDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackTime As DateTime)
        Dim playbackEndTime As DateTime
        If playbackTime.TimeOfDay < New TimeSpan(23, 55, 0) Then
            playbackEndTime = playbackTime.Add(New TimeSpan(0, 5, 0))
        Else
            playbackEndTime = New DateTime(playbackTime.Year, playbackTime.Month, playbackTime.Day, 23, 59, 59)
        End If

        ShowVivotekDVR(videoDeviceToDisplay, channel, playbackTime, playbackEndTime)
    End Sub

    ''' <summary>
    ''' Takes the executable path from four registry locations, refuses to launch without one, then
    ''' sends host-only -s with the standard switches.
    ''' </summary>
    Friend Shared Sub ShowVivotekDVR(videoDeviceToDisplay As VideoDevice, channel As Integer, playbackStartTime As DateTime, playbackEndTime As DateTime)
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If currentPrincipal IsNot Nothing Then
            Dim exePath As String = ""
            Dim programArguments As String = ""
            Dim userName As String = ""
            Dim password As String = ""

            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.UserName) Then
                userName = videoDeviceToDisplay.UserName
            ElseIf Not String.IsNullOrEmpty(currentPrincipal.Preferences.VideoDeviceUserName) Then
                userName = currentPrincipal.Preferences.VideoDeviceUserName
            End If

            If Not String.IsNullOrWhiteSpace(videoDeviceToDisplay.Password) Then
                password = videoDeviceToDisplay.Password
            ElseIf currentPrincipal.Preferences.VideoDevicePassword IsNot Nothing Then
                password = currentPrincipal.Preferences.VideoDevicePassword.ToUnsecureString()
            End If

            ' Same four-step search as the other groups, and the INSTALL_PATH value is used as the
            ' executable path exactly as stored.
            Dim INSTALL_PATH = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VIVOTEK, Inc.\VAST", "INSTALL_PATH", Nothing))
            If String.IsNullOrWhiteSpace(INSTALL_PATH) Then
                Using hklm As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)

                    Using subKey = hklm.OpenSubKey("SOFTWARE\VIVOTEK, Inc.\VAST")

                        If subKey IsNot Nothing Then
                            INSTALL_PATH = CStr(subKey.GetValue("INSTALL_PATH"))
                        End If
                    End Using
                End Using
            End If

            If String.IsNullOrWhiteSpace(INSTALL_PATH) Then
                INSTALL_PATH = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\VIVOTEK, Inc.\VAST", "INSTALL_PATH", Nothing))
            End If

            If String.IsNullOrWhiteSpace(INSTALL_PATH) Then
                INSTALL_PATH = CStr(Microsoft.Win32.Registry.GetValue("HKEY_USERS\.DEFAULT\Software\VIVOTEK, Inc.\VAST", "INSTALL_PATH", Nothing))
            End If

            exePath = INSTALL_PATH
            ' A blank or whitespace result stops before launch, as does Nothing, and Show is then
            ' skipped.
            If String.IsNullOrWhiteSpace(exePath) Then
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
                Exit Sub
            End If
            ' -s carries only the host; the port is not sent.
            programArguments = $"-s{videoDeviceToDisplay.Host} -u{userName} -p{password}"
            If playbackStartTime = Nothing Then
                programArguments &= $" -mlive"
            Else
                programArguments &= $" -mplayback -d{playbackStartTime.Date.ToString("MMddyyyy")} -b{playbackStartTime.TimeOfDay.ToString("hhmmss")} -o{playbackEndTime.Date.ToString("MMddyyyy")} -e{playbackEndTime.TimeOfDay.ToString("hhmmss")}"
            End If
            If channel <> -1 Then
                ' The channel is sent 1-based when it is not -1.
                programArguments &= $" -c{CType(channel, String)}"
            End If

            Try
                Process.Start(exePath, programArguments)
            Catch ex As Win32Exception
                DisplayErrorMessage(String.Format(GetResource("CannotFindVideoDevice"), videoDeviceToDisplay.Name), GetResource("ViewVideo"))
            End Try

            ' Reached only after a launch attempt with a non-blank path.
            videoDeviceToDisplay.Show()
        End If
    End Sub

#End Region
End Class
