' Each instance backs one group row for a credential's site and reports whether that group is in
' the parent's Settings.AssignedGroups, adding or removing it when IsAssigned is set. It listens
' to the parent's PropertyChanged to move its subscription when Settings is replaced. It listens
' to that collection's CollectionChanged to raise IsAssigned and IsEnabled notifications when its
' own group is added or removed. The shared InactiveGroupChange event is raised whenever an
' inactive group is added or removed.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows

Public Class GroupSiteViewModel : Implements INotifyPropertyChanged
    ''' <summary>
    ''' Shared, so handlers attach to the class rather than to a row, and one handler hears the
    ''' event from every row.
    ''' </summary>
    Friend Shared Event InactiveGroupChange()
    Private _parent As CredentialSiteViewModel

    Private _group As Group

    ''' <summary>The AssignedGroups collection this row is currently subscribed to.</summary>
    Private _assignedGroups As INotifyCollectionChanged


    ''' <summary>
    ''' Hooks the parent first so a later Settings replacement is seen; the collection is hooked
    ''' only if Settings already exists.
    ''' </summary>
    Friend Sub New(ByVal parent As CredentialSiteViewModel, ByVal group As Group)
        _parent = parent
        AddHandler _parent.PropertyChanged, AddressOf CredentialSiteViewModel_PropertyChanged
        _group = group
        If _parent.Settings IsNot Nothing Then
            ' Keeping this reference lets CredentialSiteViewModel_PropertyChanged unhook exactly
            ' the collection that was hooked.
            _assignedGroups = _parent.Settings.AssignedGroups
            AddHandler _parent.Settings.AssignedGroups.CollectionChanged, AddressOf AssignedGroups_CollectionChanged
        End If
    End Sub

    Friend ReadOnly Property Group As Group
        Get
            Return _group
        End Get
    End Property

    Friend ReadOnly Property Site As Site
        Get
            Return _parent.Site
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _group.Name
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return _group.Active
        End Get
    End Property

    Public Property IsAssigned As Boolean
        Get
            If _parent.Settings Is Nothing Then
                Return False
            Else
                Return _parent.Settings.AssignedGroups.Contains(_group)
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Adding skips a group already present; a ValidationException from Add is shown in an
            ' error message box captioned with the settings' text instead of propagating.
            If value Then
                If _parent.Settings IsNot Nothing AndAlso Not _parent.Settings.AssignedGroups.Contains(_group) Then
                    Try
                        _parent.Settings.AssignedGroups.Add(_group)
                    Catch ex As ComponentModel.DataAnnotations.ValidationException
                        MessageBox.Show(ex.Message, _parent.Settings.ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
            Else
                _parent.Settings.AssignedGroups.Remove(_group)
            End If
        End Set
    End Property

    Public ReadOnly Property IsEnabled As Boolean
        Get
            ' Passes the group's IsVisitor flag through IsEnabledForVisitorConverter with no
            ' parameter or culture, so the result is whatever that converter returns.
            Return (New IsEnabledForVisitorConverter).Convert(Group.IsVisitor, GetType(Boolean), Nothing, Nothing)
        End Get
    End Property

    Private Sub CredentialSiteViewModel_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Without moving the handler, this row would keep reacting to the old collection and miss
        ' changes to the new one; IsAssigned is then re-raised because membership may differ in
        ' the new set.
        If e.PropertyName = "Settings" Then
            If _assignedGroups IsNot Nothing Then
                RemoveHandler _assignedGroups.CollectionChanged, AddressOf AssignedGroups_CollectionChanged
            End If
            _assignedGroups = _parent.Settings.AssignedGroups
            AddHandler _assignedGroups.CollectionChanged, AddressOf AssignedGroups_CollectionChanged
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
        End If
    End Sub


    Private Sub AssignedGroups_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are handled; Replace, Move and Reset actions raise nothing here.
        Select Case (e.Action)
            Case NotifyCollectionChangedAction.Add
                ' For example, if groups A and B are added together and this row holds B,
                ' notifications are raised once, for B only; Exit For stops at the first match.
                For Each changedGroup As Group In e.NewItems
                    If Equals(changedGroup, _group) AndAlso Not changedGroup.Active Then
                        RaiseEvent InactiveGroupChange()
                    End If
                    If Equals(changedGroup, _group) Then
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
                        Exit For
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each changedGroup As Group In e.OldItems
                    If Equals(changedGroup, _group) Then
                        ' The Active flag is read from this row's group, which equals the removed
                        ' item.
                        If Not _group.Active Then
                            RaiseEvent InactiveGroupChange()
                        End If
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssigned"))
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
                        Exit For
                    End If
                Next
        End Select

    End Sub

    'Must implement INotifyPropertyChanged in order for the UI to receieve the changes on the disabled rows
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
