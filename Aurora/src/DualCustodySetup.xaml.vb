' A WPF control's code-behind for editing a DualCustody object supplied as its DataContext. The
' TimeZones and Groups dependency properties hold lists for its bindings, and a new DataContext
' raises PropertyChanged for TimeZones. Checking or unchecking DualCustodyEnabled writes AllDay or
' NotApplicable into the context's DualCustodyTimeZone. Two filters narrow collection views to
' groups numbered up to 255 and to Basic-schedule time zones.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class DualCustodySetup
    Implements INotifyPropertyChanged

#Region "Set up DependencyProperties for TimeZones and Groups"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "TimeZones"

    ''' <summary>
    ''' Registered without metadata, so the value stays Nothing until a caller or binding sets it.
    ''' </summary>
    Public Shared ReadOnly TimeZonesProperty As DependencyProperty =
            DependencyProperty.Register("TimeZones", GetType(TimeZoneSettingsBySiteList), GetType(DualCustodySetup))

    Public Property TimeZones As TimeZoneSettingsBySiteList
        Get
            Return GetValue(TimeZonesProperty)
        End Get
        Set(ByVal value As TimeZoneSettingsBySiteList)
            SetValue(TimeZonesProperty, value)
        End Set
    End Property
#End Region

#Region "Groups"
    Public Shared ReadOnly GroupsProperty As DependencyProperty =
            DependencyProperty.Register("Groups", GetType(GroupList), GetType(DualCustodySetup))

    Public Property Groups As GroupList
        Get
            Return GetValue(GroupsProperty)
        End Get
        Set(ByVal value As GroupList)
            SetValue(GroupsProperty, value)
        End Set
    End Property
#End Region

#End Region

    Private Sub DualCustodySetup_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' Fires for any new DataContext, including Nothing or an object that is not a DualCustody.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TimeZones"))

    End Sub

    Private Sub DualCustodySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()

    End Sub

    Private Sub UpdatePermissionBindings()
        ' GetBindingExpression returns Nothing when IsEnabled has no binding, so this line needs
        ' that binding to exist.
        DualCustodyGroupBox.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub ClearGroupRangeButton_Click(sender As Object, e As RoutedEventArgs)

        ' A Nothing context skips the Clear, but a context of another type makes DirectCast throw.
        Dim Range As GroupRange = DirectCast(sender, Button).DataContext
        If Range IsNot Nothing Then

            Range.Clear()

        End If

    End Sub

    Private Sub DualCustodyEnabled_Checked(sender As Object, e As RoutedEventArgs) Handles DualCustodyEnabled.Checked

        Dim DualCustody As DualCustody = TryCast(Me.DataContext, DualCustody)
        If DualCustody IsNot Nothing Then

            ' Ensure the Setup For DC option is enabled
            If Not DualCustody.DualCustodyTimeZone = Valvivio.TimeZone.AllDay Then

                DualCustody.DualCustodyTimeZone = Valvivio.TimeZone.AllDay

            End If

        End If

    End Sub

    Private Sub DualCustodyEnabled_Unchecked(sender As Object, e As RoutedEventArgs) Handles DualCustodyEnabled.Unchecked

        Dim DualCustody As DualCustody = TryCast(Me.DataContext, DualCustody)
        If DualCustody IsNot Nothing Then

            ' Disable DualCustody
            If Not DualCustody.DualCustodyTimeZone = Valvivio.TimeZone.NotApplicable Then

                DualCustody.DualCustodyTimeZone = ValviVio.TimeZone.NotApplicable

            End If

        End If

    End Sub

    Private Sub Group255MaxCollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)

        ' For example, group 255 is kept and 256 is filtered out; each item must be a Group or
        ' DirectCast throws.
        If DirectCast(e.Item, Group).Number <= 255 Then

            e.Accepted = True

        Else

            e.Accepted = False

        End If

    End Sub

    Private Sub ValvivioTimeZoneCollectionViewSource_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)

        ' Time zones of any schedule type other than Basic are rejected.
        If DirectCast(e.Item, TimeZoneSettingsBySite).TimeZone.Type = Enums.ScheduleTypes.Basic Then

            e.Accepted = True

        Else

            e.Accepted = False

        End If

    End Sub

End Class
