' Code-behind for an editor whose DataContext is a VideoDevice, plus a converter that shows
' Milestone-only elements. On load it re-reads the IsEnabled bindings of its panels and camera
' rows. When the DataContext changes, it copies the device password into the PasswordBox, and it
' writes the password back on focus loss. The update button resizes the camera list from the count
' text box and reports bad input through WPF validation on that box.
Imports System.DirectoryServices.AccountManagement
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports Valvivio.Enums
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Partial Public Class VideoDeviceSetup

    Private Sub VideoDeviceSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Forces each IsEnabled binding to re-read its source for the panels and for each camera row
    ''' already generated. ContainerFromItem gives Nothing for rows not yet realized, so those are
    ''' skipped.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        VideoDeviceDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        LoginStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        CamerasStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Dim itemssource As IEnumerable = TryCast(CamerasGridView.ItemsSource, IEnumerable)
        If itemssource IsNot Nothing Then
            For Each itm As Object In itemssource
                Dim myContainer As GridViewRow = TryCast(CamerasGridView.ItemContainerGenerator.ContainerFromItem(itm), GridViewRow)
                If myContainer IsNot Nothing Then
                    myContainer.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

    Private Sub VideoDeviceSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' PasswordBox.Password is not a dependency property and cannot be bound, so it is pushed
        ' in here and pulled back in PasswordBox_LostFocus. A Nothing password clears the box.
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is VideoDevice Then
            Dim VD As VideoDevice = TryCast(DataContext, VideoDevice)
            If VD.Password IsNot Nothing Then
                Dim myPass As String = VD.Password
                PasswordBox.Password = myPass
            Else
                PasswordBox.Password = String.Empty
            End If
        End If
    End Sub

    Private Sub PasswordBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles PasswordBox.LostFocus
        Dim password As PasswordBox = DirectCast(e.OriginalSource, PasswordBox)
        DirectCast(DataContext, VideoDevice).Password = password.Password
    End Sub

    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        ' Both expressions come from the same Text binding. The typed one builds the
        ' ValidationError, and the base one is what MarkInvalid and ClearInvalid take.
        Dim binding As System.Windows.Data.BindingExpression = System.Windows.Data.BindingOperations.GetBindingExpression(CamerasCount, TextBox.TextProperty)
        Dim centerValidationRule As System.Windows.Data.BindingExpressionBase = System.Windows.Data.BindingOperations.GetBindingExpressionBase(CamerasCount, TextBox.TextProperty)
        ' CInt throws InvalidCastException for text like "abc" and OverflowException for
        ' "3000000000". After a successful resize, the grid's ItemsSource is re-read so the rows
        ' match, and any earlier error is cleared. Other exception types are not caught.
        Try
            DirectCast(DataContext, VideoDevice).ResizeCameras(CInt(CamerasCount.Text))
            CamerasGridView.GetBindingExpression(DataControl.ItemsSourceProperty).UpdateTarget()
            Validation.ClearInvalid(centerValidationRule)
        Catch ex As Exception When TypeOf ex Is ArgumentOutOfRangeException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' The message is shown through the box's error template, as with a failed binding
            ' conversion.
            Dim error1 As ValidationError = New ValidationError(New ExceptionValidationRule(), binding)
            error1.Exception = ex
            error1.ErrorContent = ex.Message
            Validation.MarkInvalid(centerValidationRule, error1)
        End Try
    End Sub

    ''' <summary>
    ''' The login group is shown by default and collapsed only for a Milestone device whose
    ''' Authentication flag is set.
    ''' </summary>
    Private Sub AuthenticationComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AuthenticationComboBox.SelectionChanged
        LoginGroupBox.Visibility = Visibility.Visible
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is VideoDevice Then
            Dim VD As VideoDevice = TryCast(DataContext, VideoDevice)
            If VD IsNot Nothing AndAlso VD.Type = VideoDeviceManufacturerEnum.Milestone Then
                If VD.Authentication Then
                    LoginGroupBox.Visibility = Visibility.Collapsed
                End If
            End If
        End If
    End Sub
End Class

Public Class ManufacturerConverter
    Implements IValueConverter
    ''' <summary>
    ''' Returns Visible only for a Milestone VideoDevice. Anything else, including Nothing, gets
    ''' Hidden, which keeps its layout space, unlike Collapsed.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is VideoDevice Then
            Dim VD As VideoDevice = TryCast(value, VideoDevice)
            If VD IsNot Nothing AndAlso VD.Type = VideoDeviceManufacturerEnum.Milestone Then
                Return Visibility.Visible
            End If
        End If
        Return Visibility.Hidden
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
