' User control showing a group's access levels in four tabs: door, elevator, EPlex and Best.
' Setting GroupAccessLevelsLoaded starts the load. Its change callback gets the group from the
' parent's view model and binds each grid to one table of the returned DataSet. It then hides each
' tab whose table is empty.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

''' <summary>
''' A user control for displaying the properties associated with a <see cref="Group"/>.
''' </summary>
Public Class GroupDetails : Inherits UserControl

    ''' <summary>
    ''' The callback never reads the flag's value, so any change, true or false, reloads the tables;
    ''' setting the same value again does not.
    ''' </summary>
    Public Shared ReadOnly GroupAccessLevelsLoadedProperty As DependencyProperty =  DependencyProperty.Register("GroupAccessLevelsLoaded", GetType(Boolean), GetType(GroupDetails), New UIPropertyMetadata(False, AddressOf GroupAccessLevelsLoadedPropertyChanged))
    Public Property GroupAccessLevelsLoaded() As Boolean
        Get
            Return DirectCast(GetValue(GroupAccessLevelsLoadedProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(GroupAccessLevelsLoadedProperty, value)
        End Set
    End Property
    Private Shared Sub GroupAccessLevelsLoadedPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim s As GroupDetails = DirectCast(sender, GroupDetails)
        If s Is Nothing Then Exit Sub
        ' The group comes from the DataContext of the parent, which must be a FrameworkElement
        ' holding a GroupSiteViewModel; if the group is Nothing, the grids keep their previous
        ' sources.
        Dim g As Group = DirectCast(DirectCast(s.Parent, FrameworkElement).DataContext, GroupSiteViewModel).Group
        If g Is Nothing Then Exit Sub
        Dim gAL As DataSet = g.GetGroupAccessLevels
        ' Tables are looked up by name, so the DataSet must contain DoorGAL, ElevatorGAL, EplexGAL
        ' and BestGAL.
        s.DoorGroupAccess.ItemsSource = gAL.Tables("DoorGAL").DefaultView
        s.ElevatorGroupAccess.ItemsSource = gAL.Tables("ElevatorGAL").DefaultView
        s.EPlexGroupAccess.ItemsSource = gAL.Tables("EplexGAL").DefaultView
        s.BestGroupAccess.ItemsSource = gAL.Tables("BestGAL").DefaultView
        ' A tab is shown only when its table has at least one row; an empty BestGAL, for example,
        ' collapses the Best tab while its grid stays bound to the empty view.
        If gAL.Tables("DoorGAL").Rows.Count > 0 Then
            s.DoorGroupAccessTab.Visibility = Visibility.Visible
        Else
            s.DoorGroupAccessTab.Visibility = Visibility.Collapsed
        End If
        If gAL.Tables("ElevatorGAL").Rows.Count > 0 Then
            s.ElevatorGroupAccessTab.Visibility = Visibility.Visible
        Else
            s.ElevatorGroupAccessTab.Visibility = Visibility.Collapsed
        End If
        If gAL.Tables("EplexGAL").Rows.Count > 0 Then
            s.EPlexGroupAccessTab.Visibility = Visibility.Visible
        Else
            s.EPlexGroupAccessTab.Visibility = Visibility.Collapsed
        End If
        If gAL.Tables("BestGAL").Rows.Count > 0 Then
            s.BestGroupAccessTab.Visibility = Visibility.Visible
        Else
            s.BestGroupAccessTab.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class
