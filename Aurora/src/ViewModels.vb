' Backs a WPF dialog for choosing which wireless doors of a door group to sync, and supplies
' IValueConverter classes that turn panel objects and enum values into Visibility, Boolean or
' brush values for bindings. The dialog view model wraps each qualifying door in a child view
' model and listens for each child's Sync change so it can re-raise SelectAll. Sync type and
' timeout are read from and saved to the current thread principal's preferences, not to fields.
' The Sync command collects the checked doors and hands them to the door group's MultiSync,
' closing the dialog only on success. The converters are one-way, and every ConvertBack returns
' True whatever it is given.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Data
Imports Valvivio.Commands
Imports Valvivio.ResourceTools
Imports Valvivio.General


''' <summary>
''' Dialog state for a multi-door sync: the child list, the select-all checkbox value and the shared
''' sync settings all derive from the assigned door group.
''' </summary>
Class EPlexSyncViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

#Region "Properties"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Doors and the Sync command are created here, so every other constructor must chain to this
    ''' one before touching them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Doors = New ObservableCollection(Of EPlexDoorSyncViewModel)
        ' The sort goes on the collection's default view, so bindings that use that view list
        ' doors by ascending Name. This holds whatever order items are added in.
        Dim dv = CollectionViewSource.GetDefaultView(Doors)
        dv.SortDescriptions.Add(New SortDescription("Name", ComponentModel.ListSortDirection.Ascending))
        Sync = New RelayCommand(Sub() SyncChoice)
    End Sub

    ''' <summary>
    ''' ConfigureForDoorGroup reads the group through the EPlexDoorGroup property, not its argument,
    ''' so the field must be assigned first. Setting the field directly skips the property setter
    ''' and its EPlexDoorGroup change event during construction.
    ''' </summary>
    Public Sub New(ByVal dg As DoorGroup)
        Me.New
        _ePlexDoorGroup = dg
        ConfigureForDoorGroup(dg)
    End Sub

    Private _ePlexDoorGroup As DoorGroup
    ''' <summary>
    ''' Rebuilds Doors from the current group. Handlers are detached before Clear so that discarded
    ''' child view models can no longer raise SelectAll on this object.
    ''' </summary>
    Private Sub ConfigureForDoorGroup(ByVal dg As DoorGroup)
        For Each d In Doors
            RemoveHandler d.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        Doors.Clear
        If EPlexDoorGroup IsNot Nothing Then
            ' Only doors that are wireless and have a gateway are listed. The "As EPlexDoor"
            ' clause casts every assigned door, so each item in AssignedDoors has to be an
            ' EPlexDoor.
            For Each dv In (From d As EPlexDoor In EPlexDoorGroup.AssignedDoors Where d.IsWireless AndAlso d.Gateway IsNot Nothing).OrderBy(Function(d) d.Name)
                Dim vm As EPlexDoorSyncViewModel = New EPlexDoorSyncViewModel(dv)
                AddHandler vm.PropertyChanged, AddressOf ChildPropertyChangedHandler
                Doors.Add(vm)
            Next
        End If
        ' SelectAll is computed from Doors, so it is re-announced after a rebuild. With no
        ' qualifying doors it reads True, because the checked count of 0 equals the total of 0.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectAll"))
    End Sub

    ''' <summary>
    ''' Only a child's Sync flag feeds SelectAll, so other child property changes are ignored.
    ''' </summary>
    Private Sub ChildPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "Sync" Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectAll"))
    End Sub

    Public Property Doors As ObservableCollection(Of EPlexDoorSyncViewModel)
    Public Property Sync As RelayCommand

#End Region

#Region "Sync Choice"

    ''' <summary>
    ''' Sends the checked doors to the group and closes the window only if MultiSync returns
    ''' normally. An empty selection or any exception shows a message and leaves the dialog open for
    ''' another try.
    ''' </summary>
    Private Sub SyncChoice()
        Try
            WasCancelled = False
            ' If EPlexDoorGroup is Nothing, Doors is empty, so this list is empty too and the
            ' method exits before the group is dereferenced.
            Dim DoorList As List(Of EPlexDoor) = (From d1 In Doors Where d1.Sync Select d1.Door).ToList
            If DoorList.Count <= 0 Then
                MessageBox.Show(GetResource("PleaseSelectEPlexDoor"), GetResource("MultiSync"), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
            End If
            ' SyncType and Timeout come from the principal's preferences, so the values passed are
            ' the last ones saved, possibly from an earlier dialog.
            EPlexDoorGroup.MultiSync(DoorList, SyncType, Timeout)
            RaiseCloseWindow()
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToSync"), GetResource("SyncAll"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

    '1.0b46
    'changing this a bit to have one viewmodel handler all Doors in a dg, remembering preferences
    Public Property EPlexDoorGroup As DoorGroup
        Get
            Return _ePlexDoorGroup
        End Get
        Set(value As DoorGroup)
            ' Assigning a new group rebuilds the child list at once, which also discards any
            ' checkbox choices made for the previous group.
            _ePlexDoorGroup = value
            ConfigureForDoorGroup(_ePlexDoorGroup)
            'now tell everyone we just changed
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EPlexDoorGroup"))
        End Set
    End Property

    Public Property SyncType As Enums.EPlexSyncTypes
        Get
            ' Sync type is not held in this object. It lives in the current thread principal's
            ' preferences, which must be a ValvivioPrincipal, so the choice carries over to
            ' the next dialog.
            Return CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.MultiSyncType
        End Get
        Set(value As Enums.EPlexSyncTypes)
            ' Preferences are written and saved only when the value actually changes.
            ' PropertyChanged is still raised on every set.
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.MultiSyncType <> value Then
                With CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences
                    .MultiSyncType = value
                    .SavePreferences()
                End With
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SyncType"))
        End Set
    End Property

    ''' <summary>
    ''' Works like SyncType: it is stored in the principal's preferences as MultiSyncTimeout and
    ''' passed unchanged to MultiSync.
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.MultiSyncTimeout
        End Get
        Set(value As Integer)
            ' The same cast applies here, so the current principal must be a ValvivioPrincipal or
            ' the cast throws. Saving happens only on a real change.
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.MultiSyncTimeout <> value Then
                With CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences
                    .MultiSyncTimeout = value
                    .SavePreferences()
                End With
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Timeout"))
        End Set
    End Property

    '1.0b46 added
    ''' <summary>
    ''' this is the property the checkbox actually binds to
    ''' because toggling the variable member begets more code
    ''' </summary>
    Public Property SelectAll As Boolean
        Get
            ' True only when every child is checked. For example, with 3 doors and 2 checked, 3 ≠
            ' 2 gives False, and checking the third gives True.
            If Doors IsNot Nothing Then
                Return (Doors.Count = (From d As EPlexDoorSyncViewModel In Doors Where d.Sync).Count)
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Pushes the checkbox value to every child. Any SelectAll notices raised through child
            ' Sync handlers are followed by one more notice after the loop.
            For Each d In Doors
                d.Sync = value
            Next
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectAll"))
        End Set
    End Property

End Class

''' <summary>
''' Maps a numeric size to a brush: Red at or above 9.5 and Yellow below it. For example, 9.5 gives
''' Red and 9.4 gives Yellow.
''' </summary>
Class DBSizeColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value IsNot Nothing Then
            ' The Object-to-Double comparison is late-bound, so value must be something Visual
            ' Basic can compare numerically with 9.5.
            If value >= 9.5 Then
                Return New Windows.Media.SolidColorBrush(CType(Windows.Media.ColorConverter.ConvertFromString("Red"), Windows.Media.Color))
            Else
                Return New Windows.Media.SolidColorBrush(CType(Windows.Media.ColorConverter.ConvertFromString("Yellow"), Windows.Media.Color))
            End If
        Else : Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Shows the element for any Present3Mode other than NotUsed.
''' </summary>
Class Present3ModeNotUsedVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' value is converted straight to the enum, so the binding source must supply a
        ' Present3Mode or a value convertible to it.
        Dim mode As Enums.Present3Mode = CType(value, Enums.Present3Mode)

        ' Every mode except NotUsed shows the element.
        Select Case mode
            Case Enums.Present3Mode.NotUsed
                Return Visibility.Collapsed
            Case Else
                Return Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' A stricter version of the NotUsed converter that also hides the element in Disabled mode.
''' </summary>
Class Present3TimeZoneAssignmentVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim mode As Enums.Present3Mode = CType(value, Enums.Present3Mode)

        Select Case mode
            ' Hidden for NotUsed and Disabled, shown for every other mode.
            Case Enums.Present3Mode.NotUsed, Enums.Present3Mode.Disabled
                Return Visibility.Collapsed
            Case Else
                Return Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Unlike the other Present3 converters, this one lists the modes that show the element. Only the
''' two cardholder modes are visible, and any other mode, including ones added later, is collapsed.
''' </summary>
Class Present3PartitionAssignmentVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim mode As Enums.Present3Mode = CType(value, Enums.Present3Mode)

        Select Case mode
            Case Enums.Present3Mode.CardholderLoggedOut, Enums.Present3Mode.CardholderLoggedIn
                Return Visibility.Visible
            Case Else
                Return Visibility.Collapsed
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' Paired with Present3ModeNotUsedVisibilityConverter, so for any single mode exactly one of the
''' two bound elements is visible.
''' </summary>
Class Present3AssignmentVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim mode As Enums.Present3Mode = CType(value, Enums.Present3Mode)

        Select Case mode
            ' Shown only for NotUsed, the opposite of Present3ModeNotUsedVisibilityConverter.
            Case Enums.Present3Mode.NotUsed
                Return Visibility.Visible
            Case Else
                Return Visibility.Collapsed
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class ICUVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Accepts either a PanelViewModel or a Panel. Any other input, including Nothing, is
    ''' collapsed. The element is visible when the panel is not an ICU.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim Pan As Panel
        If TypeOf value Is PanelViewModel Then
            Pan = CType(value, PanelViewModel).Panel
        ElseIf TypeOf value Is Panel Then
            Pan = CType(value, Panel)
        Else
            Return Visibility.Collapsed
        End If

        ' A PanelViewModel whose Panel is Nothing fails the ICU test and so returns Visible.
        If Not TypeOf Pan Is ICU Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

''' <summary>
''' the goal here is to take either a PanelViewModel or a panel itself and check if that
''' panel is an ICU.
''' </summary>
Class InvertedICUVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' The inverse of ICUVisibilityConverter, but with no fallback branch. Input must be a
    ''' PanelViewModel, a Panel or Nothing, and Nothing gives Collapsed.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim Pan As Panel
        If TypeOf value Is PanelViewModel Then
            Pan = CType(value, PanelViewModel).Panel
        Else
            Pan = CType(value, Panel)
        End If

        If TypeOf Pan Is ICU Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class DMPVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' The result type follows the binding's target type: Boolean targets get True, Visibility
    ''' targets get Visible, and any other target gets a Boolean. TryCast means a PanelViewModel or
    ''' any non-Panel value counts as non-DMP.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim P As Panel = TryCast(value, Panel)
        If P IsNot Nothing AndAlso P.PanelType = Enums.PanelType.DMP Then
            Select Case targetType
                Case GetType(Boolean)
                    Return True
                Case GetType(Visibility)
                    Return Visibility.Visible
                Case Else
                    Return True
            End Select
        Else
            ' For a non-DMP or missing panel, Boolean targets get False, Visibility targets get
            ' Collapsed, and any other target gets False.
            Select Case targetType
                Case GetType(Boolean)
                    Return False
                Case GetType(Visibility)
                    Return Visibility.Collapsed
                Case Else
                    Return False
            End Select
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class InvertedDMPVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Mirrors DMPVisibilityConverter. A DMP panel gives False or Collapsed, while anything else,
    ''' including Nothing or a non-Panel value, gives True or Visible.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim P As Panel = TryCast(value, Panel)
        If P IsNot Nothing AndAlso P.PanelType = Enums.PanelType.DMP Then
            Select Case targetType
                Case GetType(Boolean)
                    Return False
                Case GetType(Visibility)
                    Return Visibility.Collapsed
                Case Else
                    Return False
            End Select
        Else
            Select Case targetType
                Case GetType(Boolean)
                    Return True
                Case GetType(Visibility)
                    Return Visibility.Visible
                Case Else
                    Return True
            End Select
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class CommuicationTypeVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Compares the enum member's name with the ConverterParameter string, ignoring case. For
    ''' example, a Network value with parameter "network" is Visible, and with "Serial" it is
    ''' Collapsed.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim commType As Enums.PanelCommunicationType = CType(value, Enums.PanelCommunicationType)
        Dim commName As String = System.Enum.GetName(GetType(Enums.PanelCommunicationType), commType)

        ' A value with no named enum member makes GetName return Nothing, which compares unequal
        ' to any non-Nothing parameter and so collapses the element.
        If String.Compare(commName, CType(parameter, String), True) = 0 Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class NetworkTypeCommuicationVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Ignores ConverterParameter and tests the enum value directly, so only Network gives Visible.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim commType As Enums.PanelCommunicationType = CType(value, Enums.PanelCommunicationType)
        Dim commName As String = System.Enum.GetName(GetType(Enums.PanelCommunicationType), commType)

        If commType = Enums.PanelCommunicationType.Network Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Class AntiPassbackTypeVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Uses the same name-versus-parameter test as the communication-type converter, applied to
    ''' AntiPassbackMode. The XAML parameter must spell a member name, in any letter case.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim modeType As Enums.AntiPassbackMode = CType(value, Enums.AntiPassbackMode)
        Dim modeName As String = System.Enum.GetName(GetType(Enums.AntiPassbackMode), modeType)

        If String.Compare(modeName, CType(parameter, String), True) = 0 Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
