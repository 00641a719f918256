' Wraps a Telerik barcode as the content of a ContentControl, together with an ID list string and
' a site flag. The three-argument constructor loads the template editor style dictionary and sets
' the barcode as content; the four-argument one chains to it and can then hide the barcode text.
' Hiding works by registering a style keyed by the Viewbox type in the barcode's own resources.
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls.Barcode
Public Class ValvivioBarcode
    Inherits ContentControl

    Private _barcode As BarcodeBase
    'A list of the optional fields separated by a commo
    Private _optionalFieldIDs As String
    Private _hideBarCodeText As Boolean
    Public Property Barcode As BarcodeBase
        Get
            Return _barcode
        End Get
        Set(value As BarcodeBase)
            _barcode = value
            ' Replacing the barcode also replaces what the control displays.
            Me.Content = value
        End Set
    End Property

    Public Property OptionalFieldIDs As String
        Get
            Return _optionalFieldIDs
        End Get
        Set(value As String)
            _optionalFieldIDs = value
        End Set
    End Property
    Public Property HideBarCodeText As Boolean
        Get
            Return _hideBarCodeText
        End Get
        Set(value As Boolean)
            _hideBarCodeText = value
            If _hideBarCodeText Then
                ' Uses the style dictionary loaded in the constructor, so Barcode must be set
                ' first; turning hiding off clears every resource of the barcode, not just this
                ' style.
                Barcode.Resources(GetType(Viewbox)) = _stylesDictionary("hiddenBarcodeTextStyle")
            Else
                Barcode.Resources.Clear()
            End If
        End Set
    End Property

    Private _stylesDictionary As ResourceDictionary
    Private _siteOptionalFields As Boolean

    Public Property SiteOptionalFields As Boolean
        Get
            Return _siteOptionalFields
        End Get
        Set(value As Boolean)
            _siteOptionalFields = value
        End Set
    End Property

    Public Sub New(isSiteOptionalFields As Boolean, ids As String, bcode As BarcodeBase, hideBarcodeText As Boolean)
        Me.New(isSiteOptionalFields, ids, bcode)

        _hideBarCodeText = hideBarcodeText

        If hideBarcodeText Then
            ' Runs after the chained constructor, so the dictionary already has its source and the
            ' barcode is set.
            Barcode.Resources.Add(GetType(Viewbox), _stylesDictionary("hiddenBarcodeTextStyle"))
        End If
    End Sub

    Public Sub New(isSiteOptionalFields As Boolean, ids As String, bcode As BarcodeBase)
        _stylesDictionary = New ResourceDictionary()
        _stylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
        _hideBarCodeText = False
        _optionalFieldIDs = ids
        _barcode = bcode
        Me.Content = _barcode
        _siteOptionalFields = isSiteOptionalFields
    End Sub

    Public Sub New()
        ' Creates an empty dictionary without a source and leaves Barcode as Nothing.
        _stylesDictionary = New ResourceDictionary()
    End Sub
End Class
