' Hosts a Telerik image editor inside a dialog so a user can load a photo from disk or capture one
' from a webcam, crop it, and attach the result to the object in DataContext (a Person, principal,
' Site or device image). When the editor control loads, the page installs custom save and open
' commands. It then either opens the file picker at once or, for a Person with video devices
' present, fills the camera list used by the camera commands. Starting the camera builds a LiveJob
' that previews into panelVideoPreview inside a popup. A snapshot copies the preview's screen
' pixels to a temp JPEG, imports it into the editor, stops the job and queues the crop tool.
' ImageSaved writes the result to the DataContext and closes the dialog, and unloading stops the
' job and deletes any leftover snapshot file.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.Expression.Encoder.Live
Imports Microsoft.Expression.Encoder.Devices
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Media.Imaging.FormatProviders

Partial Public Class ImageEditorUI
	Inherits Page
	Implements IDisposable

#Region "Variables"
	''' <summary>
	''' Shared command objects, so every instance of the page uses the same three commands;
	''' CanExecute and Executed logic lives in the CameraCommands region.
	''' </summary>
	Public Shared CameraStart As New RoutedUICommand
	Public Shared CameraStop As New RoutedUICommand
	Public Shared CameraSnapshot As New RoutedCommand
	''' <summary>
	''' These replace the editor's built-in save and open commands; the fields keep the instances
	''' whose ImageSaved and ImageOpenedEvent this page subscribes to.
	''' </summary>
	Private ImageSaveOverride As SaveImageOverrideCommand
	Private OpenImageOverride As OpenImageOverrideCommand
	Private Const EC_DEVICE_LOST As Integer = &H1F
	Private DriverVersion As String
	Private FrameSize As System.Drawing.Size
	Private PluginVersion As String

	''' <summary>
	''' Path of the temp JPEG from the latest snapshot. It is deleted when a newer snapshot replaces
	''' it, after a save, and in Dispose.
	''' </summary>
	Public SavedImageName As String
	Private Snaps As Integer = 0
	''' <summary>
	''' IsEditing, ImageIndex and ExistingImageExtension are read in the Loaded and save handlers,
	''' so the caller must set them before the page loads. ImageIndex indexes Person.Photos when a
	''' Person is edited.
	''' </summary>
	Public IsEditing As Boolean
	Public ImageIndex As Integer
	Public ExistingImageExtension As String
	''' <summary>
	''' Shared across instances: the lowercase extension of the last opened file, without the dot,
	''' or ExistingImageExtension when editing a Person.
	''' </summary>
	Public Shared ImageExtension As String
#End Region

#Region "Properties"
	''' <summary>
	''' StopJob clears _deviceSource but keeps _job. LoadCamera and Dispose are the places that
	''' dispose the job.
	''' </summary>
	Private _job As LiveJob
	Private _deviceSource As LiveDeviceSource
	Public Shared OriginalSize As Integer
	''' <summary>
	''' Width-to-height ratio given to the crop tool; 3/4 is portrait, 4/3 is landscape.
	''' </summary>
	Dim CropAspectRatio As Double
#End Region

#Region "Constructors"
	Public Sub New()
		' This call is required by the designer.
		InitializeComponent()

		' Setup waits for the Telerik control's own Loaded event, because the override commands
		' need its ImageEditor.
		AddHandler TelerikImageEditorUI.Loaded, AddressOf TelerikImageEditorUI_Loaded
	End Sub
#End Region

