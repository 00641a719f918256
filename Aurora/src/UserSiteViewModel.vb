' Wraps one Site as a row in a user's site assignment list and exposes the principal's enrolment
' in it as a two-way IsAssignedSite flag. Reading the flag checks the principal's EnrolledSites,
' and writing it adds or removes the site there. The Principal setter moves a CollectionChanged
' subscription from the old principal's collection to the new one, so edits made elsewhere also
' raise IsAssignedSite.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Used as a display object for the list of sites assigned to a User. Each users_Site will have a reference to the parent user object and the Site object for the site it's a member of.
''' </summary>
''' <remarks></remarks>
Public Class UserSiteViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _principal As ValvivioPrincipal
    Private _site As Site

    Friend ReadOnly Property Site() As Site
        Get
            Return _site
        End Get
    End Property

    Friend Property Principal() As ValvivioPrincipal
        Get
            Return _principal
        End Get
        Set(ByVal value As ValvivioPrincipal)
            ' Unhooking first keeps a previous principal's collection from notifying this row
            ' after it is replaced.
            If _principal IsNot Nothing AndAlso _principal.EnrolledSites IsNot Nothing Then RemoveHandler CType(_principal.EnrolledSites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf UserAssignedSiteHandler
            _principal = value
            If _principal IsNot Nothing AndAlso _principal.EnrolledSites IsNot Nothing Then AddHandler CType(_principal.EnrolledSites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf UserAssignedSiteHandler
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Principal"))
            ' IsAssignedSite depends on the principal, so it is raised again whenever the
            ' principal changes.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssignedSite"))
        End Set
    End Property

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Friend Sub New(ByVal site As Site)
        Me._site = site
    End Sub

    Public ReadOnly Property SiteName() As String
        Get
            Return _site.DisplayName
        End Get
    End Property

    Public Property IsAssignedSite() As Boolean

        Get
            ' With no principal, the site reads as unassigned.
            If _principal Is Nothing Then Return False Else Return CType(_principal.EnrolledSites, Collection(Of Site)).Contains(_site)
        End Get

        Set(ByVal value As Boolean)
            If _principal IsNot Nothing Then
                Try
                    ' No PropertyChanged is raised here; the notification arrives through
                    ' UserAssignedSiteHandler when EnrolledSites raises CollectionChanged.
                    If value Then
                        _principal.EnrolledSites.Add(_site)
                    Else
                        _principal.EnrolledSites.Remove(_site)
                    End If
                Catch ex As System.Security.SecurityException
                    Dim title As String = CStr(ResourceTools.LocalizationExtension.GetResource("User", Nothing))
                    MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)

                End Try
            End If
        End Set
    End Property

    Private Sub UserAssignedSiteHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Changes from a collection whose Parent is not the current principal are ignored.
        If CType(CType(sender, SiteList).Parent, Base).Equals(CType(_principal, Base)) Then
            ' AndAlso binds tighter than OrElse, so this is true only for an Add or a Remove whose
            ' items include this site. Reset, Replace and Move actions raise nothing.
            If e.Action = NotifyCollectionChangedAction.Add AndAlso e.NewItems.Contains(_site) OrElse e.Action = NotifyCollectionChangedAction.Remove AndAlso e.OldItems.Contains(_site) Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsAssignedSite"))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both fields are left Nothing, so IsAssignedSite reads False until Principal is set.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
