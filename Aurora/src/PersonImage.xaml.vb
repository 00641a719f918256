' An Image that can offer a context menu to hide its picture or replace it with one chosen for the
' bound Person. Setting ShowContextMenu to True builds the two menu items once and wires them to
' the two click handlers. The change handler opens a ChangePersonImage dialog and decodes the
' chosen bytes into Source. ResizeImageControl is a shared helper that sizes an item toward a root
' element's size while keeping the item's height-to-width ratio.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports Valvivio.ResourceTools
Public Class PersonImage
    Inherits Image

    Private _showContextMenu As Boolean

    Public Property ShowContextMenu As Boolean
        Get
            Return _showContextMenu
        End Get
        Set(value As Boolean)
            ' The menu is built only the first time the flag becomes True; setting it to False
            ' afterwards stores the flag but leaves the existing menu attached.
            _showContextMenu = value
            If _showContextMenu Then
                If Me.ContextMenu Is Nothing Then
                    Me.ContextMenu = New ContextMenu
                    Dim hideImage As New MenuItem
                    Dim changeImage As New MenuItem
                    hideImage.Name = "HideImage"
                    hideImage.Header = LocalizationExtension.GetResource("HideImage", Nothing)
                    AddHandler hideImage.Click, AddressOf ContextMenu_HideItem_Click
                    changeImage.Name = "ChangeImage"
                    changeImage.Header = LocalizationExtension.GetResource("ChangeImage", Nothing)
                    AddHandler changeImage.Click, AddressOf ContextMenu_ChangeImage_Click
                    Me.ContextMenu.Items.Add(hideImage)
                    Me.ContextMenu.Items.Add(changeImage)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Should only be used for the menu option to change/hide images in a template
    ''' editor.
    ''' </summary>
    Public Sub ContextMenu_HideItem_Click(sender As Object, e As EventArgs)
        ' Only the displayed Source is cleared; the bound Person is not touched here.
        Me.Source = Nothing
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Loaded lazily on the first image change and reused afterwards.
    ''' </summary>
    Private stylesDictionary As ResourceDictionary

    Public Sub ContextMenu_ChangeImage_Click(sender As Object, e As EventArgs)
        ' Does nothing unless the DataContext is a Person; the dialog starts with that person's
        ' default photo selected.
        If TypeOf Me.DataContext Is Person Then
            If stylesDictionary Is Nothing Then
                stylesDictionary = New ResourceDictionary()
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If
            Dim imageChooser As New ChangePersonImage()
            imageChooser.Person = DirectCast(Me.DataContext, Person)
            imageChooser.SelectedImage = DirectCast(Me.DataContext, Person).DefaultPhoto
            Dim dialogWindow As New ValvivioDialogWindow()
            dialogWindow.Title = LocalizationExtension.GetResource("ChoosePhoto", Nothing)
            dialogWindow.DataContext = imageChooser
            dialogWindow.Style = DirectCast(stylesDictionary("ChangePersonImageStyle"), Style)
            dialogWindow.Height = 500
            dialogWindow.Width = 500
            ' Manual sizing keeps the fixed 500 by 500 size instead of fitting the window to its
            ' content.
            dialogWindow.SizeToContent = SizeToContent.Manual
            dialogWindow.ShowDialog()
            If Not imageChooser.WasCancelled Then
                If imageChooser.SelectedImage IsNot Nothing Then
                    Dim bi As New BitmapImage()
                    Using mStream As New MemoryStream(imageChooser.SelectedImage.Image)
                        bi.BeginInit()
                        bi.StreamSource = mStream
                        ' OnLoad decodes the whole image during EndInit, so the stream can be
                        ' disposed when the Using block ends without losing the bitmap.
                        bi.CacheOption = BitmapCacheOption.OnLoad
                        bi.EndInit()
                    End Using
                    Me.Source = bi
                    Me.InvalidateVisual()
                End If
            End If
        End If
    End Sub

    Public Sub New()
    End Sub

    Public Shared Sub ResizeImageControl(item As PersonImage, root As FrameworkElement)
        ' The differences are negated, so they are item minus root, and subtracting them gives the
        ' root's size. Example: item 100x50 and root 120x80 give widthDif -20, heightDif -30, a
        ' current size of 120x80, and ratios 0.5 and 0.667.
        Dim heightDif As Double = (root.ActualHeight - item.ActualHeight) * -1
        Dim widthDif As Double = (root.ActualWidth - item.ActualWidth) * -1
        Dim currentWidth As Double = item.ActualWidth - widthDif
        Dim currentHeight As Double = item.ActualHeight - heightDif
        Dim ratioHeightWidth As Double = item.ActualHeight / item.ActualWidth
        Dim ratioCurrent As Double = currentHeight / currentWidth
        ' readjusts x and y movement incase we have altered the width or height by 
        If ratioCurrent < ratioHeightWidth And Not heightDif = 0 Or ratioCurrent > ratioHeightWidth And widthDif = 0 Then
            currentWidth = currentHeight / ratioHeightWidth
            widthDif = item.ActualWidth - currentWidth
        Else
            currentHeight = currentWidth * ratioHeightWidth
            heightDif = item.ActualHeight - currentHeight
        End If
        ' readjusts current width and height incase we have altered the width or height by 
        ' keeping the aspect ratio
        currentWidth = item.ActualWidth - widthDif
        currentHeight = item.ActualHeight - heightDif
        ' sets the min size of the image so that the image cannot become smaller
        ' than this.
        item.Width = Math.Max(If(Double.IsInfinity(item.MinWidth), 0, item.MinWidth), If(Double.IsInfinity(currentWidth), item.MinWidth, currentWidth))
        item.Height = Math.Max(If(Double.IsInfinity(item.MinHeight), 0, item.MinHeight), If(Double.IsInfinity(currentHeight), item.MinHeight, currentHeight))
    End Sub
End Class
