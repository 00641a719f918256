' Exports the editor's current image to bytes in the format named by ImageEditorUI.ImageExtension,
' may shrink them after asking the user, then passes them to ImageSaved handlers. ConvertImage
' empties the editor as it exports, and a Nothing result ends the save without raising the event.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Media.Imaging.FormatProviders
Imports Telerik.Windows.Media.Imaging.ImageEditorCommands
Imports Valvivio.ResourceTools
Imports Valvivio.Enums
Imports System.Windows

Friend Class SaveImageOverrideCommand
Inherits ImageEditorCommandBase

    Public Sub New(owner As RadImageEditor)
        MyBase.New(owner)
    End Sub

    Protected Overrides Sub ExecuteOverride(parameter As Object)
        Dim newImage As Byte() = ConvertImage()
        If newImage Is Nothing Then Exit Sub

        Dim savedImageExtension As ImageExtension = CType(-1, ImageExtension)
        [Enum].TryParse(ImageEditorUI.ImageExtension, savedImageExtension)

        Dim _imageFormat = ValvivioImage.GetImageFormat(savedImageExtension)
        ' The settings count 256 KiB units: a value of 4 gives 4 × 262,144 = 1,048,576 bytes.
        Dim _maxPhotoSize As Integer = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024
        Dim _resizePhotoSize As Integer = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024

        ' A zero setting for either size turns the size prompt off.
        If newImage.Length > _maxPhotoSize And _maxPhotoSize > 0 And _resizePhotoSize > 0 Then
            Dim result As MessageBoxResult = MessageBox.Show(GetResource("ImageSizeWarning"), GetResource("ImageEditor"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes)
            If result = MessageBoxResult.Yes Then newImage = ValvivioImage.ResizeImage(newImage, _resizePhotoSize, _imageFormat)
        End If

        RaiseEvent ImageSaved(Me, New ImageSavedEventArgs(newImage, savedImageExtension))
        newImage = Nothing
    End Sub

    Public Function ConvertImage() As Byte()
        Try
            ' The bitmap is built from the editor's image before Owner.Image is cleared below.
            Dim bitmap As New RadBitmap(Owner.Image)

            ' Storing png here also means the later Enum parse in ExecuteOverride sees that value.
            If ImageEditorUI.ImageExtension Is Nothing Then ImageEditorUI.ImageExtension = "png"

            Dim formatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension(ImageEditorUI.ImageExtension)

            Owner.Image = Nothing

            Return formatProvider.Export(bitmap)

        Catch ex As Exception
            HelperFunctions.DisplayErrorMessage(LocalizationManager.GetString("ImageEditor_TheFileCannotBeOpened") & "XX", GetResource("ImageEditor"))
            Return Nothing
        End Try
    End Function

    Public Event ImageSaved As EventHandler(Of ImageSavedEventArgs)

End Class
