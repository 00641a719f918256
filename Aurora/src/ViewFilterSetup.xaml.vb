' Code-behind for a view-filter editor whose DataContext is a ViewFilter, plus a converter that
' formats user names for display. The Site dependency property passes each new non-null site to
' the view model held in the page resources. The buttons edit the filter's priority, sound, text
' colour and users. Adding users is a two-step mode: the current users are copied into
' originalUsers, grid selection changes update ViewFilter.Users as they happen, and then OK
' discards the copy while Cancel rebuilds Users from it.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Valvivio.ResourceTools

Public Class ViewFilterSetup

    ''' <summary>
    ''' Copy of the filter's users taken when the add-user mode opens, so Cancel can roll back the
    ''' edits that the grid made to Users while the mode was open.
    ''' </summary>
    Private originalUsers As List(Of ValvivioPrincipal)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        originalUsers = New List(Of ValvivioPrincipal)

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub ViewFilterSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Re-reads the source of each IsEnabled binding so these controls show the current permission
    ''' state once the control has loaded.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ViewFilterGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AddUserButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        UsersItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub


    Public Shared ReadOnly SiteProperty As DependencyProperty = DependencyProperty.Register("Site",
                                                               GetType(Site),
                                                               GetType(ViewFilterSetup),
                                                               New UIPropertyMetadata(Nothing, AddressOf SiteChanged))


    Friend Property Site As Site
        Get
            Return CType(GetValue(SiteProperty), Site)
        End Get
        Set(ByVal value As Site)
            SetValue(SiteProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Runs whenever Site changes and forwards the new value to the instance.
    ''' </summary>
    Private Shared Sub SiteChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim filterSetup As ViewFilterSetup = CType(sender, ViewFilterSetup)
        filterSetup.RefreshSite(CType(e.NewValue, Site))
    End Sub

    ''' <summary>
    ''' A null site is ignored, so the view model keeps the site it had before. The view model is
    ''' looked up by resource key, and nothing happens if that lookup does not return a
    ''' ViewFilterSetupViewModel.
    ''' </summary>
    Private Sub RefreshSite(site As Site)
        If site IsNot Nothing Then
            Dim vm As ViewFilterSetupViewModel = TryCast(FindResource("ViewFilterSetupVM"), ViewFilterSetupViewModel)
            If vm IsNot Nothing Then vm.Site = site
        End If
    End Sub

    Private Sub DeletePriorityButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePriorityButton.Click
        Dim viewFilter = TryCast(DataContext, ViewFilter)

        If viewFilter.Priority IsNot Nothing Then
            ' The priority is cleared only when the user confirms; the sound delete below clears
            ' without asking.
            If HelperFunctions.ConfirmDelete(Utils.GetResource("Priority"), viewFilter.Priority.Name, Nothing, True) Then
                viewFilter.Priority = Nothing
            End If
        End If
    End Sub

    Private Sub DeleteSoundButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteSoundButton.Click
        Dim viewFilter = TryCast(DataContext, ViewFilter)

        If viewFilter.Sound IsNot Nothing Then
            viewFilter.Sound = Nothing
        End If
    End Sub

    Private Sub PlayButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayButton.Click
        Dim viewFilter = TryCast(DataContext, ViewFilter)

        If viewFilter IsNot Nothing AndAlso CType(DataContext, ViewFilter).Sound IsNot Nothing Then
            Try
                ' Removing the handlers before adding them keeps repeated clicks from subscribing
                ' SoundStopped more than once.
                RemoveHandler Sound.SoundStopped, AddressOf SoundStopped
                RemoveHandler Sound.SoundStarted, AddressOf SoundStopped
                AddHandler Sound.SoundStopped, AddressOf SoundStopped
                AddHandler Sound.SoundStarted, AddressOf SoundStopped
                CType(DataContext, ViewFilter).Sound.Play()
                StopButton.Visibility = Visibility.Visible
                PlayButton.Visibility = Visibility.Collapsed
            Catch ex As InvalidOperationException

                Dim caption As String = CStr(LocalizationExtension.GetResource("PlaySound", Nothing))
                Dim message As String = CStr(LocalizationExtension.GetResource("SupportedSoundFiles", Nothing))
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Private Sub StopButton_Click(sender As Object, e As RoutedEventArgs) Handles StopButton.Click
        Dim viewFilter = TryCast(DataContext, ViewFilter)

        If viewFilter IsNot Nothing AndAlso CType(DataContext, ViewFilter).Sound IsNot Nothing Then
            CType(DataContext, ViewFilter).Sound.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Puts the buttons back to the idle state with Play visible and Stop hidden.
    ''' </summary>
    Private Sub SoundStopped()
        StopButton.Visibility = Visibility.Collapsed
        PlayButton.Visibility = Visibility.Visible
    End Sub

    Private Sub TextColorPicker_SelectedColorChanged(sender As Object, e As EventArgs) Handles TextColorPicker.SelectedColorChanged
        Dim viewFilter = TryCast(DataContext, ViewFilter)

        ' The filter is written only when the string form of the colour differs from the stored
        ' value, so picking the same colour again leaves TextColor untouched.
        If viewFilter IsNot Nothing AndAlso Not viewFilter.TextColor = TextColorPicker.SelectedColor.ToString Then
            viewFilter.TextColor = TextColorPicker.SelectedColor.ToString
        End If
    End Sub

    ''' <summary>
    ''' Takes a copy of the users before clearing and refilling the grid selection. If the grid
    ''' raises SelectionChanged, those users are removed from and then added back to the filter, and
    ''' the copy still holds the original list.
    ''' </summary>
    Private Sub AddUserButton_Click(sender As Object, e As RoutedEventArgs) Handles AddUserButton.Click
        If CType(DataContext, ViewFilter).Users IsNot Nothing Then
            For Each user In CType(DataContext, ViewFilter).Users
                If Not originalUsers.Contains(user) Then
                    originalUsers.Add(user)
                End If
            Next

            UserGrid.SelectedItems.Clear()
            For Each user In originalUsers
                UserGrid.SelectedItems.Add(user)
            Next

            UsersSection.Visibility = Visibility.Collapsed
            AddUserButton.Visibility = Visibility.Collapsed
            UserSearchSection.Visibility = Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' Removes the principal bound to the clicked row, but only after the user confirms.
    ''' </summary>
    Private Sub DeleteUserButton_Click(sender As Object, e As RoutedEventArgs)
        If HelperFunctions.ConfirmDelete(Utils.GetResource("UserName"), CType(sender.DataContext, ValvivioPrincipal).Name, Nothing, True) Then
            CType(DataContext, ViewFilter).Users.Remove(DirectCast(sender.DataContext, ValvivioPrincipal))
        End If
    End Sub

    ''' <summary>
    ''' Accepting keeps the changes that selection already made to Users and only drops the copy.
    ''' </summary>
    Private Sub OKAddUsersButton_Click(sender As Object, e As RoutedEventArgs) Handles OKAddUsersButton.Click
        originalUsers.Clear()
        UsersSection.Visibility = Visibility.Visible
        AddUserButton.Visibility = Visibility.Visible
        UserSearchSection.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Replaces the live Users list with the copy taken when the mode opened. The Contains check
    ''' keeps a user from being added twice.
    ''' </summary>
    Private Sub CancelAddUsersButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelAddUsersButton.Click
        CType(DataContext, ViewFilter).Users.Clear()

        For Each user In originalUsers
            If Not CType(DataContext, ViewFilter).Users.Contains(user) Then
                CType(DataContext, ViewFilter).Users.Add(user)
            End If
        Next
        originalUsers.Clear()

        UsersSection.Visibility = Visibility.Visible
        AddUserButton.Visibility = Visibility.Visible
        UserSearchSection.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Runs only when the DataContext is exactly a ViewFilter, not a subclass. Additions and removals
    ''' carried by the same event are both applied.
    ''' </summary>
    Private Sub UserGrid_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles UserGrid.SelectionChanged
        If DataContext.GetType() Is GetType(ViewFilter) Then
            If e.AddedItems.Count > 0 Then
                ' The first ArgumentException deselects that user, shows its message and skips the
                ' rest of the added items. Removals in the same event are still processed.
                For Each addedUser In e.AddedItems
                    Try
                        Dim vf = CType(DataContext, ViewFilter)

                        ' Contains keeps a user that is already in the list, such as one
                        ' reselected after the grid was cleared, from being added twice.
                        If vf IsNot Nothing AndAlso Not vf.Users.Contains(addedUser) Then
                            vf.Users.Add(addedUser)
                        End If
                    Catch ex As ArgumentException
                        UserGrid.SelectedItems.Remove(addedUser)

                        MessageBox.Show(ex.Message, CStr(LocalizationExtension.GetResource("ViewFilter", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit For

                    End Try

                Next

            End If
            ' Each removal goes to the filter. A rejected removal is handled the same way as a
            ' rejected addition.
            If e.RemovedItems.Count > 0 Then
                For Each removedUser In e.RemovedItems
                    Try
                        CType(DataContext, ViewFilter).Users.Remove(removedUser)
                    Catch ex As ArgumentException
                        UserGrid.SelectedItems.Remove(removedUser)
                        MessageBox.Show(ex.Message, CStr(LocalizationExtension.GetResource("ViewFilter", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit For
                    End Try
                Next
            End If
        End If
    End Sub
End Class

''' <summary>
''' Builds a display name from three bound values: an identifier followed by two name parts, with
''' values(2) written before values(1).
''' </summary>
Public Class UserNameConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Case selection, for example: ("x","F","L") gives "x - L, F"; ("x","F","") gives "x - F";
        ' ("x","","") gives "x".
        If String.IsNullOrWhiteSpace(values(1)) AndAlso String.IsNullOrWhiteSpace(values(2)) Then
            Return values(0)
        ElseIf String.IsNullOrWhiteSpace(values(1)) OrElse String.IsNullOrWhiteSpace(values(2)) Then
            Return values(0) & " - " & values(1) & values(2)
        Else
            Return values(0) & " - " & values(2) & ", " & values(1)
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Splits on single spaces, so the parts do not match the three inputs once a " - " or ", "
        ' separator has been added.
        Return CStr(value).Split(" ")
    End Function
End Class
