' Code-behind for a settings page that lists one image per device status. It mirrors the
' default-device-image page: the buttons act on the row in their DataContext, Add opens the modal
' image editor on that row, and Delete clears its Photo after confirmation. Refresh reloads the
' shared ApplicationSettings.DeviceStatusImages collection instead of a local list. Connection
' checks come before each action, and a connection loss during an action is caught and reported
' the same way.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL.DbExtensions

Public Class DeviceStatusImagesSetup
    Implements INotifyPropertyChanged

    Public Sub New()

        InitializeComponent()

        ' A missing database only produces a message; construction still finishes.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub


    Private Sub DeviceStatusImagesSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Me.DeviceStatusItemsControl.Focus()
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Checked before the editor is built; the catch below handles a connection lost while the
        ' dialog is open.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        Else

            Try

                Dim dim_UI = New ImageEditorUI()
                ' The editor receives the row object itself, so the edits land directly on that
                ' DeviceStatusImage.
                dim_UI.DataContext = DirectCast(sender, FrameworkElement).DataContext
                Dim dialog = New ValvivioDialogWindow()
                dialog.Content = dim_UI
                dialog.ResizeMode = ResizeMode.NoResize

                dialog.Title = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("ImageEditor"))
                dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
                dialog.ShowDialog()

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ' The DataContext must be a DeviceStatusImage; any other item makes CType throw.
                Dim image = CType(DirectCast(sender, Button).DataContext, DeviceStatusImage)

                If image.Photo IsNot Nothing Then
                    ' No prompt is shown when there is no photo. The label comes from the row's
                    ' Status enum, and this page passes its own Title to the confirmation.
                    If HelperFunctions.ConfirmInstantDelete(Utils.GetResource("DeviceStatusImage"), Utils.GetEnumResource(image.Status), Me.Title) Then
                        image.Photo = Nothing
                    End If
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub


    Public Sub Refresh()
        ' The page keeps no copy of the list; reloading the shared collection is what updates the
        ' bound rows.
        Call ApplicationSettings.DeviceStatusImages.Refresh()
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
