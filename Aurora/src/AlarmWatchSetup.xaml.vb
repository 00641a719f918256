Imports System.Threading

''' <summary>
''' A site's alarm watch: its settings and the readers it watches (AlarmWatchReadersViewModel),
''' saved through Site.AlarmWatch.
''' </summary>
Public Class AlarmWatchSetup

    Private ReadOnly Property SelectedSite As Site
        Get
            Return TryCast(Sites.SelectedItem, Site)
        End Get
    End Property

    Private Sub AlarmWatchSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Sites.ItemsSource Is Nothing Then
            Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            If principal IsNot Nothing Then Sites.ItemsSource = principal.Sites
            If Sites.Items.Count > 0 Then Sites.SelectedIndex = 0
        End If
    End Sub

    Private _previousSite As Site

    Private Sub Sites_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If SelectedSite Is Nothing OrElse SelectedSite Is _previousSite Then Return
        If _previousSite IsNot Nothing AndAlso Not ConfirmExit() Then
            Sites.SelectedItem = _previousSite
            Return
        End If
        _previousSite = SelectedSite
        DataContext = New AlarmWatchReadersViewModel(SelectedSite)
    End Sub

    Public Function Save() As Boolean
        If _previousSite Is Nothing Then Return True
        Try
            _previousSite.AlarmWatch.Save()
            Return True
        Catch ex As ValvivioValidationException
            MessageBox.Show(String.Join(Environment.NewLine, ex.InvalidPropertyErrors.Select(Function(v) v.ErrorMessage)), ResourceTools.GetResource("AlarmWatchSetup"), MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Security.SecurityException
            MessageBox.Show(ResourceTools.GetResource("NoPermission"), ResourceTools.GetResource("AlarmWatchSetup"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return False
    End Function

    Public Sub Refresh()
        If _previousSite Is Nothing Then Return
        _previousSite.AlarmWatch.Refresh(True)
        DataContext = New AlarmWatchReadersViewModel(_previousSite)
    End Sub

    Public Function ConfirmExit() As Boolean
        If _previousSite Is Nothing OrElse Not _previousSite.AlarmWatch.WasModified Then Return True
        Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Case MessageBoxResult.Yes
                Return Save()
            Case MessageBoxResult.No
                _previousSite.AlarmWatch.RejectChanges()
                Return True
            Case Else
                Return False
        End Select
    End Function

End Class
