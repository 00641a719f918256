Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension
Imports Telerik.Windows.Controls

''' <summary>
''' View model of the card print preview dialog. It holds a front and a back preview, each with its
''' own site and template, prints for one owner or for a batch of credential rows, and preselects
''' templates from the user's preferences.
''' </summary>
Class CardPrintPreviewViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

#Region "Public Properties"
    Private _selectedCardTemplate As Template
    Private _auroraCardTemplate As AuroraCardTemplate

    Private _selectedCardBackTemplate As Template
    Private _auroraCardBackTemplate As AuroraCardTemplate

    Private _credential As Credential
    Private _owner As Person
    Private _frontSite As Site
    Private _backSite As Site
    Private _visit As Visit

    Private _templateType As CardTemplateType
    Private _templateOptions As List(Of Object)
    Private _backTemplateOptions As List(Of Object)
    Private _siteOptions As List(Of Object)
    Private _backSiteOptions As List(Of Object)

    Private _batchSize As Integer
    Private _batchSizeOptions As List(Of Integer)

    Private stylesDictionary As ResourceDictionary

    Public Property SelectedSite As Site
        Get
            Return _frontSite
        End Get
        Set(value As Site)
            _frontSite = value
            ' The preview is reloaded only when a template is chosen. The template change is
            ' raised so bindings to the selection refresh with the new site.
            If _selectedCardTemplate IsNot Nothing Then
                AuroraCardTemplate.Load(_selectedCardTemplate, _owner, Credential, _frontSite, _visit)
                RaiseEvent PropertyChanged(Me, SelectedCardTemplatePropertyChangedEventArgs)
            End If
            RaiseEvent PropertyChanged(Me, SelectedSitePropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Event args are created once and reused on each raise.
    ''' </summary>
    Private SelectedSitePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedSite")

    Public Property SelectedCardTemplate As Template
        Get
            Return _selectedCardTemplate
        End Get
        Set(value As Template)
            _selectedCardTemplate = value
            If _owner IsNot Nothing Then
                AuroraCardTemplate.Load(_selectedCardTemplate, _owner, Credential, _frontSite, _visit)
            Else
                AuroraCardTemplate.Load(_selectedCardTemplate)
                ' Without an owner the bare template is shown. This rebuilds both the front and
                ' back preview controls, so the other side is reloaded too.
                ResetPreviewTemplates()
            End If
            RaiseEvent PropertyChanged(Me, SelectedCardTemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, AuroraCardTemplatePropertyChangedEventArgs)
        End Set
    End Property


    Private SelectedCardTemplatePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedCardTemplate")
    Public ReadOnly Property AuroraCardTemplate As AuroraCardTemplate
        Get
            Return _auroraCardTemplate
        End Get
    End Property

    Private AuroraCardTemplatePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AuroraCardTemplate")

    Public Property SelectedBackSite As Site
        Get
            Return _backSite
        End Get
        Set(value As Site)
            _backSite = value
            ' Unlike the front site, the back preview is reloaded only when an owner is set.
            If _selectedCardBackTemplate IsNot Nothing Then
                If _owner IsNot Nothing Then
                    AuroraCardBackTemplate.Load(_selectedCardBackTemplate, _owner, Credential, _backSite, _visit)
                End If
                RaiseEvent PropertyChanged(Me, SelectedCardBackTemplatePropertyChangedEventArgs)
            End If
            RaiseEvent PropertyChanged(Me, SelectedBackSitePropertyChangedEventArgs)
        End Set
    End Property

    Private SelectedBackSitePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedBackSite")

    Public Property SelectedCardBackTemplate As Template
        Get
            Return _selectedCardBackTemplate
        End Get
        Set(value As Template)
            _selectedCardBackTemplate = value
            If _owner IsNot Nothing Then
                AuroraCardBackTemplate.Load(_selectedCardBackTemplate, _owner, Credential, _backSite, _visit)
            Else
                AuroraCardBackTemplate.Load(_selectedCardBackTemplate)
                ResetPreviewTemplates()
            End If
            RaiseEvent PropertyChanged(Me, SelectedCardBackTemplatePropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, AuroraCardBackTemplatePropertyChangedEventArgs)
        End Set
    End Property

    Private SelectedCardBackTemplatePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SelectedCardBackTemplate")

    Public ReadOnly Property AuroraCardBackTemplate As AuroraCardTemplate
        Get
            Return _auroraCardBackTemplate
        End Get
    End Property

    Private AuroraCardBackTemplatePropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AuroraCardBackTemplate")

    Public ReadOnly Property Owner As Person
        Get
            Return _owner
        End Get
    End Property

    Public ReadOnly Property TemplateOptions As List(Of Object)
        Get
            Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

            ' With a principal that is not a ValvivioPrincipal the list is not built and Nothing
            ' is returned.
            If user IsNot Nothing Then
                ' Built once and cached. ReloadTemplateOptions clears the cache so the next read
                ' rebuilds it.
                If _templateOptions Is Nothing Then
                    If _credential IsNot Nothing Then
                        ' With a credential, this lists Cards or Both templates that are global or
                        ' allowed for that credential. With a visit, it lists Visit templates that
                        ' are global or allowed for the user's sites. Otherwise it lists any
                        ' template allowed for the user's sites.
                        _templateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) ((t.CardTemplateType = CardTemplateType.Cards Or t.CardTemplateType = CardTemplateType.Both) AndAlso ((t.IsGloballyAccessible OrElse t.IsAvailableForCardPrinting(Credential))))))
                    ElseIf _visit IsNot Nothing Then
                        _templateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) t.CardTemplateType = CardTemplateType.Visit AndAlso (t.IsGloballyAccessible OrElse t.IsAvailableForCardPrinting(user.Sites.ToList))))
                    Else
                        _templateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) t.IsAvailableForCardPrinting(user.Sites.ToList)))
                    End If
                    _templateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
                End If
            End If

            Return _templateOptions
        End Get
    End Property

    Public ReadOnly Property BackTemplateOptions As List(Of Object)
        Get
            Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

            If user IsNot Nothing Then
                If _backTemplateOptions Is Nothing Then
                    If _credential IsNot Nothing Then
                        ' Same filters as TemplateOptions, but built as a separate list with its
                        ' own NotUsed item, since a WPF element can have only one parent.
                        _backTemplateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) ((t.CardTemplateType = CardTemplateType.Cards Or t.CardTemplateType = CardTemplateType.Both) AndAlso ((t.IsGloballyAccessible OrElse t.IsAvailableForCardPrinting(Credential))))))
                    ElseIf _visit IsNot Nothing Then
                        _backTemplateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) t.CardTemplateType = CardTemplateType.Visit AndAlso (t.IsGloballyAccessible OrElse t.IsAvailableForCardPrinting(user.Sites.ToList))))
                    Else
                        _backTemplateOptions = New List(Of Object)(ApplicationSettings.GlobalCardTemplates.Where(Function(t) t.IsAvailableForCardPrinting(user.Sites.ToList)))
                    End If
                    _backTemplateOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
                End If
            End If

            Return _backTemplateOptions
        End Get
    End Property

    Public ReadOnly Property SiteOptions As List(Of Object)
        Get
            Return _siteOptions
        End Get
    End Property

    Public ReadOnly Property BackSiteOptions As List(Of Object)
        Get
            Return _backSiteOptions
        End Get
    End Property

    Public ReadOnly Property Credential As Credential
        Get
            Return _credential
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        _batchSize = 1
        'Normal constructor used for Global Templates
        _auroraCardTemplate = New AuroraCardTemplate
        _auroraCardTemplate.ReadOnly = True
        _auroraCardTemplate.Zoom = 0.5
        _auroraCardTemplate.ZoomEnabled = False

        _auroraCardBackTemplate = New AuroraCardTemplate
        _auroraCardBackTemplate.ReadOnly = True
        _auroraCardBackTemplate.Zoom = 0.5
        _auroraCardBackTemplate.ZoomEnabled = False

        ' Requires the current principal to be a ValvivioPrincipal, because CType throws for any
        ' other principal type.
        _siteOptions = New List(Of Object)(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Select(Function(es) es))
        _templateOptions = Nothing
        ' With no credential set, this selects the visit template preferences.
        setTemplateOptions()
    End Sub

    Public Sub New(owner As Person)
        If owner Is Nothing Then
            Throw New ArgumentException(ResourceTools.LocalizationExtension.GetResource("NoPersonToPrint", Nothing), "owner")
        End If
        _batchSize = 1
        _owner = owner
        _auroraCardTemplate = New AuroraCardTemplate
        _auroraCardTemplate.ReadOnly = True

        _auroraCardBackTemplate = New AuroraCardTemplate
        _auroraCardBackTemplate.ReadOnly = True

        _siteOptions = New List(Of Object)(owner.EnrolledSites.Select(Function(es) es.Site))
        ' Index 0 is a NotUsed item, which is why the option lists are List(Of Object). The
        ' parameterless constructor and ReloadSiteOptions add no such item.
        _siteOptions.Insert(0, New ComboBoxItem With {.Content = GetResource("NotUsed", Nothing)})
        setTemplateOptions()
    End Sub

    Public Sub New(owner As Person, credential As Credential)
        ' The owner constructor runs first and already applies the visit template preferences,
        ' because _credential is still Nothing then. The second setTemplateOptions applies the
        ' card preferences, and a side with no matching card preference keeps the visit choice.
        MyClass.New(owner)
        If credential Is Nothing Then
            Throw New ArgumentException("Please provide the credential that this template will be printed for", "credential")
        End If
        _batchSize = 1
        _credential = credential
        setTemplateOptions()
    End Sub

    Public Sub New(owner As Person, visit As Visit)
        ' The owner constructor already applied the visit preferences. They are applied again once
        ' _visit is set so the previews load with the visit.
        MyClass.New(owner)
        If visit Is Nothing Then
            Throw New ArgumentException("Please provide the visit that this template will be printed for", "visit")
        End If
        _batchSize = 1
        _visit = visit

        setTemplateOptions()
    End Sub
