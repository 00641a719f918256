Imports System.Windows.Controls.Primitives
Imports System.Data
Imports Telerik.Windows.Controls
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports System.DirectoryServices.AccountManagement
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Security
Imports Telerik.Windows.Controls.Barcode
Imports Valvivio.DAL.DbExtensions

Partial Public Class AuroraCardTemplate
    Inherits Valvivio.AuroraTemplate

#Region "Private Variables"

    'The card template being edited
    Private _cardTemplate As CardTemplate

    'Class variables
    Const sizeModifier As Integer = 96

    'Zoom variable.
    Private _previousZoom As Double = 1.4

#Region "View Model"

    ''' <summary>
    ''' Stores the attached view model for the view.
    ''' </summary>
    ''' <remarks></remarks>
    Private _vm As AuroraCardViewModel

#End Region

    'Unit marker
    Private _unit As Enums.MeasurementUnit

    'CardTemplateType
    Private _cardTemplateType As Enums.CardTemplateType

#Region "PropertyChangedEventArgs"

    ''' <summary>
    ''' Argument objects built once and reused by RaisePropertyChanged, so a notification does not
    ''' allocate new arguments each time. The string in each one must match the bound property name
    ''' exactly; the unit entry carries "Unit", not the plural used in its field name.
    ''' </summary>
    Private CardTemplateVisibilityPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardTemplateVisibility")
    Private CardTemplatePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardTemplate")
    Private CardHeightPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardHeight")
    Private CardWidthPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardWidth")
    Private ResizeDynamicContentToFitPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ResizeDynamicContentToFit")
    Private UnitsPropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Unit")
    Private CardTemplateTypePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("CardTemplateType")

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets cardTemplate or sets it.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property CardTemplate() As CardTemplate
        Get
            Return _cardTemplate
        End Get
        Set(ByVal value As CardTemplate)
            ' The field is assigned before Load runs, so inside Load the incoming template is the
            ' same reference as _cardTemplate and the unsaved-changes prompt is skipped. A caller
            ' that replaces the template through this property must deal with any pending edits
            ' itself.
            _cardTemplate = value
            Load(_cardTemplate)
        End Set
    End Property

    ''' <summary>
    ''' Returns design interface visibility.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CardTemplateVisibility() As Visibility
        Get
            ' With no template loaded the editing surface collapses. Load raises this notification
            ' at its end, including after Load(Nothing) when a template is deleted.
            If _cardTemplate Is Nothing Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the height of the template in cm.  Sets it in cm.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CardHeight() As Double
        Get
            ' With no template, Nothing converts to 0.0 for a Double, so bindings and
            ' SetCardSizeConstraints see a zero dimension rather than an error.
            If _cardTemplate IsNot Nothing Then
                Return _cardTemplate.Height
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Double)
            ' Writes straight to the entity and adds no stateWatcher entry; ChangeCardHeight is
            ' the variant that records an undo step. Without a loaded template the value is
            ' dropped and no notification fires.
            If _cardTemplate IsNot Nothing Then
                _cardTemplate.Height = value
                ' Resizes Root from the new height and forces Zoom back to 1 (see
                ' SetCardSizeConstraints).
                SetCardSizeConstraints()
                RaisePropertyChanged(CardHeightPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the width of the template in cm. Sets it in cm.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CardWidth() As Double
        Get
            If _cardTemplate IsNot Nothing Then
                Return _cardTemplate.Width
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Double)
            ' Same contract as CardHeight: the write is untracked, Root is resized with Zoom reset
            ' to 1, and the value is ignored when no template is loaded. ChangeCardWidth is the
            ' variant that records an undo step.
            If _cardTemplate IsNot Nothing Then
                _cardTemplate.Width = value
                SetCardSizeConstraints()
                RaisePropertyChanged(CardWidthPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Determines whether dynamic content is shrunk to fit or not.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ResizeDynamicContentToFit() As Boolean
        Get
            ' Nothing becomes False for a Boolean, so an empty designer reports shrink-to-fit as
            ' off.
            If _cardTemplate IsNot Nothing Then
                Return _cardTemplate.ResizeDynamicContentToFit
            Else
                Return Nothing
            End If
        End Get
        Set(value As Boolean)
            If _cardTemplate IsNot Nothing Then
                ' Only the entity flag changes here. The Viewbox wrapping that the flag controls
                ' happens in the fill overload of Load, so the effect appears the next time a card
                ' is filled.
                _cardTemplate.ResizeDynamicContentToFit = value
                RaisePropertyChanged(ResizeDynamicContentToFitPropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets unit marker
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Unit() As Enums.MeasurementUnit
        Get
            Return _unit
        End Get
        Set(value As Enums.MeasurementUnit)
            ' Assigned without a change check and without a stateWatcher entry; ChangeCardUnit is
            ' the tracked path. Load also goes through this setter when it restores the unit from
            ' the serialized contents.
            _unit = value

            RaisePropertyChanged(UnitsPropertyChangedEventArgs)
            ' Width and height notifications are raised as well, so anything bound to CardWidth or
            ' CardHeight re-reads them when the unit changes. The stored dimensions are not
            ' converted here.
            RaisePropertyChanged(CardWidthPropertyChangedEventArgs)
            RaisePropertyChanged(CardHeightPropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the CardTemplateType
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CardTemplateType() As Enums.CardTemplateType
        Get
            Return _cardTemplateType
        End Get
        Set(value As Enums.CardTemplateType)
            ' Raises only on a real change. Load and CleanupTemplateType write _cardTemplateType
            ' directly, and Load raises this notification itself once it has finished.
            If _cardTemplateType <> value Then
                _cardTemplateType = value
                RaisePropertyChanged(CardTemplateTypePropertyChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the attached ViewModel.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VM() As AuroraCardViewModel
        Get
            ' The view model is created on first access and kept for the life of the control.
            If _vm Is Nothing Then
                _vm = New AuroraCardViewModel()
            End If

            ' Re-points the view model at this control when it has no template at all, or when its
            ' template's CardTemplate differs from _cardTemplate: either one is Nothing while the
            ' other is set, or both are set but unequal under the <> operator. When both are
            ' Nothing, or both match, the existing link is kept.
            If _vm.Template Is Nothing OrElse (_vm.Template.CardTemplate Is Nothing AndAlso Not _cardTemplate Is Nothing) OrElse (Not _vm.Template.CardTemplate Is Nothing AndAlso _cardTemplate Is Nothing) OrElse (Not _vm.Template.CardTemplate Is Nothing AndAlso _vm.Template.CardTemplate <> _cardTemplate) Then
                _vm.Template = Me
            End If

            Return _vm
        End Get
    End Property

    Friend ReadOnly Property TemplateContent As Border
        Get
            ' Exposes the Root border, the element that SetCardSizeConstraints sizes and that Load
            ' paints with the background brush.
            Return Root
        End Get
    End Property

#End Region

#Region "Standard"

    ''' <summary>
    ''' Initializes the AuroraCardTemplate.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        'Initialize the base class.
        Initalize(Root, BackgroundLayer, TextLayer, MainpulatorsContainer, CardTemplateScrollViewer, CardTemplateRootScaleTransform)

        ' Gets a descriptor for the inherited TemplateName dependency property, so this control
        ' can watch its value from outside the property's metadata. FromProperty can return
        ' Nothing, hence the check.
        Dim newCardTemplateNameProperty As System.ComponentModel.DependencyPropertyDescriptor = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(AuroraTemplate.TemplateNameProperty, GetType(AuroraTemplate))

        If Not newCardTemplateNameProperty Is Nothing Then

            ' CardTemplateNamePropertyChanged is Shared and casts its sender back to this type, so
            ' Me is registered as the watched component.
            newCardTemplateNameProperty.AddValueChanged(Me, AddressOf CardTemplateNamePropertyChanged)
        End If

        '' Explicitly call these methods to be sure that they are called 
        _cardTemplate = Nothing

        ' With _cardTemplate Nothing, both dimensions read as 0, so Root starts at 0 by 0 with
        ' Zoom at 1 until a template is loaded.
        SetCardSizeConstraints()

    End Sub

    ''' <summary>
    ''' Occurs when the view is loaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AuroraCardTemplate_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Runs on every Loaded event, so the delete button's visibility is re-evaluated each time
        ' the view is shown again, not only the first time.
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Updates a permissions binding based on insance state.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdatePermissionBindings()

        ' Only acts when the delete button's Visibility is data-bound; UpdateTarget re-reads the
        ' bound source first.
        If Not DeleteCardTemplate.GetBindingExpression(VisibilityProperty) Is Nothing Then
            DeleteCardTemplate.GetBindingExpression(VisibilityProperty).UpdateTarget()

            ' The read-only override is applied after UpdateTarget, so the refreshed binding value
            ' cannot replace it on this pass. In read-only mode the button ends up collapsed
            ' whatever the binding says.
            If Me.ReadOnly Then
                DeleteCardTemplate.SetValue(VisibilityProperty, Visibility.Collapsed)
            End If
        End If

    End Sub

#Region "Template Loading"

    ''' <summary>
    ''' Loads card template for a card for a specific site and visit.
    ''' </summary>
    ''' <param name="cardTemplate"></param>
    ''' <param name="owner"></param>
    ''' <param name="personCredential"></param>
    ''' <param name="site"></param>
    ''' <param name="visit"></param>
    ''' <remarks></remarks>
    Friend Overloads Sub Load(cardTemplate As Template, owner As Person, personCredential As Credential, site As Site, visit As Visit)

        ' Fill path for showing a card for one person. With no owner or no template nothing
        ' happens at all, not even clearing the current content. site, visit and personCredential
        ' may each be Nothing; the fields that depend on them are then left empty.
        If Not owner Is Nothing AndAlso Not cardTemplate Is Nothing Then

            'Holds the line splits added in the template.
            Dim addedLineSplits As New List(Of ContentControl)

            ' Hidden, unlike Collapsed, keeps Root in layout while the placeholders are replaced.
            ' Root is shown again once every field and image has been filled.
            Root.Visibility = Visibility.Hidden

            '' Store the template
            _cardTemplate = cardTemplate

            ' Rebuilds both layers from the template's serialized contents. That Load always ends
            ' with ReadOnly False, zoom enabled and the zoom controls visible, so the lock-down
            ' that follows has to come after this call.
            Load(cardTemplate)

            ' ReadOnly is what later turns mouse drags into panning instead of editing, and what
            ' makes UpdatePermissionBindings collapse the delete button.
            Me.ReadOnly = True
            ZoomEnabled = False
            ZoomControls.Visibility = Visibility.Hidden

            ' The scrollbars are hidden but not disabled, so MouseMove can still move the offsets
            ' to pan when the card is zoomed in.
            CardTemplateScrollViewer.HorizontalScrollBarVisibility = ScrollBarVisibility.Hidden
            CardTemplateScrollViewer.VerticalScrollBarVisibility = ScrollBarVisibility.Hidden

            'Fill in the fields of the text layer
            For Each child In TextLayer.Children

                ' Text-layer controls are told apart by their DataContext. Load sets it to an
                ' OptionalField for optional fields and to a CardTemplateDynamicField for
                ' credential, visit and person fields. A control whose DataContext is neither type
                ' keeps its text as it is.
                If TypeOf child.DataContext Is OptionalField Then

                    'Get the datacontext
                    Dim optF As OptionalField = CType(child.DataContext, OptionalField)

                    ' Global fields are looked up in the owner's common fields. Site fields are
                    ' looked up only in the settings for the given site, and only if the owner is
                    ' enrolled there. A field that is not found, or an InvalidOperationException
                    ' during the lookup, leaves an empty string instead of the <<name>>
                    ' placeholder.
                    Try

                        'Holds the person field value to set inside the control
                        Dim personOptionalField As PersonOptionalField = Nothing

                        'If the optanal field is global
                        If optF.IsGlobal Then
                            'Find the correct field linked to the optional field
                            personOptionalField = owner.CommonFields.FirstOrDefault(Function(x) x.OptionalField = optF)

                        ElseIf Not site Is Nothing Then

                            'Holds the Person's enrolled sites settings
                            Dim enrolledSite As PersonSettingsBySite = owner.EnrolledSites.FirstOrDefault(Function(es) (Not es.Site Is Nothing AndAlso es.Site.Equals(site)))

                            'Make sure an Enrolled site was found.
                            If Not enrolledSite Is Nothing Then
                                'Find the correct field linked to the optional field.
                                personOptionalField = enrolledSite.SiteFields.FirstOrDefault(Function(x) x.OptionalField = optF)
                            End If
                        End If

                        'If person field found then
                        If personOptionalField IsNot Nothing Then
                            'Set the value
                            child.Content = personOptionalField.Value
                        Else
                            'Set an empty string
                            child.Content = ""
                        End If

                    Catch ex As InvalidOperationException

                        'Set an empty string
                        child.Content = ""

                    End Try

                ElseIf TypeOf child.DataContext Is CardTemplateDynamicField Then

                    'Get the datacontext.
                    Dim dynamicField As CardTemplateDynamicField = CType(child.DataContext, CardTemplateDynamicField)


                    ' Type holds the ContentType string the control was loaded with, so these
                    ' cases must spell the same names that Load recognises. Any other value leaves
                    ' the content as it was.
                    Select Case dynamicField.Type
                        Case "CardNumber"

                            If Not personCredential Is Nothing Then
                                child.Content = personCredential.CardNumber
                            Else
                                child.Content = ""
                            End If

                        Case "Description"

                            If Not personCredential Is Nothing Then
                                child.Content = personCredential.Name
                            Else
                                child.Content = ""
                            End If

                        ' Validity dates come from the credential's per-site settings, so both a
                        ' site and a credential are needed. A missing settings entry or an unset
                        ' date gives an empty string.
                        Case "ValidFrom"

                            If Not site Is Nothing AndAlso Not personCredential Is Nothing Then

                                'Get the settings by site
                                Dim personInfoSettings = personCredential.SettingsBySite.FirstOrDefault(Function(x) x.Site.Equals(site))

                                'Make sure they are not null
                                If Not personInfoSettings Is Nothing AndAlso personInfoSettings.ValidFrom.HasValue Then
                                    ' Custom pattern: two-digit month, day, four-digit year, then
                                    ' 24-hour hours and minutes. In a .NET custom format the '/'
                                    ' is replaced by the current culture's date separator.
                                    child.Content = personInfoSettings.ValidFrom.Value.ToString("MM/dd/yyyy HH:mm")
                                Else
                                    child.Content = ""
                                End If
                            Else
                                child.Content = ""
                            End If

                        Case "ValidTo"

                            If Not site Is Nothing AndAlso Not personCredential Is Nothing Then

                                'Get the settings by site
                                Dim personInfoSettings = personCredential.SettingsBySite.FirstOrDefault(Function(x) x.Site.Equals(site))

                                'Make sure they are not null
                                If Not personInfoSettings Is Nothing AndAlso personInfoSettings.ValidTo.HasValue Then
                                    child.Content = personInfoSettings.ValidTo.Value.ToString("MM/dd/yyyy HH:mm")
                                Else
                                    child.Content = ""
                                End If
                            Else
                                child.Content = ""
                            End If

                        ' Arrival is formatted without a HasValue check, so it is a plain date
                        ' value here. Departure below is nullable and is blank when unset.
                        Case "ArrivalTime"

                            If Not visit Is Nothing Then
                                child.Content = visit.Arrival.ToString("MM/dd/yyyy HH:mm")
                            Else
                                child.Content = ""
                            End If

                        Case "DepartureTime"

                            If Not visit Is Nothing AndAlso visit.Departure.HasValue Then
                                child.Content = visit.Departure.Value.ToString("MM/dd/yyyy HH:mm")
                            Else
                                child.Content = ""
                            End If

                        ' Person name fields need only the owner, which the entry check guarantees
                        ' is set.
                        Case "GivenName"

                            child.Content = owner.GivenName

                        Case "Surname"

                            child.Content = owner.Surname

                        Case "MiddleName"

                            child.Content = owner.MiddleName

                        Case "Name"

                            child.Content = owner.Name

                        Case "PersonType"

                            ' owner.Type must be set; its Name is shown as the person type.
                            child.Content = owner.Type.Name

                    End Select

                End If

                ' Forces a measure and arrange so the new text is laid out before the
                ' shrink-to-fit step.
                child.UpdateLayout()

                ' Every text-layer child except a static MapLabel becomes a candidate for
                ' shrink-to-fit. The list is typed ContentControl, so each such child must be one.
                If Not TypeOf child Is MapLabel Then
                    addedLineSplits.Add(child)
                End If

            Next

            ' Background-layer children are handled by concrete type: person photos, field-bound
            ' barcodes, QR codes and PDF417 codes. Shapes and static template images pass through
            ' untouched.
            For Each child In BackgroundLayer.Children

                If TypeOf child Is PersonImage Then

                    'Cast the child
                    Dim contrl = CType(child, PersonImage)
                    ' The photo control's DataContext is the owner itself, so its bindings read
                    ' from the Person record.
                    contrl.ShowContextMenu = True

                    'Set the data context
                    contrl.DataContext = owner

                    'If the person image is nothing then switch to show or do not show missing picture.
                    If Not owner.DefaultPhoto Is Nothing Then

                        'Set the image and encode it for proper saving.
                        Dim bitmap As New BitmapImage
                        ' With OnLoad, EndInit decodes the whole image into memory. That is why
                        ' the MemoryStream can be disposed when the Using block ends without
                        ' blanking the picture.
                        Using stream As New MemoryStream(owner.DefaultPhoto.Image)
                            bitmap.BeginInit()
                            bitmap.StreamSource = stream
                            bitmap.CacheOption = BitmapCacheOption.OnLoad
                            bitmap.EndInit()
                        End Using
                        contrl.Source = bitmap

                        'Set vertical alignment so that resizing to fit the content works properly.
                        contrl.VerticalAlignment = Windows.VerticalAlignment.Top

                        'Depending on the image size, make it fit to the height and resize proportionally, or resize to fit in both directions
                        If _cardTemplate.ResizeDynamicContentToFit Then
                            ' Uniform keeps the photo's aspect ratio inside the box and may leave
                            ' margins; Fill stretches it to the exact box and may distort it. The
                            ' Top alignment set above pins a Uniform image to the top edge.
                            contrl.Stretch = Stretch.Uniform
                        Else
                            contrl.Stretch = Stretch.Fill
                        End If

                    Else
                        'Hide the image.
                        contrl.Visibility = Windows.Visibility.Collapsed
                    End If

                ElseIf TypeOf child Is ValvivioBarcode Then

                    'Retrieve the option field values.
                    Dim fieldValues As String = Me.RetrievePesonOptFieldValues(CType(child, ValvivioBarcode).SiteOptionalFields, site, CType(child, ValvivioBarcode).OptionalFieldIDs, owner)

                    'Get the barcode control.
                    Dim barcodeItem As Telerik.Windows.Controls.Barcode.BarcodeBase = CType(child, ValvivioBarcode).Barcode

                    'Make sure field values were retrieved
                    If Not String.IsNullOrEmpty(fieldValues) Then
                        'Set the text inside.
                        barcodeItem.Text = fieldValues
                        'Set the barcode text carefully when the cast type is RadBarcode39.
                        If TypeOf barcodeItem Is RadBarcode39 Then
                            'Only allow all caps letters.
                            barcodeItem.Text = fieldValues.ToUpper
                        End If

                        'Make sure it's visible!
                        barcodeItem.Visibility = Windows.Visibility.Visible
                        'Update it.
                        barcodeItem.UpdateLayout()

                        'As little as we can.
                        CType(child, ValvivioBarcode).Barcode = barcodeItem
                    Else
                        'Make sure the thing is fully hidden.
                        barcodeItem.Visibility = Windows.Visibility.Collapsed
                    End If

                    ' In the ValvivioBarcode branch above, the field IDs and site flag come from
                    ' the control's own properties, and the person's values are joined with
                    ' spaces. Code 39 text is upper-cased, for example "ab12" becomes "AB12". With
                    ' no values the barcode is collapsed rather than shown empty.
                    barcodeItem.UpdateLayout()

                ElseIf TypeOf child Is RadBarcodeQR Then

                    'Get the barcode control.
                    Dim barcodeItem As RadBarcodeQR = CType(child, RadBarcodeQR)

                    ' QR and PDF417 controls carry their field list in Text, written as flag~ids.
                    ' The part before the tilde says whether the IDs are site fields; the part
                    ' after is a space-separated GUID list. For example, "True~<guid1> <guid2>"
                    ' reads two site fields.
                    Dim textParts() As String = barcodeItem.Text.Split("~")

                    Dim isSiteOptionalFieldIDs As Boolean
                    Dim optionalFieldIDs As String
                    ' Without a tilde, the whole text is taken as IDs of common fields. If the
                    ' flag part is not a valid Boolean, TryParse leaves it False and the IDs are
                    ' looked up as common fields.
                    If textParts.Length > 1 Then
                        optionalFieldIDs = textParts(1)
                        Boolean.TryParse(textParts(0), isSiteOptionalFieldIDs)
                    Else
                        optionalFieldIDs = textParts(0)
                        isSiteOptionalFieldIDs = False
                    End If

                    ' The ID string in Text is replaced by the values below. Filling the same card
                    ' again still works, because this overload first rebuilds every control from
                    ' the serialized contents.
                    Dim fieldValues As String = Me.RetrievePesonOptFieldValues(isSiteOptionalFieldIDs, site, optionalFieldIDs, owner)

                    'Make sure field values were retrieved
                    If Not String.IsNullOrEmpty(fieldValues) Then
                        'Set the text inside.
                        barcodeItem.Text = fieldValues

                        'Make sure it's visible!
                        barcodeItem.Visibility = Windows.Visibility.Visible

                    Else
                        'Make sure the thing is fully hidden.
                        barcodeItem.Visibility = Windows.Visibility.Collapsed
                    End If

                    ' Both calls act on the same control. The layout pass applies the new text or
                    ' collapsed state before the shrink-to-fit step and before Root is shown.
                    barcodeItem.UpdateLayout()
                    CType(child, RadBarcodeQR).UpdateLayout()

                ElseIf TypeOf child Is RadBarcodePDF417 Then

                    'Get the barcode control.
                    Dim barcodeItem As RadBarcodePDF417 = CType(child, RadBarcodePDF417)

                    ' Same flag~ids convention and fill rules as the QR branch above.
                    Dim textParts() As String = barcodeItem.Text.Split("~")

                    Dim isSiteOptionalFieldIDs As Boolean
                    Dim optionalFieldIDs As String
                    If textParts.Length > 1 Then
                        optionalFieldIDs = textParts(1)
                        Boolean.TryParse(textParts(0), isSiteOptionalFieldIDs)
                    Else
                        optionalFieldIDs = textParts(0)
                        isSiteOptionalFieldIDs = False
                    End If

                    ' An empty result collapses the code, exactly as for QR.
                    Dim fieldValues As String = Me.RetrievePesonOptFieldValues(isSiteOptionalFieldIDs, site, optionalFieldIDs, owner)

                    'Make sure field values were retrieved
                    If Not String.IsNullOrEmpty(fieldValues) Then
                        'Set the text inside.
                        barcodeItem.Text = fieldValues

                        'Make sure it's visible!
                        barcodeItem.Visibility = Windows.Visibility.Visible

                    Else
                        'Make sure the thing is fully hidden.
                        barcodeItem.Visibility = Windows.Visibility.Collapsed
                    End If

                    barcodeItem.UpdateLayout()
                    CType(child, RadBarcodePDF417).UpdateLayout()

                End If

            Next

            ' Root is shown again, and zoom and the scale transform are forced to 1 so the card
            ' lays out at its natural size. This overrides the zoom that Load restored.
            Root.Visibility = Windows.Visibility.Visible
            Zoom = 1
            CardTemplateRootScaleTransform.ScaleX = 1
            CardTemplateRootScaleTransform.ScaleY = 1
            Root.UpdateLayout()

            ' Shrink-to-fit wraps each data control's content in a Viewbox sized to the control's
            ' own box.
            If _cardTemplate.ResizeDynamicContentToFit Then

                For Each control In addedLineSplits
                    control.UpdateLayout()

                    'Create a viewbox, and the parameters that will be pulled from the content control.
                    Dim newViewBox As New Viewbox
                    Dim ccLocation As Point = New Point(InkCanvas.GetLeft(control), InkCanvas.GetTop(control))
                    Dim ccHeight As Double = control.Height
                    Dim ccWidth As Double = control.Width
                    Dim ccContent As Object = control.Content

                    Dim contentHolder As New ContentControl
                    contentHolder.Content = ccContent

                    ' The Viewbox takes the control's content alignment, so shrunken text keeps
                    ' the placement chosen in the designer.
                    newViewBox.HorizontalAlignment = control.HorizontalContentAlignment
                    newViewBox.VerticalAlignment = control.VerticalContentAlignment
                    ' With DownOnly and Uniform, content only ever shrinks. Example: content
                    ' measuring 200 by 20 in a 100 by 40 box is scaled by min(100/200, 40/20) =
                    ' 0.5. Content measuring 50 by 10 stays at scale 1 instead of being enlarged
                    ' to 2.
                    newViewBox.StretchDirection = StretchDirection.DownOnly
                    newViewBox.Stretch = Stretch.Uniform
                    newViewBox.Height = ccHeight
                    newViewBox.Width = ccWidth
                    newViewBox.Child = contentHolder

                    control.Content = newViewBox

                    newViewBox.UpdateLayout()
                    control.UpdateLayout()

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Retrieves the correct optional fields, looks for the optional field in the current template as well as in the correct site to get the card fill data from.
    ''' </summary>
    ''' <param name="isSiteOptionalFieldIDs"></param>
    ''' <param name="site"></param>
    ''' <param name="optFieldIDs"></param>
    ''' <param name="person"></param>
    ''' <param name="insertNewlines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RetrievePesonOptFieldValues(isSiteOptionalFieldIDs As Boolean, site As Site, optFieldIDs As String, person As Person, Optional insertNewlines As Boolean = False) As String

        ' Splitting on single spaces turns runs of spaces into empty tokens; the whitespace check
        ' below skips them.
        Dim fieldIDSplit() As String = optFieldIDs.Split(New [Char]() {" "c})

        'Holds the field values
        Dim valueBuilder As New System.Text.StringBuilder

        'Loop through each guid.
        For Each fieldID As String In fieldIDSplit

            'Make sure there is data there.
            If Not String.IsNullOrWhiteSpace(fieldID) Then

                ' Guid.Parse throws a FormatException for a token that is not a GUID. Nothing here
                ' catches it, so it propagates to the caller of this function.
                Dim parsedFieldID As Guid = Guid.Parse(fieldID)

                'Stores the found personOptionalField
                Dim personOptionalField As PersonOptionalField = Nothing

                'Make sure to use the correct optional field.
                If isSiteOptionalFieldIDs = False Then
                    ' Common fields are matched on the OptionalField's ID. Object.Equals defers to
                    ' the values' own Equals, so two separately created but equal GUIDs match.
                    personOptionalField = person.CommonFields.FirstOrDefault(Function(x) Object.Equals(x.OptionalField.ID, parsedFieldID))
                Else
                    If Not site Is Nothing Then

                        ' Site fields need the person's enrolment record for this exact site. With
                        ' no site, or no enrolment, the ID contributes nothing.
                        Dim es As PersonSettingsBySite = person.EnrolledSites.FirstOrDefault(Function(a) a.Site.Equals(site))

                        If Not es Is Nothing Then
                            personOptionalField = es.SiteFields.FirstOrDefault(Function(x) Object.Equals(x.OptionalField.ID, parsedFieldID))
                        End If
                    End If
                End If

                ' Blank values are skipped together with their separator, so missing data does not
                ' leave a double space or an empty line.
                If Not personOptionalField Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(personOptionalField.Value) Then

                        ' Each value is trimmed before it is joined. Example: values " Jane " and
                        ' "Doe" build "Jane " and then "Jane Doe ", which the final Trim turns
                        ' into "Jane Doe".
                        valueBuilder.Append(personOptionalField.Value.ToString.Trim)

                        ' With insertNewlines set, each value ends in CR LF instead of a space.
                        If insertNewlines Then
                            valueBuilder.Append(vbCr)
                            valueBuilder.Append(vbLf)
                        Else
                            valueBuilder.Append(" ")
                        End If

                    End If
                End If
            End If
        Next

        ' Trim removes the trailing space or CR LF after the last value. When nothing matched, the
        ' result is an empty string, which every caller in this class treats as a signal to
        ' collapse the code.
        Return valueBuilder.ToString.Trim

    End Function

    ''' <summary>
    ''' Loads a card template into the control data and sets up to proper background image according to site. Unlike Save, this is called by the user from the Site module while the Save function is called from the Templates panel.
    ''' </summary>
    ''' <param name="valvivioCardTemplate"></param>
    ''' <remarks>When Loading call this one only</remarks>
    Friend Overloads Sub Load(valvivioCardTemplate As Template)

        'Store this value before creating a new coll
        _previousZoom = Zoom

        '' Make sure the user saved their changes before switching pages
        Dim confirmExit As Boolean = True

        ' The unsaved-changes prompt appears only when a different template replaces one that has
        ' edits. Reloading the same instance, as Save, Refresh and TemplatePropertyChanged do,
        ' goes straight through.
        If Not _cardTemplate Is Nothing Then

            If valvivioCardTemplate IsNot _cardTemplate Then
                ' ChangesWereMade is true for any undoable edit and for a template that has never
                ' been saved.
                If ChangesWereMade Then
                    Dim result = MessageBox.Show(ResourceTools.GetResource("UnsavedChangesPrompt", Nothing), ResourceTools.GetResource("UnsavedChangesTitle", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)

                    ' Yes saves first and continues only if Save returned True. An exception from
                    ' Save is logged and shown, and it cancels the switch, so the old template
                    ' stays on screen.
                    If result = Windows.MessageBoxResult.Yes Then
                        Try
                            confirmExit = Save()
                        Catch ex As Exception
                            confirmExit = False
                            Dim errorString As String = ResourceTools.GetResource("SaveError", Nothing)

                            'Log the innermost exception.
                            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))

                            'Show the user a templated error message.
                            MessageBox.Show(errorString, ResourceTools.GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    ElseIf result = Windows.MessageBoxResult.Cancel Then
                        ' Cancel keeps everything as it is, including the current template and its
                        ' undo history. The remaining answer, No, clears the history,
                        ' unsubscribes, and rejects the entity's pending changes before the new
                        ' template loads.
                        confirmExit = False
                    Else
                        'Wipe the stateWatcher
                        stateWatcher.Clear()
                        'Clear the template subscription
                        RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
                        'Reject the card template changes.
                        _cardTemplate.RejectChanges()
                    End If
                End If
            End If
        End If

        ''If confirmExit then load the new template
        If confirmExit Then

            'Wipe the stateWatcher
            stateWatcher.Clear()

            'Clear the template subscription
            If Not _cardTemplate Is Nothing Then
                ' The handler is removed from the outgoing template before it is replaced, so that
                ' template can no longer trigger reloads of this view. It is added to the new one
                ' only after its contents have been built.
                RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
            End If

            'Clear the template
            ClearTemplate()

            ' A non-Nothing argument must be a CardTemplate, or the cast throws. Passing Nothing
            ' leaves the designer empty, and the visibility notification at the end collapses it.
            _cardTemplate = CType(valvivioCardTemplate, CardTemplate)

            Dim template As SerializableTemplate = Nothing
            ' With no template, everything inside this block is skipped, including the zoom and
            ' read-only reset; only the view model and the notifications are updated.
            If Not _cardTemplate Is Nothing Then

                Try
                    If Not _cardTemplate.Contents Is Nothing Then
                        'Deserialize the contents to (and Xml serializer formatted) SerializableTemplate object
                        Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(SerializableTemplate))

                        ' Contents holds the XML that Save writes with the same serializer type,
                        ' so the two stay in step only while SerializableTemplate keeps its shape.
                        Using Strm As New MemoryStream(_cardTemplate.Contents)
                            template = CType(xs.Deserialize(Strm), SerializableTemplate)
                        End Using
                    End If
                Catch ex As Exception
                    ' A failed deserialization is logged and shown but not rethrown. template
                    ' stays Nothing, so the card is treated as having no contents and its type
                    ' falls back to None.
                    Dim errorString As String = ResourceTools.GetResource("LoadError", Nothing)

                    'Log the innermost exception.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Load Error", Environment.NewLine, ex.ToString, ex.StackTrace))

                    'Show the user a templated error message.
                    MessageBox.Show(errorString, ResourceTools.GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                End Try

                If Not template Is Nothing Then
                    ' Goes through the Unit setter so the unit and dimension notifications fire.
                    ' The type is written to the field directly and announced once at the end.
                    Unit = template.Unit
                    _cardTemplateType = template.CardTemplateType

                    'Background
                    Dim backgroundString As String = template.SerializedBackground
                    ' SerializedBackground is the XAML of the saved BackgroundLayer InkCanvas,
                    ' written by XamlWriter in Save. It is read back here as a temporary
                    ' InkCanvas.
                    Dim stringReader As New StringReader(backgroundString)
                    Dim reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(stringReader)
                    Dim backgroundControl As InkCanvas = CType(System.Windows.Markup.XamlReader.Load(reader), InkCanvas)

                    ' Children are copied into a list first because each must leave the temporary
                    ' canvas before BackgroundLayer can take it. An element can have only one
                    ' parent, and the collection cannot change while it is being enumerated.
                    Dim TheContents As New List(Of Object)
                    For Each item In backgroundControl.Children
                        TheContents.Add(item)
                    Next
                    For Each item In TheContents
                        backgroundControl.Children.Remove(item)
                        BackgroundLayer.Children.Add(item)
                    Next

                    ' Strokes are copied into BackgroundLayer's stroke collection; the temporary
                    ' canvas is then discarded.
                    For Each item In backgroundControl.Strokes
                        BackgroundLayer.Strokes.Add(item)
                    Next

                    '' Map Items are stored differently now. It'll be a combination of DynamicFields and ContentControls
                    For Each item In template.MapItems

                        ' ContentType is compared case-insensitively against each known kind and
                        ' the first match wins. The final branch treats any other item with
                        ' content as a XAML shape.
                        If String.Compare(item.ContentType, "MapLabel", True) = 0 Then

                            Dim MapControl As New MapLabel

                            ' Labels copy the ReadOnly value the control has while loading.
                            ' ReadOnly itself changes only after all items are built, at the end
                            ' of this method.
                            MapControl.ReadOnly = Me.ReadOnly

                            Dim TextContent As String = item.Content

                            MapControl.UsedToLabelCredentialInfo = item.UsedToLabelCredentialInfo
                            MapControl.TargetTemplateType = item.TargetCardTemplateType
                            MapControl.Content = TextContent

                            MapControl.ForegroundColor = item.Foreground
                            MapControl.BackgroundColor = item.Background
                            MapControl.FontSize = item.FontSize
                            MapControl.FontFamily = item.SelectedFontFamily
                            MapControl.FontStyle = item.SelectedFontStyle
                            MapControl.FontWeight = item.SelectedFontWeight
                            MapControl.Height = item.Height
                            MapControl.Width = item.Width
                            MapControl.HorizontalContentAlignment = item.HorizontalTextAlignment
                            MapControl.VerticalContentAlignment = item.VerticalTextAlignment

                            'Turn off edit mode
                            MapControl.InEditMode = False

                            ' Items are positioned with the InkCanvas attached Left and Top values
                            ' taken from the saved canvas location.
                            InkCanvas.SetLeft(MapControl, item.CanvasLocation.X)
                            InkCanvas.SetTop(MapControl, item.CanvasLocation.Y)

                            ' An origin of 0.5, 0.5 makes the saved rotation turn each item about
                            ' its own centre, so a rotated item stays centred on the same spot.
                            MapControl.RenderTransformOrigin = New Point(0.5, 0.5)
                            MapControl.RenderTransform = New RotateTransform(item.Rotation)

                            MapControl.SetValue(System.Windows.Controls.Panel.ZIndexProperty, item.ZIndex)
                            TextLayer.Children.Add(MapControl)


                            'Is optional field
                        ElseIf String.Compare(item.ContentType, "OptionalField", True) = 0 Then
                            ' Optional fields are resolved by ID from the common list first, then
                            ' from the site list.
                            Dim optF As OptionalField = ApplicationSettings.CommonOptionalFields.FirstOrDefault(Function(optFC) optFC.ID = item.OptFieldID)
                            If optF Is Nothing Then
                                optF = ApplicationSettings.SiteOptionalFields.FirstOrDefault(Function(optFS) optFS.ID = item.OptFieldID)
                            End If
                            ' An ID found in neither list drops the item from the canvas without
                            ' any message.
                            If optF Is Nothing Then
                                Continue For
                            End If
                            Dim TextContent As String

                            Dim contentControl As New ContentControl
                            contentControl.Template = MyBase.templateEditorStyles.Item("AlignmentAwareControl")
                            ' The designer shows the <<Name>> placeholder. The fill overload of
                            ' Load later replaces it with the person's value, using DataContext to
                            ' find the field.
                            TextContent = String.Format("<<{0}>>", optF.Name)

                            contentControl.Content = TextContent

                            contentControl.DataContext = optF

                            contentControl.Foreground = New SolidColorBrush(item.Foreground)
                            contentControl.Background = New SolidColorBrush(item.Background)
                            contentControl.FontSize = item.FontSize
                            contentControl.FontFamily = item.SelectedFontFamily
                            contentControl.FontStyle = item.SelectedFontStyle
                            contentControl.FontWeight = item.SelectedFontWeight
                            contentControl.Height = item.Height
                            contentControl.Width = item.Width
                            contentControl.HorizontalContentAlignment = item.HorizontalTextAlignment
                            contentControl.VerticalContentAlignment = item.VerticalTextAlignment

                            InkCanvas.SetLeft(contentControl, item.CanvasLocation.X)
                            InkCanvas.SetTop(contentControl, item.CanvasLocation.Y)

                            contentControl.RenderTransformOrigin = New Point(0.5, 0.5)
                            contentControl.RenderTransform = New RotateTransform(item.Rotation)

                            contentControl.SetValue(System.Windows.Controls.Panel.ZIndexProperty, item.ZIndex)
                            TextLayer.Children.Add(contentControl)

                            'Is CredentialInfo, PersonAttribute
                        ElseIf String.Compare(item.ContentType, "CardNumber", True) = 0 _
                        OrElse String.Compare(item.ContentType, "Description", True) = 0 _
                        OrElse String.Compare(item.ContentType, "ValidFrom", True) = 0 _
                        OrElse String.Compare(item.ContentType, "ValidTo", True) = 0 _
                        OrElse String.Compare(item.ContentType, "ArrivalTime", True) = 0 _
                        OrElse String.Compare(item.ContentType, "DepartureTime", True) = 0 _
                        OrElse String.Compare(item.ContentType, "GivenName", True) = 0 _
                        OrElse String.Compare(item.ContentType, "MiddleName", True) = 0 _
                        OrElse String.Compare(item.ContentType, "Surname", True) = 0 _
                        OrElse String.Compare(item.ContentType, "Name", True) = 0 _
                        OrElse String.Compare(item.ContentType, "PersonType", True) = 0 Then

                            ' The visible label is a resource keyed by the content type. The
                            ' second argument keeps the raw type string, which the fill overload
                            ' switches on.
                            Dim dynamicField As New CardTemplateDynamicField(String.Format("<<{0}>>", ResourceTools.GetResource(item.ContentType, Nothing)), item.ContentType)

                            Dim contentControl As New ContentControl
                            contentControl.Template = MyBase.templateEditorStyles.Item("AlignmentAwareControl")

                            contentControl.DataContext = dynamicField

                            ' Content here is the field object itself, unlike optional fields,
                            ' whose content is a plain string.
                            contentControl.Content = dynamicField

                            contentControl.Foreground = New SolidColorBrush(item.Foreground)
                            contentControl.Background = New SolidColorBrush(item.Background)
                            contentControl.FontSize = item.FontSize
                            contentControl.FontFamily = item.SelectedFontFamily
                            contentControl.FontStyle = item.SelectedFontStyle
                            contentControl.FontWeight = item.SelectedFontWeight

                            contentControl.Height = item.Height
                            contentControl.Width = item.Width

                            contentControl.HorizontalContentAlignment = item.HorizontalTextAlignment
                            contentControl.VerticalContentAlignment = item.VerticalTextAlignment

                            InkCanvas.SetLeft(contentControl, item.CanvasLocation.X)
                            InkCanvas.SetTop(contentControl, item.CanvasLocation.Y)

                            contentControl.RenderTransformOrigin = New Point(0.5, 0.5)
                            contentControl.RenderTransform = New RotateTransform(item.Rotation)

                            contentControl.SetValue(System.Windows.Controls.Panel.ZIndexProperty, item.ZIndex)
                            contentControl.UpdateLayout()
                            TextLayer.Children.Add(contentControl)


                        ElseIf (String.Compare(item.ContentType, GetType(TemplateImage).Name, True) = 0) Or String.Compare(item.ContentType, GetType(Image).Name, True) = 0 Then 'support classic and new
                            ' Images are matched by DeviceID against the template's own image
                            ' list. An item whose image is missing, or has no bytes, is skipped.
                            Dim image As ValvivioImage = Me.CardTemplate.Images.FirstOrDefault(Function(x) Object.Equals(x.ID, item.DeviceID))
                            If image IsNot Nothing AndAlso image.Image IsNot Nothing Then
                                Dim image_b = image.Image
                                Dim bi3 As New BitmapImage()
                                Using streamImg As New MemoryStream(image_b)

                                    bi3.BeginInit()
                                    bi3.StreamSource = streamImg
                                    ' OnLoad decodes the bytes at EndInit, so the stream can be
                                    ' closed. Save later checks StreamSource for a MemoryStream to
                                    ' decide whether to re-encode this picture.
                                    bi3.CacheOption = BitmapCacheOption.OnLoad
                                    bi3.EndInit()
                                End Using

                                Dim i As New TemplateImage
                                i.Stretch = Stretch.Fill
                                i.Source = bi3
                                i.Height = item.Height
                                i.Width = item.Width
                                i.Extension = image.Extension
                                InkCanvas.SetLeft(i, item.CanvasLocation.X)
                                InkCanvas.SetTop(i, item.CanvasLocation.Y)
                                i.RenderTransformOrigin = New Point(0.5, 0.5)
                                i.RenderTransform = New RotateTransform(item.Rotation)
                                i.SetValue(Canvas.ZIndexProperty, item.ZIndex)
                                BackgroundLayer.Children.Add(i)
                            End If

                        ElseIf String.Compare(item.ContentType, GetType(ValvivioBarcode).Name, True) = 0 Then
                            'Holds the barcode control to add.
                            Dim barcodeControl As BarcodeBase = Nothing

                            ' The stored BarcodeType is a Telerik type name, and each known name
                            ' creates that control. Any other name leaves barcodeControl Nothing,
                            ' and the item is dropped.
                            Select Case item.BarcodeType
                                Case GetType(RadBarcode11).Name
                                    barcodeControl = New RadBarcode11
                                Case GetType(RadBarcode128).Name
                                    barcodeControl = New RadBarcode128
                                Case GetType(RadBarcode128A).Name
                                    barcodeControl = New RadBarcode128A
                                Case GetType(RadBarcode128B).Name
                                    barcodeControl = New RadBarcode128B
                                Case GetType(RadBarcode128C).Name
                                    barcodeControl = New RadBarcode128C
                                Case GetType(RadBarcode25Interleaved).Name
                                    barcodeControl = New RadBarcode25Interleaved
                                Case GetType(RadBarcode25Standard).Name
                                    barcodeControl = New RadBarcode25Standard
                                Case GetType(RadBarcode39).Name
                                    barcodeControl = New RadBarcode39
                                Case GetType(RadBarcode39Extended).Name
                                    barcodeControl = New RadBarcode39Extended
                                Case GetType(RadBarcode93).Name
                                    barcodeControl = New RadBarcode93
                                Case GetType(RadBarcode93Extended).Name
                                    barcodeControl = New RadBarcode93Extended
                                Case GetType(RadBarcodeCodebar).Name
                                    barcodeControl = New RadBarcodeCodebar
                                Case GetType(RadBarcodeEAN13).Name
                                    barcodeControl = New RadBarcodeEAN13
                                Case GetType(RadBarcodeEAN8).Name
                                    barcodeControl = New RadBarcodeEAN8
                                Case GetType(RadBarcodeMSI).Name
                                    barcodeControl = New RadBarcodeMSI
                                Case GetType(RadBarcodePostnet).Name
                                    barcodeControl = New RadBarcodePostnet
                                Case GetType(RadBarcodeUPCA).Name
                                    barcodeControl = New RadBarcodeUPCA
                                Case GetType(RadBarcodeUPCE).Name
                                    barcodeControl = New RadBarcodeUPCE
                                Case GetType(RadBarcodeUPCSupplement2).Name
                                    barcodeControl = New RadBarcodeUPCSupplement2
                                Case GetType(RadBarcodeUPCSupplement5).Name
                                    barcodeControl = New RadBarcodeUPCSupplement5
                            End Select

                            'Make sure the barcode object should be made.
                            If Not barcodeControl Is Nothing Then

                                ' The wrapper is built from the saved site flag, field ID list and
                                ' hide-text setting. The fill overload later reads the wrapper's
                                ' SiteOptionalFields and OptionalFieldIDs.
                                Dim valvivioBarcodeContrl = New ValvivioBarcode(item.IsSiteBarcodeOptFieldIDs, item.BarcodeOptFieldIDs, barcodeControl, item.HideBarCodeText)

                                ' The aspect ratio is locked on the inner barcode. Colours are set
                                ' on both the wrapper and the inner control so the wrapper's
                                ' background and the bars agree.
                                barcodeControl.RestrictAspectRatio = True

                                valvivioBarcodeContrl.Foreground = New SolidColorBrush(item.Foreground)
                                valvivioBarcodeContrl.Background = New SolidColorBrush(item.Background)
                                barcodeControl.RenderChecksum = item.RenderChecksum
                                barcodeControl.ShowChecksum = item.ShowChecksum
                                barcodeControl.Foreground = New SolidColorBrush(item.Foreground)
                                barcodeControl.Background = New SolidColorBrush(item.Background)
                                barcodeControl.Height = item.Height
                                barcodeControl.Width = item.Width

                                ' Text starts as the saved content; the fill overload replaces it
                                ' with the person's field values.
                                barcodeControl.Text = item.Content
                                valvivioBarcodeContrl.HorizontalContentAlignment = item.HorizontalTextAlignment
                                valvivioBarcodeContrl.VerticalContentAlignment = item.VerticalTextAlignment

                                InkCanvas.SetLeft(valvivioBarcodeContrl, item.CanvasLocation.X)
                                InkCanvas.SetTop(valvivioBarcodeContrl, item.CanvasLocation.Y)

                                valvivioBarcodeContrl.RenderTransformOrigin = New Point(0.5, 0.5)
                                valvivioBarcodeContrl.RenderTransform = New RotateTransform(item.Rotation)
                                valvivioBarcodeContrl.SetValue(Canvas.ZIndexProperty, item.ZIndex)

                                valvivioBarcodeContrl.UpdateLayout()

                                BackgroundLayer.Children.Add(valvivioBarcodeContrl)

                            End If

                        ElseIf String.Compare(item.ContentType, GetType(RadBarcodePDF417).Name, True) = 0 Then

                            'Repeat step from above.
                            Dim b As New RadBarcodePDF417
                            ' PDF417 is added bare, without the wrapper. Its Text is set from the
                            ' saved content, which the fill overload splits as flag~ids.
                            b.Foreground = New SolidColorBrush(item.Foreground)
                            b.Background = New SolidColorBrush(item.Background)
                            b.Height = item.Height
                            b.Width = item.Width
                            b.Text = item.Content
                            b.EncodingMode = CType(2, PDF417ClassLibrary.EncodingMode)
                            b.HorizontalContentAlignment = item.HorizontalTextAlignment
                            b.VerticalContentAlignment = item.VerticalTextAlignment

                            InkCanvas.SetLeft(b, item.CanvasLocation.X)
                            InkCanvas.SetTop(b, item.CanvasLocation.Y)

                            b.RenderTransformOrigin = New Point(0.5, 0.5)
                            b.RenderTransform = New RotateTransform(item.Rotation)
                            b.SetValue(Canvas.ZIndexProperty, item.ZIndex)

                            b.UpdateLayout()

                            BackgroundLayer.Children.Add(b)

                        ElseIf String.Compare(item.ContentType, GetType(RadBarcodeQR).Name, True) = 0 Then

                            'Repeat step from above
                            Dim b As New RadBarcodeQR
                            b.Foreground = New SolidColorBrush(item.Foreground)
                            b.Background = New SolidColorBrush(item.Background)
                            b.Mode = CType(2, QRClassLibrary.Modes.CodeMode)
                            ' QR codes also restore their saved version; as with PDF417, Text
                            ' carries the flag~ids string.
                            b.Version = item.BarcodeVersion
                            b.Text = item.Content

                            b.Height = item.Height
                            b.Width = item.Width
                            b.HorizontalContentAlignment = item.HorizontalTextAlignment
                            b.VerticalContentAlignment = item.VerticalTextAlignment

                            InkCanvas.SetLeft(b, item.CanvasLocation.X)
                            InkCanvas.SetTop(b, item.CanvasLocation.Y)

                            b.RenderTransformOrigin = New Point(0.5, 0.5)
                            b.RenderTransform = New RotateTransform(item.Rotation)
                            b.SetValue(Canvas.ZIndexProperty, item.ZIndex)

                            b.UpdateLayout()

                            BackgroundLayer.Children.Add(b)

                        ElseIf item.Content IsNot Nothing Then
                            'These will be shapes.

                            Dim shapeTextReader As New StringReader(item.Content)
                            Dim shapeReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(shapeTextReader)
                            ' Any remaining item with content is parsed as standalone XAML and
                            ' must yield a FrameworkElement, or the cast throws. Only its Z order
                            ' is re-applied here.
                            Dim shape As FrameworkElement = CType(System.Windows.Markup.XamlReader.Load(shapeReader), FrameworkElement)
                            shape.SetValue(Canvas.ZIndexProperty, item.ZIndex)
                            BackgroundLayer.Children.Add(shape)
                        End If
                    Next

                Else

                    ' No deserialized contents means a blank card of type None.
                    _cardTemplateType = Enums.CardTemplateType.None

                End If

                ' The background picture lives on the entity, not in the serialized contents, so
                ' it is restored even when deserialization failed.
                Dim backgroundImage As ValvivioImage = _cardTemplate.BackgroundImage

                If backgroundImage IsNot Nothing Then
                    ' TemplateBackground and its extension are kept for Save, which turns them
                    ' back into the entity's BackgroundImage.
                    TemplateBackground = backgroundImage.Image
                    TemplateBackgroundExtension = backgroundImage.Extension

                    'Set the templates background
                    If Me.ReadOnly Then

                        ' Still have to decode the image to stop whiteouts/flickers
                        Dim b As BitmapImage = New BitmapImage()
                        ' Only the read-only view paints the picture onto Root here. Decoding it
                        ' up front with OnLoad gives the brush finished pixels as soon as it is
                        ' assigned.
                        Using stream As MemoryStream = New MemoryStream(backgroundImage.Image)
                            b.BeginInit()
                            b.StreamSource = stream
                            b.CacheOption = BitmapCacheOption.OnLoad
                            b.EndInit()
                        End Using

                        Dim imageBrush As New ImageBrush()
                        imageBrush.ImageSource = b
                        Root.Background = imageBrush

                    End If
                Else
                    ' With no picture, the extension is cleared. The saved colour is used when it
                    ' differs from the default Color value; otherwise the background is white.
                    TemplateBackgroundExtension = Nothing
                    If Not template Is Nothing AndAlso Not template.BackgroundColor = Nothing Then
                        Root.Background = New SolidColorBrush(template.BackgroundColor)
                    Else
                        Root.Background = Brushes.White

                    End If
                End If

                ' Both layers are laid out before the change handler is attached and the zoom is
                ' restored.
                TextLayer.UpdateLayout()
                BackgroundLayer.UpdateLayout()

                'Successfully loaded the contents into the canvases.  Put a PCH on the Template so that the StateWatcher can track changes
                If Not _cardTemplate Is Nothing Then

                    ' From here on, a Contents change arriving from outside while there are no
                    ' undoable edits reaches TemplatePropertyChanged and triggers an automatic
                    ' reload.
                    AddHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged

                End If


                '' Enable zooming
                SetCardSizeConstraints()
                ' SetCardSizeConstraints forces Zoom to 1, so the zoom captured at the start of
                ' Load is put back afterwards, and the user's zoom survives a reload.
                Zoom = _previousZoom
                ' Load always leaves the control editable; the fill and preview overloads lock it
                ' again after calling this.
                Me.ReadOnly = False
                ZoomEnabled = True
                ZoomControls.Visibility = Visibility.Visible
            End If

            ' Runs even when no template was loaded, so the view model and the collapsed
            ' visibility reflect an empty designer.
            VM.Template = Me
            RaisePropertyChanged(CardTemplateTypePropertyChangedEventArgs)
            RaisePropertyChanged(CardTemplateVisibilityPropertyChangedEventArgs)
        End If

    End Sub
    ''' <summary>
    ''' Preview variant: Load restores the previous zoom, and zoomLevel then replaces it.
    ''' </summary>
    Friend Overloads Sub Load(valvivioCardTemplate As Template, isPreview As Boolean, zoomLevel As Double)
        Load(valvivioCardTemplate)
        Zoom = zoomLevel

        ' A preview locks editing and hides the zoom controls. A non-preview load keeps the
        ' editable state Load set, but at the given zoom.
        If isPreview Then
            Me.ReadOnly = True
            ZoomEnabled = False
            ZoomControls.Visibility = Visibility.Hidden
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Serializes and saves the current template.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Save() As Boolean

        'default return value
        Dim returnValue As Boolean = False

        ' Save needs a database connection and the Edit-CardTemplates role. Each failed check
        ' shows a message and returns False.
        If DatabaseState.CanConnect Then

            ' Thread.CurrentPrincipal is expected to be a ValvivioPrincipal for the role check.
            If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-CardTemplates") Then


                'Clear the selection before it gets saved.
                ClearSelection()

                'This is a precautionary reference nullifier in case code is inserted badly.
                If Not _cardTemplate Is Nothing Then

                    'Disable tracking.
                    stateWatcher.Clear()

                    'Unsubscribe from the template changes.
                    RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged

                    '' Still treat it as valid to serialize even if there aren't enough entries

                    If Not _cardTemplate.Images Is Nothing Then
                        ' The entity's images and background image are cleared and then rebuilt
                        ' from what is on the canvas, so an image no longer placed on the card is
                        ' dropped from the entity.
                        _cardTemplate.Images.Clear()
                    End If

                    _cardTemplate.BackgroundImage = Nothing

                    'New serializable container.
                    Dim newTemplate As New SerializableTemplate()
                    ' Unit and type go into the serialized contents. The type is also copied to
                    ' the entity's own property.
                    newTemplate.Unit = Unit
                    newTemplate.CardTemplateType = CardTemplateType

                    _cardTemplate.CardTemplateType = Me.CardTemplateType

                    'Create a color varialble to store the backgruond.
                    Dim backgroundColor As SolidColorBrush = Nothing

                    'If the templates background is a solid color then store it in the new file, if not then discard it since an image is set.
                    If Root.Background.GetType Is GetType(SolidColorBrush) Then
                        ' Only a solid brush is stored as a colour. Any other brush leaves
                        ' BackgroundColor unset; a picture is saved separately from
                        ' TemplateBackground.
                        backgroundColor = CType(Root.Background, SolidColorBrush)
                    End If

                    ' Elements saved as map items are lifted out of BackgroundLayer before the
                    ' layer is written as XAML, so they are not stored twice. They are put back
                    ' afterwards.
                    Dim RemoveAfterUpdate As New List(Of FrameworkElement)

                    'Deal with images first. Only update them if they were modified
                    Dim bgImg As TemplateImage
                    Dim imgSource As BitmapImage
                    Dim maxSize As Integer

                    ' Each kind of special child on the background layer becomes a map item.
                    ' Shapes stay in the layer and are stored through its XAML.
                    For Each child In BackgroundLayer.Children

                        ' Person photo placeholders are saved as items describing their position
                        ' and size.
                        If TypeOf child Is PersonImage Then
                            Dim p As PersonImage = CType(child, PersonImage)
                            newTemplate.MapItems.Add(New TemplateItem(p))
                            RemoveAfterUpdate.Add(p)

                        ElseIf TypeOf child Is TemplateImage Then
                            bgImg = CType(child, TemplateImage)
                            imgSource = TryCast(bgImg.Source, BitmapImage)

                            ' A picture still backed by a FileStream is re-read from that file's
                            ' path and stored as new image bytes.
                            If Not imgSource Is Nothing AndAlso Not imgSource.StreamSource Is Nothing AndAlso imgSource.StreamSource.GetType Is GetType(FileStream) Then
                                Using fS2 As New FileStream(DirectCast(imgSource.StreamSource, FileStream).Name, FileMode.Open, FileAccess.Read, FileShare.Read)
                                    ' The array is sized from the file length, and Dim x(n - 1)
                                    ' holds n bytes: a file of 2048 bytes gives indices 0 to 2047.
                                    Dim fBytes2(fS2.Length - 1) As Byte
                                    fS2.Read(fBytes2, 0, fS2.Length)
                                    Dim KsImage As ValvivioImage = New ValvivioImage(Me, fBytes2, Enums.ImageType.Background, bgImg.Extension)

                                    'Add the new background image.
                                    _cardTemplate.Images.Add(KsImage)

                                    ' instantiate and add to template
                                    Dim tmp As New TemplateItem(child, KsImage.ID)
                                    newTemplate.MapItems.Add(tmp)
                                End Using
                            ElseIf Not imgSource Is Nothing AndAlso Not imgSource.StreamSource Is Nothing AndAlso imgSource.StreamSource.GetType Is GetType(MemoryStream) Then

                                ' A picture decoded from bytes, as Load builds them, is re-encoded
                                ' from its decoded frame in the format that matches its extension.
                                Using ms2 As New MemoryStream()

                                    Dim encoder As BitmapEncoder

                                    Select Case bgImg.Extension
                                        Case Enums.ImageExtension.bmp
                                            encoder = New BmpBitmapEncoder
                                        Case Enums.ImageExtension.gif
                                            encoder = New GifBitmapEncoder
                                        Case Enums.ImageExtension.jfi, Enums.ImageExtension.jfif, Enums.ImageExtension.jif, Enums.ImageExtension.jpe, Enums.ImageExtension.jpeg, Enums.ImageExtension.jpg
                                            encoder = New JpegBitmapEncoder
                                        Case Enums.ImageExtension.png
                                            encoder = New PngBitmapEncoder
                                        Case Enums.ImageExtension.tif, Enums.ImageExtension.tiff
                                            encoder = New TiffBitmapEncoder
                                        ' Any extension not listed falls back to the BMP encoder.
                                        Case Else
                                            encoder = New BmpBitmapEncoder
                                    End Select


                                    ' The encoder works from the decoded bitmap through
                                    ' BitmapFrame.Create, not from the stream.
                                    encoder.Frames.Add(BitmapFrame.Create(imgSource))
                                    encoder.Save(ms2)

                                    ' Images.Create builds the image and attaches it in one call.
                                    ' The FileStream path above constructs the image and adds it
                                    ' to Images explicitly.
                                    Dim KsImage As ValvivioImage = _cardTemplate.Images.Create(ms2.ToArray, Enums.ImageType.Background, bgImg.Extension)

                                    'Set this new image as the background.
                                    newTemplate.MapItems.Add(New TemplateItem(child, KsImage.ID))
                                End Using

                            End If

                            ' Every template image is lifted out of the layer here, so it reaches
                            ' the saved contents only as a map item.
                            RemoveAfterUpdate.Add(bgImg)

                        ElseIf TypeOf child Is ValvivioBarcode OrElse TypeOf child Is BarcodeBase OrElse TypeOf child Is RadBarcodePDF417 Then

                            ' Wrapped barcodes, bare Telerik barcodes and PDF417 codes each become
                            ' one map item built by TemplateItem from the element.
                            RemoveAfterUpdate.Add(CType(child, FrameworkElement))
                            newTemplate.MapItems.Add(New TemplateItem(CType(child, FrameworkElement)))


                        ElseIf TypeOf child Is RadBarcodeQR Then

                            RemoveAfterUpdate.Add(CType(child, FrameworkElement))
                            ' QR codes are saved the same way, as one item each.
                            newTemplate.MapItems.Add(New TemplateItem(CType(child, FrameworkElement)))

                        End If
                    Next

                    'Remove items
                    For Each c As FrameworkElement In RemoveAfterUpdate
                        ' Removal happens after the loop because the children collection cannot
                        ' change while it is being enumerated. The XamlWriter call that follows
                        ' then writes only what stayed in the layer.
                        BackgroundLayer.Children.Remove(c)
                    Next

                    'Background Components
                    Dim backgroundString As String = XamlWriter.Save(BackgroundLayer)

                    'Serialize the entire template components.
                    Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(SerializableTemplate))

                    'Store them

                    If Not TemplateBackground Is Nothing Then
                        'Set the template backgroud image.
                        _cardTemplate.BackgroundImage = New ValvivioImage(_cardTemplate, TemplateBackground, Enums.ImageType.Background, TemplateBackgroundExtension.Value)
                    End If

                    ' BackgroundColor stays at its default when the background was not a solid
                    ' colour, and Load then paints white unless a picture exists.
                    If Not backgroundColor Is Nothing Then
                        newTemplate.BackgroundColor = backgroundColor.Color
                    End If

                    ' An unnamed template gets the localized prefix plus the next number: with
                    ' three global templates already listed, the new one is named the prefix
                    ' followed by 4.
                    If String.IsNullOrEmpty(_cardTemplate.Name) Then
                        _cardTemplate.Name = String.Format("{0} {1}", ResourceTools.GetResource("GlobalCardTemplate", Nothing), ApplicationSettings.GlobalCardTemplates.Count + 1)
                    End If


                    ' Every text-layer child, fields and labels alike, becomes a map item. The
                    ' text layer is not part of the background XAML.
                    For Each child In TextLayer.Children

                        newTemplate.MapItems.Add(New TemplateItem(child))

                    Next

                    ' The background XAML was captured before the lifted elements go back, so it
                    ' holds only the elements that stayed in the layer.
                    newTemplate.SerializedBackground = backgroundString

                    ' The whole SerializableTemplate becomes the entity's Contents bytes, the same
                    ' bytes Load deserializes.
                    Using stream As New MemoryStream()

                        xs.Serialize(stream, newTemplate)
                        _cardTemplate.Contents = stream.ToArray()

                    End Using

                    ' A new template is added to the global list before the database save is
                    ' attempted.
                    If Not ApplicationSettings.GlobalCardTemplates.Contains(_cardTemplate) Then
                        ApplicationSettings.GlobalCardTemplates.Add(_cardTemplate)
                    End If


                    'Re add the images
                    For Each child In RemoveAfterUpdate

                        ' The lifted elements return to the canvas before the database call, so
                        ' the designer looks the same whether the save succeeds or fails.
                        BackgroundLayer.Children.Add(child)

                    Next

                    ' Only a completed entity save sets success. Each caught failure leaves
                    ' returnValue False, except the concurrency path, whose retry supplies its own
                    ' result.
                    Try

                        'Attempt the save
                        _cardTemplate.Save()

                        'Set successful save
                        returnValue = True

                    Catch ex As SecurityException

                        '' If the user doesn't have permission here then let them know and just refresh everything

                        Dim errorCaption As String = ResourceTools.GetResource("CardTemplate", Nothing)
                        ' The no-permission message is formatted with the localized caption as its
                        ' argument.
                        Dim errorString As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit", Nothing), errorCaption)

                        MessageBox.Show(errorString, errorCaption, MessageBoxButton.OK, MessageBoxImage.Error)

                    Catch ex As ValvivioConcurrencyException

                        Dim errorCaption As String = ResourceTools.GetResource("ConcurrencyExceptionTitle", Nothing)
                        Dim errorString As String = ResourceTools.GetResource("ConcurrencyExceptionMessage", Nothing)

                        'Notify the user of what is happening.
                        Dim messageBoxResult As MessageBoxResult = MessageBox.Show(errorString, errorCaption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                        ' No discards the local edits: the entity is refreshed and the view
                        ' rebuilt from it. Load re-subscribes, so the handler is removed again
                        ' here because the failure branch after the Try subscribes once more. Yes
                        ' refreshes and then calls Save again recursively, and each further
                        ' conflict asks again.
                        If (messageBoxResult = Windows.MessageBoxResult.No) Then
                            'disregard changes

                            'Refresh the current card template.
                            _cardTemplate.Refresh(False)

                            'Load the refreshed template
                            Load(_cardTemplate)

                            'The subscription is restored once below.
                            RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged

                        Else
                            'if concurrency was forced refresh and reapply the changes

                            'Refresh the current card template and override changes.
                            _cardTemplate.Refresh(True)

                            'Attempt again
                            returnValue = Save()
                        End If

                    Catch ex As ValvivioDatabaseConnectionLostException

                        'Notify the user that the save failed.
                        MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail", Nothing), ResourceTools.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                    Catch ex As Exception

                        'Ask them to try again.
                        Dim errorString As String = ResourceTools.GetResource("SaveError", Nothing)

                        'Log the innermost exception.
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))

                        'Show the user a templated error message.
                        MessageBox.Show(errorString, ResourceTools.GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                        'Reject the entity changes.
                        Try
                            ' Rejecting runs in its own Try, so a failure there is only logged and
                            ' does not replace the save error already shown.
                            _cardTemplate.RejectChanges()
                        Catch ex2 As Exception
                            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Reject Card Template Changes Error", Environment.NewLine, ex2.ToString, ex2.StackTrace))
                        End Try


                    End Try

                    ' Success reloads the saved template, which also re-attaches the change
                    ' handler. Failure leaves the canvas as it is and only re-subscribes.
                    If returnValue Then

                        'Always reload the template.
                        Load(_cardTemplate)

                    Else

                        'Resubscribe from the template changes.
                        AddHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged

                    End If
                Else
                    ' With no template there is nothing to lose, so True is returned after the
                    ' message, letting ConfirmExit and Load continue.
                    returnValue = True
                    Dim errorString As String = ResourceTools.GetResource("TemplateMissing", Nothing)

                    'Show the user a templated error message.
                    MessageBox.Show(errorString, ResourceTools.GetResource("CardTemplate", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                End If
            Else

                ' Without the role a permission message is shown and False is returned, so a Load
                ' that called Save keeps the current template.
                Dim errorCaption As String = ResourceTools.GetResource("CardTemplate", Nothing)
                Dim errorString As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit", Nothing), errorCaption)

                MessageBox.Show(errorString, errorCaption, MessageBoxButton.OK, MessageBoxImage.Error)

            End If

        Else

            'Ask them to try again.
            Dim errorString As String = ResourceTools.GetResource("DatabaseConnectionSaveFail", Nothing)

            'Show the user a templated error message.
            MessageBox.Show(errorString, ResourceTools.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        End If

        ' True only after a completed entity save, a successful concurrency retry, or when no
        ' template was loaded.
        Return returnValue

    End Function

    ''' <summary>
    ''' Asks the user to dicided what to do with unsaved data
    ''' </summary>
    ''' <returns>True when safe to exit, False when Cancel was selected.</returns>
    ''' <remarks></remarks>
    Public Function ConfirmExit() As Boolean
        ' Defaults to True, so leaving is allowed with no template or with nothing changed.
        Dim proceedPageChange As Boolean
        proceedPageChange = True
        If Not _cardTemplate Is Nothing Then

            'Clear the selection before it is saved.
            ClearSelection()

            ' Same test as ChangesWereMade: undoable edits or a never-saved template.
            If stateWatcher.CanUndo OrElse _cardTemplate.IsNew Then
                Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion", Nothing), ResourceTools.GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                    Case MessageBoxResult.Yes
                        ' The undo history is cleared before saving, and the page change goes
                        ' ahead only if Save returns True.
                        Using New WaitCursor
                            stateWatcher.Clear()
                            proceedPageChange = Save()
                        End Using

                    ' No rejects the entity changes; a never-saved template is discarded and the
                    ' field set to Nothing by RejectChanges. proceedPageChange stays True.
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            RejectChanges()
                        End Using

                    ' Cancel, or closing the box, keeps the user on the page.
                    Case Else
                        proceedPageChange = False
                End Select
            Else

                'Disable tracking.
                stateWatcher.Clear()

            End If
        End If

        Return proceedPageChange
    End Function

    ''' <summary>
    ''' Manually refreshes the template
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh()

        '' If there are trackable changes then confirm
        Dim proceed As Boolean = True
        ' Only undoable edits trigger the prompt; a new, unsaved template refreshes without
        ' asking.
        If stateWatcher.CanUndo Then
            Select Case MessageBox.Show(ResourceTools.GetResource("RefreshOverwriteConfirm", Nothing), ResourceTools.GetResource("RefreshWarning", Nothing), MessageBoxButton.YesNoCancel)
                Case MessageBoxResult.Yes
                    proceed = True
                    stateWatcher.Clear()
                ' No and Cancel both abandon the refresh and keep the edits together with their
                ' history.
                Case MessageBoxResult.No
                    proceed = False
                Case MessageBoxResult.Cancel
                    proceed = False
            End Select
        End If

        If proceed Then

            ' The global list is refreshed before the template itself, and the view is then
            ' rebuilt. Load receives the same instance, so it does not prompt again.
            If Not CardTemplate Is Nothing Then

                'Refresh the current card template.
                ApplicationSettings.GlobalCardTemplates.Refresh(True)

                'Refresh the template.
                CardTemplate.Refresh(False)

                'Reload the template.
                Load(CardTemplate)

            End If

        End If

    End Sub

#Region "Canvas Saving"

    ''' <summary>
    ''' Indicates whether or not changes were tracked by the states tracker
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ChangesWereMade() As Boolean
        Get
            ' False with no template. Otherwise true for any undoable edit, or for a template that
            ' has never been saved.
            ChangesWereMade = (Not _cardTemplate Is Nothing AndAlso (stateWatcher.CanUndo OrElse _cardTemplate.IsNew))
        End Get
    End Property

    ''' <summary>
    ''' Publicly exposed method for rejecting changes 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges()
        ' Requires a loaded template, since IsNew is read without a check.
        stateWatcher.Clear()
        ' A never-saved template is dropped entirely: unsubscribed, rejected, and the field
        ' cleared. The canvases are not cleared here and no notification is raised, so a caller
        ' must reload if it needs the empty view.
        If _cardTemplate.IsNew Then
            RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
            _cardTemplate.RejectChanges()
            _cardTemplate = Nothing
        Else
            ' An existing template only has its entity changes rejected. The handler stays
            ' attached and the canvas is not rebuilt here.
            _cardTemplate.RejectChanges()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' The zoom of the template is too low when user initially selects the template in the template editor. So, we zoom it a bit.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Root_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Root.Loaded

        ' 1.4 matches the initial _previousZoom; read-only views start at natural size.
        If Not Me.ReadOnly Then
            Zoom = 1.4
        Else
            Zoom = 1
        End If

    End Sub

    ''' <summary>
    ''' Overloads hides the base version for calls made through this type, so the ClearTemplate call
    ''' in Load also resets the root scale transform to 1 on both axes.
    ''' </summary>
    Protected Overloads Sub ClearTemplate()
        MyBase.ClearTemplate()

        CardTemplateRootScaleTransform.ScaleX = 1
        CardTemplateRootScaleTransform.ScaleY = 1

    End Sub

    ''' <summary>
    ''' Occurs when the mouse is pushed down on the template. Virtual.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shadows Sub CardTemplate_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        ' In editable mode the current mode decides what a press creates at the pointer. In
        ' read-only mode every press starts a drag, which MouseMove turns into panning.
        If Not Me.ReadOnly Then
            Select Case Mode
                Case EditorMode.SquarePlacement
                    ' Shapes start at the click point with whatever size SetShapeAttributes gives
                    ' them. As _itemBeingResized they can be grown by ResizeCurrentItem during the
                    ' drag, and MouseLeftButtonUp decides whether to keep them.
                    Dim newSquare As New Rectangle

                    InkCanvas.SetLeft(newSquare, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(newSquare, e.GetPosition(CurrentInkCanvas).Y)
                    SetShapeAttributes(newSquare)

                    _itemBeingResized = newSquare
                    CurrentInkCanvas.Children.Add(newSquare)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                Case EditorMode.CirclePlacement
                    Dim newCircle As New Ellipse

                    InkCanvas.SetLeft(newCircle, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(newCircle, e.GetPosition(CurrentInkCanvas).Y)
                    SetShapeAttributes(newCircle)

                    _itemBeingResized = newCircle
                    CurrentInkCanvas.Children.Add(newCircle)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                Case EditorMode.TrianglePlacement
                    Dim triangle As New PointCollection
                    ' The points lie in a 0 to 1 box, bottom right, top middle, then bottom left,
                    ' which gives an upright triangle.
                    triangle.Add(New Point(1, 1))
                    triangle.Add(New Point(0.5, 0.0))
                    triangle.Add(New Point(0, 1))

                    Dim newTriangle As New Polygon
                    newTriangle.Points = triangle

                    InkCanvas.SetLeft(newTriangle, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(newTriangle, e.GetPosition(CurrentInkCanvas).Y)
                    SetShapeAttributes(newTriangle)

                    _itemBeingResized = newTriangle
                    CurrentInkCanvas.Children.Add(newTriangle)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                Case EditorMode.LineMode
                    Dim curvePoints As New StylusPointCollection
                    ' A straight line starts as a stroke with a single point at the press
                    ' position.
                    Dim pt As Point = e.GetPosition(CurrentInkCanvas)
                    If Not SnapToGrid Then
                        curvePoints.Add(New StylusPoint(pt.X, pt.Y))
                    Else
                        ' Snapping rounds each coordinate to the nearest grid multiple. Example
                        ' with an interval of 10: 23 becomes 20 and 27 becomes 30. Math.Round
                        ' rounds midpoints to even by default, so 25 gives 20 and 35 gives 40.
                        Dim nX As Double = Math.Round(pt.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                        Dim nY As Double = Math.Round(pt.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                        curvePoints.Add(New StylusPoint(nX, nY))
                    End If

                    st = New System.Windows.Ink.Stroke(curvePoints)

                    ' The stroke gets a clone of the canvas's default drawing attributes, so
                    ' setting its colour leaves the canvas default untouched.
                    st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone()
                    st.DrawingAttributes.Color = Color1
                    CurrentInkCanvas.Strokes.Add(st)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()


                Case EditorMode.ContinuousLine

                    ' A continuous line starts a new stroke only when none is held in st; later
                    ' presses reuse the existing stroke.
                    If st Is Nothing Then

                        Dim curvePoints As New StylusPointCollection
                        Dim pt As Point = e.GetPosition(CurrentInkCanvas)
                        If Not SnapToGrid Then
                            curvePoints.Add(New StylusPoint(pt.X, pt.Y))
                        Else
                            Dim nX As Double = Math.Round(pt.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                            Dim nY As Double = Math.Round(pt.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                            curvePoints.Add(New StylusPoint(nX, nY))
                        End If

                        st = New System.Windows.Ink.Stroke(curvePoints)

                        st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone()
                        st.DrawingAttributes.Color = Color1
                        CurrentInkCanvas.Strokes.Add(st)
                    End If

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                Case EditorMode.LabelPlacement

                    ' New labels start editable and in edit mode, unlike labels rebuilt by Load,
                    ' which have edit mode turned off.
                    Dim newLabel As New MapLabel
                    newLabel.ReadOnly = False
                    newLabel.InEditMode = True

                    InkCanvas.SetLeft(newLabel, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(newLabel, e.GetPosition(CurrentInkCanvas).Y)

                    newLabel.ForegroundColor = Color1
                    newLabel.BackgroundColor = Color2

                    newLabel.FontSize = SelectedFontSize
                    newLabel.FontFamily = SelectedFontFamily
                    newLabel.FontStyle = SelectedFontStyle
                    newLabel.FontWeight = SelectedFontWeight

                    _itemBeingResized = newLabel
                    CurrentInkCanvas.Children.Add(newLabel)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                Case EditorMode.BarCodePlacement

                    ' The barcode kind is not chosen yet. A placeholder rectangle marks the area,
                    ' and MouseLeftButtonUp opens the barcode dialog and swaps the rectangle for
                    ' the real control.
                    Dim newRectangle As New Rectangle
                    SetShapeAttributes(newRectangle)
                    newRectangle.RenderTransformOrigin = New Point(0.5, 0.5)

                    InkCanvas.SetLeft(newRectangle, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(newRectangle, e.GetPosition(CurrentInkCanvas).Y)

                    newRectangle.Fill = New SolidColorBrush(Color2)
                    newRectangle.Stroke = New SolidColorBrush(Color1)
                    newRectangle.StrokeThickness = LineThickness

                    _itemBeingResized = newRectangle

                    CurrentInkCanvas.Children.Add(newRectangle)

                    ' Give visual feedback to the user in case the items height and width is less than the minimum size
                    BeginDrag()

                ' DevicePlacement, and any mode without a case, creates nothing on a press.
                Case EditorMode.DevicePlacement

                Case Else
            End Select
        Else
            ' A read-only press starts a drag that is used only for panning.
            BeginDrag()
        End If
    End Sub

    Private Sub CardTemplate_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseMove

        ' Acts only while a drag is active and the left button is still held.
        If _draggingMode And e.MouseDevice.LeftButton = MouseButtonState.Pressed Then
            If Not Me.ReadOnly Then
                ResizeCurrentItem()
            Else
                ' Panning happens only when the card is zoomed past 1 on both axes; at scale 1 or
                ' below, the move is ignored.
                If CardTemplateRootScaleTransform.ScaleX > 1 And CardTemplateRootScaleTransform.ScaleY > 1 Then

                    Dim previous As Point = _mouseStart
                    Dim current As Point = Mouse.GetPosition(CurrentInkCanvas)
                    ' The offsets move against the pointer. A start of (100, 100) and a current
                    ' position of (110, 95) give a diff of (10, -5), so the horizontal offset
                    ' drops by 10 and the vertical offset rises by 5.
                    Dim diff As Vector = Point.Subtract(current, previous)

                    Dim newHOffset As Double = CardTemplateScrollViewer.HorizontalOffset - diff.X
                    Dim newVOffset As Double = CardTemplateScrollViewer.VerticalOffset - diff.Y

                    CardTemplateScrollViewer.ScrollToHorizontalOffset(newHOffset)
                    CardTemplateScrollViewer.ScrollToVerticalOffset(newVOffset)

                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Occurs when the mouse is released from the template. Virtual.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shadows Sub CardTemplate_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        ' Any release ends the drag, whether editable or not.
        _draggingMode = False
        If Not Me.ReadOnly Then
            Select Case Mode

                ' Placement modes share the keep-or-discard logic: an item larger than 2 in both
                ' height and width is kept.
                Case EditorMode.SquarePlacement, EditorMode.CirclePlacement, EditorMode.TrianglePlacement, EditorMode.LabelPlacement, EditorMode.MapLinkPlacement, EditorMode.PersonPhotoPlacement, EditorMode.BarCodePlacement

                    ' The comparison is strict, so 3 by 3 is kept and 2 by 50 is discarded. A
                    ' plain click without a drag therefore leaves nothing behind.
                    If _itemBeingResized IsNot Nothing AndAlso (_itemBeingResized.Height > 2 And _itemBeingResized.Width > 2) Then

                        ' Barcodes are configured in a modal dialog seeded with the placeholder's
                        ' size and the current unit. The flag passed to the view model is True for
                        ' Side1 and Side2 templates.
                        If Mode = EditorMode.BarCodePlacement Then

                            ' Get the barcode type and size from the user from a pop up window
                            Dim bvm As New BarcodeOptionsViewModel(Me.CardTemplateType = Enums.CardTemplateType.Side1 Or Me.CardTemplateType = Enums.CardTemplateType.Side2)
                            bvm.WPFHeight = _itemBeingResized.Height
                            bvm.WPFWidth = _itemBeingResized.Width
                            bvm.Unit = Me.Unit

                            Dim BOD As New ValvivioDialogWindow
                            BOD.Title = ResourceTools.GetResource("BarcodeSetup", Nothing)
                            BOD.DataContext = bvm
                            BOD.Style = templateEditorStyles.Item("barcodeSetupStyle")
                            ' ShowDialog blocks until the dialog closes, after which WasCancelled
                            ' decides whether anything is added.
                            BOD.ShowDialog()

                            If Not bvm.WasCancelled Then

                                ' The view model can return three kinds of control. A linear
                                ' barcode takes precedence, then QR, then PDF417, and one of them
                                ' must be set.
                                Dim Bar As Control = bvm.Barcode

                                If Bar Is Nothing Then
                                    Bar = bvm.BarcodeQR
                                    If Bar Is Nothing Then
                                        Bar = bvm.BarcodePDF417
                                    End If
                                End If

                                ' The control takes its final size from the dialog, which may
                                ' differ from the dragged size, and is placed at the placeholder's
                                ' top-left corner.
                                Bar.Height = bvm.WPFHeight
                                Bar.Width = bvm.WPFWidth
                                Bar.Foreground = Brushes.Black
                                Bar.Background = Brushes.White

                                InkCanvas.SetLeft(Bar, InkCanvas.GetLeft(_itemBeingResized))
                                InkCanvas.SetTop(Bar, InkCanvas.GetTop(_itemBeingResized))
                                CurrentInkCanvas.Children.Add(Bar)
                                Bar.UpdateLayout()

                                'Set any prereq settings.

                                If TypeOf Bar Is ValvivioBarcode Then

                                    ' Only wrapped linear barcodes get checksum settings and a
                                    ' locked aspect ratio.
                                    CType(Bar, ValvivioBarcode).Barcode.RenderChecksum = True
                                    CType(Bar, ValvivioBarcode).Barcode.ShowChecksum = bvm.ShowChecksum
                                    CType(Bar, ValvivioBarcode).Barcode.RenderChecksum = bvm.IncludeChecksum

                                    CType(Bar, ValvivioBarcode).Barcode.RestrictAspectRatio = True
                                    CType(Bar, ValvivioBarcode).Barcode.Foreground = Brushes.Black
                                    CType(Bar, ValvivioBarcode).Barcode.Background = Brushes.White
                                    CType(Bar, ValvivioBarcode).Barcode.UpdateLayout()

                                End If

                                ' The new barcode gets its own Created entry. The placeholder
                                ' never gets one, because _itemBeingResized is cleared before the
                                ' shared record step below.
                                SelectElement(Bar)
                                stateWatcher.Add(Bar, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

                            End If

                            'Remove the placeholder rectangle.
                            CurrentInkCanvas.Children.Remove(_itemBeingResized)
                            _itemBeingResized = Nothing

                        Else

                            ' Make it permanent
                            InkCanvas.SetLeft(_itemBeingResized, InkCanvas.GetLeft(_itemBeingResized))
                            InkCanvas.SetTop(_itemBeingResized, InkCanvas.GetTop(_itemBeingResized))

                            SelectElement(_itemBeingResized)
                        End If

                    ElseIf Mode = EditorMode.PersonPhotoPlacement Then
                        ' Person photo placement creates its control on release, at the release
                        ' point, showing a bundled default picture.
                        Dim PersonImageControl As New PersonImage
                        Dim DefaultBitmap As New BitmapImage(New Uri("/Aurora;component/Resources/Images/DefaultPersonImage.png", UriKind.RelativeOrAbsolute))
                        PersonImageControl.Source = DefaultBitmap
                        PersonImageControl.Stretch = Stretch.Fill
                        CurrentInkCanvas.Children.Add(PersonImageControl)

                        InkCanvas.SetLeft(PersonImageControl, e.GetPosition(CurrentInkCanvas).X)

                        InkCanvas.SetTop(PersonImageControl, e.GetPosition(CurrentInkCanvas).Y)
                        PersonImageControl.UpdateLayout()

                        ' ResizeImageControl sizes the photo relative to Root, and it runs after
                        ' the control is on the canvas and laid out.
                        PersonImage.ResizeImageControl(PersonImageControl, Root)
                        PersonImageControl.UpdateLayout()

                        SelectElement(PersonImageControl)
                        stateWatcher.Add(PersonImageControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

                        ' Cleared so the shared record step below does not add a second Created
                        ' entry.
                        _itemBeingResized = Nothing
                    Else

                        ' Too small, or nothing was created: any placeholder is removed and
                        ' nothing is recorded.
                        If _itemBeingResized IsNot Nothing Then
                            CurrentInkCanvas.Children.Remove(_itemBeingResized)
                        End If
                        _itemBeingResized = Nothing

                    End If

                    ' Only kept shapes and labels reach this point with _itemBeingResized still
                    ' set, and each gets exactly one Created entry for undo.
                    If _itemBeingResized IsNot Nothing Then
                        'Add the changes to the state object container.
                        stateWatcher.Add(_itemBeingResized, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)
                    End If
                    _itemBeingResized = Nothing


                Case EditorMode.LineMode
                    ' A straight line resets the continuous-line count to 1 and records its
                    ' stroke.
                    _continuousLineCount = 1

                    'Add the changes to the state object container.
                    stateWatcher.Add(st, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

                Case EditorMode.ContinuousLine
                    ' A continuous line records nothing on release; only the segment count grows.
                    _continuousLineCount += 1

                Case EditorMode.Pencil

                    'State tracking
                    If CurrentInkCanvas.Strokes.Count > 0 Then
                        ' Pencil drawing records the newest stroke in the collection, which is
                        ' taken to be the one just drawn.
                        stateWatcher.Add(CurrentInkCanvas.Strokes(CurrentInkCanvas.Strokes.Count - 1), CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)
                    End If

                Case EditorMode.Bucket

                Case EditorMode.SelectBackground, EditorMode.SelectTextElements
                    ' Once manipulators are shown after a selection, the canvas leaves Select
                    ' editing mode for None.
                    If CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Select And MainpulatorsContainer.Children.Count > 0 Then
                        CurrentInkCanvas.EditingMode = InkCanvasEditingMode.None
                    End If

                Case Else

            End Select

        End If

    End Sub

#Region "Tracking Methods"

    ''' <summary>
    ''' Tracks adding a site from the site assignment tree to the list of selected sites
    ''' </summary>
    ''' <param name="site"></param>
    ''' <remarks></remarks>
    Public Sub AddSiteAssignment(site As Site)
        ' Records a site addition against the AssignedSites collection, with the site as the
        ' argument. This method only records the change; it does not modify AssignedSites, and it
        ' needs a loaded template.
        stateWatcher.Add(_cardTemplate.AssignedSites, _cardTemplate, New String() {"SiteAdded"}, New Object() {site}, Nothing)
    End Sub

    ''' <summary>
    ''' Tracks removing a site from the list of selected sites from the site assignment tree
    ''' </summary>
    ''' <param name="site"></param>
    ''' <remarks></remarks>
    Public Sub RemoveSiteAssignment(site As Site)
        ' Mirror of AddSiteAssignment with a removal action; it also needs a loaded template.
        stateWatcher.Add(_cardTemplate.AssignedSites, _cardTemplate, New String() {"SiteRemoved"}, New Object() {site}, Nothing)
    End Sub

    ''' <summary>
    ''' Tracks check or unchecking a SelectAll checkbox in the site assignment panel
    ''' </summary>
    ''' <param name="checked">Selects all if True, clears all if False</param>
    ''' <param name="addedSites">The list of previously unassigned sites which will have been assigned. Used only if all was checked.</param>
    ''' <remarks></remarks>
    Public Sub SelectAllSites_Changed(checked As Boolean, addedSites As List(Of Site))

        ' Checking records the sites that were newly added. Unchecking records every currently
        ' assigned site, snapshotted by ToArray at call time.
        If Not _cardTemplate Is Nothing Then
            If checked Then
                stateWatcher.Add(_cardTemplate.AssignedSites, _cardTemplate, New String() {"SitesAdded"}, addedSites.ToArray, Nothing)
            Else
                stateWatcher.Add(_cardTemplate.AssignedSites, _cardTemplate, New String() {"SitesRemoved"}, _cardTemplate.AssignedSites.ToArray, Nothing)
            End If
        End If

    End Sub

#End Region

#Region "Dragged Items"

    ''' <summary>
    ''' Occurs when the user drags and item over the template.
    ''' </summary>
    ''' <param name="sender">The source object.</param>
    ''' <param name="e">The drag event data object.</param>
    ''' <remarks></remarks>
    Private Sub CardTemplate_DragEnter(sender As System.Object, e As System.Windows.DragEventArgs) Handles Me.DragEnter

        'Ensures that a operational key field is being dragged in.
        If e.Data.GetDataPresent("optionalFieldFormat") _
        Or e.Data.GetDataPresent("optionalFieldLabelFormat") _
        Or e.Data.GetDataPresent("siteOptionalFieldFormat") _
        Or e.Data.GetDataPresent("siteOptionalFieldLabelFormat") _
        Or e.Data.GetDataPresent("CredentialFieldFormat") _
        Or e.Data.GetDataPresent("CredentialFieldLabelFormat") _
        Or e.Data.GetDataPresent("visitFieldFormat") _
        Or e.Data.GetDataPresent("visitFieldLabelFormat") Then

            ' Set the drop effects flags to indicate that the control should accept drops.
            e.Effects = DragDropEffects.All

        Else
            'Reject any other data.
            e.Effects = DragDropEffects.None
        End If

    End Sub

    ''' <summary>
    ''' Occurs when the user releases the dragged item over the template.
    ''' </summary>
    ''' <param name="sender">The source object.</param>
    ''' <param name="e">The drag event data object.</param>
    ''' <remarks></remarks>
    Private Sub CardTemplate_Drop(sender As System.Object, e As System.Windows.DragEventArgs) Handles Me.Drop

        'Drop operational key
        If e.Data.GetDataPresent("optionalFieldFormat") Then

            ' Formats are tested in order and only the first match is handled. Field formats
            ' create a ContentControl showing <<field>> with the field as its DataContext; label
            ' formats create a MapLabel with plain text.
            Dim fld As OptionalField = CType(e.Data.GetData("optionalFieldFormat"), OptionalField)

            ' Drop points are read relative to CurrentInkCanvas, which becomes the parent of each
            ' new control.
            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'Create a new contentControl.
            Dim mapControl As New ContentControl

            'Assign a template
            mapControl.Template = templateEditorStyles.Item("AlignmentAwareControl")

            mapControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapControl.VerticalContentAlignment = VerticalTextAlignment

            ' The placeholder formats the field object itself between double angle brackets.
            mapControl.Content = String.Format("<<{0}>>", fld)
            mapControl.DataContext = fld
            mapControl.Foreground = New SolidColorBrush(Color1)
            mapControl.Background = New SolidColorBrush(Color2)
            mapControl.FontSize = SelectedFontSize
            ' A new FontFamily is built from the selected family's source name instead of sharing
            ' the selected instance.
            mapControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapControl.FontStyle = SelectedFontStyle
            mapControl.FontWeight = SelectedFontWeight

            'Add the control to controls
            CurrentInkCanvas.Children.Add(mapControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapControl, dropPoint.X)
            InkCanvas.SetTop(mapControl, dropPoint.Y)

            'Set the users selection.
            Mode = EditorMode.SelectTextElements
            ' Switching to text selection and selecting the control lets it be moved or resized at
            ' once; the Created entry makes the drop undoable.
            SelectElement(mapControl)
            stateWatcher.Add(mapControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'Drop a field label
        ElseIf e.Data.GetDataPresent("optionalFieldLabelFormat") Then

            ' Label drops show the field's Name as static text; the label keeps no reference to
            ' the field.
            Dim fld As OptionalField = CType(e.Data.GetData("optionalFieldLabelFormat"), OptionalField)
            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'Create a new MapLabel controls.
            Dim mapLabelControl As New MapLabel
            mapLabelControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapLabelControl.VerticalContentAlignment = VerticalTextAlignment
            mapLabelControl.Content = fld.Name
            ' Label size is estimated from the font size. Example: the name "Badge" (5 characters)
            ' at font size 12 gives a height of 14 and a width of 60.
            mapLabelControl.Height = SelectedFontSize + 2
            mapLabelControl.Width = fld.Name.Length * SelectedFontSize

            mapLabelControl.ForegroundColor = Color1
            mapLabelControl.Foreground = New SolidColorBrush(Color1)

            mapLabelControl.BackgroundColor = Color2
            mapLabelControl.Background = New SolidColorBrush(Color2)

            mapLabelControl.FontSize = SelectedFontSize
            mapLabelControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapLabelControl.FontStyle = SelectedFontStyle
            mapLabelControl.FontWeight = SelectedFontWeight

            'Add the control to controls
            CurrentInkCanvas.Children.Add(mapLabelControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapLabelControl, dropPoint.X)
            InkCanvas.SetTop(mapLabelControl, dropPoint.Y)

            'Set the users selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapLabelControl)
            stateWatcher.Add(mapLabelControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)


            'OperationalKey

        ElseIf e.Data.GetDataPresent("siteOptionalFieldFormat") Then

            ' Site fields produce the same placeholder control. At fill time, IsGlobal on the
            ' field decides whether common or site values are used.
            Dim fld As OptionalField = CType(e.Data.GetData("siteOptionalFieldFormat"), OptionalField)

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'OperationalKeyLabel
            Dim mapControl As New ContentControl

            'Assign a template
            mapControl.Template = templateEditorStyles.Item("AlignmentAwareControl")

            mapControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapControl.VerticalContentAlignment = VerticalTextAlignment

            mapControl.Content = String.Format("<<{0}>>", fld)
            mapControl.DataContext = fld
            mapControl.Foreground = New SolidColorBrush(Color1)
            mapControl.Background = New SolidColorBrush(Color2)
            mapControl.FontSize = SelectedFontSize
            mapControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapControl.FontStyle = SelectedFontStyle
            mapControl.FontWeight = SelectedFontWeight

            'Add the control to controls.
            CurrentInkCanvas.Children.Add(mapControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapControl, dropPoint.X)
            InkCanvas.SetTop(mapControl, dropPoint.Y)

            'Set the users selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapControl)
            stateWatcher.Add(mapControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'OperationalKey
        ElseIf e.Data.GetDataPresent("siteOptionalFieldLabelFormat") Then

            Dim fld As OptionalField = CType(e.Data.GetData("siteOptionalFieldLabelFormat"), OptionalField)

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'Create a new MapLabel controls.
            Dim mapLabelControl As New MapLabel
            ' Site field labels target Side1 by default, so CleanupTemplateType removes them when
            ' the card type becomes None.
            mapLabelControl.TargetTemplateType = Enums.CardTemplateType.Side1
            mapLabelControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapLabelControl.VerticalContentAlignment = VerticalTextAlignment
            mapLabelControl.Content = fld.Name
            mapLabelControl.Height = SelectedFontSize + 2
            mapLabelControl.Width = fld.Name.Length * SelectedFontSize

            mapLabelControl.ForegroundColor = Color1
            mapLabelControl.Foreground = New SolidColorBrush(Color1)

            mapLabelControl.BackgroundColor = (Color2)
            mapLabelControl.Background = New SolidColorBrush(Color2)

            mapLabelControl.FontSize = SelectedFontSize
            mapLabelControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapLabelControl.FontStyle = SelectedFontStyle
            mapLabelControl.FontWeight = SelectedFontWeight

            'Add the control.
            CurrentInkCanvas.Children.Add(mapLabelControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapLabelControl, dropPoint.X)
            InkCanvas.SetTop(mapLabelControl, dropPoint.Y)

            'Set the users selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapLabelControl)
            stateWatcher.Add(mapLabelControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

        ElseIf e.Data.GetDataPresent("personTypeFormat") Then

            ' Person type drops are handled like optional fields, with the dropped object cast to
            ' OptionalField.
            Dim fld As OptionalField = CType(e.Data.GetData("personTypeFormat"), OptionalField)

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            Dim mapControl As New ContentControl

            'Assign a template
            mapControl.Template = templateEditorStyles.Item("AlignmentAwareControl")

            mapControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapControl.VerticalContentAlignment = VerticalTextAlignment

            mapControl.Content = String.Format("<<{0}>>", fld)
            mapControl.DataContext = fld
            mapControl.Foreground = New SolidColorBrush(Color1)
            mapControl.Background = New SolidColorBrush(Color2)
            mapControl.FontSize = SelectedFontSize
            mapControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapControl.FontStyle = SelectedFontStyle
            mapControl.FontWeight = SelectedFontWeight

            'Add the control to controls.
            CurrentInkCanvas.Children.Add(mapControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapControl, dropPoint.X)
            InkCanvas.SetTop(mapControl, dropPoint.Y)

            'Set the users selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapControl)
            stateWatcher.Add(mapControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

        ElseIf e.Data.GetDataPresent("CredentialFieldFormat") Then

            ' Credential fields arrive as a type name string. CardTemplateDynamicField pairs its
            ' localized label with that name, which Load and the fill overload switch on.
            Dim fieldName As String = e.Data.GetData("CredentialFieldFormat")

            Dim field As New CardTemplateDynamicField(ResourceTools.GetResource(fieldName, Nothing), fieldName)

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'This will hold the new control
            Dim mapControl As New ContentControl

            'Set the template
            mapControl.Template = Me.templateEditorStyles.Item("AlignmentAwareControl")
            'Set control properties. The dataContext should be set to the designd entity for reverse binding purposes.
            mapControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapControl.VerticalContentAlignment = VerticalTextAlignment
            mapControl.Content = String.Format("<<{0}>>", field)
            mapControl.DataContext = field
            mapControl.Foreground = New SolidColorBrush(Color1)
            mapControl.Background = New SolidColorBrush(Color2)
            mapControl.FontSize = SelectedFontSize
            mapControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapControl.FontStyle = SelectedFontStyle
            mapControl.FontWeight = SelectedFontWeight

            'Add the control to controls.
            CurrentInkCanvas.Children.Add(mapControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapControl, dropPoint.X)
            InkCanvas.SetTop(mapControl, dropPoint.Y)

            Mode = EditorMode.SelectTextElements

            'Set the user selection.
            SelectElement(mapControl)
            stateWatcher.Add(mapControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'CredentialInfoLabel
        ElseIf e.Data.GetDataPresent("CredentialFieldLabelFormat") Then

            Dim fieldName As String = e.Data.GetData("CredentialFieldLabelFormat")

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            'Create a new MapLabel. This control is set as an overlay in the Ink canvas below.
            Dim mapLabelControl As New MapLabel

            'Default label position for validity dates.
            If fieldName = Valvivio.ResourceTools.GetResource("ValidTo", Nothing) Or fieldName = Valvivio.ResourceTools.GetResource("ValidFrom", Nothing) Then
                ' fieldName is compared with the localized ValidTo and ValidFrom texts, so this
                ' format carries display text; matching labels target Side1.
                mapLabelControl.TargetTemplateType = Enums.CardTemplateType.Side1
            End If


            ' Marks the label as credential information; CleanupTemplateType removes such labels
            ' when the card type is Side2.
            mapLabelControl.UsedToLabelCredentialInfo = True
            mapLabelControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapLabelControl.VerticalContentAlignment = VerticalTextAlignment
            mapLabelControl.Content = fieldName
            mapLabelControl.Height = SelectedFontSize + 2
            mapLabelControl.Width = fieldName.Length * SelectedFontSize
            mapLabelControl.Foreground = New SolidColorBrush(Color1)
            mapLabelControl.Background = New SolidColorBrush(Color2)
            mapLabelControl.FontSize = SelectedFontSize
            mapLabelControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapLabelControl.FontStyle = SelectedFontStyle
            mapLabelControl.FontWeight = SelectedFontWeight

            'Add the control to controls.
            CurrentInkCanvas.Children.Add(mapLabelControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(mapLabelControl, dropPoint.X)
            InkCanvas.SetTop(mapLabelControl, dropPoint.Y)

            'Set the user selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapLabelControl)
            stateWatcher.Add(mapLabelControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)


            'PersonAttribute
        ElseIf e.Data.GetDataPresent("personFieldFormat") Then

            Dim fieldName As String = e.Data.GetData("personFieldFormat")

            ' Person fields get their Template after the control is in the canvas and laid out,
            ' whereas the optional-field drops above set it first.
            Dim field As New CardTemplateDynamicField(ResourceTools.GetResource(fieldName, Nothing), fieldName)
            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)
            Dim mapControl As New ContentControl

            mapControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapControl.VerticalContentAlignment = VerticalTextAlignment
            mapControl.DataContext = field
            mapControl.Content = String.Format("<<{0}>>", field.Name)
            mapControl.Foreground = New SolidColorBrush(Color1)
            mapControl.Background = New SolidColorBrush(Color2)
            mapControl.FontSize = SelectedFontSize
            mapControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapControl.FontStyle = SelectedFontStyle
            mapControl.FontWeight = SelectedFontWeight

            CurrentInkCanvas.Children.Add(mapControl)

            InkCanvas.SetLeft(mapControl, dropPoint.X)
            InkCanvas.SetTop(mapControl, dropPoint.Y)

            'Set the Template
            mapControl.UpdateLayout()
            mapControl.Template = templateEditorStyles.Item("AlignmentAwareControl")
            mapControl.UpdateLayout()

            'Set the user selection.
            Mode = EditorMode.SelectTextElements
            SelectElement(mapControl)
            stateWatcher.Add(mapControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'PersonAttributeLabel
        ElseIf e.Data.GetDataPresent("personFieldLabelFormat") Then

            Dim fieldName As String = e.Data.GetData("personFieldLabelFormat")

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            Dim mapLabelControl As New MapLabel


            mapLabelControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapLabelControl.VerticalContentAlignment = VerticalTextAlignment
            mapLabelControl.Content = fieldName
            mapLabelControl.Height = SelectedFontSize + 2
            mapLabelControl.Width = fieldName.Length * SelectedFontSize
            mapLabelControl.ForegroundColor = Color1
            mapLabelControl.BackgroundColor = Color2
            mapLabelControl.FontSize = SelectedFontSize
            mapLabelControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapLabelControl.FontStyle = SelectedFontStyle
            mapLabelControl.FontWeight = SelectedFontWeight

            CurrentInkCanvas.Children.Add(mapLabelControl)

            InkCanvas.SetLeft(mapLabelControl, dropPoint.X)
            InkCanvas.SetTop(mapLabelControl, dropPoint.Y)

            Mode = EditorMode.SelectTextElements
            SelectElement(mapLabelControl)
            stateWatcher.Add(mapLabelControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'VisitAttribute
        ElseIf e.Data.GetDataPresent("visitFieldFormat") Then

            Dim fieldName As String = e.Data.GetData("visitFieldFormat")

            ' Visit fields become dynamic fields like credential fields; the fill overload fills
            ' ArrivalTime and DepartureTime from the visit.
            Dim field As New CardTemplateDynamicField(ResourceTools.GetResource(fieldName, Nothing), fieldName)

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            Dim fieldControl As New ContentControl

            'Set control properties. The dataContext should be set to the designd entity for reverse binding purposes.
            fieldControl.HorizontalContentAlignment = HorizontalTextAlignment
            fieldControl.VerticalContentAlignment = VerticalTextAlignment
            fieldControl.DataContext = field
            fieldControl.Content = String.Format("<<{0}>>", field.Name)
            fieldControl.Foreground = New SolidColorBrush(Color1)
            fieldControl.Background = New SolidColorBrush(Color2)
            fieldControl.FontSize = SelectedFontSize
            fieldControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            fieldControl.FontStyle = SelectedFontStyle
            fieldControl.FontWeight = SelectedFontWeight

            'Add the control to controls.
            CurrentInkCanvas.Children.Add(fieldControl)

            ' Assign it attributes placed in the InkCanvas.
            InkCanvas.SetLeft(fieldControl, dropPoint.X)
            InkCanvas.SetTop(fieldControl, dropPoint.Y)

            'Set the Template
            fieldControl.UpdateLayout()
            fieldControl.Template = Me.templateEditorStyles.Item("AlignmentAwareControl")
            fieldControl.UpdateLayout()

            Mode = EditorMode.SelectTextElements

            'Set the user selection.
            SelectElement(fieldControl)
            stateWatcher.Add(fieldControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)

            'VisitAttributeLabel
        ElseIf e.Data.GetDataPresent("visitFieldLabelFormat") Then

            Dim fieldName As String = e.Data.GetData("visitFieldLabelFormat")

            Dim dropPoint As Point = e.GetPosition(CurrentInkCanvas)

            Dim mapLabelControl As New MapLabel
            ' Visit field labels target Side2 by default.
            mapLabelControl.TargetTemplateType = Enums.CardTemplateType.Side2

            mapLabelControl.HorizontalContentAlignment = HorizontalTextAlignment
            mapLabelControl.VerticalContentAlignment = VerticalTextAlignment
            mapLabelControl.Content = fieldName
            mapLabelControl.Height = SelectedFontSize + 2
            mapLabelControl.Width = fieldName.Length * SelectedFontSize
            mapLabelControl.ForegroundColor = Color1
            mapLabelControl.BackgroundColor = Color2
            mapLabelControl.FontSize = SelectedFontSize
            mapLabelControl.FontFamily = New FontFamily(SelectedFontFamily.Source)
            mapLabelControl.FontStyle = SelectedFontStyle
            mapLabelControl.FontWeight = SelectedFontWeight

            CurrentInkCanvas.Children.Add(mapLabelControl)

            InkCanvas.SetLeft(mapLabelControl, dropPoint.X)
            InkCanvas.SetTop(mapLabelControl, dropPoint.Y)

            Mode = EditorMode.SelectTextElements
            SelectElement(mapLabelControl)
            stateWatcher.Add(mapLabelControl, CurrentInkCanvas, New String() {"Created"}, Nothing, Nothing)
        ElseIf CType(e.Data, DataObject).ContainsFileDropList Then
            ' Generic third party data
            Dim DroppedFiles = CType(e.Data, DataObject).GetFileDropList()
            ' Only the last file in the drop list is used; the others are ignored.
            Dim DroppedFile = DroppedFiles.Item(DroppedFiles.Count - 1)

            ' Accepts any of the listed image extensions at the end of the path, ignoring case.
            ' Other files are ignored without a message.
            Dim JPEG As New Regex("^.*\.(jpg|jpeg|jpe|bmp|gif|png|tif|tiff|hpd|jxr|wdp)$", RegexOptions.IgnoreCase)
            If JPEG.IsMatch(DroppedFile) Then

                Using fs2 As New FileStream(DroppedFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' The extension without its dot, lower-cased: "Logo.PNG" gives "png".
                    Dim ex = System.IO.Path.GetExtension(DroppedFile).ToLower.Substring(1, System.IO.Path.GetExtension(DroppedFile).Length - 1)
                    Dim fBytes2(fs2.Length - 1) As Byte
                    fs2.Read(fBytes2, 0, fs2.Length)
                    Dim newExt As Enums.ImageExtension
                    ' IsDefined with a string is case-sensitive, so the lower-cased text must
                    ' equal a member name exactly. An extension with no member leaves newExt at
                    ' the enum's default value.
                    If [Enum].IsDefined(GetType(Enums.ImageExtension), ex) Then
                        newExt = CType([Enum].Parse(GetType(Enums.ImageExtension), ex), Enums.ImageExtension)
                    End If
                    ' The file is read in full before the background is replaced, and it stays
                    ' open only for the Using block.
                    Me.ChangeTemplateBackground(fBytes2, newExt)
                End Using

            End If

            'End of third party data
        End If

        ' Every drop is marked handled, matched or not, so it goes no further up the tree.
        e.Handled = True

    End Sub

#End Region

#End Region

#Region "Selection"

    ''' <summary>
    ''' Occurs when the template name is changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Shared Sub CardTemplateNamePropertyChanged(sender As DependencyObject, e As EventArgs)
        ' A Shared handler, so the instance is recovered from the sender.
        Dim cardTemplate As AuroraCardTemplate = CType(sender, AuroraCardTemplate)

        ' An empty TemplateName is not copied to the entity, and an unchanged one is skipped. A
        ' template must be loaded whenever TemplateName is non-empty, since _cardTemplate.Name is
        ' read without a check.
        If Not String.IsNullOrEmpty(cardTemplate.TemplateName) AndAlso cardTemplate._cardTemplate.Name <> cardTemplate.TemplateName Then
            cardTemplate._cardTemplate.Name = cardTemplate.TemplateName

        End If

    End Sub

#End Region

#Region "Card Template Methods"

    ''' <summary>
    ''' Resets zoom to 1 and sizes Root from the template dimensions multiplied by sizeModifier.
    ''' </summary>
    Friend Sub SetCardSizeConstraints()
        'rescale the card

        'Always set the zoom to 1
        Zoom = 1
        ' Example: a height of 5 and a width of 8 give Root 480 by 768. With no template, both
        ' read 0.
        Root.Height = sizeModifier * CardHeight
        Root.Width = sizeModifier * CardWidth

    End Sub

    ''' <summary>
    ''' Tracked height change: the old and new card height and the old and new Root height are
    ''' recorded together as one undo entry.
    ''' </summary>
    Friend Sub ChangeCardHeight(newHeight As Double)
        If Not _cardTemplate Is Nothing Then
            Dim oldHeight As Double = _cardTemplate.Height
            ' Root's height is captured before SetCardSizeConstraints changes it so undo can
            ' restore it; the new value is read afterwards.
            Dim oldTextLayerHeight As Double = Root.Height

            _cardTemplate.Height = newHeight
            SetCardSizeConstraints()
            RaisePropertyChanged(CardHeightPropertyChangedEventArgs)

            ' Example: changing the height from 5 to 6 records CardHeight 5 to 6 and Root Height
            ' 480 to 576 as a single step.
            stateWatcher.Add(New PropertyStateMomento() { _
                                                New PropertyStateMomento(Me, Nothing, New String() {"CardHeight"}, New Object(0) {oldHeight}, New Object(0) {newHeight}), _
                                                New PropertyStateMomento(Root, Nothing, New String() {"Height"}, New Object(0) {oldTextLayerHeight}, New Object(0) {Root.Height})})
        End If
    End Sub

    ''' <summary>
    ''' Width counterpart of ChangeCardHeight, with the same paired record for the card width and
    ''' Root's width.
    ''' </summary>
    Friend Sub ChangeCardWidth(newWidth As Double)
        If Not _cardTemplate Is Nothing Then
            Dim oldWidth As Double = _cardTemplate.Width
            Dim oldTextLayerWidth As Double = Root.Width

            _cardTemplate.Width = newWidth
            SetCardSizeConstraints()
            RaisePropertyChanged(CardWidthPropertyChangedEventArgs)


            stateWatcher.Add(New PropertyStateMomento() { _
                                                New PropertyStateMomento(Me, Nothing, New String() {"CardWidth"}, New Object(0) {oldWidth}, New Object(0) {newWidth}), _
                                                New PropertyStateMomento(Root, Nothing, New String() {"Width"}, New Object(0) {oldTextLayerWidth}, New Object(0) {Root.Width})})
        End If

    End Sub

    ''' <summary>
    ''' Changes the entity name and records the change under TemplateName on this control; no
    ''' notification is raised here.
    ''' </summary>
    Friend Sub ChangeCardTemplateName(newName As String)
        If Not _cardTemplate Is Nothing Then
            Dim oldName As String = _cardTemplate.Name
            _cardTemplate.Name = newName

            stateWatcher.Add(Me, Nothing, New String() {"TemplateName"}, New Object(0) {oldName}, New Object(0) {newName})
        End If
    End Sub

    ''' <summary>
    ''' Writes the field directly, bypassing the Unit setter, so only the Unit notification fires,
    ''' not the width and height ones. The change is recorded for undo.
    ''' </summary>
    Friend Sub ChangeCardUnit(newUnit As Enums.MeasurementUnit)
        If Not _cardTemplate Is Nothing Then
            Dim oldUnit As Enums.MeasurementUnit = _unit
            _unit = newUnit
            stateWatcher.Add(Me, Nothing, New String() {"Unit"}, New Object(0) {oldUnit}, New Object(0) {newUnit})
            RaisePropertyChanged(UnitsPropertyChangedEventArgs)

        End If

    End Sub

    ''' <summary>
    ''' Records an undo entry only when the value really changes; no property notification is raised
    ''' here.
    ''' </summary>
    Friend Sub ChangeCardDnyamicResize(newValue As Boolean)
        If Not _cardTemplate Is Nothing Then
            Dim oldResize As Boolean = _cardTemplate.ResizeDynamicContentToFit
            _cardTemplate.ResizeDynamicContentToFit = newValue

            If (_cardTemplate.ResizeDynamicContentToFit <> oldResize) Then
                stateWatcher.Add(Me, Nothing, New String() {"ResizeDynamicContentToFit"}, New Object(0) {oldResize}, New Object(0) {newValue})
            End If
        End If
    End Sub

#End Region

#Region "Zoom"

    ''' <summary>
    ''' Occurs when the zoom in button is selected.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ZoomIn_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        IncreaseZoom()
    End Sub

    ''' <summary>
    ''' Occurs when the zoom out button is selected.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ZoomOut_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        DecreaseZoom()
    End Sub

#End Region

#Region "Change Monitoring Methods"

    ''' <summary>
    ''' Lets Dispatcher.BeginInvoke call Load with a single CardTemplate argument.
    ''' </summary>
    Private Delegate Sub RefreshDelegate(template As CardTemplate)

    Private Sub TemplatePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a Contents change, with no undoable edits pending, causes a reload. With pending
        ' edits the change is ignored and the local work stays on screen.
        If Not _cardTemplate Is Nothing AndAlso Not stateWatcher.CanUndo AndAlso e.PropertyName = "Contents" Then
            ' Unsubscribing first means further notifications before the reload runs do not queue
            ' more reloads; Load subscribes again.
            RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
            ' The reload is queued on the dispatcher rather than run inside the event, so it
            ' happens after the entity has finished raising PropertyChanged.
            Me.Dispatcher.BeginInvoke(New RefreshDelegate(AddressOf Load), _cardTemplate)
        End If
    End Sub

    ''' <summary>
    ''' Removes incompatable controls when the template type changes
    ''' </summary>
    ''' <param name="previousType">Saved serperately so it can be used to put together a stateWatcher entry for the change</param>
    ''' <remarks></remarks>
    Friend Sub CleanupTemplateType(previousType As Enums.CardTemplateType)

        'Remove any overlaying appliances.
        ClearSelection()

        ' Controls to remove are collected first and removed afterwards, since the children
        ' collections cannot change while they are being enumerated.
        Dim toRemove As New List(Of Object)
        Dim toRemoveBackground As New List(Of Object)

        For Each itemControl In TextLayer.Children
            ' A TemplateItem is built for each control only to read its target type and flags.
            Dim item As New TemplateItem(CType(itemControl, FrameworkElement))
            ' _cardTemplateType already holds the new type; previousType is used only for the undo
            ' record. None keeps only items aimed at None, Side1 keeps items aimed at None or
            ' Side1, and Side2 drops only credential labels.
            Select Case _cardTemplateType
                Case Enums.CardTemplateType.None
                    If Not item.TargetCardTemplateType = Enums.CardTemplateType.None Then
                        toRemove.Add(itemControl)
                    End If
                Case Enums.CardTemplateType.Side1
                    If Not item.TargetCardTemplateType = Enums.CardTemplateType.Side1 And Not item.TargetCardTemplateType = Enums.CardTemplateType.None Then
                        toRemove.Add(itemControl)
                    End If
                Case Enums.CardTemplateType.Side2
                    If item.UsedToLabelCredentialInfo Then
                        toRemove.Add(itemControl)
                    End If
            End Select
        Next

        For Each itemControl In BackgroundLayer.Children
            Dim item As New TemplateItem(CType(itemControl, FrameworkElement))
            ' On the background layer only barcodes, the items with a BarcodeType, are checked,
            ' and only a None card removes them.
            If Not String.IsNullOrEmpty(item.BarcodeType) Then
                Select Case _cardTemplateType
                    Case Enums.CardTemplateType.None
                        If Not item.TargetCardTemplateType = Enums.CardTemplateType.None Then
                            toRemoveBackground.Add(itemControl)
                        End If
                End Select
            End If
        Next

        ' Each removal is recorded as Deleted before the control leaves its layer, and the type
        ' change itself is recorded last, so the whole cleanup can be undone.
        For Each itemControl In toRemove
            stateWatcher.Add(itemControl, CurrentInkCanvas, New String() {"Deleted"}, Nothing, Nothing)
            TextLayer.Children.Remove(itemControl)
        Next

        For Each itemControl In toRemoveBackground
            stateWatcher.Add(itemControl, CurrentInkCanvas, New String() {"Deleted"}, Nothing, Nothing)
            BackgroundLayer.Children.Remove(itemControl)
        Next
        stateWatcher.Add(Me, Nothing, New String() {"CardTemplateType"}, New Object() {previousType}, New Object() {_cardTemplateType})

    End Sub

#End Region

    ''' <summary>
    ''' Deletes the card template
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DeleteCardTemplate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Deletion needs a database connection; without one, only a message is shown.
        Dim databaseCheck = DatabaseState.CanConnect

        If Not databaseCheck Then

            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionDeleteFail", Nothing), ResourceTools.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        Else

            Try
                '' Confirm deletion
                If Not Me.ReadOnly AndAlso Not _cardTemplate Is Nothing Then

                    ' Only an editable view with a loaded template offers deletion, and the
                    ' confirmation defaults to No.
                    Dim errorCaption As String = ResourceTools.GetResource("CardTemplates", Nothing)
                    Dim errorString As String = String.Format(ResourceTools.GetResource("ConfirmCardDeletion", Nothing), CardTemplate.Name)

                    If MessageBox.Show(errorString, errorCaption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then

                        If Not _cardTemplate Is Nothing Then
                            RemoveHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
                        End If

                        ' Delete reports whether it succeeded. On success the undo history is
                        ' cleared, and Load(Nothing) empties the designer and collapses it through
                        ' CardTemplateVisibility.
                        If ApplicationSettings.GlobalCardTemplates.Delete(_cardTemplate) Then
                            stateWatcher.Clear()
                            _cardTemplate = Nothing
                            Load(Nothing)
                        Else
                            ' On failure the template stays loaded and the handler removed above
                            ' is attached again.
                            If Not _cardTemplate Is Nothing Then
                                AddHandler _cardTemplate.PropertyChanged, AddressOf TemplatePropertyChanged
                            End If
                        End If

                    End If

                End If

            Catch ex As SecurityException

                Dim errorCaption As String = ResourceTools.GetResource("CardTemplates", Nothing)
                ' A permission failure shows the localized no-permission message with the caption
                ' inserted.
                Dim errorString As String = String.Format(ResourceTools.GetResource("NoPermissionToDelete", Nothing), errorCaption)

                MessageBox.Show(errorString, errorCaption, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException

                MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionDeleteFail", Nothing), ResourceTools.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try

        End If

    End Sub

End Class
