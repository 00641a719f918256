' Code-behind for a sound settings view whose DataContext must be exactly a Valvivio.Sound for any
' button to act. Play starts the sound, shows Stop and disables Edit. SoundStopped restores the
' idle state. Edit replaces the sound from a chosen .wav file. The sound events are shared on the
' type, not per instance. Handlers are re-attached when the context changes or the control loads
' and detached on unload, so a removed view stops being called.
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media.Animation
Partial Public Class SoundSettings
    Private Sub PlayButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles PlayButton.Click
        ' GetType Is compares exact types, so an object of a class derived from Sound is ignored
        ' here.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(Valvivio.Sound) Then
            Try
                CType(Me.DataContext, Valvivio.Sound).Play()
                StopButton.Visibility = Windows.Visibility.Visible
                EditButton.IsEnabled = False
            Catch ex As InvalidOperationException
                Dim message As String = CStr(ResourceTools.LocalizationExtension.GetResource("PlaySound", Nothing))
                Dim caption As String = CStr(ResourceTools.LocalizationExtension.GetResource("SupportedSoundFiles", Nothing))
                MessageBox.Show(caption, message, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub StopButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles StopButton.Click
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(Valvivio.Sound) Then
            CType(Me.DataContext, Valvivio.Sound).Stop()
        End If
    End Sub

    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles EditButton.Click
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(Valvivio.Sound) Then
            Dim dlg As New OpenFileDialog
            dlg.DefaultExt = ".wav"
            dlg.Filter = "Alarm Files (*.wav)|*.wav"
            dlg.FilterIndex = 0
            dlg.Multiselect = False
            ' ShowDialog returns a nullable Boolean; a cancelled or Nothing result skips loading.
            If dlg.ShowDialog Then
                ' With Multiselect off, this loop runs at most once.
                For Each fileName As String In dlg.FileNames
                    CType(Me.DataContext, Valvivio.Sound).LoadSound(fileName)
                Next
            End If
        End If
    End Sub

    Private Sub SoundSettings_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Removing first keeps repeated context changes from attaching the same handler twice;
        ' removing a handler that was never added does nothing.
        RemoveHandler Valvivio.Sound.SoundStopped, AddressOf SoundStopped
        RemoveHandler Valvivio.Sound.SoundStarted, AddressOf SoundStopped
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType Is GetType(Valvivio.Sound) Then
            AddHandler Valvivio.Sound.SoundStopped, AddressOf SoundStopped
            AddHandler Valvivio.Sound.SoundStarted, AddressOf SoundStopped
        End If
    End Sub

    Private Sub SoundSettings_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded re-runs the subscription because Unloaded detached it; the empty event arguments
        ' are not read.
        SoundSettings_DataContextChanged(Me, New DependencyPropertyChangedEventArgs())
    End Sub

    Private Sub SoundSettings_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler Valvivio.Sound.SoundStopped, AddressOf SoundStopped
        RemoveHandler Valvivio.Sound.SoundStarted, AddressOf SoundStopped
    End Sub

    ''' <summary>
    ''' Returns the view to idle: Stop is hidden and Edit is enabled again.
    ''' </summary>
    Private Sub SoundStopped()
        StopButton.Visibility = Windows.Visibility.Collapsed
        EditButton.IsEnabled = True
    End Sub
End Class
