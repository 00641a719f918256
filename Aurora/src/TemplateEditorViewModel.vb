' Backs the template editor: the current template, the drawing and text settings, and the editor
' mode, each announced to bindings on every set through shared cached event args. Commands built
' in the constructor call into the private methods. ChangeMode runs ModeIsValid first, and
' ModeIsValid calls CanCreateMapLnk for map-link placement. On failure it shows a modal error
' dialog styled from the resource dictionary loaded at construction. Undo and Redo pass straight
' through to the template when one is set.
Imports Valvivio.Commands
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Friend Class TemplateEditorViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Loaded in the constructor; ModeIsValid reads its "errorMessageStyle" entry, so the style
    ''' must exist in that XAML.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary

    ''' <summary>
    ''' Alpha 255, so the default first colour is fully opaque.
    ''' </summary>
    Private _color1 As Color = Color.FromArgb(255, 40, 130, 190)

    Private _color2 As Color = Colors.Transparent

    Private _lineThickness As Double = 3

    Private _fontSize As Double = 12

    Private _selectedFontFamily As New FontFamily("Arial")

    Private _selectedFontStyle As FontStyle = FontStyles.Normal

    Private _selectedFontWeight As FontWeight = FontWeights.Normal

    Private _template As AuroraTemplate

    Private _mode As EditorMode

    Private _horizontalTextAlignment As HorizontalAlignment = HorizontalAlignment.Left

    Private _verticalTextAlignment As VerticalAlignment = VerticalAlignment.Top


    Public Property Undo As RelayCommand

    Public Property Redo As RelayCommand

    Public Property ChangeHorizontalTextAlignment As RelayCommand

    Public Property ChangeVerticalTextAlignment As RelayCommand

    Public Property ChangeTemplateMode As RelayCommand

    Public Property Template As AuroraTemplate
        Get
            Return _template
        End Get

        Set(ByVal value As AuroraTemplate)
            _template = value
            ' Setters here have no equality check, so every assignment raises PropertyChanged,
            ' even when the value is unchanged.
            RaisePropertyChangedEvent(Me, TemplatePropertyChangedEventArgs)
        End Set
    End Property

    Public Property Color1 As Color
        Get
            Return _color1
        End Get

        Set(ByVal value As Color)
            _color1 = value
            RaisePropertyChangedEvent(Me, Color1PropertyChangedEventArgs)
        End Set
    End Property

    Public Property Color2 As Color
        Get
            Return _color2
        End Get

        Set(ByVal value As Color)
            _color2 = value
            RaisePropertyChangedEvent(Me, Color2PropertyChangedEventArgs)
        End Set
    End Property

    Public Property LineThickness As Double
        Get
            Return _lineThickness
        End Get

        Set(ByVal value As Double)
            _lineThickness = value
            RaisePropertyChangedEvent(Me, LineThicknessPropertyChangedEventArgs)
        End Set
    End Property

    Public Property FontSize As Double
        Get
            Return _fontSize
        End Get

        Set(ByVal value As Double)
            _fontSize = value
            RaisePropertyChangedEvent(Me, FontSizePropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontFamily As FontFamily
        Get
            Return _selectedFontFamily
        End Get

        Set(ByVal value As FontFamily)
            _selectedFontFamily = value
            RaisePropertyChangedEvent(Me, FontFamilyPropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontWeight As FontWeight
        Get
            Return _selectedFontWeight
        End Get

        Set(ByVal value As FontWeight)
            _selectedFontWeight = value
            RaisePropertyChangedEvent(Me, FontWeightPropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectedFontStyle As FontStyle
        Get
            Return _selectedFontStyle
        End Get

        Set(ByVal value As FontStyle)
            _selectedFontStyle = value
            RaisePropertyChangedEvent(Me, FontStylePropertyChangedEventArgs)
        End Set
    End Property

    Public Property HorizontalTextAlignment As HorizontalAlignment
        Get
            Return _horizontalTextAlignment
        End Get

        Set(ByVal value As System.Windows.HorizontalAlignment)
            _horizontalTextAlignment = value
            RaisePropertyChangedEvent(Me, HorizontalTextAlignmentPropertyChangedEventArgs)
        End Set
    End Property

    Public Property VerticalTextAlignment As VerticalAlignment
        Get
            Return _verticalTextAlignment
        End Get

        Set(ByVal value As System.Windows.VerticalAlignment)
            _verticalTextAlignment = value
            RaisePropertyChangedEvent(Me, VerticalTextAlignmentPropertyChangedEventArgs)
        End Set
    End Property

    Public Property Mode As EditorMode
        Get
            Return _mode
        End Get

        Set(ByVal value As EditorMode)
            _mode = value
            RaisePropertyChangedEvent(Me, ModePropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The RelayCommand parameter is passed to the private handlers, which take EditorMode or
    ''' alignment enums, so it is converted implicitly and must be convertible to that type.
    ''' ChangeTemplateMode's can-execute calls Validate, which returns True, so the command is
    ''' always enabled, and rejection happens only inside ModeIsValid.
    ''' </summary>
    Public Sub New()
        Undo = New RelayCommand(Sub(a) UndoChange())
        Redo = New RelayCommand(Sub(a) RedoChange())
        ChangeTemplateMode = New RelayCommand(Sub(a) ChangeMode(a), Function(a) Validate(a))
        ChangeHorizontalTextAlignment = New RelayCommand(Sub(a) ChangeHorizontalTextAlign(a))
        ChangeVerticalTextAlignment = New RelayCommand(Sub(a) ChangeVerticalTextAlign(a))
        ' The pack URI resolves inside the application assembly; if the file is missing, setting
        ' Source throws here and no view model is built.
        stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    ''' <summary>
    ''' Picking the current mode again first sets None and then the same mode. Listeners therefore
    ''' see two changes, for example Mode = X → None → X, instead of a bare repeat of X.
    ''' </summary>
    Private Sub ChangeMode(ByVal selectedMode As EditorMode)
        ' ModeIsValid declares no return type, so it returns Object, and CBool turns it back into
        ' a Boolean.
        If CBool(ModeIsValid(selectedMode)) Then
            If Mode = selectedMode Then
                Mode = EditorMode.None
            End If
            Mode = selectedMode
        End If
    End Sub

    ''' <summary>
    ''' Both checks run in order. If the template is Nothing and the mode is MapLinkPlacement,
    ''' CanCreateMapLnk also returns False, so the second message replaces the first and the dialog
    ''' reports NoMapsToLinkTo.
    ''' </summary>
    Private Function ModeIsValid(ByVal selectedMode As EditorMode)
        Dim isValid As Boolean = True
        Dim errorMessageText As String = Valvivio.ResourceTools.LocalizationExtension.GetResource("InvalidEditorMode", Nothing)

        If Me.Template Is Nothing Then
            isValid = False
            errorMessageText = Valvivio.ResourceTools.LocalizationExtension.GetResource("NoTemplateBeingEdited", Nothing)
        End If

        If selectedMode = EditorMode.MapLinkPlacement And CanCreateMapLnk() = False Then
            errorMessageText = Valvivio.ResourceTools.LocalizationExtension.GetResource("NoMapsToLinkTo", Nothing)
            isValid = False
        End If

        ' The dialog is modal, so ChangeMode does not return until the user closes it, and the
        ' mode stays unchanged.
        If Not isValid Then
            Dim errMessage As New ErrorMessage(errorMessageText)
            Dim dialogWindow As New ValvivioDialogWindow()
            dialogWindow.Title = Valvivio.ResourceTools.LocalizationExtension.GetResource("Maps", Nothing)
            dialogWindow.DataContext = errMessage
            dialogWindow.Style = stylesDictionary.Item("errorMessageStyle")
            dialogWindow.ShowDialog()
        End If

        Return isValid
    End Function

    ''' <summary>
    ''' Setting Stretch first forces a visible transition. Since the setter always notifies, a
    ''' request for the current alignment still reaches listeners as Stretch then the requested
    ''' value.
    ''' </summary>
    Private Sub ChangeHorizontalTextAlign(ByVal newHAlign As HorizontalAlignment)
        HorizontalTextAlignment = System.Windows.HorizontalAlignment.Stretch
        HorizontalTextAlignment = newHAlign
    End Sub

    ''' <summary>
    ''' Same two-step pattern as the horizontal case, passing through Stretch before the requested
    ''' value.
    ''' </summary>
    Private Sub ChangeVerticalTextAlign(ByVal newVAlign As VerticalAlignment)
        VerticalTextAlignment = VerticalAlignment.Stretch
        VerticalTextAlignment = newVAlign
    End Sub

    'Determines if at least two maps are available to link between
    Private Function CanCreateMapLnk() As Boolean
        ' Only AuroraMap templates can link. Any other template type, or Nothing, falls through to
        ' the final False.
        If TypeOf Template Is AuroraMap Then
            Dim mapTemplate = CType(Template, AuroraMap)
            If Template Is Nothing OrElse mapTemplate.Site Is Nothing Then
                Return False
            Else
                ' Worked cases: a site with 0 maps gives False; 1 map that is this template's own
                ' Map gives False; 1 map that is a different map gives True; 2 or more maps give
                ' True.
                If mapTemplate.Site.Maps.Count = 0 Then
                    Return False
                ElseIf mapTemplate.Site.Maps.Count = 1 And mapTemplate.Site.Maps.Contains(mapTemplate.Map) Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' With no template loaded, Undo and Redo do nothing and raise no error.
    ''' </summary>
    Private Sub UndoChange()
        If Template IsNot Nothing Then
            Template.Undo()
        End If
    End Sub

    Private Sub RedoChange()
        If Template IsNot Nothing Then
            Template.Redo()
        End If
    End Sub

    ''' <summary>
    ''' Accepts every name; this is what keeps ChangeTemplateMode enabled.
    ''' </summary>
    Public Overrides Function Validate(ByVal propertyName As String) As Boolean
        Return True
    End Function

#Region "EventArgs"

    ''' <summary>
    ''' Shared read-only instances are reused by every view model, so no new event args object is
    ''' allocated per set. The string must match the public property name exactly, or bindings will
    ''' not refresh.
    ''' </summary>
    Protected Shared ReadOnly Color1PropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Color1")

    Protected Shared ReadOnly Color2PropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Color2")

    Protected Shared ReadOnly LineThicknessPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("LineThickness")

    Protected Shared ReadOnly FontSizePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FontSize")

    ''' <summary>
    ''' The name is SelectedFontFamily, matching the property rather than the field's label; the
    ''' weight and style entries follow the same rule.
    ''' </summary>
    Protected Shared ReadOnly FontFamilyPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedFontFamily")

    Protected Shared ReadOnly FontWeightPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedFontWeight")

    Protected Shared ReadOnly FontStylePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedFontStyle")

    Protected Shared ReadOnly ModePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Mode")

    Protected Shared ReadOnly TemplatePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Template")

    Protected Shared ReadOnly HorizontalTextAlignmentPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("HorizontalTextAlignment")

    Protected Shared ReadOnly VerticalTextAlignmentPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("VerticalTextAlignment")

#End Region ' EventArgs

End Class
