' Turns a WPF element placed on a canvas into a flat, XML-serializable record that holds position,
' rotation, size, z-order and details that depend on the element's kind. The constructor that
' takes a FrameworkElement reads the common layout values first. It then picks one branch in this
' order: a Device DataContext, MapLabel, MapLink, the four barcode control types, any other
' ContentControl, and finally raw XAML of the element. Font style and weight are stored as short
' codes, and the Selected* read-only properties turn them back into WPF values. The parameterless
' constructor lets XmlSerializer create instances.
Imports System.CodeDom
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Xml.Serialization
Imports Valvivio.Enums
Imports Telerik.Windows.Controls.Barcode

<Serializable>
Public Class TemplateItem

  <XmlElement("CanvasLocation")>
  Public Property CanvasLocation As Point

  <XmlElement("DeviceID")>
  Public Property DeviceID As Guid

  <XmlElement("ParentID")>
  Public Property ParentID As Guid

  <XmlElement("Rotation")>
  Public Property Rotation As Double

  <XmlElement("Height")>
  Public Property Height As Double

  <XmlElement("Width")>
  Public Property Width As Double

  <XmlElement("ZIndex")>
  Public Property ZIndex As Integer

  <XmlElement("ContentType")>
  Public Property ContentType As String

  'Content is the main representation of the data at the template item.
  'If it is a map link, it is the name of the linked template.
  'If it is a label, it is the text
  'If it is an optional field, it is the value
  '  depending on this scenario, the type of data here can change.
  <XmlElement("Content")>
  Public Property Content As String

  <XmlElement("TargetCardTemplateType")>
  Public Property TargetCardTemplateType As CardTemplateType

  <XmlElement("UsedToLabelCredentialInfo")>
  Public Property UsedToLabelCredentialInfo As Boolean

  <XmlElement("Foreground")>
  Public Property Foreground As Color

  <XmlElement("Background")>
  Public Property Background As Color

  <XmlElement("FontSize")>
  Public Property FontSize As Double

  <XmlElement("FontFamily")>
  Public Property FontFamily As String

  ''' <summary>
  ''' "N" reads back as Normal; only "I" and "O" give other styles.
  ''' </summary>
  <XmlElement("FontStyle")>
  Public Property FontStyle As String = "N"

  Public ReadOnly Property SelectedFontStyle As Windows.FontStyle
    Get
      Select Case FontStyle
        Case "I"
          Return Windows.FontStyles.Italic
        Case "O"
          Return Windows.FontStyles.Oblique
        Case Else
          Return Windows.FontStyles.Normal
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Inverse of SelectedFontStyle, so a round trip keeps only Italic, Oblique and Normal.
  ''' </summary>
  Private Function ConvertFontStyle(ctrl As ContentControl) As String
    Select Case ctrl.FontStyle
      Case Windows.FontStyles.Italic
        Return "I"
      Case Windows.FontStyles.Oblique
        Return "O"
      Case Else
        Return "N"
    End Select
  End Function

  <XmlElement("FontWeight")>
  Public Property FontWeight As String = "N"

  Public ReadOnly Property SelectedFontWeight As Windows.FontWeight
    Get
      Select Case FontWeight
        Case "B"
          Return Windows.FontWeights.Bold
        Case "EB"
          Return Windows.FontWeights.ExtraBold
        Case Else
          Return Windows.FontWeights.Normal
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Any weight other than Bold or ExtraBold, such as SemiBold, is stored as "N" and reads back as
  ''' Normal.
  ''' </summary>
  Private Function ConvertWeight(ctrl As ContentControl) As String
    Select Case ctrl.FontWeight
      Case Windows.FontWeights.Bold
        Return "B"
      Case Windows.FontWeights.ExtraBold
        Return "EB"
      Case Else
        Return "N"
    End Select
  End Function

  Public ReadOnly Property SelectedFontFamily As Windows.Media.FontFamily
    Get
      ' Falls back to Arial when no family is stored. A comma-separated string from
      ' ConvertSelectedFontFamily is passed whole, and WPF treats it as a fallback list.
      Return If(String.IsNullOrEmpty(FontFamily), New FontFamily("Arial"), New FontFamily(FontFamily))
    End Get
  End Property

  <XmlElement("HorizontalTextAlignment")>
  Public Property HorizontalTextAlignment As HorizontalAlignment

  <XmlElement("VerticalTextAlignment")>
  Public Property VerticalTextAlignment As VerticalAlignment

  ''' <summary>
  ''' Set only for ContentControls bound to an OptionalField.
  ''' </summary>
  <XmlElement("OptFieldID")>
  Public Property OptFieldID As Guid

  <XmlElement("LinkID")>
  Public Property LinkID As Guid

  <XmlElement("LinkName")>
  Public Property LinkName As String

  <XmlElement("LinkedMapPlacement")>
  Public Property LinkedMapPlacement As LinkedMapPlacement

  'Mainly for Barcodes, used to determine the index of the data in the barcode
  <XmlElement("BarcodeOptFieldIDs")>
  Public Property BarcodeOptFieldIDs As String

  <XmlElement("IsSiteBarcodeOptFieldIDs")>
  Public Property IsSiteBarcodeOptFieldIDs As Boolean

  <XmlElement("BarcodeType")>
  Public Property BarcodeType As String

  ''' <summary>
  ''' Filled only from a QR barcode.
  ''' </summary>
  <XmlElement("BarcodeVersion")>
  Public Property BarcodeVersion As Integer

  ''' <summary>
  ''' This and ShowChecksum and HideBarCodeText are filled only from a ValvivioBarcode.
  ''' </summary>
  <XmlElement("RenderChecksum")>
  Public Property RenderChecksum As Boolean

  <XmlElement("ShowChecksum")>
  Public Property ShowChecksum As Boolean

  <XmlElement("HideBarCodeText")>
  Public Property HideBarCodeText As Boolean

  ''' <summary>
  ''' Joins every language-specific name of the control's font family with ", ". Names "A" and "B"
  ''' give "A, B", one name gives it alone, and none give an empty string, which SelectedFontFamily
  ''' turns into Arial.
  ''' </summary>
  Private Function ConvertSelectedFontFamily(ctrl As ContentControl) As String
    Dim sb As New StringBuilder
    Dim fontFamilyNames = ctrl.FontFamily.FamilyNames.Values

    For index = 0 To fontFamilyNames.Count - 1
      If index < fontFamilyNames.Count - 1 Then
        sb.Append($"{fontFamilyNames(index)}, ")
      Else
        sb.Append($"{fontFamilyNames(index)}")
      End If
    Next

    Return sb.ToString
  End Function

  ''' <summary>
  ''' DeviceID is assigned after the main constructor, so the given id replaces any device ID found
  ''' on the element.
  ''' </summary>
  Public Sub New(initialData As FrameworkElement, id As Guid)
    Me.New(initialData)
    Me.DeviceID = id
  End Sub

  Public Sub New(initialData As FrameworkElement)

    ' InkCanvas reports NaN for an element whose Left or Top was never set.
    Me.CanvasLocation = New Point(InkCanvas.GetLeft(initialData), InkCanvas.GetTop(initialData))

    ' Only a RotateTransform set directly counts; any other transform, including a group that
    ' holds a rotation, records 0.
    Me.Rotation = If(initialData.RenderTransform.GetType Is GetType(RotateTransform), CType(initialData.RenderTransform, RotateTransform).Angle, 0)

    ' Later branches may replace this with the DataContext's or field's type name.
    Me.ContentType = initialData.GetType.Name
    ' ActualHeight and ActualWidth are the rendered size, so an element that has not been laid out
    ' records 0.
    Me.Height = initialData.ActualHeight
    Me.Width = initialData.ActualWidth

    Me.ZIndex = CType(initialData.GetValue(System.Windows.Controls.Panel.ZIndexProperty), Integer)

    ' A Device DataContext is checked first, so any element bound to a Device stores only device
    ' data, whatever its own type.
    Dim mapDevice As Device = TryCast(initialData.DataContext, Device)
    If mapDevice IsNot Nothing Then

      Me.DeviceID = mapDevice.ID

      ' ParentID stays Guid.Empty for a device without a parent.
      If mapDevice.Parent IsNot Nothing Then
        Me.ParentID = mapDevice.Parent.ID
      End If

      Me.ContentType = initialData.DataContext.GetType.Name

    ElseIf TypeOf initialData Is MapLabel Then

      Dim label = CType(initialData, MapLabel)
      Me.Content = label.Content
      Me.Foreground = label.ForegroundColor
      Me.Background = label.BackgroundColor
      Me.FontSize = label.FontSize
      ' The label is passed as a ContentControl to the converters, so its font settings are stored
      ' as codes and family names.
      Me.FontWeight = ConvertWeight(initialData)
      Me.FontStyle = ConvertFontStyle(initialData)
      Me.FontFamily = ConvertSelectedFontFamily(initialData)
      Me.HorizontalTextAlignment = label.HorizontalContentAlignment
      Me.VerticalTextAlignment = label.VerticalContentAlignment
      Me.TargetCardTemplateType = label.TargetTemplateType
      Me.UsedToLabelCredentialInfo = label.UsedToLabelCredentialInfo

    ElseIf TypeOf initialData Is MapLink Then

      Dim link = CType(initialData, MapLink)
      ' LinkedMap must be set, or reading its ID throws.
      Me.LinkID = link.LinkedMap.ID
      Me.LinkName = link.LinkedMap.Name
      Me.LinkedMapPlacement = link.LinkedMapPlacement

      ' The link's content is kept as XAML text so it can be parsed back later.
      Me.Content = XamlWriter.Save(link.Content)

    ElseIf TypeOf initialData Is ValvivioBarcode OrElse TypeOf initialData Is BarcodeBase OrElse TypeOf initialData Is Telerik.Windows.Controls.RadBarcodePDF417 OrElse TypeOf initialData Is Telerik.Windows.Controls.RadBarcodeQR Then

      ' Matching is on the exact runtime type. A subclass that passes the TypeOf test above but is
      ' none of these four types records only the common layout fields.
      Select Case initialData.GetType
        Case GetType(ValvivioBarcode)
          Dim bcode = CType(initialData, ValvivioBarcode)
          ' This control exposes its field IDs and site flag directly, so no text parsing is
          ' needed.
          Me.BarcodeOptFieldIDs = bcode.OptionalFieldIDs
          Me.IsSiteBarcodeOptFieldIDs = bcode.SiteOptionalFields

          If Me.IsSiteBarcodeOptFieldIDs Then
            Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
          Else
            Me.TargetCardTemplateType = CardTemplateType.DeviceCardTemplate
          End If

          ' Both brushes must be SolidColorBrush; any other brush kind makes the cast throw.
          Me.Foreground = CType(bcode.Foreground, SolidColorBrush).Color
          Me.Background = CType(bcode.Background, SolidColorBrush).Color

          Me.RenderChecksum = bcode.Barcode.RenderChecksum
          Me.ShowChecksum = bcode.Barcode.ShowChecksum

          Me.Height = bcode.ActualHeight
          Me.Width = bcode.ActualWidth

          ' Unlike the other cases, this stores the type name of the inner barcode, not of the
          ' wrapper control.
          Me.BarcodeType = bcode.Barcode.GetType.Name
          Me.Content = bcode.Barcode.Text

          Me.HideBarCodeText = bcode.HideBarCodeText
        Case GetType(BarcodeBase)
          Dim bcode = CType(initialData, BarcodeBase)

          ' Text is read as "flag~ids". "True~A,B" gives IDs "A,B" and the site flag True, while
          ' "A,B" with no "~" gives IDs "A,B" and False. A flag that fails to parse leaves False,
          ' and any part after a second "~" is dropped.
          Dim codePatterns = bcode.Text.Split(New Char() {"~"c})
          If codePatterns.Length > 1 Then
            Me.BarcodeOptFieldIDs = codePatterns(1)
            Boolean.TryParse(codePatterns(0), Me.IsSiteBarcodeOptFieldIDs)
          Else
            Me.BarcodeOptFieldIDs = codePatterns(0)
            Me.IsSiteBarcodeOptFieldIDs = False
          End If

          If Me.IsSiteBarcodeOptFieldIDs Then
            Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
          Else
            Me.TargetCardTemplateType = CardTemplateType.DeviceCardTemplate
          End If

          Me.Foreground = CType(bcode.Foreground, SolidColorBrush).Color
          Me.Background = CType(bcode.Background, SolidColorBrush).Color

          Me.BarcodeType = initialData.GetType.Name
          Me.Content = bcode.Text

        Case GetType(Telerik.Windows.Controls.RadBarcodePDF417)
          Dim bcode = CType(initialData, Telerik.Windows.Controls.RadBarcodePDF417)

          ' Same "flag~ids" split as for BarcodeBase.
          Dim codePatterns = bcode.Text.Split(New Char() {"~"c})
          If codePatterns.Length > 1 Then
            Me.BarcodeOptFieldIDs = codePatterns(1)
            Boolean.TryParse(codePatterns(0), Me.IsSiteBarcodeOptFieldIDs)
          Else
            Me.BarcodeOptFieldIDs = codePatterns(0)
            Me.IsSiteBarcodeOptFieldIDs = False
          End If

          If Me.IsSiteBarcodeOptFieldIDs Then
            Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
          Else
            Me.TargetCardTemplateType = CardTemplateType.DeviceCardTemplate
          End If

          Me.Foreground = CType(bcode.Foreground, SolidColorBrush).Color
          Me.Background = CType(bcode.Background, SolidColorBrush).Color

          Me.BarcodeType = initialData.GetType.Name
          Me.Content = bcode.Text

        Case GetType(Telerik.Windows.Controls.RadBarcodeQR)
          Dim bcode = CType(initialData, Telerik.Windows.Controls.RadBarcodeQR)
          ' This value is replaced by the split result just below.
          Me.BarcodeOptFieldIDs = bcode.Text
          Dim codePatterns = bcode.Text.Split(New Char() {"~"c})
          If codePatterns.Length > 1 Then
            Me.BarcodeOptFieldIDs = codePatterns(1)
            Boolean.TryParse(codePatterns(0), Me.IsSiteBarcodeOptFieldIDs)
          Else
            Me.BarcodeOptFieldIDs = codePatterns(0)
            Me.IsSiteBarcodeOptFieldIDs = False
          End If

          If Me.IsSiteBarcodeOptFieldIDs Then
            Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
          Else
            Me.TargetCardTemplateType = CardTemplateType.DeviceCardTemplate
          End If

          Me.Foreground = CType(bcode.Foreground, SolidColorBrush).Color
          Me.Background = CType(bcode.Background, SolidColorBrush).Color

          Me.BarcodeType = initialData.GetType.Name
          Me.Content = bcode.Text
          ' Only the QR case keeps a version.
          Me.BarcodeVersion = bcode.Version

      End Select

    ElseIf TypeOf initialData Is ContentControl Then

      ' The branches inside set type-specific data, and the font and color steps after them run
      ' for every ContentControl.
      Dim ctrl = TryCast(initialData, ContentControl)
      Me.HorizontalTextAlignment = ctrl.HorizontalContentAlignment
      Me.VerticalTextAlignment = ctrl.VerticalContentAlignment
      If TypeOf ctrl.DataContext Is OptionalField Then
        Dim field = TryCast(ctrl.DataContext, OptionalField)
        Me.OptFieldID = field.ID
        Me.ContentType = field.GetType.Name

        ' A missing brush leaves the current color in place; the steps at the end of this branch
        ' read the same brushes again.
        Me.Foreground = If(CType(CType(initialData, ContentControl).Foreground, SolidColorBrush)?.Color, Me.Foreground)
        Me.Background = If(CType(CType(initialData, ContentControl).Background, SolidColorBrush)?.Color, Me.Background)

        Me.FontSize = CType(initialData, ContentControl).FontSize

        ' Global fields leave TargetCardTemplateType at its default value.
        If Not field.IsGlobal Then
          Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
        End If
      ElseIf TypeOf ctrl.DataContext Is DeviceNamePlaceholder Then
        ' Here Content holds the placeholder's type name and ContentType the device's type name.
        Dim field = CType(ctrl.DataContext, DeviceNamePlaceholder)
        mapDevice = field.Device
        Me.DeviceID = mapDevice.ID

        If mapDevice.Parent IsNot Nothing Then
          Me.ParentID = mapDevice.Parent.ID
        End If
        Me.Content = initialData.DataContext.GetType.Name
        Me.ContentType = mapDevice.GetType.Name

      ElseIf TypeOf ctrl.DataContext Is System.Windows.Controls.Image Then
        'We are not store image in XML
      ElseIf TypeOf ctrl.DataContext Is CardTemplateDynamicField Then
        ' Names are compared without regard to case. ValidFrom and ValidTo target the site
        ' template and mark credential info, ArrivalTime and DepartureTime target the visit
        ' history template, and CardNumber and Description only mark credential info.
        Dim fieldType = CType(ctrl.DataContext, CardTemplateDynamicField).Type
        Me.ContentType = fieldType
        If String.Compare(fieldType, "ValidFrom", True) = 0 OrElse String.Compare(fieldType, "ValidTo", True) = 0 Then
          Me.TargetCardTemplateType = CardTemplateType.SiteCardTemplate
          Me.UsedToLabelCredentialInfo = True
        ElseIf String.Compare(fieldType, "ArrivalTime", True) = 0 OrElse String.Compare(fieldType, "DepartureTime", True) = 0 Then
          Me.TargetCardTemplateType = CardTemplateType.VisitHistoryItemCardTemplate
        ElseIf String.Compare(fieldType, "CardNumber", True) = 0 OrElse String.Compare(fieldType, "Description", True) = 0 Then
          Me.UsedToLabelCredentialInfo = True
        End If
      Else
        ' Any other ContentControl is kept whole as XAML.
        Me.Content = XamlWriter.Save(initialData)
      End If

      Me.FontSize = ctrl.FontSize
      Me.FontFamily = ConvertSelectedFontFamily(ctrl)
      Me.FontWeight = ConvertWeight(ctrl)
      Me.FontStyle = ConvertFontStyle(ctrl)

      ' A control with no brush casts to Nothing and keeps the earlier color, while a brush that
      ' is not a SolidColorBrush throws.
      Dim newForeground = CType(ctrl.Foreground, SolidColorBrush)
      If newForeground IsNot Nothing Then
        Me.Foreground = newForeground.Color
      End If

      Dim newBackground = CType(ctrl.Background, SolidColorBrush)
      If newBackground IsNot Nothing Then
        Me.Background = newBackground.Color
      End If

    Else
      ' An element that matches none of the branches above is kept whole as XAML.
      Me.Content = XamlWriter.Save(initialData)
    End If

  End Sub

  ''' <summary>
  ''' Leaves every value at its default, so FontStyle and FontWeight stay "N".
  ''' </summary>
  Public Sub New()
  End Sub

End Class
