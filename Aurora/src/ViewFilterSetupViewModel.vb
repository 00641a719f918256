' View model holding a selected site and a list of principal choices copied from the current
' thread principal's Principals collection. Setting Site rebuilds that list in place and then
' raises change notifications for Site and UserOptions, so bound views re-read both. If Site was
' never set, UserOptions fills the list lazily on its first read. Both paths cast
' Thread.CurrentPrincipal to ValvivioPrincipal.
Imports System.ComponentModel

Friend Class ViewFilterSetupViewModel
    Inherits ViewModelBase

#Region "Fields"

    Private _site As Site
    Private _userOptions As List(Of ValvivioPrincipal)
    ''' <summary>
    ''' These event-args instances are built once and reused for every notification, so no new
    ''' object is allocated per raise.
    ''' </summary>
    Private SitePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Site")

    Private UserOptionsPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("UserOptions")


#End Region

#Region "Properties"

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
            If _userOptions Is Nothing Then
                _userOptions = New List(Of ValvivioPrincipal)
            Else
                ' Clearing keeps the same list instance rather than replacing it, so anyone
                ' already holding UserOptions sees the new contents.
                _userOptions.clear
            End If
            ' Thread.CurrentPrincipal must be a ValvivioPrincipal or CType throws; with no
            ' Principals the list stays empty.
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals IsNot Nothing Then
                For Each principal As ValvivioPrincipal In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals
                    _userOptions.Add(principal)
                Next
            End If


            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, UserOptionsPropertyChangedEventArgs)
        End Set
    End Property


    Public ReadOnly Property UserOptions As List(Of ValvivioPrincipal)
        Get
            If _userOptions Is Nothing Then
                _userOptions = New List(Of ValvivioPrincipal)
                If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals IsNot Nothing Then
                    For Each principal As ValvivioPrincipal In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals
                        _userOptions.Add(principal)
                    Next
                End If
            End If
            Return _userOptions
        End Get
    End Property

#End Region 'Properties

#Region "Methods"

    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        ' There are no validation rules, so every property name is reported valid.
        Return True
    End Function

#End Region

End Class
