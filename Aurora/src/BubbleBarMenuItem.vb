' Holds one bubble bar menu entry: a caption looked up by resource key, an optional image and
' extra text, child entries, and an open flag for them. When built with a VideoDevice or Map as
' data context, it listens to that object's PropertyChanged and takes its Name as caption, so
' renames reach bound views. Only Details and SubMenuIsOpen changes are announced.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging
Class BubbleBarMenuItem
    Implements INotifyPropertyChanged

    Private _subMenuIsOpen As Boolean


#Region "Properties"



    Private _Image As BitmapImage
    ''' <summary>
    ''' Image
    ''' </summary>
    Public Property Image() As BitmapImage
        Get
            Return _Image
        End Get
        Set(ByVal value As BitmapImage)
            _Image = value
        End Set
    End Property


#End Region

#Region "Events"


#End Region

    ''' <summary>
    ''' Every other constructor chains here, so each item gets a caption and a non-null, empty
    ''' SubMenu.
    ''' </summary>
    Sub New(ByVal key As String)
        Me.DetailsKey = key
        Me.Details = ResourceTools.LocalizationExtension.GetResource(key, "BubbleBarResources")
        ' When the lookup in BubbleBarResources yields null or empty, the key itself becomes the
        ' caption.
        If String.IsNullOrEmpty(Me.Details) Then
            Me.Details = key
        End If
        SubMenu = New List(Of BubbleBarMenuItem)
    End Sub

    Sub New(ByVal imgUriSource As String, ByVal key As String)
        Me.New(key)
        Me.Image = New BitmapImage(New Uri(imgUriSource, UriKind.RelativeOrAbsolute))
        ' Looked up under the key with "Info" appended; no fallback is applied, so it may stay
        ' empty.
        Me.MoreDetails = ResourceTools.LocalizationExtension.GetResource(key & "Info", "BubbleBarResources")
    End Sub

    Sub New(ByVal key As String, ByVal dataContext As Object)
        Me.New(key)
        Me.DataContext = dataContext
        ' GetType matches the exact runtime type only, so a subclass of VideoDevice or Map gets no
        ' handler; dataContext must not be Nothing here.
        Select Case Me.DataContext.GetType
            Case GetType(VideoDevice)
                AddHandler CType(Me.DataContext, VideoDevice).PropertyChanged, AddressOf VideoDeviceChanged
            Case GetType(Map)
                AddHandler CType(Me.DataContext, Map).PropertyChanged, AddressOf MapChanged
        End Select
    End Sub

    Private Sub VideoDeviceChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Any property whose name contains "Name" triggers this, and the key is overwritten too,
        ' so the localized caption is replaced by the raw name.
        If e.PropertyName.Contains("Name") Then
            With CType(Me.DataContext, VideoDevice)
                Me.DetailsKey = .Name
                Me.Details = .Name
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Details"))
            End With
        End If
    End Sub


    Private Sub MapChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName.Contains("Name") Then
            With CType(Me.DataContext, Map)
                Me.DetailsKey = .Name
                Me.Details = .Name
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Details"))
            End With
        End If
    End Sub

    Public Property DetailsKey As String
    Public Property Details As String
    Public Property MoreDetails As String
    Public Property DataContext As Object
    Public Property SubMenu As List(Of BubbleBarMenuItem)

#Region "Property Changed"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property SubMenuIsOpen As Boolean
        Get
            Return _subMenuIsOpen
        End Get
        Set(value As Boolean)
            _subMenuIsOpen = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SubMenuIsOpen"))
        End Set
    End Property


#End Region

End Class