#Region "Functions/Methods"
	Private Sub TelerikImageEditorUI_Loaded(sender As Object, e As RoutedEventArgs)
		' Stays Nothing if enumerating devices throws, which sends the page down the file-picker
		' path below.
		Dim Di As System.Collections.ObjectModel.Collection(Of EncoderDevice) = Nothing

		Try
			Di = EncoderDevices.FindDevices(EncoderDeviceType.Video)
		Catch ex As Exception
		End Try

		' sender is the RadImageEditorUI whose Loaded event fired; both override commands act on
		' its inner ImageEditor.
		ImageSaveOverride = New SaveImageOverrideCommand((TryCast(sender, RadImageEditorUI)).ImageEditor)
		AddHandler ImageSaveOverride.ImageSaved, AddressOf ImageSaved
		TelerikImageEditorUI.SaveCommand = ImageSaveOverride

		OpenImageOverride = New OpenImageOverrideCommand((TryCast(sender, RadImageEditorUI)).ImageEditor)
		AddHandler OpenImageOverride.ImageOpenedEvent, AddressOf ImageOpened
		TelerikImageEditorUI.OpenCommand = OpenImageOverride

		' Subscribed so each history change (open, edit, undo) runs History_CurrentImageChanged.
		AddHandler TelerikImageEditorUI.ImageEditor.History.CurrentImageChanged, AddressOf History_CurrentImageChanged

		TelerikImageEditorUI.IsOpenButtonVisible = True
		' Layout defaults: device list hidden at height 675. The 700 height is used only when more
		' than one camera is listed.
		DeviceListGrid.Visibility = Visibility.Collapsed
		LayoutRoot.Height = 675
		CropAspectRatio = 3 / 4

		' Edit mode opens no picker and no camera. For a Person, the Open button is hidden unless
		' the user holds the add or delete person-photo role.
		If IsEditing Then
			If Me.DataContext.GetType = GetType(Person) Then
				If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-PersonPhotos") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-PersonPhotos") Then
					TelerikImageEditorUI.IsOpenButtonVisible = False
				End If
				ImageExtension = ExistingImageExtension
			End If
		Else
			' Get Video/Camera devices.
			If Di Is Nothing OrElse Di.Count = 0 OrElse Not Me.DataContext.GetType = GetType(Person) Then
				' No camera, or a context other than Person, means the file picker opens
				' immediately; cancelling it closes the dialog because closeOnCancel defaults to
				' True.
				AddImageInEditor()
			Else
				' With exactly one camera the list stays hidden but is still filled and selected,
				' so GetSelectedVideoDevices can find the device by name.
				If Di.Count > 1 Then
					DeviceListGrid.Visibility = Visibility.Visible
					LayoutRoot.Height = 700
				End If

				For Each webCam As EncoderDevice In Di
					WebCamDevices.Items.Add(webCam.Name)
				Next
				WebCamDevices.SelectedIndex = 0
				' The direct cast requires the parent to be a ValvivioDialogWindow; the handler
				' keeps the camera popup aligned when that window moves.
				AddHandler (CType(Me.Parent, ValvivioDialogWindow)).LocationChanged, AddressOf OnLocationChanged
			End If
		End If
	End Sub

	''' <summary>
	''' Setting HorizontalOffset to a new value and back makes the open popup recompute its screen
	''' position after the window has moved.
	''' </summary>
	Protected Sub OnLocationChanged(sender As Object, e As EventArgs)
		' Adjust the camera popup to the new screen location.
		If CameraPopup.IsOpen Then
			Dim tempOffset = CameraPopup.HorizontalOffset
			CameraPopup.HorizontalOffset = tempOffset + 1.0
			CameraPopup.HorizontalOffset = tempOffset
		End If
	End Sub

	Private Sub History_CurrentImageChanged(sender As Object, e As EventArgs)
		' Sets ScaleFactor to 0 on every history change, but only while an image is loaded.
		If Not TelerikImageEditorUI.Image Is Nothing Then
			TelerikImageEditorUI.ImageEditor.ScaleFactor = 0
		End If
	End Sub

	Private Sub ImageEditorUI_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		TelerikImageEditorUI.Focus()
	End Sub

	Private Sub ImageEditorUI_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
		' The camera is stopped first, so its preview window is released before Dispose disposes
		' the job.
		StopJob()
		Dispose()
	End Sub

	''' <summary>
	''' closeOnCancel is True on the first automatic open, so cancelling closes the dialog. The Open
	''' button passes False, so cancelling keeps the editor open.
	''' </summary>
	Private Sub AddImageInEditor(Optional closeOnCancel As Boolean = True)
		Dim dialog As New Microsoft.Win32.OpenFileDialog
		dialog.Filter = "All images|*.jpg;*.jpeg;*.bmp;*.gif;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp|JPEG image|*.jpg;*.jpeg;|Windows BMP image|*.bmp|GIF image|*.gif|PNG image|*.png|TIFF image|*.tif;*.tiff"
		dialog.FilterIndex = 1
		Dim ImgEX As Enums.ImageExtension = -1
		If dialog.ShowDialog() = True Then
			' Lowercases the extension and drops its dot, for example "Photo.JPG" gives ".jpg" and
			' then "jpg".
			ImageExtension = Path.GetExtension(dialog.SafeFileName).ToLower.Substring(1, Path.GetExtension(dialog.SafeFileName).Length - 1)


			' Parses the extension by enum member name. When ImgEX is non-negative, GetImageFormat
			' must map it, or the user sees an unsupported-format message and the method returns.
			[Enum].TryParse(ImageExtension, ImgEX)
			Dim jpgEncoder As ImageFormat = Nothing
			If ImgEX > -1 Then
				jpgEncoder = ValvivioImage.GetImageFormat(ImgEX)
				If jpgEncoder Is Nothing Then
					HelperFunctions.DisplayErrorMessage(Utils.GetResource("UnsupportedFileFormat"), CStr(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)))
					Return
				End If
			End If
			'Browse for and open the selected image file into the ImageEditor.
			Try
				' GIF and TIFF files skip the editor: their raw bytes are stored on the
				' DataContext unchanged, and the dialog closes without cropping or saving.
				If ImageExtension = "gif" OrElse ImageExtension = "tif" OrElse ImageExtension = "tiff" Then
					Try
						Using fStream As New FileStream(dialog.FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
							' The upper bound is Length - 1, so the array holds exactly Length
							' bytes.
							Dim imageFile(CInt(fStream.Length - 1)) As Byte
							fStream.Read(imageFile, 0, CInt(fStream.Length))
							Select Case Me.DataContext.GetType
								Case GetType(Person)
									DirectCast(Me.DataContext, Person).Photos.Add(New ValvivioImage(DirectCast(Me.DataContext, Person), imageFile, Enums.ImageType.PersonImage, ImgEX))
								Case GetType(ValvivioPrincipal)
									DirectCast(Me.DataContext, ValvivioPrincipal).Photo = New ValvivioImage(DirectCast(Me.DataContext, ValvivioPrincipal), imageFile, Enums.ImageType.PersonImage, ImgEX)
								Case GetType(DeviceStatusImage)
									DirectCast(Me.DataContext, DeviceStatusImage).Photo = New ValvivioImage(Me.DataContext, imageFile, Enums.ImageType.DeviceStatus, ImgEX)
								Case GetType(Site)
									DirectCast(Me.DataContext, Site).Photo = New ValvivioImage(Me.DataContext, imageFile, Enums.ImageType.PersonImage, ImgEX)
								Case GetType(DefaultDeviceImage)
									DirectCast(Me.DataContext, DefaultDeviceImage).Photo = New ValvivioImage(Me.DataContext, imageFile, Enums.ImageType.DeviceStatus, ImgEX)
								Case Else
									' Device is tested with TypeOf so derived types also match,
									' unlike the exact-type cases above.
									If TypeOf Me.DataContext Is Device Then
										DirectCast(Me.DataContext, Device).Photo = New ValvivioImage(Me.DataContext, imageFile, Enums.ImageType.DeviceStatus, ImgEX)
									End If
							End Select
						End Using

						' Closing here ends the dialog without passing through ImageSaved.
						DirectCast(Me.Parent, ValvivioDialogWindow).Close()
						Return
					Catch ex As Exception
						ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Unable to open image for editing", Environment.NewLine, ex.ToString, ex.StackTrace))

						HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened"), CStr(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)))
					End Try
				Else
					Using imageStream As Stream = dialog.OpenFile()
						' Other formats are imported through the Telerik provider registered for
						' the extension; with no provider, an error is shown and the dialog stays
						' open.
						Dim currentFormatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension(ImageExtension)
						If currentFormatProvider Is Nothing Then

							Dim message As New StringBuilder()

							message.Append(String.Format("{0}: ", LocalizationManager.GetString("UnableToFindFormatProviderForExtension"))).Append(
							   ImageExtension).Append(" .")

							Dim e = New ImageEditorCommands.CommandErrorEventArgs(New InvalidOperationException(message.ToString()))
							If Not e.Handled Then
								' Localization Update - Don't change this text
								HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_UnsupportedFileFormat"), CStr(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)))
							End If
							Return
						End If
						TelerikImageEditorUI.Image = currentFormatProvider.Import(imageStream)
					End Using
				End If
				' Person and principal photos keep the portrait 3/4 crop. Other contexts follow
				' the image: 800x600 gives 4/3, 600x800 gives 3/4, and a square gives 4/3.
				If Me.DataContext.GetType <> GetType(Person) AndAlso Me.DataContext.GetType <> GetType(ValvivioPrincipal) Then
					If TelerikImageEditorUI.Image.Width >= TelerikImageEditorUI.Image.Height Then
						CropAspectRatio = 4 / 3
					Else
						CropAspectRatio = 3 / 4
					End If
				End If

				' Queued on the dispatcher so the crop tool starts after the current work
				' completes, once the imported image is in the editor.
				Me.Dispatcher.BeginInvoke(
					Sub()
						TelerikImageEditorUI.ImageEditor.ExecuteTool(New ValvivioCropTool() With {.AspectRatio = CropAspectRatio})
					End Sub)
			Catch ex As IOException
				Dim e = New ImageEditorCommands.CommandErrorEventArgs(ex)
				If Not e.Handled Then
					' Localization Update - Don't change this text
					HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileIsLocked"), CStr(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)))
				End If
			Catch ex As Exception
				Dim e = New ImageEditorCommands.CommandErrorEventArgs(ex)
				If Not e.Handled Then
					ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Unable to open Image for Editing", Environment.NewLine, ex.ToString, ex.StackTrace))

					HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened"), CStr(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing)))
				End If
			End Try
		Else
			If closeOnCancel = True Then
				DirectCast(Me.Parent, ValvivioDialogWindow).Close()
			End If
		End If

	End Sub

	''' <summary>
	''' Edit mode replaces the image on an existing photo, only for Person (at ImageIndex) and Site;
	''' other types are left unchanged. Add mode builds a new image for each supported context type.
	''' DisplayName feeds the error message and stays empty for DeviceStatusImage.
	''' </summary>
	Private Sub ImageSaved(sender As Object, e As ImageSavedEventArgs)
		Dim DisplayName As String = String.Empty
		Try
			If IsEditing Then
				Select Case Me.DataContext.GetType
					Case GetType(Person)
						DirectCast(Me.DataContext, Person).Photos(ImageIndex).Image = e.NewImage
						DisplayName = DirectCast(Me.DataContext, Person).Name
					Case GetType(Site)
						DirectCast(Me.DataContext, Site).Photo.Image = e.NewImage

						DisplayName = DirectCast(Me.DataContext, Site).Name
					Case Else
				End Select
			Else
				Select Case Me.DataContext.GetType

					Case GetType(Person)
						DirectCast(Me.DataContext, Person).Photos.Add(New ValvivioImage(DirectCast(Me.DataContext, Person), e.NewImage, Enums.ImageType.PersonImage, e.SaveImageExtension))
						DisplayName = DirectCast(Me.DataContext, Person).Name
					Case GetType(ValvivioPrincipal)
						DirectCast(Me.DataContext, ValvivioPrincipal).Photo = New ValvivioImage(DirectCast(Me.DataContext, ValvivioPrincipal), e.NewImage, Enums.ImageType.PersonImage, e.SaveImageExtension)
						DisplayName = DirectCast(Me.DataContext, ValvivioPrincipal).Name
					Case GetType(DeviceStatusImage)
						DirectCast(Me.DataContext, DeviceStatusImage).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.DeviceStatus, e.SaveImageExtension)

					Case GetType(Site)
						DirectCast(Me.DataContext, Site).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.PersonImage, e.SaveImageExtension)
						DisplayName = DirectCast(Me.DataContext, Site).Name
					Case GetType(DefaultDeviceImage)
						DirectCast(Me.DataContext, DefaultDeviceImage).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.DeviceStatus, e.SaveImageExtension)
						DisplayName = DirectCast(Me.DataContext, DefaultDeviceImage).Type.ToString
					Case Else
						If TypeOf Me.DataContext Is Device Then
							DirectCast(Me.DataContext, Device).Photo = New ValvivioImage(Me.DataContext, e.NewImage, Enums.ImageType.DeviceStatus, e.SaveImageExtension)
							DisplayName = DirectCast(Me.DataContext, Device).Name
						End If

				End Select
			End If

			' The image is already on the DataContext, so the temp snapshot file can be deleted.
			If SavedImageName IsNot Nothing Then
				File.Delete(SavedImageName)
			End If
			e.Dispose()
		Catch ex As ValvivioDatabaseConnectionLostException
			HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
		Catch ex As Exception
			Dim messageTitle As String = CStr(ResourceTools.LocalizationExtension.GetResource("AddPhoto", Nothing)), errorMessage As String = String.Format("{0} {1} ", ResourceTools.LocalizationExtension.GetResource("ErrorAddingPhotoTo", Nothing), DisplayName)

			If IsEditing Then
				messageTitle = CStr(ResourceTools.LocalizationExtension.GetResource("EditPhoto", Nothing))
				errorMessage = CStr(ResourceTools.LocalizationExtension.GetResource("ErrorEditingPhoto", Nothing))
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Edit Person's Photo Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			Else
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Photo to Person Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			End If
			HelperFunctions.DisplayErrorMessage(errorMessage, messageTitle)
		Finally
			' The dialog closes whether the save succeeded or failed.
			DirectCast(Me.Parent, ValvivioDialogWindow).Close()
		End Try

	End Sub

	Private Sub ImageOpened()
		' Re-runs the picker from the editor's Open command; cancelling leaves the current image
		' in place.
		AddImageInEditor(False)
	End Sub

#Region "CameraCommands"
	Private Sub CameraStart_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		' The editor is emptied while the camera preview is shown.
		If Not TelerikImageEditorUI.Image Is Nothing Then
			TelerikImageEditorUI.Image = Nothing
		End If
		LoadCamera()
	End Sub

	Private Sub CameraStart_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = True
		' Start needs at least one listed camera and a closed popup. Snapshot and Stop need the
		' popup open, and the popup opens only after a camera starts.
		If WebCamDevices.Items.Count = 0 OrElse CameraPopup.IsOpen Then
			e.CanExecute = False
		End If
	End Sub

	Private Sub CameraStop_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		CameraPopup.IsOpen = False
		StopJob()
	End Sub

	Private Sub CameraStop_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		If CameraPopup.IsOpen Then
			e.CanExecute = True
		Else
			e.CanExecute = False
		End If
	End Sub

	Private Sub CameraSnapshot_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		' The capture reads screen pixels over panelVideoPreview, so it takes whatever is visible
		' there. Its result goes to a new temp file from GetTempFileName.
		Dim imageLocation As String = Path.GetTempFileName
		Using bitmap As New System.Drawing.Bitmap(panelVideoPreview.Width, panelVideoPreview.Height)
			Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bitmap)
				g.CopyFromScreen(panelVideoPreview.PointToScreen(New System.Drawing.Point(panelVideoPreview.ClientRectangle.X, panelVideoPreview.ClientRectangle.Y)), System.Drawing.Point.Empty, panelVideoPreview.Bounds.Size)
			End Using
			bitmap.Save(imageLocation, ImageFormat.Jpeg)
		End Using
		' The saved JPEG is reopened and imported through the "jpeg" provider; the stream is
		' closed after import.
		Dim fsImage As FileStream = New FileStream(imageLocation, FileMode.Open)

		Dim currentFormatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension("jpeg")
		TelerikImageEditorUI.Image = currentFormatProvider.Import(fsImage)

		CameraPopup.IsOpen = False
		' The previous snapshot is deleted before the new path is stored, so only one temp file is
		' tracked.
		If SavedImageName IsNot Nothing Then
			File.Delete(SavedImageName)
		End If
		SavedImageName = imageLocation
		fsImage.Close()

		' Capture ends here, and the crop tool is queued with the current CropAspectRatio.
		StopJob()
		Me.Dispatcher.BeginInvoke(
					Sub()
						TelerikImageEditorUI.ImageEditor.ExecuteTool(New ValvivioCropTool() With {.AspectRatio = CropAspectRatio})
					End Sub)
	End Sub

	Private Sub CameraSnapshot_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = True
		If WebCamDevices.Items.Count = 0 OrElse Not CameraPopup.IsOpen Then
			e.CanExecute = False
		End If
	End Sub

	Private Sub StopJob()
		' Acts only when both a job and a source exist. _deviceSource is set to Nothing, so a
		' second call does nothing.
		If _job IsNot Nothing Then
			If _deviceSource IsNot Nothing Then
				_job.StopEncoding()
				_job.RemoveDeviceSource(_deviceSource)

				_deviceSource.PreviewWindow = Nothing ' Release the preview window before exiting application.
				_deviceSource = Nothing
			End If
		End If
	End Sub

	''' <summary>
	''' Re-enumerates devices and takes the first whose name equals the selected list entry; video
	''' stays Nothing if no name matches.
	''' </summary>
	Private Sub GetSelectedVideoDevices(ByRef video As EncoderDevice)
		video = Nothing
		' Video
		For Each eDevice As EncoderDevice In EncoderDevices.FindDevices(EncoderDeviceType.Video)
			If String.Compare(eDevice.Name, WebCamDevices.SelectedValue) = 0 Then
				video = eDevice
				Exit For
			End If
		Next

	End Sub

	Private Sub LoadCamera()
		' Any earlier preview is stopped and the old job disposed, so restarting never leaves two
		' sources running.
		CameraPopup.IsOpen = False
		StopJob()
		Dim videoDevice As EncoderDevice = Nothing
		' Get the selected video/audio devices from combo boxes.
		GetSelectedVideoDevices(videoDevice)
		If videoDevice Is Nothing Then
			Exit Sub
		End If
		' Create a new live encoding job.
		If _job IsNot Nothing Then
			_job.Dispose()
		End If
		_job = New LiveJob()

		Dim di As EncoderDevice = videoDevice

		If di IsNot Nothing Then
			Try
				_deviceSource = _job.AddDeviceSource(di, Nothing)
				' Requests the format closest to 640x480 at 15 fps. The size actually chosen is
				' read back through SourcePropertiesSnapshot and used for the output profile.
				_deviceSource.PickBestVideoFormat(New System.Drawing.Size(640, 480), 15)

				Dim props As SourceProperties = _deviceSource.SourcePropertiesSnapshot() ' Get the current source's properties.

				If props Is Nothing Then
					Exit Sub
				End If

				' Set _job size as per the selected video device size.
				_job.OutputFormat.VideoProfile.Size = New System.Drawing.Size(props.Size.Width, props.Size.Height)
				' The preview renders into the WinForms panel's window handle; the HandleRef keeps
				' the panel alive while the handle is passed.
				_deviceSource.PreviewWindow = New PreviewWindow(New HandleRef(panelVideoPreview, panelVideoPreview.Handle))

				'Start previewing. This activates the _deviceSource and demonstrates the dynamic pipeline.
				_job.ActivateSource(_deviceSource)

				' The popup opens only after activation succeeds, and that enables the Snapshot
				' and Stop commands.
				CameraPopup.IsOpen = True
			Catch ex As Exception
				Dim exMessage As String = ex.Message
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Start Camera", Environment.NewLine, ex.ToString, ex.StackTrace))

				HelperFunctions.DisplayErrorMessage(exMessage, CStr(ResourceTools.LocalizationExtension.GetResource("StartCamera", Nothing)))
			End Try
		End If

	End Sub
#End Region

#Region "Disposal"
	' IDisposable
	Private disposedValue As Boolean

	' Handled IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Releases the editor image, the job and the temp snapshot only once; disposedValue is set
		' even when disposing is False.
		If Not Me.disposedValue Then
			If disposing Then
				TelerikImageEditorUI.Image = Nothing
				TelerikImageEditorUI = Nothing
				If _job IsNot Nothing Then
					_job.Dispose()
					_job = Nothing
				End If
				If SavedImageName IsNot Nothing Then
					File.Delete(SavedImageName)
					SavedImageName = Nothing
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
		' Forces a garbage collection right after the job and image are released.
		GC.Collect()
	End Sub

#End Region

#End Region

	Private Delegate Sub MoveImageFileDelegate(imageName As String)

End Class