#End Region

#Region "Public Methods/Functions"

    Public Property BatchSize As Integer
        Get
            Return _batchSize
        End Get
        Set(value As Integer)
            _batchSize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchSize"))
        End Set
    End Property

    Public ReadOnly Property BatchSizeOptions As List(Of Integer)
        Get
            If _batchSizeOptions Is Nothing Then
                _batchSizeOptions = New List(Of Integer)
                ' Gives 1, 5, 10, 20, 30, 40 and 50, built once.
                _batchSizeOptions.Add(1)
                _batchSizeOptions.Add(5)
                For i = 10 To 50 Step 10
                    _batchSizeOptions.Add(i)
                Next
            End If
            Return _batchSizeOptions
        End Get
    End Property

    Protected Overrides Sub CloseChoice()
        ' The dialog stays open when a check fails or the operator declines, so the selection can
        ' be corrected.
        If Not Print() Then Return
        MyBase.CloseChoice()
    End Sub

    ''' <summary>
    ''' Print the templates for the currently set Owner and Credential or Visit
    ''' </summary>
    ''' <returns>bool true if printing was successful</returns>
    Public Function Print() As Boolean
        'Some pre checks to warn about possible issues with printing
        If SelectedCardTemplate Is Nothing Then
            MessageBox.Show(GetResource("PrintTemplateNotSelected", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
            Return False
        End If

        'Checks to see if the A/V template is for a specific site and that a site has been selected in the dialog
        If AuroraCardTemplate.CardTemplateType = CardTemplateType.Both AndAlso SelectedSite Is Nothing OrElse
           (SelectedCardBackTemplate IsNot Nothing AndAlso AuroraCardBackTemplate.CardTemplateType = CardTemplateType.Both AndAlso SelectedBackSite Is Nothing) Then

            ' AndAlso binds tighter than OrElse. This asks when the front is a Both template with
            ' no front site, or when a back is chosen, is Both and has no back site. Answering Yes
            ' goes on to the size check.
            Dim printAnyway As MessageBoxResult = MessageBox.Show(GetResource("CardTemplateSiteMissingConfirm", Nothing), GetResource("Confirm", Nothing), MessageBoxButton.YesNo)

            If printAnyway = MessageBoxResult.No Then
                Return False
            End If
        End If

        'If we've been provided two templates (Front and Back) we check to make sure that they are the same 
        'physically (size), otherwise this MAY cause unexpected results in the printing process. 
        If SelectedCardBackTemplate IsNot Nothing Then

            ' Sides are compared exactly. Same orientation needs equal sides, and opposite
            ' orientation needs them swapped. A front 2.125 wide and 3.375 high passes with a back
            ' 3.375 wide and 2.125 high, but fails against 3.375 by 2.0. A square template counts
            ' as not taller than wide.
            Dim SelectedCardTemplateIsTallerThanWide As Boolean = SelectedCardTemplate.Height > SelectedCardTemplate.Width
            Dim SelectedCardBackTemplateIsTallerThanWide As Boolean = SelectedCardBackTemplate.Height > SelectedCardBackTemplate.Width

            'If both are oriented the same
            If SelectedCardTemplateIsTallerThanWide = SelectedCardBackTemplateIsTallerThanWide Then
                If SelectedCardBackTemplate.Height <> SelectedCardTemplate.Height OrElse Not SelectedCardBackTemplate.Width = SelectedCardTemplate.Width Then
                    MessageBox.Show(GetResource("PrintTemplatesMismatch", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
                    Return False
                End If
                'Else they are different orientations so we make sure that they are the same overall size otherwise we know that their physical sizes do not match and exit
            ElseIf SelectedCardBackTemplate.Height <> SelectedCardTemplate.Width OrElse Not SelectedCardBackTemplate.Width = SelectedCardTemplate.Height Then
                MessageBox.Show(GetResource("PrintTemplatesMismatch", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
                Return False
            End If
        End If

        'Lets print out our template(s)
        Dim printDlg As New PrintDialog
        If printDlg.ShowDialog Then
            If SelectedCardBackTemplate IsNot Nothing Then
                ' Front and back go into one print job, front first, named surname then given
                ' name.
                PrintTemplate(New AuroraCardTemplate() {AuroraCardTemplate, AuroraCardBackTemplate}, printDlg, $"{_owner?.Surname} {_owner?.GivenName}")
            Else
                PrintTemplate(New AuroraCardTemplate() {AuroraCardTemplate}, printDlg, $"{_owner?.Surname} {_owner?.GivenName}")
            End If

        End If

        ' Also True when the operator cancels the system print dialog, so CloseChoice still closes
        ' this dialog.
        Return True
    End Function

    ''' <summary>
    ''' Print all templates for the provided datatable of rows (CredentialRow) and set quantity (batchsize)
    ''' </summary>
    ''' <param name="selectedCredentialRows">The datarows for each of the credentials that will be printed</param>
    ''' <returns>bool true if printing was succesful</returns>
    Public Function Print(selectedCredentialRows As DataTable) As Boolean

        ' An empty or missing selection throws instead of showing a message, so callers must catch
        ' it or check before calling.
        If selectedCredentialRows Is Nothing OrElse selectedCredentialRows.Rows.Count = 0 Then
            Throw New ArgumentException(ResourceTools.LocalizationExtension.GetResource("BulkPrintSelectCredentials", Nothing))
        End If

        'Some pre checks to warn about possible issues with printing
        If SelectedCardTemplate Is Nothing Then
            MessageBox.Show(GetResource("PrintTemplateNotSelected", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
            Return False
        End If
        'Checks to see if the A/V template is for a specific site and that a site has been selected in the dialog
        If AuroraCardTemplate.CardTemplateType = CardTemplateType.Both AndAlso SelectedSite Is Nothing OrElse
           (SelectedCardBackTemplate IsNot Nothing AndAlso AuroraCardBackTemplate.CardTemplateType = CardTemplateType.Both AndAlso SelectedBackSite Is Nothing) Then

            Dim printAnyway As MessageBoxResult = MessageBox.Show(GetResource("CardTemplateSiteMissingConfirm", Nothing), GetResource("Confirm", Nothing), MessageBoxButton.YesNo)

            If printAnyway = MessageBoxResult.No Then
                Return False
            End If
        End If
        'If we've been provided two templates (Front and Back) we check to make sure that they are the same 
        'physically (size), otherwise this MAY cause unexpected results in the printing process. 
        If SelectedCardBackTemplate IsNot Nothing Then

            Dim SelectedCardTemplateIsTallerThanWide As Boolean = SelectedCardTemplate.Height > SelectedCardTemplate.Width
            Dim SelectedCardBackTemplateIsTallerThanWide As Boolean = SelectedCardBackTemplate.Height > SelectedCardBackTemplate.Width

            'If both are oriented the same
            If SelectedCardTemplateIsTallerThanWide = SelectedCardBackTemplateIsTallerThanWide Then
                If SelectedCardBackTemplate.Height <> SelectedCardTemplate.Height OrElse Not SelectedCardBackTemplate.Width = SelectedCardTemplate.Width Then
                    MessageBox.Show(GetResource("PrintTemplatesMismatch", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
                    Return False
                End If
                'Else they are different orientations so we make sure that they are the same overall size otherwise we know that their physical sizes do not match and exit
            ElseIf SelectedCardBackTemplate.Height <> SelectedCardTemplate.Width OrElse Not SelectedCardBackTemplate.Width = SelectedCardTemplate.Height Then
                MessageBox.Show(GetResource("PrintTemplatesMismatch", Nothing), GetResource("PrintError", Nothing), MessageBoxButton.OK)
                Return False
            End If
        End If

        'Lets print out our template(s)
        Dim printDlg As New PrintDialog
        If printDlg.ShowDialog Then
            Dim confirmPrint As New ConfirmBatchPrint(selectedCredentialRows)
            ' Copied once before the loop, so changing BatchSize afterwards does not reach a
            ' running batch.
            confirmPrint.BatchSize = BatchSize

            ' The dialog styles are loaded once and kept for later batches and later calls.
            If stylesDictionary Is Nothing Then
                stylesDictionary = New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}
            End If

            ' firstPage takes the page just printed before Page is advanced. The loop ends when it
            ' reaches the number of page options, or on cancel.
            Dim firstPage As Integer = 0
            'While we have not previously cancelled
            While firstPage < confirmPrint.Pager.PageNumberOptions.Count
                'We assume that we are cancelling, unless the dialog window sets this to False
                confirmPrint.WasCancelled = True

                ' A new window is built for each batch with the same ConfirmBatchPrint as its
                ' context, so its Page and BatchSize carry over between batches.
                Dim dlgWnd As New ValvivioDialogWindow With {.Title = ResourceTools.LocalizationExtension.GetResource("BulkPrintBatch", Nothing), .Style = stylesDictionary("BulkPrintPrintConfirm"), .Height = 500, .Width = 300, .SizeToContent = SizeToContent.Manual, .DataContext = confirmPrint}
                dlgWnd.ShowDialog()

                'If we were not cancelled otherwise we just exit
                If Not confirmPrint.WasCancelled Then
                    'Lets get all credentials
                    Dim printCredentials As List(Of Credential) = confirmPrint.Pager.Credentials.ToList

                    'Then we print everything in this batch
                    For Each cred As Credential In printCredentials
                        ' The shared preview controls are reloaded per credential and printed at
                        ' once, so each job carries that credential and its parent person. The
                        ' parent must be a Person or the cast throws.
                        AuroraCardTemplate.Load(_selectedCardTemplate, CType(cred.Parent, Person), cred, _frontSite, _visit)

                        If SelectedCardBackTemplate IsNot Nothing Then
                            AuroraCardBackTemplate.Load(_selectedCardBackTemplate, CType(cred.Parent, Person), cred, _backSite, _visit)
                            ' Batch job names are given name, surname and card number, in that
                            ' order.
                            PrintTemplate(New AuroraCardTemplate() {AuroraCardTemplate, AuroraCardBackTemplate}, printDlg, $"{CType(cred.Parent, Person).GivenName} {CType(cred.Parent, Person).Surname}: {cred.CardNumber}")
                        Else
                            PrintTemplate(New AuroraCardTemplate() {AuroraCardTemplate}, printDlg, $"{CType(cred.Parent, Person).GivenName} {CType(cred.Parent, Person).Surname}: {cred.CardNumber}")
                        End If
                    Next
                Else
                    'we were cancelled so we exit
                    Exit While
                End If

                firstPage = confirmPrint.Page
                confirmPrint.Page += 1
                'After we've done a batch lets reset the preview
                ResetPreviewTemplates()
                'Keep only going until we reach the end
            End While

            'lets set our preview to be the first credential
            ResetPreviewTemplates()
        End If
        Return True
    End Function

    ''' <summary>
    ''' New controls are built instead of reloading the old ones, so data loaded for a batch
    ''' credential does not carry over. PropertyChanged is raised so bindings switch to the new
    ''' instances.
    ''' </summary>
    Private Sub ResetPreviewTemplates()
        _auroraCardTemplate = New AuroraCardTemplate
        AuroraCardTemplate.Load(_selectedCardTemplate)
        _auroraCardTemplate.ReadOnly = True
        _auroraCardTemplate.Zoom = 0.5
        _auroraCardTemplate.ZoomEnabled = False
        _auroraCardTemplate.ZoomControls.Visibility = Visibility.Hidden
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardTemplate"))

        _auroraCardBackTemplate = New AuroraCardTemplate
        AuroraCardBackTemplate.Load(_selectedCardBackTemplate)
        _auroraCardBackTemplate.ReadOnly = True
        _auroraCardBackTemplate.Zoom = 0.5
        _auroraCardBackTemplate.ZoomEnabled = False
        _auroraCardBackTemplate.ZoomControls.Visibility = Visibility.Hidden
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardBackTemplate"))
    End Sub

    ''' <summary>
    ''' Rebuilds both preview controls from the current selection. A side with no template stays an
    ''' empty control.
    ''' </summary>
    Public Sub ResetCardTemplateSize()
        _auroraCardTemplate = New AuroraCardTemplate
        If _selectedCardTemplate IsNot Nothing Then
            AuroraCardTemplate.Load(_selectedCardTemplate)
        End If
        _auroraCardTemplate.ReadOnly = True
        _auroraCardTemplate.Zoom = 0.5
        _auroraCardTemplate.ZoomEnabled = False
        _auroraCardTemplate.ZoomControls.Visibility = Visibility.Hidden
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardTemplate"))

        _auroraCardBackTemplate = New AuroraCardTemplate
        If _selectedCardBackTemplate IsNot Nothing Then
            AuroraCardBackTemplate.Load(_selectedCardBackTemplate)
        End If
        _auroraCardBackTemplate.ReadOnly = True
        _auroraCardBackTemplate.Zoom = 0.5
        _auroraCardBackTemplate.ZoomEnabled = False
        _auroraCardBackTemplate.ZoomControls.Visibility = Visibility.Hidden
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AuroraCardBackTemplate"))
    End Sub

    Public Sub ReloadSiteOptions()
        'For whatever reason if the SiteOptions already exist, clear them out
        If _siteOptions IsNot Nothing Then
            _siteOptions.Clear()
            _siteOptions = Nothing
        End If
        ' The reloaded list holds all of the principal's sites and no NotUsed item, as in the
        ' parameterless constructor.
        _siteOptions = New List(Of Object)(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Select(Function(es) es))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SiteOptions"))
    End Sub

    Public Sub ReloadTemplateOptions()
        'For whatever reason if the TemplateOptions already exist, clear them out
        If _templateOptions IsNot Nothing Then
            _templateOptions.Clear()
            _templateOptions = Nothing
        End If
        'For whatever reason if the BackTemplateOptions already exist, clear them out
        If _backTemplateOptions IsNot Nothing Then
            _backTemplateOptions.Clear()
            _backTemplateOptions = Nothing
        End If

        ' Raising the change makes bindings read the getters again, which rebuild the lists from
        ' the current settings.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TemplateOptions"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BackTemplateOptions"))
    End Sub
#End Region

#Region "Private Methods"
    Private Sub PrintTemplate(cTemplates As AuroraCardTemplate(), pdialog As PrintDialog, pDocName As String)
        Dim visuals As New List(Of FrameworkElement)
        Dim maxParams As New Size(0, 0)
        For Each cTemplate As AuroraCardTemplate In cTemplates
            Dim templateControl As Border = cTemplate.TemplateContent
            'Printable area height and width, based on the actual printables rotation (this will be where the printer is ACTUALLY outputting)
            Dim capabilities As Printing.PrintCapabilities = pdialog.PrintQueue.GetPrintCapabilities()
            ' Card sizes are multiplied by 96 to get WPF device-independent units of 1/96 inch, so
            ' a 3.375 inch card width gives 324.
            Dim templateWidth As Double = cTemplate.CardWidth * 96.0
            Dim templateHeight As Double = cTemplate.CardHeight * 96.0
            ' OriginHeight and OriginWidth are the top and left offsets of the printable area, not
            ' its size. They are added to the page size and used as the arrange origin so the card
            ' sits past the unprintable margin.
            Dim capHeight As Double = capabilities.PageImageableArea.OriginHeight
            Dim capWidth As Double = capabilities.PageImageableArea.OriginWidth

            Dim printSize As Size
            'Check if the paper is inverted
            'PageMediaSize reports the actual page size as if it were predefined (not rotated)
            Dim paperPrintSize As Printing.PageMediaSize = pdialog.PrintTicket.PageMediaSize

            ' Rotate when the paper orientation and the card's long side disagree. A 3.375 by
            ' 2.125 card is 324 by 204 units, so on a portrait ticket it is turned 90 degrees and
            ' the page becomes 204 plus the top offset wide and 324 plus the left offset high.
            If (pdialog.PrintTicket.PageOrientation = Printing.PageOrientation.Portrait AndAlso
                   templateWidth > templateHeight) OrElse
                   (pdialog.PrintTicket.PageOrientation = Printing.PageOrientation.Landscape AndAlso
                   templateHeight > templateWidth) Then

                'paper rotated, rotate on program, and reverse size config
                printSize = New Size(templateHeight + capHeight, templateWidth + capWidth)
                ' LayoutTransform, unlike RenderTransform, takes part in measure and arrange, so
                ' the rotated card is laid out with its swapped bounds.
                templateControl.LayoutTransform = New RotateTransform(90)
            Else
                'No rotation, size as is
                printSize = New Size(templateWidth + capWidth, templateHeight + capHeight)
            End If

            ' The first template's page size is used for the whole document, and the back page
            ' gets the same size. The size check in Print keeps front and back to the same
            ' physical dimensions.
            If maxParams.Height = 0 Or maxParams.Width = 0 Then
                maxParams = printSize
            End If

            templateControl.Arrange(New Rect(New Point(capWidth, capHeight), printSize))
            templateControl.Measure(printSize)
            templateControl.UpdateLayout()

            visuals.Add(templateControl)

        Next

        If visuals.Count > 0 Then
            Dim pages As New FrameworkElementPaginator(visuals)
            pages.PageSize = maxParams
            pdialog.PrintDocument(pages, pDocName)
        End If
    End Sub

    ''' <summary>
    ''' Preselects templates from the user's preferences, using visit template IDs when no
    ''' credential is set and card template IDs otherwise.
    ''' </summary>
    Private Sub setTemplateOptions()
        Dim tFrontIDstring As String = String.Empty, tBackIDstring As String = String.Empty
        If _credential Is Nothing Then
            'We are using a Visit here
            'We can safely ignore both _person and _credential, we are looking at the default visit templates here
            'get the pref settings for Visit Templates
            tFrontIDstring = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.VisitCardTemplateFrontID
            tBackIDstring = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.VisitCardTemplateBackID
        Else
            'We are using a Credential & Person combo
            'Find the preview of the template if it is in the default AuroraCardPrinterPreview template.
            If _owner IsNot Nothing AndAlso _credential IsNot Nothing Then
                tFrontIDstring = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.CardTemplateFrontID
                tBackIDstring = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.CardTemplateBackID
            End If
        End If
        If Not String.IsNullOrEmpty(tFrontIDstring) OrElse Not String.IsNullOrEmpty(tBackIDstring) Then
            ' IDs are matched by exact, case-sensitive comparison with t.ID.ToString. A side with
            ' no match keeps its current selection, and if several templates match, the last one
            ' wins. Setting through the properties reloads the previews and raises the changes.
            For Each t As Template In ApplicationSettings.GlobalCardTemplates
                If tFrontIDstring IsNot Nothing Then
                    If tFrontIDstring.Equals(t.ID.ToString) Then
                        'We found a match between the stored pref id and the template id from global templates
                        SelectedCardTemplate = t
                    End If
                End If
                If tBackIDstring IsNot Nothing Then
                    If tBackIDstring.Equals(t.ID.ToString) Then
                        'We found a match between the stored pref id and the template id from global templates
                        SelectedCardBackTemplate = t
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region "Public Events"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
#End Region

End Class
