' Shows online transactions in a Widget pane. An OnlineTransactionsViewModel is both the pane's
' rendered Title and the DataContext of the OnlineTransactionsContent control. The selected site,
' the time zone, whether a photo is shown and a set of integer display indexes are all exposed by
' forwarding to that view model, so the widget keeps no state of its own. Callers can read and
' restore these settings through the widget.
Imports System.Windows

Friend Class OnlineTransactionWidget
    Inherits Widget

    Sub New()
        Me.TitleTemplate = TryCast(FindResource("OnlineTransactionsWidgetTitleTemplate"), DataTemplate)
        Me._vm = New OnlineTransactionsViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(OnlineTransactionsContent))
        CType(MyBase.Content, OnlineTransactionsContent).DataContext = Me._vm
    End Sub

    Public Sub New(title As Object)
        MyBase.New(title)
        Me.Header = Me.Title
        ' The resource key and view model type both use the plural "Transactions", while the class
        ' name does not.
        Me.TitleTemplate = TryCast(FindResource("OnlineTransactionsWidgetTitleTemplate"), DataTemplate)
        Me._vm = New OnlineTransactionsViewModel With {.Title = Me.Title}
        Me.Title = Me._vm
        SetContent(GetType(OnlineTransactionsContent))
        CType(MyBase.Content, OnlineTransactionsContent).DataContext = Me._vm
        ' Only the titled constructor clears SelectedSite. It does so after the content is bound,
        ' so the view reads the view model with the selection already cleared. The parameterless
        ' constructor leaves the view model's starting value.
        Me._vm.SelectedSite = Nothing
    End Sub

    Private _vm As OnlineTransactionsViewModel

    ''' <summary>
    ''' Typed as Object here and passed through unchanged from the view model.
    ''' </summary>
    Public ReadOnly Property SelectedSite As Object
        Get
            Return Me._vm.SelectedSite
        End Get
    End Property

    ''' <summary>
    ''' Read-only; the view model decides the time zone.
    ''' </summary>
    Public ReadOnly Property SelectedTimeZone As TimeZoneInfo
        Get
            Return Me._vm.SelectedTimeZone
        End Get
    End Property

    Public Property ShowPhoto As Boolean
        Get
            Return Me._vm.ShowPhoto
        End Get
        Set(value As Boolean)
            Me._vm.ShowPhoto = value
        End Set
    End Property

    ''' <summary>
    ''' The display index properties are plain pass-throughs with no range or duplicate checks here.
    ''' Setting one writes directly to the view model, so any validation or notification must come
    ''' from there.
    ''' </summary>
    Public Property PhotoDisplayIndex As Integer
        Get
            Return Me._vm.PhotoDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.PhotoDisplayIndex = value
        End Set
    End Property

    Public Property DeviceDisplayIndex As Integer
        Get
            Return Me._vm.DeviceDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.DeviceDisplayIndex = value
        End Set
    End Property

    Public Property PersonDisplayIndex As Integer
        Get
            Return Me._vm.PersonDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.PersonDisplayIndex = value
        End Set
    End Property

    Public Property CredentialDisplayIndex As Integer
        Get
            Return Me._vm.CredentialDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.CredentialDisplayIndex = value
        End Set
    End Property

    Public Property TypeDisplayIndex As Integer
        Get
            Return Me._vm.TypeDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.TypeDisplayIndex = value
        End Set
    End Property

    Public Property DateDisplayIndex As Integer
        Get
            Return Me._vm.DateDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.DateDisplayIndex = value
        End Set
    End Property

    Public Property PanelDisplayIndex As Integer
        Get
            Return Me._vm.PanelDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.PanelDisplayIndex = value
        End Set
    End Property

    Public Property SiteDisplayIndex As Integer
        Get
            Return Me._vm.SiteDisplayIndex
        End Get
        Set(value As Integer)
            Me._vm.SiteDisplayIndex = value
        End Set
    End Property
End Class
