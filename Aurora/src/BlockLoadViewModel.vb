' Holds and validates the settings for loading a range of credentials at once: person type,
' credential type, card format, batch number, start and stop card numbers, optional temporary
' dates and use limit, and the sites to add them to. Setters throw ValidationException, and
' several store the new value before re-running the IDataErrorInfo indexer, so the field can keep
' a value that then throws. The indexer combines data-annotation checks with cross-field rules,
' and Validate gathers the same checks, per-site validation and site and PIN rules into a caller's
' error list. Setting CredentialType resets CardFormat, and setting CardFormat drives BatchNumber,
' so the order of assignments matters. Site choices come from the current thread principal, which
' must be a ValvivioPrincipal.
Imports Valvivio.HelperClasses
Imports Valvivio.My.Resources
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Threading
Imports System.Windows.Data

Public Class BlockLoadViewModel
    Implements INotifyPropertyChanged, IDataErrorInfo

#Region "Private variables"
    ''' <summary>
    ''' Stays Nothing until the Type getter first reads it and fills in a default.
    ''' </summary>
    Private _type As PersonType
    Private _extendedEntry As Boolean
    Private _active As Boolean
    Private _hasLockdownAccess As Boolean
    Private _cardFormat As CardFormat
    ''' <summary>
    ''' Starts as Card, so the Card batch-number rules apply until another type is chosen.
    ''' </summary>
    Private _credentialType As Enums.CredentialType = Enums.CredentialType.Card
    ''' <summary>
    ''' Nullable so an empty entry is distinct from zero; the rules treat Nothing as missing.
    ''' </summary>
    Private _batchNumber As Integer?
    Private _cardNumberStart As Integer?
    Private _cardNumberStop As Integer?
    Private _temporary As Boolean
    Private _validFrom As Date?
    Private _validTo As Date?
    Private _limitedUses As Integer?
    ''' <summary>
    ''' Built lazily by BlockSitePossibilities; RefreshSitePossibilities does nothing while it is
    ''' still Nothing.
    ''' </summary>
    Private _blockaddsiteVMs As MTObservableCollection(Of BlockAddSiteViewModel)
    'VP application's override switch (override or clear if off)
    Private _deadboltOverrideEnabled As Boolean?
    'Used to enable the present 2 open toggle on property-tab
    Private _enablePresent2DoorToggle As Boolean?
#End Region

#Region "Properties"
    Public Property Type() As PersonType
        Get
            ' Default to the first type of Person if visitor not stated and default can't be visitor
            If _type Is Nothing Then
                ' Users in the VisitorUser role get the entry at index 1 of
                ' ApplicationSettings.PersonTypes, others the one at index 0; the choice is cached
                ' in the field after the first read.
                _type = ApplicationSettings.PersonTypes(If(Thread.CurrentPrincipal.IsInRole("VisitorUser"), 1, 0))
            End If
            Return _type
        End Get
        Set(value As PersonType)
            ' The check runs before the field is written, so a rejected value leaves the previous
            ' type in place.
            If Thread.CurrentPrincipal.IsInRole("VisitorUser") AndAlso Not value.IsVisitor Then
                Throw New ValidationException(Utils.GetDataValidationResource("MustBeVisitorType"))
            End If
            _type = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Type"))
        End Set
    End Property

    Public Property ExtendedEntry() As Boolean
        Get
            Return _extendedEntry
        End Get
        Set(value As Boolean)
            _extendedEntry = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExtendedEntry"))
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            _active = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Active"))
        End Set
    End Property

    Public Property HasLockdownAccess() As Boolean
        Get
            Return _hasLockdownAccess
        End Get
        Set(value As Boolean)
            _hasLockdownAccess = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasLockdownAccess"))
        End Set
    End Property

    Public Property CredentialType() As Enums.CredentialType
        Get
            Return _credentialType
        End Get
        Set(value As Enums.CredentialType)
            ' Only these three types are accepted; any other value throws before anything is
            ' changed.
            If value = Enums.CredentialType.Card OrElse value = Enums.CredentialType.Vehicle OrElse value = Enums.CredentialType.ExtendedCard Then
                _credentialType = value
            Else
                Throw New ValidationException(Utils.GetDataValidationResource("PleaseSelectSupportedCredentialType"))
            End If
            'Affects max card number range
            'set the card format for providing credential data
            If _credentialType = Enums.CredentialType.Card OrElse _credentialType = Enums.CredentialType.Vehicle Then
                ' Runs the full CardFormat setter with the new type already stored: with Nothing
                ' it leaves BatchNumber untouched, and its own check passes because Card and
                ' Vehicle must have no format.
                CardFormat = Nothing
                'Allow use of deadbolt override toggle on property-tab
                _enablePresent2DoorToggle = Nothing
                _deadboltOverrideEnabled = Nothing
                ' The toggle fields are written directly rather than through their setters, so
                ' their change events are raised by hand to refresh bindings.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnablePresent2DoorToggle"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeadboltOverrideEnabled"))
            Else
                'Extended card requires a cardnumber to be chosen. Setting to nothing can mess with validation catching the selected CF.
                'Disable the use of deadbolt override toggle on property-tab
                _enablePresent2DoorToggle = False
                ' CardFormat keeps its current value on this path, so a format chosen earlier
                ' still feeds the BatchNumber and card-number range rules.
                _deadboltOverrideEnabled = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnablePresent2DoorToggle"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeadboltOverrideEnabled"))
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialType"))
            ' The indexer's custom rule accepts the same three types as the guard above.
            Dim s As String = Me.Item("CredentialType")
            If Not String.IsNullOrEmpty(s) Then
                Throw New ValidationException(s)
            End If
        End Set
    End Property

    Public Property CardFormat() As CardFormat
        Get
            Return _cardFormat
        End Get
        Set(value As CardFormat)
            ' The field is written first, so the BatchNumber assignment below is checked against
            ' the new format, and the field keeps the new value even if a later check throws.
            _cardFormat = value
            If _cardFormat IsNot Nothing Then
                If _cardFormat.FacilityCodeLength > 0 Then
                    ' Copies the facility code into BatchNumber, which satisfies the ExtendedCard
                    ' rule that the batch must equal it; e.g. facility code 12 sets BatchNumber to
                    ' 12. Under Card or Vehicle the code must also lie in 0 to 255 or the
                    ' BatchNumber setter throws.
                    BatchNumber = _cardFormat.FacilityCode
                Else
                    ' Under ExtendedCard, Nothing passes every BatchNumber rule; under Card or
                    ' Vehicle it throws RequiredCardNumber from the BatchNumber setter before the
                    ' CardFormat check below runs.
                    BatchNumber = Nothing
                End If
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardFormat"))
            ' Card-number limits depend on the format's MaxCardNumber, so both range fields are
            ' told to re-validate.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStart"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStop"))
            ' For ExtendedCard a missing format throws CardFormatMissing; for Card or Vehicle any
            ' non-null format throws CardFormatNotSupportedForCredentialType.
            Dim s As String = Me.Item("CardFormat")
            If Not String.IsNullOrEmpty(s) Then
                Throw New ValidationException(s)
            End If
        End Set
    End Property

    Public Property BatchNumber() As Integer?
        Get
            Return _batchNumber
        End Get
        Set(value As Integer?)
            ' Card and Vehicle need a batch from 0 to 255 inclusive; e.g. 256 or -1 throws
            ' BatchRange, and Nothing throws RequiredCardNumber.
            If _credentialType = Enums.CredentialType.Card OrElse _credentialType = Enums.CredentialType.Vehicle Then
                If Not value.HasValue Then
                    Throw New ValidationException(CStr(ResourceTools.LocalizationExtension.GetResource("RequiredCardNumber", Nothing)))
                ElseIf value.Value < 0 Or value.Value > 255 Then
                    Throw New ValidationException(CStr(ResourceTools.LocalizationExtension.GetResource("BatchRange", Nothing)))
                End If
            End If
            If _credentialType = Enums.CredentialType.ExtendedCard Then
                ' With no format, or a format whose facility code length is 0, only Nothing or 0
                ' is accepted; with a facility code, the value must equal it exactly, so Nothing
                ' also throws.
                If CardFormat Is Nothing AndAlso (value.HasValue AndAlso value.Value > 0) Then
                    Throw New ValidationException(CStr(ResourceTools.LocalizationExtension.GetResource("BatchRange", Nothing)))
                ElseIf CardFormat IsNot Nothing AndAlso CardFormat.FacilityCodeLength = 0 AndAlso (value.HasValue AndAlso value.Value > 0) Then
                    Throw New ValidationException(Utils.GetDataValidationResource("FormatDoesNotSupportBatchNumbers"))
                ElseIf CardFormat IsNot Nothing AndAlso CardFormat.FacilityCodeLength > 0 AndAlso (Not value.HasValue OrElse value.Value <> CardFormat.FacilityCode) Then
                    Throw New ValidationException(Utils.GetDataValidationResource("BatchNumberDoesNotMatchCardFormatFacilityCode"))
                End If
            End If
            ' Annotations on BatchNumber are applied last; the field is written only after every
            ' check passes, unlike the card-number setters.
            Validator.ValidateProperty(value, BatchNumberValidationContext)
            _batchNumber = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchNumber"))
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(DataValidation), ErrorMessageResourceName:="RequiredCardNumber")>
    Public Property CardNumberStart() As Integer?
        Get
            Return _cardNumberStart
        End Get
        Set(value As Integer?)
            ' The annotation pass runs here only when no format is chosen; the indexer call below
            ' still reports a missing value whatever the format, because it runs the annotations
            ' too.
            If CardFormat Is Nothing Then
                Validator.ValidateProperty(value, CardNumberStartValidationContext)
            End If
            ' Stored before the indexer check, so a value that breaks a cross-field rule stays set
            ' while the exception is raised.
            _cardNumberStart = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStart"))
            ' Start and Stop are checked against each other, so both are raised to refresh each
            ' one's error display.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStop"))
            ' For example, with CardNumberStop at 100, setting 150 stores 150 and then throws
            ' EndBeforeStart; with no format, 70000 is stored and then fails the 0 to 65535 range.
            Dim s As String = Me.Item("CardNumberStart")
            If Not String.IsNullOrEmpty(s) Then
                Throw New ValidationException(s)
            End If
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(DataValidation), ErrorMessageResourceName:="RequiredCardNumber")>
    <Range(0, 65535, ErrorMessageResourceType:=GetType(DataValidation), ErrorMessageResourceName:="CardNumberRange")>
    Public Property CardNumberStop() As Integer?
        Get
            Return _cardNumberStop
        End Get
        Set(value As Integer?)
            ' With no format, the Range annotation rejects values outside 0 to 65535 before
            ' anything is stored; with a format that pass is skipped and range checks come only
            ' from the indexer call below.
            If CardFormat Is Nothing Then
                Validator.ValidateProperty(value, CardNumberStopValidationContext)
            End If
            _cardNumberStop = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStart"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumberStop"))
            Dim s As String = Me.Item("CardNumberStop")
            If Not String.IsNullOrEmpty(s) Then
                Throw New ValidationException(s)
            End If
        End Set
    End Property

    Public Property Temporary() As Boolean
        Get
            Return _temporary
        End Get
        Set(value As Boolean)
            ' Clearing runs before _temporary changes; each cleared date compares against Nothing,
            ' which gives no result and so passes the date-order checks, and a null LimitedUses
            ' passes its Range check.
            If Not value Then
                ' Reset dates and limited uses if temporary is unchecked
                ValidFrom = Nothing
                ValidTo = Nothing
                LimitedUses = Nothing
            End If
            _temporary = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Temporary"))
        End Set
    End Property

    Public Property EnablePresent2DoorToggle() As Boolean?
        Get
            Return _enablePresent2DoorToggle
        End Get
        Set(value As Boolean?)
            _enablePresent2DoorToggle = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EnablePresent2DoorToggle"))
        End Set
    End Property

    Public Property DeadboltOverrideEnabled() As Boolean?
        Get
            Return _deadboltOverrideEnabled
        End Get
        Set(value As Boolean?)
            _deadboltOverrideEnabled = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DeadboltOverrideEnabled"))
        End Set
    End Property

    Public Property ValidFrom() As Date?
        Get
            Return _validFrom
        End Get
        Set(value As Date?)
            ' A comparison with a Nothing side yields Nothing, which If treats as false, so the
            ' order check applies only when both dates are set; a From equal to To is rejected as
            ' well.
            If value >= ValidTo Then
                Throw New ValidationException(Utils.GetResource("FromDateGreaterThanToDate"))
            End If
            _validFrom = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidFrom"))
            ' ValidTo is raised too, since its indexer messages depend on ValidFrom.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidTo"))
        End Set
    End Property

    Public Property ValidTo() As Date?
        Get
            Return _validTo
        End Get
        Set(value As Date?)
            ' Mirrors the ValidFrom check: it applies only when both dates are set, and an equal
            ' pair is rejected.
            If value <= ValidFrom Then
                Throw New ValidationException(Utils.GetResource("ToDateBeforeFromDate"))
            End If
            _validTo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidTo"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ValidFrom"))
        End Set
    End Property

    <Range(0, 250, ErrorMessageResourceType:=GetType(DataValidation), ErrorMessageResourceName:="RangeLimitedUses")>
    Public Property LimitedUses() As Integer?
        Get
            Return _limitedUses
        End Get
        Set(value As Integer?)
            'Throws an 'out of range' exception, if triggers normal message we could do as with the dates above.
            Validator.ValidateProperty(value, LimitedUsesValidationContext)
            ' The Range annotation has already limited the value to 0 through 250 here; Nothing
            ' passes, because Range treats null as valid.
            _limitedUses = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LimitedUses"))
        End Set
    End Property

    Public ReadOnly Property BlockSitePossibilities() As MTObservableCollection(Of BlockAddSiteViewModel)
        Get
            ' Built on first read from the current principal's sites; later changes to those sites
            ' show up only after RefreshSitePossibilities.
            If _blockaddsiteVMs Is Nothing Then
                'Populate with everything on start/first open so user can see the options.
                _blockaddsiteVMs = New MTObservableCollection(Of BlockAddSiteViewModel)()
                ' The sort is set on the default collection view, so bound lists show sites by
                ' SiteName while the collection itself keeps insertion order.
                CollectionViewSource.GetDefaultView(_blockaddsiteVMs).SortDescriptions.Add(New SortDescription("SiteName", ListSortDirection.Ascending))
                ' DirectCast throws if the current principal is not a ValvivioPrincipal.
                If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing Then
                    For Each Site As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                        _blockaddsiteVMs.Add(New BlockAddSiteViewModel(Site))
                    Next Site
                End If
            End If
            Return _blockaddsiteVMs
        End Get
    End Property

    'Capture new or removed site for user (like PersonSiteAccessViewModel.SiteAssocPossibilities)
    Public Sub RefreshSitePossibilities()
        ' Does nothing until BlockSitePossibilities has built the list; after that it brings the
        ' list in line with the principal's current Sites, keeping the existing view models and
        ' their assignments.
        If _blockaddsiteVMs IsNot Nothing Then
            'Remove any deleted Sites from the Possibilities
            For Each SiteVM In _blockaddsiteVMs.ToList()
                ' The loop walks a ToList snapshot, so removing items from the live collection
                ' inside it is allowed; a view model with no principal site of equal ID is
                ' disposed before removal.
                Dim siteId = SiteVM.Site.ID
                Dim siteThere = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FirstOrDefault(Function(b) Equals(b.ID, siteId))
                If siteThere Is Nothing Then
                    SiteVM.Dispose()
                    _blockaddsiteVMs.Remove(SiteVM)
                End If
            Next

            'Add any new user Sites to the Possibilities
            For Each Site As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                Dim siteId = Site.ID
                ' New sites are appended at the end; the default view's sort puts them in SiteName
                ' order for display.
                Dim blockaddsiteVM = _blockaddsiteVMs.FirstOrDefault(Function(b) Equals(b.Site.ID, siteId))
                If blockaddsiteVM Is Nothing Then
                    _blockaddsiteVMs.Add(New BlockAddSiteViewModel(Site))
                End If
            Next Site
        End If
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' Reused by the setters for ValidateProperty, each naming its member; they take Me in field
    ''' initializers, which VB runs inside the constructor after the base call.
    ''' </summary>
    Private BatchNumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "BatchNumber"}

    Private CardNumberStartValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "CardNumberStart"}

    Private CardNumberStopValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "CardNumberStop"}

    Private LimitedUsesValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {
            .MemberName = "LimitedUses"}

    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Returns an empty string when the property has no error, otherwise the messages
            ' joined into one string.
            Dim message As StringBuilder = New StringBuilder
            ' Use Validator for quick annotation validation
            ' Validation errors are handled to avoid breaking errors
            If message.Length = 0 Then
                ' The annotation pass reads the property by name through TypeDescriptor; for a
                ' name with no matching property the lookup returns Nothing, and the exception
                ' that follows is caught, so the indexer still returns a string.
                Try
                    Dim validationResults As List(Of ValidationResult) = New List(Of ValidationResult)
                    Dim vc As ValidationContext = New ValidationContext(Me, Nothing, Nothing)
                    vc.MemberName = propertyName
                    Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, validationResults)
                    If validationResults.Count > 0 Then
                        For Each attribute As ValidationResult In validationResults
                            message.AppendLine(attribute.ErrorMessage)
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' Custom rules run only when annotations found nothing, so a missing
                ' CardNumberStart reports the Required message once rather than twice.
                If message.Length = 0 Then
                    ' Otherwise, check any property dependencies or other custom validations
                    Select Case propertyName
                        Case "CredentialType"
                            If Not (CredentialType = Enums.CredentialType.Card Or CredentialType = Enums.CredentialType.Vehicle _
                       Or CredentialType = Enums.CredentialType.ExtendedCard) Then
                                message.Append(Utils.GetResource("CredentialTypeNotSupported"))
                            End If
                        Case "CardFormat"
                            ' Card and Vehicle must have no format, while ExtendedCard must have
                            ' one.
                            If CredentialType <> Enums.CredentialType.ExtendedCard AndAlso CardFormat IsNot Nothing Then
                                message.Append(Utils.GetResource("CardFormatNotSupportedForCredentialType"))
                            ElseIf CredentialType = Enums.CredentialType.ExtendedCard AndAlso CardFormat Is Nothing Then
                                message.Append(Utils.GetResource("CardFormatMissing"))
                            End If
                        Case "BatchNumber"
                            ' The ExtendedCard rules of the BatchNumber setter, reported as
                            ' messages; FacilityCode is inserted into the mismatch text.
                            ' ExtendedCard with no format reports nothing here, since the
                            ' CardFormat rule covers that case.
                            If CredentialType = Enums.CredentialType.ExtendedCard AndAlso CardFormat IsNot Nothing Then
                                If (CardFormat.FacilityCodeLength = 0 AndAlso (BatchNumber IsNot Nothing AndAlso BatchNumber.Value > 0)) Then
                                    message.Append(Utils.GetResource("BatchNumberNotRequired"))
                                ElseIf CardFormat.FacilityCodeLength > 0 AndAlso (BatchNumber Is Nothing OrElse BatchNumber.Value <> CardFormat.FacilityCode) Then
                                    message.Append(String.Format(Utils.GetResource("BatchDoesNotMeetFormat"), CardFormat.FacilityCode))
                                End If
                            ElseIf Not CredentialType = Enums.CredentialType.ExtendedCard Then
                                ' Card and Vehicle: required, and 0 to 255 inclusive.
                                If BatchNumber Is Nothing Then
                                    message.Append(Utils.GetResource("RequiredCardNumber"))
                                ElseIf (BatchNumber < 0) OrElse (BatchNumber > 255) Then
                                    message.Append(Utils.GetResource("BatchRange"))
                                End If
                            End If
                        Case "CardNumberStart"
                            ' Missing and end-before-start errors come first; the range check
                            ' below runs only when neither applies, so CardNumberStart has a value
                            ' by the time it is read there.
                            If CardNumberStart Is Nothing Then
                                message.Append(Utils.GetResource("RequiredCardNumber"))
                            ElseIf CardNumberStop IsNot Nothing AndAlso CardNumberStop.Value < CardNumberStart.Value Then
                                message.Append(Utils.GetResource("EndBeforeStart"))
                            End If
                            If message.Length = 0 Then
                                If CardFormat Is Nothing Then
                                    ' With no format the range is 0 to 65535; e.g. 65536 reports
                                    ' CardNumberRange.
                                    If (CardNumberStart.Value < 0 Or CardNumberStart.Value > 65535) Then
                                        message.Append(Utils.GetResource("CardNumberRange"))
                                    End If
                                Else
                                    ' With a format the limit is its MaxCardNumber, checked only
                                    ' when the format has a positive CardNumberLength.
                                    If (CardFormat.CardNumberLength > 0 AndAlso (CardNumberStart.Value < 0 OrElse CardNumberStart.Value > CardFormat.MaxCardNumber)) Then
                                        message.Append(Utils.GetResource("CardNumberOutOfRange"))
                                    End If
                                End If
                            End If
                        Case "CardNumberStop"
                            If String.IsNullOrEmpty(message.ToString) Then
                                If CardNumberStop Is Nothing Then
                                    message.Append(Utils.GetResource("RequiredCardNumber"))
                                ElseIf CardNumberStart IsNot Nothing AndAlso CardNumberStop.Value < CardNumberStart.Value Then
                                    message.Append(Utils.GetResource("EndBeforeStart"))
                                End If
                            End If
                            If message.Length = 0 Then
                                If CardFormat Is Nothing Then
                                    If (CardNumberStop.Value < 0 Or CardNumberStop.Value > 65535) Then
                                        message.Append(Utils.GetResource("CardNumberRange"))
                                    End If
                                Else
                                    ' Unlike the start value, the stop value is checked against
                                    ' MaxCardNumber whatever the format's CardNumberLength.
                                    If (CardNumberStop.Value < 0 OrElse CardNumberStop.Value > CardFormat.MaxCardNumber) Then
                                        message.Append(Utils.GetResource("CardNumberOutOfRange"))
                                    End If
                                End If
                            End If
                        Case "ValidTo"
                            ' A guest-token format with at least one assigned site requires both
                            ' dates, and each date field shows its own message.
                            Dim isSelected = BlockSitePossibilities.FirstOrDefault(Function(x) x.IsAssigned) IsNot Nothing
                            If isSelected AndAlso CardFormat IsNot Nothing AndAlso CardFormat.GuestTokenFormat Then
                                If (Not ValidFrom.HasValue Or Not ValidTo.HasValue) Then
                                    message.Append(Utils.GetResource("GuestTokenRequireValidTo"))
                                End If
                            End If
                            ' Outside the guest-token rule, a ValidFrom without ValidTo is flagged
                            ' here, and equal dates count as wrong order because ValidTo must be
                            ' strictly later.
                            If ValidFrom.HasValue And Not ValidTo.HasValue Then
                                message.Append(Utils.GetResource("SelectValidToDate"))
                            End If
                            If ValidTo.HasValue And ValidFrom.HasValue AndAlso Not ValidTo.Value > ValidFrom.Value Then
                                message.Append(Utils.GetResource("ToDateBeforeFromDate"))
                            End If
                        Case "ValidFrom"
                            Dim isSelected = BlockSitePossibilities.FirstOrDefault(Function(x) x.IsAssigned) IsNot Nothing
                            If isSelected AndAlso CardFormat IsNot Nothing AndAlso CardFormat.GuestTokenFormat Then
                                If (Not ValidFrom.HasValue Or Not ValidTo.HasValue) Then
                                    message.Append(Utils.GetResource("GuestTokenRequireValidFrom"))
                                End If
                            End If
                            ' The mirror rule: a ValidTo without ValidFrom is flagged on
                            ' ValidFrom.
                            If Not ValidFrom.HasValue And ValidTo.HasValue Then
                                message.Append(Utils.GetResource("SelectValidFromDate"))
                            End If
                            If ValidTo.HasValue And ValidFrom.HasValue AndAlso Not ValidTo.Value > ValidFrom.Value Then
                                message.Append(Utils.GetResource("FromDateGreaterThanToDate"))
                            End If
                        Case "Temporary"
                            'If temporary is not selected and a cardformat is selected
                            Dim selected = BlockSitePossibilities.FirstOrDefault(Function(x) x.IsAssigned) IsNot Nothing
                            ' A guest-token format with an assigned site needs Temporary set;
                            ' unchecking it also clears the dates the guest-token date rules
                            ' require.
                            If selected AndAlso CardFormat IsNot Nothing AndAlso CardFormat.GuestTokenFormat AndAlso Not Temporary Then
                                message.Append(Utils.GetResource("GuestTokenRequireTemporary"))
                            End If
                        Case Else
                    End Select
                End If
            End If
            Return message.ToString()
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' Walks the public properties through reflection and returns the first non-empty
            ' indexer message, or an empty string if none has one; GetProperties gives no
            ' guaranteed order, so which message comes first can vary.
            Dim properties() As Reflection.PropertyInfo = Me.[GetType].GetProperties()
            Dim validation As String = String.Empty
            Dim i As Integer = 0
            While (String.IsNullOrEmpty(validation) AndAlso i < properties.Length)
                validation = Me.Item(properties(i).Name)
                i += 1
            End While

            Return validation
        End Get
    End Property

    Public Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Run standard BLVM class validations
        Dim validations As String = Me.Item("CredentialType")
        ' Each of the eight indexer checks adds its own error tagged with its property name, so
        ' every failing field is reported, not just the first.
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"CredentialType"}), validations))
        End If
        validations = Me.Item("CardFormat")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"CardFormat"}), validations))
        End If
        validations = Me.Item("BatchNumber")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"BatchNumber"}), validations))
        End If
        validations = Me.Item("CardNumberStart")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"CardNumberStart"}), validations))
        End If
        validations = Me.Item("CardNumberStop")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"CardNumberStop"}), validations))
        End If
        validations = Me.Item("Temporary")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"Temporary"}), validations))
        End If
        validations = Me.Item("ValidFrom")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"ValidFrom"}), validations))
        End If
        validations = Me.Item("ValidTo")
        If Not String.IsNullOrEmpty(validations) Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({"ValidTo"}), validations))
        End If

        ' Check if a site is selected
        Dim siteSelected As Boolean = True
        ' siteSelected stays True only when no site is assigned, and a True value raises
        ' PleaseSelectSite when enrollment is enforced. The loop is skipped if the site list was
        ' never built, and each site validates itself into the same list.
        If _blockaddsiteVMs IsNot Nothing Then
            For Each item As BlockAddSiteViewModel In BlockSitePossibilities
                If item.IsAssigned Then siteSelected = False
                item.Validate(validationErrors)
            Next
        End If

        ' require a site selection?
        If ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment AndAlso siteSelected Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({""}), Utils.GetResource("PleaseSelectSite")))
        End If
        ' With PIN auto-generation off, an assigned group flagged IsEPlex on any site adds
        ' AutoGeneratePINRequired; reading BlockSitePossibilities here builds the site list if it
        ' does not exist yet.
        If ApplicationSettings.AppSettings.AutoGeneratePIN = False AndAlso BlockSitePossibilities.FirstOrDefault(Function(s) s.AssignedGroups.FirstOrDefault(Function(ag) ag.IsEPlex) IsNot Nothing) IsNot Nothing Then
            validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({""}), Utils.GetResource("AutoGeneratePINRequired")))
        End If

        ' The count includes entries the caller already put in the list, so a non-empty list
        ' passed in returns False.
        Return validationErrors.Count = 0
    End Function
#End Region

    Public Overrides Function ToString() As String
        ' Gives the localized BlockLoad text when the object is shown as a string.
        Return CStr(ResourceTools.LocalizationExtension.GetResource("BlockLoad", Nothing))
    End Function

    Public Sub New()
        ' New instances start active, with lockdown access and without extended entry;
        ' CredentialType starts as Card through its field initializer.
        _extendedEntry = False
        _active = True
        _hasLockdownAccess = True
    End Sub

    ''' <summary>
    ''' Raised by each setter with the property name; CredentialType, CardFormat, the card-number
    ''' setters and the date setters also raise it for properties that depend on them.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
End Class
