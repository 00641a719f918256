' Backs a dialog where the user picks a barcode type, chooses which optional fields it carries,
' and sets checksum, text and size options. The chosen type drives three getters. Linear types are
' wrapped in a ValvivioBarcode that keeps the selected field IDs separately. PDF417 and QR get a
' new control whose Text is the site flag, a tilde and the IDs. Field choices live in two lazily
' built lists, and IsSiteOptionalFields decides which one is read. OkChoice clears the cached
' barcodes, rebuilds them from the current choices, and closes the dialog only when a type and at
' least one field are set.
Imports System.ComponentModel
Imports System.Text
Imports Valvivio.Commands
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Barcode
Imports PDF417ClassLibrary
Imports QRClassLibrary


Friend Class BarcodeOptionsViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Bound to the dialog's OK button; all validation and closing happen in OkChoice.
    ''' </summary>
    Public Property Ok As RelayCommand = New RelayCommand(AddressOf OkChoice)

    ''' <summary>
    ''' Cached linear barcode, reused by the Barcode getter until the type changes or OkChoice
    ''' clears it.
    ''' </summary>
    Private _barcode As ValvivioBarcode
    Private _barcodeType As Type
    Private _barcodeTypeOptions As List(Of ListItem)
    Private _optionalFieldOptions As List(Of ListItem)
    Private _siteOptionalFieldOptions As List(Of ListItem)
    Private _isSiteOptionalFields As Boolean
    Private _canUseSiteOptionalFields As Boolean
    Private _message As String
    Private _barcodePDF417 As RadBarcodePDF417
    Private _barcodeQR As RadBarcodeQR ' IA-4305 
    ''' <summary>
    ''' Starts True, so a checksum is included until the user turns it off.
    ''' </summary>
    Private _includeChecksum As Boolean = True
    Private _showChecksum As Boolean
    Private _height As Double
    Private _width As Double
    ''' <summary>
    ''' Only changes how Height and Width are shown and entered; _height and _width are always kept
    ''' in inches.
    ''' </summary>
    Private _unit As Enums.MeasurementUnit = Enums.MeasurementUnit.Inches
    Private _hideBarCodeText As Boolean
    ''' <summary>
    ''' WPF lays out in device-independent units of 1/96 inch, so inches multiplied by this give WPF
    ''' sizes.
    ''' </summary>
    Private ReadOnly wpfUnitModifier As Double = 96.0

    Public Property HideBarCodeText As Boolean
        Get

            Return _hideBarCodeText
        End Get
        Set(value As Boolean)
            ' The backing fields are changed directly rather than through the other setters, so
            ' the linked options do not trigger each other in a loop. Hiding the text also turns
            ' off showing the checksum.
            _hideBarCodeText = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HideBarCodeText)))
            If Me._hideBarCodeText And Me._showChecksum Then
                Me._showChecksum = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.ShowChecksum)))
            End If

        End Set
    End Property

    Public ReadOnly Property BarcodePDF417 As RadBarcodePDF417
        Get
            ' Each read with the PDF417 type selected builds a new control from the current
            ' selections. With any other type selected, it returns whatever the field already
            ' holds, which is Nothing right after OkChoice resets it.
            If BarcodeType Is GetType(RadBarcodePDF417) Then
                _barcodePDF417 = New RadBarcodePDF417

                Dim sb As StringBuilder = New StringBuilder()
                ' The prefix is the Boolean's text, "True~" or "False~". For example, common
                ' fields with IDs 3 and 7 selected give "False~3 7" after the trim.
                sb.Append(_isSiteOptionalFields.ToString() & "~")

                If Not _isSiteOptionalFields Then
                    For Each ofo As ListItem In OptionalFieldOptions
                        If ofo.IsSelected Then
                            sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                        End If
                    Next
                Else
                    For Each ofo As ListItem In SiteOptionalFieldOptions
                        If ofo.IsSelected Then
                            sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                        End If
                    Next
                End If
                _barcodePDF417.EncodingMode = EncodingMode.Text
                ' Trim removes only the trailing space. With nothing selected the text stays
                ' "False~" or "True~", and OkChoice relies on that tilde ending to detect a
                ' missing field.
                _barcodePDF417.Text = sb.ToString().Trim()
            End If
            Return _barcodePDF417
        End Get
    End Property

    Public ReadOnly Property BarcodeQR As RadBarcodeQR
        Get
            ' Follows the same rebuild-on-read rule and the same flag~IDs text as BarcodePDF417.
            If BarcodeType Is GetType(RadBarcodeQR) Then
                _barcodeQR = New RadBarcodeQR
                Dim sb As StringBuilder = New StringBuilder()
                sb.Append(_isSiteOptionalFields.ToString() & "~")
                If Not _isSiteOptionalFields Then
                    For Each ofo As ListItem In OptionalFieldOptions
                        If ofo.IsSelected Then
                            sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                        End If
                    Next
                Else
                    For Each ofo As ListItem In SiteOptionalFieldOptions
                        If ofo.IsSelected Then
                            sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                        End If
                    Next
                End If

                ' Uses byte mode with version 10 for every QR this dialog builds, whatever the
                ' length of the ID list.
                _barcodeQR.Mode = Modes.CodeMode.Byte
                _barcodeQR.Version = 10
                _barcodeQR.Text = sb.ToString().Trim()
            End If
            Return _barcodeQR
        End Get
    End Property
    Public ReadOnly Property Barcode As ValvivioBarcode
        Get
            If BarcodeType IsNot Nothing Then
                ' The cache is rebuilt only when it is empty or the wrapped barcode's type differs
                ' from the selection. Changing the field checkboxes alone does not refresh it
                ' until OkChoice clears _barcode.
                If _barcode Is Nothing OrElse BarcodeType IsNot _barcode.Barcode.GetType() Then
                    Dim bc As BarcodeBase = Nothing

                    ' PDF417 and QR have no case here and reach Case Else, leaving bc as Nothing.
                    ' They are built by their own getters instead.
                    Select Case BarcodeType
                        Case GetType(RadBarcode11)
                            bc = New RadBarcode11()
                        Case GetType(RadBarcode128)
                            bc = New RadBarcode128()
                        Case GetType(RadBarcode128A)
                            bc = New RadBarcode128A()
                        Case GetType(RadBarcode128B)
                            bc = New RadBarcode128B()
                        Case GetType(RadBarcode128C)
                            bc = New RadBarcode128C()
                        Case GetType(RadBarcode25Interleaved)
                            bc = New RadBarcode25Interleaved()
                        Case GetType(RadBarcode25Standard)
                            bc = New RadBarcode25Standard()
                        Case GetType(RadBarcode39)
                            bc = New RadBarcode39()
                        Case GetType(RadBarcode39Extended)
                            bc = New RadBarcode39Extended()
                        Case GetType(RadBarcode93)
                            bc = New RadBarcode93()
                        Case GetType(RadBarcode93Extended)
                            bc = New RadBarcode93Extended()
                        Case GetType(RadBarcodeCodebar)
                            bc = New RadBarcodeCodebar()
                        Case GetType(RadBarcodeEAN13)
                            bc = New RadBarcodeEAN13()
                        Case GetType(RadBarcodeEAN8)
                            bc = New RadBarcodeEAN8()
                        Case GetType(RadBarcodeMSI)
                            bc = New RadBarcodeMSI()
                        Case GetType(RadBarcodePostnet)
                            bc = New RadBarcodePostnet()
                        Case GetType(RadBarcodeUPCA)
                            bc = New RadBarcodeUPCA()
                        Case GetType(RadBarcodeUPCE)
                            bc = New RadBarcodeUPCE()
                        Case GetType(RadBarcodeUPCSupplement2)
                            bc = New RadBarcodeUPCSupplement2()
                        Case GetType(RadBarcodeUPCSupplement5)
                            bc = New RadBarcodeUPCSupplement5()
                        Case Else

                    End Select

                    If bc IsNot Nothing Then
                        ' The bar text is a fixed placeholder. The selected field IDs go to
                        ' ValvivioBarcode separately, without the flag and tilde prefix.
                        bc.Text = CStr(12345)
                        bc.RestrictAspectRatio = True
                        Dim sb As StringBuilder = New StringBuilder()
                        If Not _isSiteOptionalFields Then
                            For Each ofo As ListItem In OptionalFieldOptions
                                If ofo.IsSelected Then
                                    sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                                End If
                            Next
                        Else
                            For Each ofo As ListItem In SiteOptionalFieldOptions
                                If ofo.IsSelected Then
                                    sb.Append(DirectCast(ofo.Value, OptionalField).ID.ToString() & " ")
                                End If
                            Next
                        End If
                        ' Unlike the PDF417 and QR text, the ID string here has no flag or tilde.
                        ' The flag and the hide-text setting are passed as separate arguments.
                        _barcode = New ValvivioBarcode(_isSiteOptionalFields, sb.ToString().Trim(), bc, HideBarCodeText)
                    End If
                End If
            End If
            Return _barcode
        End Get
    End Property

    Public Property BarcodeType As Type
        Get
            Return _barcodeType
        End Get
        Set(value As Type)
            _barcodeType = value
            ' Also signals Barcode so a bound preview re-reads the getter, which rebuilds it for
            ' the new type.
            RaiseEvent PropertyChanged(Me, BarcodeTypePropertyChanged)
            RaiseEvent PropertyChanged(Me, BarcodePropertyChanged)
        End Set
    End Property

    Public ReadOnly Property BarcodeTypeOptions As List(Of ListItem)
        Get
            ' Built once and cached. The display text is the type name, and the Type is the value
            ' bound back into BarcodeType.
            If _barcodeTypeOptions Is Nothing Then
                _barcodeTypeOptions = New List(Of ListItem)
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode11), "RadBarcode11"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode128), "RadBarcode128"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode128A), "RadBarcode128A"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode128B), "RadBarcode128B"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode128C), "RadBarcode128C"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode25Interleaved), "RadBarcode25Interleaved"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode25Standard), "RadBarcode25Standard"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode39), "RadBarcode39"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode39Extended), "RadBarcode39Extended"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode93), "RadBarcode93"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcode93Extended), "RadBarcode93Extended"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeCodebar), "RadBarcodeCodebar"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeEAN13), "RadBarcodeEAN13"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeEAN8), "RadBarcodeEAN8"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeMSI), "RadBarcodeMSI"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodePDF417), "RadBarcodePDF417"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodePostnet), "RadBarcodePostnet"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeQR), "RadBarcodeQR"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeUPCA), "RadBarcodeUPCA"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeUPCE), "RadBarcodeUPCE"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeUPCSupplement2), "RadBarcodeUPCSupplement2"))
                _barcodeTypeOptions.Add(New ListItem(GetType(RadBarcodeUPCSupplement5), "RadBarcodeUPCSupplement5"))
            End If
            Return _barcodeTypeOptions
        End Get

    End Property

    Public ReadOnly Property OptionalFieldOptions As List(Of ListItem)
        Get
            ' Built once from the common optional fields, so the checkbox state kept in each
            ' ListItem's IsSelected persists while the dialog is open.
            If _optionalFieldOptions Is Nothing Then
                _optionalFieldOptions = New List(Of ListItem)
                For Each odv As OptionalField In ApplicationSettings.CommonOptionalFields
                    _optionalFieldOptions.Add(New ListItem(odv, "", ""))
                Next
            End If

            Return _optionalFieldOptions

        End Get
    End Property

    Public ReadOnly Property SiteOptionalFieldOptions As List(Of ListItem)
        Get
            ' Same lazy, cached build as OptionalFieldOptions, but from the site optional fields.
            If _siteOptionalFieldOptions Is Nothing Then
                _siteOptionalFieldOptions = New List(Of ListItem)
                For Each odv As OptionalField In ApplicationSettings.SiteOptionalFields
                    _siteOptionalFieldOptions.Add(New ListItem(odv, "", ""))
                Next
            End If

            Return _siteOptionalFieldOptions

        End Get
    End Property

    Public Property IsSiteOptionalFields As Boolean
        Get
            Return _isSiteOptionalFields
        End Get
        Set(value As Boolean)
            ' Decides which list the barcode getters read. The other list's selections are kept
            ' but ignored.
            _isSiteOptionalFields = value

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSiteOptionalFields)))
        End Set
    End Property

    Public ReadOnly Property DisplaySiteOptionalFields As Boolean
        Get
            ' Fixed by the constructor argument, so no change notification is needed.
            Return _canUseSiteOptionalFields
        End Get
    End Property

    Public Property IncludeChecksum As Boolean
        Get
            Return _includeChecksum
        End Get
        Set(value As Boolean)
            ' Turning the checksum off also turns off showing it, because a checksum that is not
            ' included cannot be displayed.
            _includeChecksum = value
            If Not _includeChecksum Then
                _showChecksum = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.ShowChecksum)))
            End If
        End Set
    End Property

    Public Property ShowChecksum As Boolean
        Get
            Return _showChecksum
        End Get
        Set(value As Boolean)
            ' Showing the checksum forces it to be included and forces the text to be visible,
            ' since the checksum appears in that text. Each forced change raises its own
            ' notification.
            _showChecksum = value
            If _showChecksum Then
                If Not Me._includeChecksum Then
                    Me._includeChecksum = True
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.IncludeChecksum)))
                End If
                If Me._hideBarCodeText Then
                    Me._hideBarCodeText = False
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.HideBarCodeText)))
                End If
            End If
        End Set
    End Property

    Public Property WPFHeight As Double
        Get
            ' With _height at 1.5 inches this returns 1.5 × 96 = 144. Setting 192 stores 192 / 96
            ' = 2 inches.
            Return _height * wpfUnitModifier
        End Get
        Set(value As Double)
            _height = value / wpfUnitModifier
        End Set
    End Property

    Public Property WPFWidth As Double
        Get
            ' Same conversion as WPFHeight. A stored 2.5 inches reads as 240.
            Return _width * wpfUnitModifier
        End Get
        Set(value As Double)
            _width = value / wpfUnitModifier
        End Set
    End Property

    Public Property Height As Double
        Get
            ' _height is in inches. In inches, 2 reads back as 2. In millimetres, 2 inches reads as 2 /
            ' 0.03937, which is about 50.8.
            Return _height / unitModifier
        End Get
        Set(value As Double)
            ' This converts the entered value to inches, so 50 in millimetres stores 50 × 0.03937 = 1.9685.
            _height = value * unitModifier
        End Set
    End Property

    Public Property Width As Double
        Get
            ' Converts the stored inches into the current unit, exactly as Height does. For
            ' example, 2 inches shown in centimetres is 2 / 0.3937, about 5.08.
            Return _width / unitModifier
        End Get
        Set(value As Double)
            ' Stores the entered value in inches. For example, 10 centimetres becomes 10 × 0.3937
            ' = 3.937.
            _width = value * unitModifier
        End Set
    End Property

    Public Property Unit As Enums.MeasurementUnit
        Get
            Return _unit
        End Get
        Set(value As Enums.MeasurementUnit)
            ' The stored inches do not change. Only the displayed numbers are re-read, so 1 inch
            ' becomes 2.54 after switching to centimetres.
            _unit = value
            RaiseEvent PropertyChanged(Me, HeightPropertyChanged)
            RaiseEvent PropertyChanged(Me, WidthPropertyChanged)
        End Set
    End Property

    Private ReadOnly Property unitModifier As Double
        Get
            ' Inches uses 1, Millimeters 0.03937 and Centimeters 0.3937. Any other enum value falls through
            ' with 0.03937.
            Dim modifier As Double = 0.03937
            Select Case Unit
                Case Enums.MeasurementUnit.Inches
                    modifier = 1
                Case Enums.MeasurementUnit.Millimeters
                    modifier = modifier
                Case Enums.MeasurementUnit.Centimeters
                    ' The centimetre factor comes from ten times the millimetre factor, 0.03937 ×
                    ' 10 = 0.3937.
                    modifier *= 10
            End Select
            Return modifier
        End Get
    End Property

    Public Property Message As String
        Get
            Return _message
        End Get
        Private Set(value As String)
            ' The setter is private, so messages come only from OkChoice's validation. The
            ' notification lets the dialog show the new text.
            _message = value
            RaiseEvent PropertyChanged(Me, MessagePropertyChanged)
        End Set
    End Property

    Public Sub New(ByVal canUseSiteOptionalFields As Boolean)
        ' Only records whether the site list may be offered. The option lists themselves are built
        ' lazily on first read.
        _canUseSiteOptionalFields = canUseSiteOptionalFields
    End Sub

    Private Sub OkChoice()
        Dim canClose As Boolean = True

        ' Clearing all three caches makes the getters below rebuild from the current type and
        ' checkbox state, rather than returning a barcode built before later changes.
        _barcode = Nothing
        _barcodePDF417 = Nothing
        _barcodeQR = Nothing
        ' The non-short-circuit And evaluates all three getters. For a PDF417 or QR type, Barcode
        ' stays Nothing and the matching getter supplies the control. For a linear type, the
        ' opposite holds.
        If BarcodeType Is Nothing OrElse (Barcode Is Nothing And BarcodePDF417 Is Nothing And BarcodeQR Is Nothing) Then
            Message = CStr(LocalizationExtension.GetResource("BarcodeTypeMissing", Nothing))
            canClose = False
            'IAA - 4215 - Inadvertent requirement change to now require the optional field if not Site optional field
        ElseIf (Barcode IsNot Nothing AndAlso String.IsNullOrWhiteSpace(Barcode.OptionalFieldIDs)) OrElse (BarcodePDF417 IsNot Nothing AndAlso BarcodePDF417.Text.EndsWith("~")) OrElse (BarcodeQR IsNot Nothing AndAlso BarcodeQR.Text.EndsWith("~")) Then

            ' The linear check is on OptionalFieldIDs, which has no prefix. The PDF417 and QR
            ' Text always begins with the flag and tilde, so no field is selected when it ends there.
            Message = CStr(LocalizationExtension.GetResource("BarcodeOptionalFieldMissing", Nothing))
            canClose = False
            'IAA - 4215 - End of change



        End If
        ' On failure the dialog stays open with Message set. Otherwise it closes through the base
        ' dialog's CloseChoice.
        If canClose Then
            CloseChoice()
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared argument instances are reused for each notification, so raising an event allocates
    ''' nothing new.
    ''' </summary>
    Private Shared ReadOnly BarcodePropertyChanged As New PropertyChangedEventArgs(NameOf(Barcode))
    Private Shared ReadOnly BarcodeTypePropertyChanged As New PropertyChangedEventArgs(NameOf(BarcodeType))
    Private Shared ReadOnly MessagePropertyChanged As New PropertyChangedEventArgs(NameOf(Message))
    Private Shared ReadOnly HeightPropertyChanged As New PropertyChangedEventArgs(NameOf(Height))
    Private Shared ReadOnly WidthPropertyChanged As New PropertyChangedEventArgs(NameOf(Width))
    Private Shared ReadOnly WPFHeightPropertyChanged As New PropertyChangedEventArgs(NameOf(WPFHeight))
    Private Shared ReadOnly WPFWidthPropertyChanged As New PropertyChangedEventArgs(NameOf(WPFWidth))
End Class
