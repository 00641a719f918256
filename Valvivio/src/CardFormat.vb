' Models one card format, magnetic-stripe or Wiegand, as an editable object wrapped around the
' database row held in _row. Row values are read into private fields at construction. They are
' edited through setters that mostly store, notify, validate and set _wasModified, and
' ApplyUserChanges copies them back to the row; PreSave calls it before Save writes the row and a
' change-history transaction. Length and field locations are derived from field lengths, padding
' and the 1-to-3 encoding orders, while the default Item indexer holds the per-type rules shared
' by setters, Validate and the maximum calculations. GetACTrackData builds a magnetic-stripe
' string for a credential in the configured order. After Save, callers finish with AcceptChanges
' or RejectChanges.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums
Imports System.Text

Public Class CardFormat
    Inherits UniqueBase

#Region "Member variables"

    ''' <summary>
    ''' Change-history transaction created by Save and held until AcceptChanges or RejectChanges
    ''' finalizes it and sets it back to Nothing.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Dirty flag raised by setters outside a refresh, by CheckWasModified and by ApplyUserChanges;
    ''' only AcceptChanges and RejectChanges put it back to False.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Lazy cache for IsAssigned. Nothing means the database has not been asked yet, which also
    ''' tells CheckForChanges whether a refresh query is needed.
    ''' </summary>
    Private _isAssigned As Boolean?
    Private _name As String

    ''' <summary>
    ''' Shared event-argument instances, one per bindable property, passed to OnPropertyChanged on
    ''' every raise so each notification carries a fixed property name.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly FormatTypeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FormatType")
    Protected Shared ReadOnly LengthEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Length")
    Protected Shared ReadOnly CardNumberLengthEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardNumberLength")
    Protected Shared ReadOnly FacilityCodeLengthEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeLength")
    Protected Shared ReadOnly IssueCodeLengthEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IssueCodeLength")
    Protected Shared ReadOnly AccessControlTrackNumberEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AccessControlTrackNumber")
    Protected Shared ReadOnly IssueCodeLocationEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IssueCodeLocation")
    Protected Shared ReadOnly FacilityCodeLocationEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeLocation")
    Protected Shared ReadOnly CardNumberLocationEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardNumberLocation")
    Protected Shared ReadOnly IssueCodeOrderEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IssueCodeOrder")
    Protected Shared ReadOnly FacilityCodeOrderEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeOrder")
    Protected Shared ReadOnly CardNumberOrderEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardNumberOrder")
    Protected Shared ReadOnly FacilityCodeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCode")
    Protected Shared ReadOnly FacilityCodeHexEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeHex")
    Protected Shared ReadOnly FacilityCodeLeadPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeLeadPadding")
    Protected Shared ReadOnly CardNumberLeadPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardNumberLeadPadding")
    Protected Shared ReadOnly IssueCodeLeadPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IssueCodeLeadPadding")
    Protected Shared ReadOnly FacilityCodeTrailPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("FacilityCodeTrailPadding")
    Protected Shared ReadOnly CardNumberTrailPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardNumberTrailPadding")
    Protected Shared ReadOnly IssueCodeTrailPaddingArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("IssueCodeTrailPadding")
    Protected Shared ReadOnly NumWiegandEvenBitsEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("NumWiegandEvenBits")
    Protected Shared ReadOnly NumWiegandOddBitsEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("NumWiegandOddBits")
    Protected Shared ReadOnly GuestTokenFormatEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("GuestTokenFormat")
    Protected Shared ReadOnly EnableMinimumLengthValidationEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("EnableMinimumLengthValidation")
    Protected Shared ReadOnly EnableTwoBitParityStepEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("EnableTwoBitParityStep")

    ' variables that shadow columns in the table

    'Credential Type
    Private _valvivioCredentialType As CredentialType
    Private _formatType As CardFormatTypes

    'Description and length
    Private _length As Integer
    Private _facilityCode As Integer
    ''' <summary>
    ''' Cached results of MaxFacilityCodeNumber and MaxCardNumber, with -1 meaning not yet computed.
    ''' The FacilityCodeLength and CardNumberLength setters put them back to -1 so the next read
    ''' recomputes them.
    ''' </summary>
    Private _maxFaciltyCode As Integer = -1
    Private _maxCardNumber As Integer = -1
    Private _cardNumberLength As Integer
    Private _facilityCodeLength As Integer
    Private _issueCodeLength As Integer

    'Locations and Order
    Private _facilityCodeLocation As Integer
    Private _cardNumberLocation As Integer
    Private _issueCodeLocation As Integer
    ''' <summary>
    ''' Encoding orders: 1, 2 or 3 give the field's position in the magnetic-stripe data, and 0
    ''' means the field is not encoded. No row column holds them; InitializeFieldOrders derives them
    ''' from the locations and RecalculateLocationsFromOrder turns them back into locations.
    ''' </summary>
    Private _facilityCodeOrder As Integer
    Private _cardNumberOrder As Integer
    Private _issueCodeOrder As Integer
    Private _facilityCodeLeadPadding As Integer
    Private _cardNumberLeadPadding As Integer
    Private _issueCodeLeadPadding As Integer
    Private _facilityCodeTrailPadding As Integer
    Private _cardNumberTrailPadding As Integer
    Private _issueCodeTrailPadding As Integer
    ''' <summary>
    ''' Becomes True once AccessControlTrackNumber is assigned through its setter, after which
    ''' enabling GuestTokenFormat no longer forces the track to 3.
    ''' </summary>
    Private _hasSetTrack As Boolean

    'Wiegand, Guest, Timing restrictions
    Private _numWiegandEvenBits As Integer
    Private _numWiegandOddBits As Integer
    Private _cardFormatFlags As Integer
    Private _guestTokenFormat As Boolean
    Private _enableMinimumLengthValidation As Boolean
    Private _enableTwoBitParityStep As Boolean
    ''' <summary>
    ''' True while CheckForChanges pushes row values through the setters, so those assignments
    ''' mirror the row and are not counted as user edits.
    ''' </summary>
    Private _isRefreshing As Boolean

    'Track data

    Private _accessControlTrackNumber As Integer
    Private _Track1 As MagneticStripeTrack
    Private _Track2 As MagneticStripeTrack
    Private _Track3 As MagneticStripeTrack

    'In addition we are relying on the business object to do the string conversion for us moving forward.

    'summary of limitations:
    ' facility code length is limited to the first byte of the wiegad track data.
    ' the other way we can do this is through the location value.
    ' facility code + card number limited to 8 bytes of the track data.
    ' the other way we can do this is through the location value.

    'location is always based on first byte.
    ' 2 bytes
    'order will start with facility code, as many elements as required by the length value of facility code will be expected.

    Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    ''' <summary>
    ''' One ValidationContext per property, built once with the member name that
    ''' Validator.ValidateProperty needs in order to find that property's attributes.
    ''' </summary>
    Private FormatTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FormatType"}
    Private LengthValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Length"}
    Private CardNumberLengthValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumberLength"}
    Private FacilityCodeLengthValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeLength"}
    Private IssueCodeLengthValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IssueCodeLength"}
    Private FacilityCodeLocationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeLocation"}
    Private CardNumberLocationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumberLocation"}
    Private IssueCodeLocationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IssueCodeLocation"}
    Private FacilityCodeOrderValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeOrder"}
    Private CardNumberOrderValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumberOrder"}
    Private IssueCodeOrderValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IssueCodeOrder"}
    Private FacilityCodeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCode"}
    Private FacilityCodeHexValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeHex"}
    Private FacilityCodeLeadPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeLeadPadding"}
    Private CardNumberLeadPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumberLeadPadding"}
    Private IssueCodeLeadPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IssueCodeLeadPadding"}
    Private FacilityCodeTrailPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FacilityCodeTrailPadding"}
    Private CardNumberTrailPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CardNumberTrailPadding"}
    Private IssueCodeTrailPaddingValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IssueCodeTrailPadding"}
    Private AccessControlTrackNumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccessControlTrackNumber"}
    Private NumWiegandEvenBitsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "NumWiegandEvenBits"}
    Private NumWiegandOddBitsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "NumWiegandOddBits"}
    Private GuestTokenFormatValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GuestTokenFormat"}
    Private EnableMinimumLengthValidationValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableMinimumLengthValidation"}
    Private EnableTwoBitParityStepValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnableTwoBitParityStep"}

#End Region

#Region "Public members"

    ''' <summary>
    ''' Characters the guest header adds in front of the magnetic-stripe fields: 16, the two
    ''' eight-character MMddyyyy dates written by GetACTrackData, or 0 when GuestTokenFormat is off.
    ''' The value is added to Length and to every computed location.
    ''' </summary>
    Private ReadOnly Property GuestTokenLengthModifier As Integer
        Get
            If GuestTokenFormat Then
                GuestTokenLengthModifier = 16
            Else
                GuestTokenLengthModifier = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' This format type.
    ''' </summary>
    Public ReadOnly Property ValvivioCredentialType As CredentialType
        Get
            Return _valvivioCredentialType
        End Get
    End Property

    ''' <summary>
    ''' This format type.
    ''' </summary>
    Public Property FormatType As CardFormatTypes
        Get
            Return _formatType
        End Get
        Set(ByVal value As CardFormatTypes)
            ' A format type change sets no dirty flag, and ApplyUserChanges does not copy the type
            ' back to the row.
            _formatType = value
            OnPropertyChanged(FormatTypeEventArgs)
            Validator.ValidateProperty(value, FormatTypeValidationContext)
        End Set
    End Property

    ''' <summary>
    ''' The name of the format.
    ''' </summary>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthAppContactClientName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            ' Store, notify, then validate. ValidateProperty throws ValidationException for a
            ' missing name or one over 50 characters, but only after the value has been kept and
            ' PropertyChanged raised; most setters below follow the same order.
            _name = value
            OnPropertyChanged(NameEventArgs)
            Validator.ValidateProperty(value, NameValidationContext)
            ' Assignments made by CheckForChanges during a refresh copy the row's own values and
            ' so leave the dirty flag alone.
            If Not _isRefreshing Then
                _wasModified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Description of this format.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Length() As Integer
        Get
            Return _length
        End Get
        Set(ByVal value As Integer)
            ' A value set here is overwritten whenever RecalculateLength runs. That happens on any
            ' field length or guest change, and in ApplyUserChanges for magnetic-stripe formats.
            _length = value
            OnPropertyChanged(LengthEventArgs)
            Validator.ValidateProperty(value, LengthValidationContext)
            If Not _isRefreshing Then
                _wasModified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Private method which does the arithmetic for recalculating length when length, card number lenght, facility code length, or issue code length fields are set.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RecalculateLength()
        ' Total is every lead padding, field length and trail padding plus 16 for a guest header.
        ' Example: facility length 3, card number length 6, issue length 1, no padding and guest
        ' on gives 3+6+1+16 = 26.
        _length = Me.FacilityCodeLeadPadding + Me.FacilityCodeLength + Me.FacilityCodeTrailPadding +
                      Me.CardNumberLeadPadding + Me.CardNumberLength + Me.CardNumberTrailPadding +
                      Me.IssueCodeLeadPadding + Me.IssueCodeLength + Me.IssueCodeTrailPadding +
                      Me.GuestTokenLengthModifier

        OnPropertyChanged(LengthEventArgs)
        ' Locations depend on the same lengths and on the guest header, so they are refreshed here
        ' too; for Wiegand formats that call changes nothing.
        RecalculateLocationsFromOrder()
    End Sub

    ' This feature is for the visual indicator of status. 
    Private Function LengthWithoutPadding() As Integer
        ' Sum of the three field lengths with padding and guest header left out. Zero means no
        ' field has a length, which Item reports under the name FormatLength.
        Return Me.FacilityCodeLength + Me.CardNumberLength + Me.IssueCodeLength
    End Function

    ''' <summary>
    ''' Only applies to ABA formats. Maximum length of the card number in ABA formats.  Used with Wiegand formats.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CardNumberLength() As Integer
        Get
            Return _cardNumberLength
        End Get
        Set(ByVal value As Integer)
            _cardNumberLength = value
            ' Invalidates the cached MaxCardNumber so the next read recomputes it from the new
            ' length.
            _maxCardNumber = -1
            OnPropertyChanged(CardNumberLengthEventArgs)
            ' This property is checked by the custom rules in Item rather than by attributes. A
            ' non-empty message is thrown before Length and locations are recalculated, though the
            ' field already holds the new value.
            Dim msg = Me("CardNumberLength")
            If Not String.IsNullOrEmpty(msg) Then
                Throw New ValidationException(msg)
            End If
            RecalculateLength()
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Only applies to ABA formats. Maximum length of Facility Code in ABA formats.  Used with Wiegand formats.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FacilityCodeLength() As Integer
        Get
            Return _facilityCodeLength
        End Get
        Set(ByVal value As Integer)
            _facilityCodeLength = value
            ' Clears the MaxFacilityCodeNumber cache. FacilityCode and FacilityCodeHex are then
            ' announced because their range message and hex width depend on that maximum.
            _maxFaciltyCode = -1
            OnPropertyChanged(FacilityCodeLengthEventArgs)
            Validator.ValidateProperty(value, FacilityCodeLengthValidationContext)
            OnPropertyChanged(FacilityCodeEventArgs)
            OnPropertyChanged(FacilityCodeHexEventArgs)
            RecalculateLength()
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Only applies to ABA formats. Maximum length of Issue code in ABA formats.  Used with Wiegand formats.
    ''' </summary>
    ''' <remarks></remarks>
    <Range(0, 2, ErrorMessageResourceName:="ABAIssueCodeLength", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IssueCodeLength() As Integer
        Get
            Return _issueCodeLength
        End Get
        Set(ByVal value As Integer)
            ' The Range attribute limits the issue code to 0 to 2 characters, the same bound Item
            ' applies to an encoded magnetic-stripe issue code.
            _issueCodeLength = value
            OnPropertyChanged(IssueCodeLengthEventArgs)
            Validator.ValidateProperty(value, IssueCodeLengthValidationContext)
            RecalculateLength()
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    <Range(0, 3, ErrorMessageResourceName:="FacilityCodeOrderOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FacilityCodeOrder As Integer
        Get
            Return _facilityCodeOrder
        End Get
        Set(ByVal value As Integer)
            ' Acts only on a real change. Locations are recomputed first, then every order and
            ' length is announced, because Item's length rules compare each length with its order
            ' and an order change can alter another field's error state.
            If _facilityCodeOrder <> value Then
                _facilityCodeOrder = value
                RecalculateLocationsFromOrder()
                OnPropertyChanged(FacilityCodeOrderEventArgs)
                OnPropertyChanged(CardNumberOrderEventArgs)
                OnPropertyChanged(IssueCodeOrderEventArgs)
                OnPropertyChanged(FacilityCodeLengthEventArgs)
                OnPropertyChanged(CardNumberLengthEventArgs)
                OnPropertyChanged(IssueCodeLengthEventArgs)
                OnPropertyChanged(FacilityCodeEventArgs)
                OnPropertyChanged(FacilityCodeHexEventArgs)
                ' Range allows 0 to 3 here; uniqueness against the other two orders is a rule in
                ' Item that Validate checks.
                Validator.ValidateProperty(_facilityCodeOrder, FacilityCodeOrderValidationContext)
                If Not _isRefreshing Then _wasModified = True
            End If
        End Set
    End Property

    <Range(0, 3, ErrorMessageResourceName:="CardNumberOrderOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CardNumberOrder As Integer
        Get
            Return _cardNumberOrder
        End Get
        Set(ByVal value As Integer)
            ' Same change-only pattern as FacilityCodeOrder, without the facility code
            ' notifications.
            If _cardNumberOrder <> value Then
                _cardNumberOrder = value
                RecalculateLocationsFromOrder()
                OnPropertyChanged(FacilityCodeOrderEventArgs)
                OnPropertyChanged(CardNumberOrderEventArgs)
                OnPropertyChanged(IssueCodeOrderEventArgs)
                OnPropertyChanged(FacilityCodeLengthEventArgs)
                OnPropertyChanged(CardNumberLengthEventArgs)
                OnPropertyChanged(IssueCodeLengthEventArgs)
                Validator.ValidateProperty(_cardNumberOrder, CardNumberOrderValidationContext)
                If Not _isRefreshing Then _wasModified = True
            End If
        End Set
    End Property

    <Range(0, 3, ErrorMessageResourceName:="IssueCodeOrderOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IssueCodeOrder As Integer
        Get
            Return _issueCodeOrder
        End Get
        Set(ByVal value As Integer)
            ' Same change-only pattern as the other two order setters.
            If _issueCodeOrder <> value Then
                _issueCodeOrder = value
                RecalculateLocationsFromOrder()
                OnPropertyChanged(FacilityCodeOrderEventArgs)
                OnPropertyChanged(CardNumberOrderEventArgs)
                OnPropertyChanged(IssueCodeOrderEventArgs)
                OnPropertyChanged(FacilityCodeLengthEventArgs)
                OnPropertyChanged(CardNumberLengthEventArgs)
                OnPropertyChanged(IssueCodeLengthEventArgs)
                Validator.ValidateProperty(_issueCodeOrder, IssueCodeOrderValidationContext)
                If Not _isRefreshing Then _wasModified = True
            End If
        End Set
    End Property

    Public Property CardNumberLocation() As Integer
        Get
            Return _cardNumberLocation
        End Get
        Set(ByVal value As Integer)
            ' For magnetic-stripe formats RecalculateLocationsFromOrder overwrites locations, so a
            ' value set here lasts only until the next length, guest or order change, or until
            ' ApplyUserChanges runs.
            _cardNumberLocation = value
            OnPropertyChanged(CardNumberLocationEventArgs)
            Validator.ValidateProperty(value, CardNumberLocationValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property FacilityCodeLocation() As Integer
        Get
            Return _facilityCodeLocation
        End Get
        Set(ByVal value As Integer)
            _facilityCodeLocation = value
            OnPropertyChanged(FacilityCodeLocationEventArgs)
            Validator.ValidateProperty(value, FacilityCodeLocationValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property IssueCodeLocation() As Integer
        Get
            Return _issueCodeLocation
        End Get
        Set(ByVal value As Integer)
            _issueCodeLocation = value
            OnPropertyChanged(IssueCodeLocationEventArgs)
            Validator.ValidateProperty(value, IssueCodeLocationValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Wiegand formats only. Number of pairity bits starting from the first bit of card data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NumWiegandEvenBits As Integer
        Get
            Return _numWiegandEvenBits
        End Get
        Set(ByVal value As Integer)
            ' The format-type guard runs before the value is stored, so a rejected call leaves the
            ' field unchanged.
            If Me.FormatType = CardFormatTypes.MagneticStripe Then
                Throw New ArgumentException("You cannot set the number of Wiegand even bits for ABA card formats")
            End If
            _numWiegandEvenBits = value
            OnPropertyChanged(NumWiegandEvenBitsEventArgs)
            Validator.ValidateProperty(value, NumWiegandEvenBitsValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Wiegand formats only. Number of parity bits starting from the last bit of card data and working backwards.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NumWiegandOddBits As Integer
        Get
            Return _numWiegandOddBits
        End Get
        Set(ByVal value As Integer)
            ' Same guard as NumWiegandEvenBits; parity bit counts are meaningful only for Wiegand
            ' formats.
            If Me.FormatType = CardFormatTypes.MagneticStripe Then
                Throw New ArgumentException("You cannot set the number of Wiegand odd bits for ABA card formats")
            End If
            _numWiegandOddBits = value
            OnPropertyChanged(NumWiegandOddBitsEventArgs)
            Validator.ValidateProperty(value, NumWiegandOddBitsValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property GuestTokenFormat As Boolean
        Get
            Return _guestTokenFormat
        End Get
        Set(ByVal value As Boolean)
            ' Guest headers exist only for magnetic-stripe formats; the guard throws before
            ' anything changes.
            If Me.FormatType = CardFormatTypes.Wiegand Then
                Throw New ArgumentException("You cannot enable guest format for Wiegand card formats")
            End If
            _guestTokenFormat = value
            OnPropertyChanged(GuestTokenFormatEventArgs)
            Validator.ValidateProperty(value, GuestTokenFormatValidationContext)
            ' Switching the guest header adds or removes 16 characters of Length, and the
            ' locations shift by the same amount.
            RecalculateLength()
            ' Enabling guest format during a user edit moves the access-control data to track 3
            ' unless a track was chosen explicitly earlier. The field is written directly, so
            ' _hasSetTrack stays False and a later enable does the same again.
            If value AndAlso
               Not _isRefreshing AndAlso
                   Not _hasSetTrack Then
                _accessControlTrackNumber = 3
                OnPropertyChanged(AccessControlTrackNumberEventArgs)
            End If
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    'Should be temporary until we have named constraint logic on mandatory fields
    Public Property EnableMinimumLengthValidation As Boolean
        Get
            Return _enableMinimumLengthValidation
        End Get
        Set(ByVal value As Boolean)
            ' Minimum length checking applies only to magnetic-stripe formats; the guard throws
            ' before the field changes.
            If Me.FormatType = CardFormatTypes.Wiegand Then
                Throw New ArgumentException("You cannot enable minimum length checks for Wiegand card formats")
            End If
            _enableMinimumLengthValidation = value
            OnPropertyChanged(EnableMinimumLengthValidationEventArgs)
            Validator.ValidateProperty(value, EnableMinimumLengthValidationValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property EnableTwoBitParityStep As Boolean
        Get
            Return _enableTwoBitParityStep
        End Get
        Set(ByVal value As Boolean)
            ' The two-bit parity step applies only to Wiegand formats; the guard throws before the
            ' field changes.
            If Me.FormatType = CardFormatTypes.MagneticStripe Then
                Throw New ArgumentException("You cannot enable two bit parity checks for ABA card formats")
            End If
            _enableTwoBitParityStep = value
            OnPropertyChanged(EnableTwoBitParityStepEventArgs)
            Validator.ValidateProperty(value, EnableTwoBitParityStepValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public ReadOnly Property IsAssigned As Boolean
        Get
            ' Queried from the database once and then served from the cache until
            ' RefreshIsAssigned or CheckForChanges replaces it.
            If (Not _isAssigned.HasValue) Then
                _isAssigned = DAL.CardFormat.IsAssigned(ID)
            End If

            Return _isAssigned.Value
        End Get
    End Property

    Public Sub RefreshIsAssigned()
        ' Always re-queries, unlike CheckForChanges, which refreshes only a value already loaded.
        _isAssigned = DAL.CardFormat.IsAssigned(ID)
    End Sub

    Public ReadOnly Property MaxCardNumber() As UInt32
        Get
            ' Computed once for each CardNumberLength value. When Item reports a CardNumberLength
            ' error, the maximum stays 0.
            If _maxCardNumber < 0 Then
                Dim maxCard As UInt32 = 0
                Dim m = Me("CardNumberLength")
                'Validate the length for overflow conditions
                If String.IsNullOrEmpty(m) Then
                    Try

                        If Me.FormatType = CardFormatTypes.Wiegand Then
                            ' Wiegand: the largest value that fits in CardNumberLength bits, for
                            ' example 16 bits gives 2^16 - 1 = 65535.
                            maxCard = (1 << Me.CardNumberLength) - 1
                        Else
                            ' Magnetic-stripe: the largest decimal number with CardNumberLength
                            ' digits, for example 5 digits gives 99999. Ten or more nines exceed
                            ' UInt32, and the OverflowException branch returns UInt32.MaxValue
                            ' instead.
                            maxCard = Convert.ToUInt32(String.Empty.PadLeft(Me.CardNumberLength, "9"c), 10)
                        End If
                    Catch ex As OverflowException
                        maxCard = UInt32.MaxValue
                    End Try
                End If
                _maxCardNumber = maxCard
            End If
            Return _maxCardNumber
        End Get
    End Property

    Public ReadOnly Property MaxFacilityCodeNumber() As UInt32
        Get
            ' The result is 0 unless FacilityCodeLength passes Item and both the facility code
            ' order and length are positive. It stays cached until the FacilityCodeLength setter
            ' clears it.
            If _maxFaciltyCode < 0 Then
                Dim maxFacility As UInt32 = 0

                Dim f = Me("FacilityCodeLength")
                If String.IsNullOrEmpty(f) AndAlso
                    Me.FacilityCodeOrder > 0 AndAlso
                    Me.FacilityCodeLength > 0 Then
                    'Validate the length for overflow conditions
                    Try

                        ' Wiegand: the largest value of FacilityCodeLength bits, with ten bits
                        ' fewer for the two credential types tested below. Example: 8 bits on any
                        ' other type gives 255.
                        If Me.FormatType = CardFormatTypes.Wiegand Then
                            ' use the length of the wiegan fields for credential types that do not have an embedded facility code and have a full-length field for the unique portion of the ID.

                            Dim maxFacDigits As Integer = Me.FacilityCodeLength

                            ' A row whose Valvivio_Enum is not a defined CredentialType is loaded
                            ' as BEST, so it also takes this 10-bit reduction. Example: a facility
                            ' code length of 26 leaves 16 bits, a maximum of 65,535.
                            If Me.ValvivioCredentialType = Enums.CredentialType.BEST OrElse
                                    Me.ValvivioCredentialType = Enums.CredentialType.ValvivioSmartMobile Then
                                ' this logic is very important to this version to begin offeing BEST8s from a smart phone app.
                                ' for now we assume the ID number for these credentials is always 8 digits in length
                                ' subtract 10 because in hex the max allowed number in 8 digits and in the spproriate wiegand format is 0xEAC0A9FF which is below the max value of 4 billion but requires 32 bits 
                                ' 4 billion (4,294,967,295) requires 40 bits in wiegand and due to the directionality of the even and odd paririty bits this would cause an overlap
                                ' in these cases we have no facility code so we can never have a leading 2 or 4 and have the max, unique number be greater than 3,721,182,208
                                ' 3721182208 is 0xDDCCBBC0 in hex and the widest binary representation that requires 32 bits (not 33) in 34 bit wiegand format so we can consider this the max allowed
                                ' see the tests in mbsWiegandFormatSpec for examples of this prior to changing this logic
                                maxFacDigits -= 10
                            End If
                            ' Shift and subtract leaves all ones in the low maxFacDigits bits, for
                            ' example 12 bits gives 4095.
                            maxFacility = (1 << maxFacDigits) - 1

                        ElseIf Me.FacilityCodeOrder > 0 Then
                            ' Magnetic-stripe: all nines across FacilityCodeLength digits, for
                            ' example 3 digits gives 999.
                            maxFacility = Convert.ToUInt32(String.Empty.PadLeft(Me.FacilityCodeLength, "9"c), 10)
                        Else
                            maxFacility = 0
                        End If
                    Catch ex As OverflowException
                        ' A length too large for UInt32 caps the maximum at UInt32.MaxValue
                        ' instead of failing the read.
                        maxFacility = UInt32.MaxValue
                    End Try
                End If
                _maxFaciltyCode = maxFacility
            End If
            Return _maxFaciltyCode
        End Get
    End Property

    Public ReadOnly Property CardNumberDigitLength() As Integer
        Get
            ' Decimal digits of the largest card number, for example 65535 gives 5; a maximum of 0
            ' still gives 1.
            Return MaxCardNumber.ToString.Length
        End Get
    End Property

    Public ReadOnly Property FacilityCodeDigitLength() As Integer
        Get
            ' Decimal digits of the largest facility code, for example 999 gives 3.
            Return MaxFacilityCodeNumber.ToString.Length
        End Get
    End Property

    Public Property FacilityCode() As Integer
        Get
            Return _facilityCode
        End Get
        Set(ByVal value As Integer)
            ' The range check against MaxFacilityCodeNumber is a rule in Item, and this property
            ' carries no attributes, so ValidateProperty here does not apply it.
            _facilityCode = value
            OnPropertyChanged(FacilityCodeEventArgs)
            ' FacilityCodeHex is computed from the same field, so it is announced as well.
            OnPropertyChanged(FacilityCodeHexEventArgs)
            Validator.ValidateProperty(value, FacilityCodeValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property


    <RegularExpression("^[A-Fa-f0-9]*$", ErrorMessageResourceName:="InvalidHexValue", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FacilityCodeHex() As String
        Get
            Dim hexFormat As String = "X"
            ' Hex digits with no prefix or leading zeros, for example 255 gives FF.
            Return Me.FacilityCode.ToString(hexFormat).ToUpper
        End Get
        Set(ByVal value As String)
            ' The pattern allows only hex digits but also accepts an empty string. Input that
            ' TryParse rejects, such as an empty string, leaves FacilityCode unchanged. Example:
            ' 1A sets FacilityCode to 26 through its setter, which raises both notifications.
            Validator.ValidateProperty(value, FacilityCodeHexValidationContext)
            Dim facCode As Integer
            If Integer.TryParse(value, System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, facCode) Then
                Me.FacilityCode = facCode
            End If
        End Set
    End Property

    Public ReadOnly Property FacilityCodeHEXDigitLength() As Integer
        Get
            Dim hexFormat As String = "X"
            ' Hex width of the maximum, for example 65535 gives FFFF, 4 characters.
            Return MaxFacilityCodeNumber.ToString(hexFormat).Length
        End Get
    End Property

    Public Property FacilityCodeLeadPadding As Integer
        Get
            Return _facilityCodeLeadPadding
        End Get
        Set(ByVal value As Integer)
            ' Padding setters change only their own field. Length and locations pick the padding
            ' up at the next RecalculateLength, which ApplyUserChanges runs for magnetic-stripe
            ' formats.
            _facilityCodeLeadPadding = value
            OnPropertyChanged(FacilityCodeLeadPaddingArgs)
            Validator.ValidateProperty(value, FacilityCodeLeadPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property CardNumberLeadPadding As Integer
        Get
            Return _cardNumberLeadPadding
        End Get
        Set(ByVal value As Integer)
            _cardNumberLeadPadding = value
            OnPropertyChanged(CardNumberLeadPaddingArgs)
            Validator.ValidateProperty(value, CardNumberLeadPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property IssueCodeLeadPadding As Integer
        Get
            Return _issueCodeLeadPadding
        End Get
        Set(ByVal value As Integer)
            _issueCodeLeadPadding = value
            OnPropertyChanged(IssueCodeLeadPaddingArgs)
            Validator.ValidateProperty(value, IssueCodeLeadPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property FacilityCodeTrailPadding As Integer
        Get
            Return _facilityCodeTrailPadding
        End Get
        Set(ByVal value As Integer)
            _facilityCodeTrailPadding = value
            OnPropertyChanged(FacilityCodeTrailPaddingArgs)
            Validator.ValidateProperty(value, FacilityCodeTrailPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property CardNumberTrailPadding As Integer
        Get
            Return _cardNumberTrailPadding
        End Get
        Set(ByVal value As Integer)
            _cardNumberTrailPadding = value
            OnPropertyChanged(CardNumberTrailPaddingArgs)
            Validator.ValidateProperty(value, CardNumberTrailPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    Public Property IssueCodeTrailPadding As Integer
        Get
            Return _issueCodeTrailPadding
        End Get
        Set(ByVal value As Integer)
            _issueCodeTrailPadding = value
            OnPropertyChanged(IssueCodeTrailPaddingArgs)
            Validator.ValidateProperty(value, IssueCodeTrailPaddingValidationContext)
            If Not _isRefreshing Then _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Default indexer returning the error text for a property name, or an empty string when there
    ''' is none. Setters, Validate and both maximum calculations call it with property names, and it
    ''' also accepts names that are not properties.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' Attribute errors come first, one per line. The type-specific rules in the Select
            ' Case run only when attributes found nothing, and each of those rules yields at most
            ' one message.
            Dim errMessage As String = String.Empty
            Try
                Dim results As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
                Dim ctxt As New ValidationContext(Me, Nothing, Nothing)
                ctxt.MemberName = propertyName

                ' The current value is fetched by name through TypeDescriptor; a name that is not
                ' a property is validated as Nothing.
                Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
                ' For a member name the type does not have, TryValidateProperty throws
                ' ArgumentException. The exception is swallowed, so names such as FormatLength
                ' still reach the custom rules below.
                Validator.TryValidateProperty(If(prop IsNot Nothing, prop.GetValue(Me), Nothing), ctxt, results)
                If results.Count > 0 Then
                    Dim builder As New StringBuilder
                    For Each ve As ValidationResult In results
                        builder.AppendLine(ve.ErrorMessage)
                    Next
                    errMessage = builder.ToString
                End If
            Catch ex As ArgumentException
                'This exception is thrown on an error when a piece of data is not found in the binding context...
                'Some data objects don't assign every field
            End Try


            If String.IsNullOrEmpty(errMessage) Then
                Select Case propertyName
                    Case "Name"
                    ' Not a property; the name selects a whole-format check. Calling it
                    ' recalculates Length and locations as a side effect and raises their change
                    ' events.
                    Case "FormatLength"
                        ' CardFormatLength = Card number + facility + issue + padding (padding assumed but optional)
                        ' CardFormatLength always excludes track data
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            RecalculateLength()
                            If LengthWithoutPadding() = 0 Then errMessage = Utils.GetDataValidationResource("NoCardFormatInfoProvided")
                        End If
                    Case "CardNumberLocation"
                        ' No validation for location
                    Case "CardNumberLength"
                        ' Magnetic-stripe card numbers are mandatory. A length of 0 fails first,
                        ' then order and length must both be set or both be zero, and an encoded
                        ' number may have 1 to 9 digits. Example: length 12 with order 1 reports
                        ' ABACardNumberLength.
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If Me.CardNumberLength = 0 Then
                                errMessage = Utils.GetDataValidationResource("ABACardNumberLength")
                            ElseIf CardNumberOrder = 0 And CardNumberLength > 0 Or CardNumberOrder > 0 And CardNumberLength = 0 Then
                                errMessage = Utils.GetDataValidationResource("CardNumberLengthOrderEncodingError")
                            ElseIf CardNumberOrder > 0 AndAlso (CardNumberLength < 1 OrElse CardNumberLength > 9) Then
                                'Invalid card format range 1 to 9
                                errMessage = Utils.GetDataValidationResource("ABACardNumberLength")
                            End If
                        ElseIf Me.FormatType = CardFormatTypes.Wiegand Then
                            ' Wiegand card numbers take 1 to 255 bits, and the order is not
                            ' checked.
                            If Me.CardNumberLength = 0 Then
                                errMessage = Utils.GetDataValidationResource("WiegandCardNumberLength")
                            ElseIf CardNumberLength > 0 AndAlso ((CardNumberLength < 1) OrElse (CardNumberLength > Byte.MaxValue)) Then
                                errMessage = Utils.GetDataValidationResource("WiegandNumberLength")
                            End If
                        End If
                    Case "FacilityCodeLocation"
                        ' No validation for location
                    Case "FacilityCodeLength"
                        ' Facility code length and order must both be zero or both be set, and an
                        ' encoded code may have 1 to 9 digits. Example: length 3 with order 0
                        ' gives FacilityLengthOrderEncodingError.
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If Me.FacilityCodeLength = 0 And FacilityCodeOrder > 0 Or Me.FacilityCodeLength > 0 And FacilityCodeOrder = 0 Then
                                errMessage = Utils.GetDataValidationResource("FacilityLengthOrderEncodingError")
                            ElseIf FacilityCodeOrder > 0 AndAlso
                            (Me.FacilityCodeLength < 1 OrElse Me.FacilityCodeLength > 9) Then
                                'Invalid card format range 1 to 9
                                errMessage = Utils.GetDataValidationResource("ABAFacilityCodeLength")
                            End If
                        ElseIf Me.FormatType = CardFormatTypes.Wiegand Then
                            ' The same pairing rule applies for Wiegand, with 1 to 255 bits and
                            ' one message for both failures.
                            If Me.FacilityCodeLength = 0 And FacilityCodeOrder > 0 Or Me.FacilityCodeLength > 0 And FacilityCodeOrder = 0 Then
                                errMessage = Utils.GetDataValidationResource("WiegandBatchNumberLength")
                            ElseIf FacilityCodeOrder > 0 AndAlso
                            ((Me.FacilityCodeLength < 1) OrElse (Me.FacilityCodeLength > Byte.MaxValue)) Then
                                errMessage = Utils.GetDataValidationResource("WiegandBatchNumberLength")
                            End If
                        End If
                    Case "IssueCodeLocation"
                        ' No validation for location
                    Case "IssueCodeLength"
                        ' The issue code is optional. A length needs an order, a guest header
                        ' needs an encoded issue code, and an encoded issue code has 1 or 2
                        ' digits. Wiegand formats have no issue code rule here.
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If IssueCodeOrder = 0 And IssueCodeLength > 0 Then
                                errMessage = Utils.GetDataValidationResource("IssueCodeLengthOrderEncodingError")
                            ElseIf IssueCodeOrder = 0 And GuestTokenFormat Then
                                errMessage = Utils.GetDataValidationResource("GuestFormatIssueCodeRequired")
                            ElseIf IssueCodeOrder > 0 AndAlso
                            (IssueCodeLength < 1 OrElse IssueCodeLength > 2) Then
                                errMessage = Utils.GetDataValidationResource("ABAIssueCodeLength")
                            End If
                        End If
                    Case "GuestTokenFormat"
                        ' Repeats the rule that a guest header needs an encoded issue code, under
                        ' this name; on other format types any True value is an error.
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If IssueCodeOrder = 0 And GuestTokenFormat Then
                                errMessage = Utils.GetDataValidationResource("GuestFormatIssueCodeRequired")
                            End If
                        Else
                            If GuestTokenFormat Then
                                errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForWiegand")
                            End If
                        End If
                    Case "EnableTwoBitParityStep"
                        ' A two-bit parity step set on a magnetic-stripe format is reported;
                        ' Wiegand formats may use it freely.
                        If Me.FormatType = CardFormatTypes.MagneticStripe And EnableTwoBitParityStep Then
                            errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForABA")
                        End If
                    Case "EnableMinimumLengthValidation"
                        ' Minimum length checking is an error on any non-magnetic-stripe format.
                        If Me.FormatType <> CardFormatTypes.MagneticStripe Then
                            If EnableMinimumLengthValidation Then
                                errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForWiegand")
                            End If
                        End If
                    Case "NumWiegandEvenBits", "NumWiegandOddBits"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            ' Wiegand parity counts must stay 0 on magnetic-stripe formats; each
                            ' name checks only its own count.
                            If propertyName = "NumWiegandEvenBits" And NumWiegandEvenBits > 0 Then errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForABA")
                            If propertyName = "NumWiegandOddBits" And NumWiegandOddBits > 0 Then errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForABA")
                        End If
                    Case "AccessControlTrackNumber"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            ' Magnetic-stripe data must go to track 1, 2 or 3, and other format
                            ' types must leave the track at 0.
                            If AccessControlTrackNumber <= 0 Or AccessControlTrackNumber > 3 Then
                                errMessage = Utils.GetDataValidationResource("AccessControlTrackOutOfRange")
                            End If
                        ElseIf AccessControlTrackNumber > 0 Then
                            errMessage = Utils.GetDataValidationResource("PropertyNotSupportedForWiegand")
                        End If
                    Case "IssueCodeOrder"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            ' A non-zero order must differ from both other orders, while zero
                            ' orders may repeat. Example: issue 2, facility 2 and card number 1
                            ' make both IssueCodeOrder and FacilityCodeOrder report an error.
                            If _issueCodeOrder > 0 Then
                                If _issueCodeOrder = _facilityCodeOrder Or _issueCodeOrder = _cardNumberOrder Then
                                    errMessage = Utils.GetDataValidationResource("IssueCodeOrderUnique")
                                End If
                            End If
                        End If
                    Case "FacilityCodeOrder"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If _facilityCodeOrder > 0 Then
                                If _issueCodeOrder = _facilityCodeOrder Or _facilityCodeOrder = _cardNumberOrder Then
                                    errMessage = Utils.GetDataValidationResource("FacilityCodeOrderUnique")
                                End If
                            End If
                        End If
                    Case "CardNumberOrder"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            If _cardNumberOrder > 0 Then
                                If _issueCodeOrder = _cardNumberOrder Or _facilityCodeOrder = _cardNumberOrder Then
                                    errMessage = Utils.GetDataValidationResource("CardNumberOrderUnique")
                                End If
                            End If
                        End If
                    Case "FacilityCode", "FacilityCodeHex"
                        If Me.FormatType = CardFormatTypes.MagneticStripe Then
                            ' With an encoded facility code the value must be 1 to
                            ' MaxFacilityCodeNumber, and without one it must be 0. Example: length
                            ' 3 gives a maximum of 999, so 1000 is out of range and the message
                            ' includes 999.
                            If _facilityCodeOrder > 0 Then
                                If _facilityCode = 0 Then
                                    errMessage = Utils.GetDataValidationResource("FacilityCodeRequired")
                                ElseIf _facilityCode <= 0 OrElse _facilityCode > Me.MaxFacilityCodeNumber Then
                                    errMessage = String.Format(Utils.GetDataValidationResource("FacilityCodeOutOfRange"), Me.MaxFacilityCodeNumber)
                                End If
                            ElseIf _facilityCode > 0 Then
                                errMessage = Utils.GetDataValidationResource("CardFormatFacilityCodeNotRequired")
                            End If
                        Else
                            ' Wiegand checks the range only when a facility code length is set,
                            ' and 0 is allowed.
                            If _facilityCodeLength > 0 Then
                                If _facilityCode < 0 OrElse _facilityCode > Me.MaxFacilityCodeNumber Then
                                    errMessage = String.Format(Utils.GetDataValidationResource("WiegandFacilityCodeOutOfRange"), Me.MaxFacilityCodeNumber)
                                End If
                            End If
                        End If
                End Select
            End If
            Return errMessage
        End Get
    End Property


    <Range(0, 3, ErrorMessageResourceName:="AccessControlTrackOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property AccessControlTrackNumber() As Integer
        Get
            Return _accessControlTrackNumber
        End Get
        Set(value As Integer)
            ' Marks the track as chosen explicitly, so GuestTokenFormat will not default it to 3.
            ' Both the Range attribute and the type rule in Item run, either may throw, and the
            ' field keeps the value either way. _wasModified is not set; CheckWasModified detects
            ' the change against the row.
            _accessControlTrackNumber = value
            OnPropertyChanged(AccessControlTrackNumberEventArgs)
            _hasSetTrack = True
            Validator.ValidateProperty(value, AccessControlTrackNumberValidationContext)
            Dim msg = Me("AccessControlTrackNumber")
            If Not String.IsNullOrEmpty(msg) Then
                Throw New ValidationException(msg)
            End If
        End Set
    End Property

    Private Property Track1 As MagneticStripeTrack
        Set(value As MagneticStripeTrack)
            _Track1 = value
        End Set
        Get
            Return _Track1
        End Get
    End Property

    Private Property Track2 As MagneticStripeTrack
        Set(value As MagneticStripeTrack)
            _Track2 = value
        End Set
        Get
            Return _Track2
        End Get
    End Property

    Private Property Track3 As MagneticStripeTrack
        Set(value As MagneticStripeTrack)
            _Track3 = value
        End Set
        Get
            Return _Track3
        End Get
    End Property

    ''' <summary>
    ''' Overridden WasModified which tries to determine if any data contained in row has been modified without calling any of the update functions directly.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>We call OK even if row is detached to support object deletion.</remarks>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Compared against the row on every read, so edits made directly to fields, as
            ' RecalculateLength does, still count.
            CheckWasModified()
            Return _wasModified
        End Get
    End Property

#End Region

#Region "Member methods"

    Private Sub CheckWasModified()
        'Just call this everytime... not too performance intensive
        If Not _wasModified Then

            ' Rows in Added or Deleted state count as modified without any column comparison.
            _wasModified = (_row.RowState = DataRowState.Added) Or (_row.RowState = DataRowState.Deleted)

            ' Deleted and Detached rows skip the column comparison; in ADO.NET, reading current
            ' values of a Deleted row throws.
            If Not (_row.RowState = DataRowState.Deleted) And Not (_row.RowState = DataRowState.Detached) Then
                If _row("Name") <> _name Then _wasModified = True
                If _row("CardNumberLocation") <> CardNumberLocation Then _wasModified = True
                If _row("CardNumberLength") <> CardNumberLength Then _wasModified = True
                If _row("FacilityCodeLocation") <> FacilityCodeLocation Then _wasModified = True
                If _row("FacilityCodeLength") <> FacilityCodeLength Then _wasModified = True
                If _row("IssueCodeLocation") <> IssueCodeLocation Then _wasModified = True
                If _row("IssueCodeLength") <> IssueCodeLength Then _wasModified = True
                If _row("NumWiegandEvenBits") <> NumWiegandEvenBits Then _wasModified = True
                If _row("NumWiegandOddBits") <> NumWiegandOddBits Then _wasModified = True
                ' Null track and facility code columns compare as 0, the same default
                ' InitializePrivateMembers uses when loading.
                If CInt(If(IsDBNull(_row("AccessControlTrackNumber")), 0, _row("AccessControlTrackNumber"))) <> AccessControlTrackNumber Then _wasModified = True
                If _row("FacilityCodeLeadPadding") <> FacilityCodeLeadPadding Then _wasModified = True
                If _row("CardNumberLeadPadding") <> CardNumberLeadPadding Then _wasModified = True
                If _row("IssueCodeLeadPadding") <> IssueCodeLeadPadding Then _wasModified = True
                If _row("FacilityCodeTrailPadding") <> FacilityCodeTrailPadding Then _wasModified = True
                If _row("CardNumberTrailPadding") <> CardNumberTrailPadding Then _wasModified = True
                If _row("IssueCodeTrailPadding") <> IssueCodeTrailPadding Then _wasModified = True
                If CInt(If(IsDBNull(_row("FacilityCode")), 0, _row("FacilityCode"))) <> FacilityCode Then _wasModified = True

                ' Flags byte: bit 0 is the two-bit parity step, bit 1 minimum length validation
                ' and bit 2 guest token. BitArray maps bit 0 to the least significant bit, so a
                ' byte of 5 means guest and parity on, minimum length off.
                Dim myByte As Byte = _row("CardFormatFlags")
                Dim testBits As New BitArray(New Byte() {myByte})
                If testBits(2) <> GuestTokenFormat Then
                    _wasModified = True
                End If
                If testBits(1) <> EnableMinimumLengthValidation Then
                    _wasModified = True
                End If
                If testBits(0) <> EnableTwoBitParityStep Then
                    _wasModified = True
                End If
            End If

        End If
    End Sub
#End Region


#Region "System activities"

    ''' <summary>
    ''' Loads from an existing row. Fields are read directly, with no setter validation, events or
    ''' dirty flag.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        InitializePrivateMembers()
    End Sub

    Protected Friend Sub New(ByVal cardFormatType As CardFormatTypes, defaultWiegandFormatID As Guid)
        ' Starts a new format from a row produced by DAL.CardFormat.Create for the given type and
        ' Guid.
        MyBase.New(DAL.CardFormat.Create(cardFormatType, defaultWiegandFormatID))
        InitializePrivateMembers()
    End Sub

    'Until we finalize the other validation logic for now do some workarounds to catch problems
    Friend Overrides Sub PreSave()
        ' Copies field values into the row before the base save step. A row that is still
        ' Unchanged but flagged as modified is forced to Modified, so the data layer writes it.
        ApplyUserChanges()

        If WasModified And _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If
        MyBase.PreSave()
    End Sub

    Protected Friend Overrides Sub Delete()

        ' An assigned format cannot be deleted; the check uses the cached IsAssigned value when
        ' one is present.
        If IsAssigned Then
            Throw New InvalidOperationException(Utils.GetDataValidationResource("ChangeAssignedCardFormat"))
        End If
        Valvivio.DAL.CardFormat.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'Not using rowversion for this object type
        CheckForChanges()
    End Sub

    Protected Friend Overloads Sub CheckForChanges()

        ' Guard flag for the whole refresh, so the setters below leave _wasModified alone. Each
        ' column is assigned only when it differs from the current value, so unchanged properties
        ' raise no events.
        _isRefreshing = True

        If _row("Name") <> Name Then Name = _row("Name")

        If _row("FacilityCodeLocation") <> FacilityCodeLocation Then FacilityCodeLocation = _row("FacilityCodeLocation")

        If _row("CardNumberLocation") <> CardNumberLocation Then CardNumberLocation = _row("CardNumberLocation")

        If _row("IssueCodeLocation") <> IssueCodeLocation Then IssueCodeLocation = _row("IssueCodeLocation")

        ' Lengths are assigned after the locations. Each length setter runs RecalculateLength,
        ' which for magnetic-stripe formats recomputes locations from the orders held before this
        ' refresh.
        If _row("FacilityCodeLength") <> FacilityCodeLength Then FacilityCodeLength = _row("FacilityCodeLength")

        If _row("CardNumberLength") <> CardNumberLength Then CardNumberLength = _row("CardNumberLength")

        If _row("IssueCodeLength") <> IssueCodeLength Then IssueCodeLength = _row("IssueCodeLength")

        If _row("NumWiegandEvenBits") <> NumWiegandEvenBits Then NumWiegandEvenBits = _row("NumWiegandEvenBits")

        If _row("NumWiegandOddBits") <> NumWiegandOddBits Then NumWiegandOddBits = _row("NumWiegandOddBits")

        If _row("FacilityCodeLeadPadding") <> FacilityCodeLeadPadding Then FacilityCodeLeadPadding = _row("FacilityCodeLeadPadding")

        If _row("CardNumberLeadPadding") <> CardNumberLeadPadding Then CardNumberLeadPadding = _row("CardNumberLeadPadding")

        If _row("IssueCodeLeadPadding") <> IssueCodeLeadPadding Then IssueCodeLeadPadding = _row("IssueCodeLeadPadding")

        If _row("FacilityCodeTrailPadding") <> FacilityCodeTrailPadding Then FacilityCodeTrailPadding = _row("FacilityCodeTrailPadding")

        If _row("CardNumberTrailPadding") <> CardNumberTrailPadding Then CardNumberTrailPadding = _row("CardNumberTrailPadding")

        If _row("IssueCodeTrailPadding") <> IssueCodeTrailPadding Then IssueCodeTrailPadding = _row("IssueCodeTrailPadding")

        ' A null column reads as 0, the same default InitializePrivateMembers uses.
        Dim trackNumber = If(IsDBNull(_row("AccessControlTrackNumber")), 0, _row("AccessControlTrackNumber"))
        If trackNumber <> AccessControlTrackNumber Then AccessControlTrackNumber = trackNumber

        Dim rowFacilityCode As Integer = CInt(If(IsDBNull(_row("FacilityCode")), 0, _row("FacilityCode")))
        If rowFacilityCode <> FacilityCode Then FacilityCode = rowFacilityCode

        'Checking the bit flags
        Dim myByte As Byte = _row("CardFormatFlags")
        ' Flag bits are compared one at a time and pushed through their setters, which throw when
        ' a flag does not suit the current format type.
        Dim testBits As New BitArray(New Byte() {myByte})
        If testBits(2) <> GuestTokenFormat Then
            GuestTokenFormat = testBits(2)
        End If
        If testBits(1) <> EnableMinimumLengthValidation Then
            EnableMinimumLengthValidation = testBits(1)
        End If
        If testBits(0) <> EnableTwoBitParityStep Then
            EnableTwoBitParityStep = testBits(0)
        End If

        ' Once all lengths and locations are in place, orders are re-derived from the locations,
        ' and Length and locations are then recomputed from those orders.
        InitializeFieldOrders()

        RecalculateLength()

        ' Only an assignment state that was already loaded is refreshed, so no query is made for a
        ' value that was never read.
        If _isAssigned.HasValue Then
            _isAssigned = DAL.CardFormat.IsAssigned(ID)
            OnPropertyChanged(New PropertyChangedEventArgs("IsAssigned"))
        End If

        _isRefreshing = False

    End Sub

    ''' <summary>
    ''' Commits the row unless it is detached, then commits and drops any saved system transaction
    ''' and clears the modified flag.
    ''' </summary>
    ''' <summary>
    ''' Writes the card format row inside the caller's transaction, with its change record.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        ' The transaction type is captured before PreSave can change the row state: Detached means
        ' Created, Deleted means Deleted, and anything else Updated.
        Dim type = If(_row.RowState = DataRowState.Detached, Enums.SystemTransactionType.Created, If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated))
        ' Deleted rows are not re-synchronized from fields; other rows get ApplyUserChanges
        ' through PreSave, and a row still Unchanged after that needs no write.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        If _row.RowState = DataRowState.Unchanged Then Return
        ' A new row must join its table through DAL.CardFormat.Add before the data layer can save
        ' it.
        If _row.RowState = DataRowState.Detached Then Valvivio.DAL.CardFormat.Add(_row)
        Valvivio.DAL.CardFormat.Save(_row, transaction)
        ' A history record is written in the same transaction when any property changed or the row
        ' is being deleted. It is kept so AcceptChanges or RejectChanges can finalize it.
        If _propertyHistory.Count > 0 OrElse type = Enums.SystemTransactionType.Deleted Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Sub AcceptChanges()
        ' Called after the caller's transaction commits. Detached rows have nothing to accept, but
        ' history, the saved transaction and the dirty flag are cleared in every case.
        If _row.RowState <> DataRowState.Detached Then
            Valvivio.DAL.CardFormat.AcceptChanges(_row)
        End If
        _propertyHistory.Clear()
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        ' A row still Detached after the base rollback belongs to a format that was never added,
        ' so listeners are told through CardFormatRejected. Otherwise fields are reloaded from the
        ' restored row and every property is announced.
        MyBase.RejectChanges()
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent CardFormatRejected(Me, New EventArgs)
        Else
            InitializePrivateMembers()

            RaisePropertyChangedEvents()
        End If
        _propertyHistory.Clear()
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Announces every bindable property at once, as RejectChanges needs after reloading all
    ''' fields.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        'For now we are the only listener to this event
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(FormatTypeEventArgs)
        OnPropertyChanged(LengthEventArgs)
        OnPropertyChanged(CardNumberLocationEventArgs)
        OnPropertyChanged(CardNumberLengthEventArgs)
        OnPropertyChanged(FacilityCodeLocationEventArgs)
        OnPropertyChanged(FacilityCodeLengthEventArgs)
        OnPropertyChanged(IssueCodeLocationEventArgs)
        OnPropertyChanged(IssueCodeLengthEventArgs)
        OnPropertyChanged(NumWiegandEvenBitsEventArgs)
        OnPropertyChanged(NumWiegandOddBitsEventArgs)
        OnPropertyChanged(GuestTokenFormatEventArgs)
        OnPropertyChanged(EnableMinimumLengthValidationEventArgs)
        OnPropertyChanged(EnableTwoBitParityStepEventArgs)
        OnPropertyChanged(AccessControlTrackNumberEventArgs)
        OnPropertyChanged(IssueCodeOrderEventArgs)
        OnPropertyChanged(FacilityCodeOrderEventArgs)
        OnPropertyChanged(CardNumberOrderEventArgs)

        OnPropertyChanged(FacilityCodeEventArgs)
        OnPropertyChanged(FacilityCodeHexEventArgs)
        OnPropertyChanged(FacilityCodeLeadPaddingArgs)
        OnPropertyChanged(CardNumberLeadPaddingArgs)
        OnPropertyChanged(IssueCodeLeadPaddingArgs)
        OnPropertyChanged(FacilityCodeTrailPaddingArgs)
        OnPropertyChanged(CardNumberTrailPaddingArgs)
        OnPropertyChanged(IssueCodeTrailPaddingArgs)

    End Sub

    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        ' Base errors are kept and added to. The result is False whenever the list holds any
        ' error, including ones already in it when it was passed in.
        MyBase.Validate(validationErrors)

        'Validation Rule 1: The order must be unique, therefore facility code order must be distinct from issue code order which must be distinct
        Dim encodingOrderErrors As New List(Of String)
        ' The three order checks are combined into a single error that names every clashing order
        ' property. Example: facility code and card number both at order 1 produce one
        ' EncodingOrderUnique error listing FacilityCodeOrder and CardNumberOrder.
        Dim issueOrderError As String = Me("IssueCodeOrder")
        Dim facilityOrderError As String = Me("FacilityCodeOrder")
        Dim cardOrderError As String = Me("CardNumberOrder")
        If Not String.IsNullOrEmpty(issueOrderError) Then encodingOrderErrors.Add("IssueCodeOrder")
        If Not String.IsNullOrEmpty(facilityOrderError) Then encodingOrderErrors.Add("FacilityCodeOrder")
        If Not String.IsNullOrEmpty(cardOrderError) Then encodingOrderErrors.Add("CardNumberOrder")
        If (Not String.IsNullOrEmpty(issueOrderError)) Or (Not String.IsNullOrEmpty(facilityOrderError)) Or (Not String.IsNullOrEmpty(cardOrderError)) Then
            validationErrors.Add(New ValvivioValidationError(Me, encodingOrderErrors, Utils.GetDataValidationResource("EncodingOrderUnique")))
        End If

        'Validation Rule 2: The card number is mandatory, we don't yet have a setting on the client record to require a mandatory facility code
        Dim mandatoryProperties As New List(Of String)({"Name",
                                             "AccessControlTrackNumber",
                                             "CardFormatLength",
                                             "FacilityCodeLength",
                                             "CardNumberLength",
                                             "IssueCodeLength",
                                             "FacilityCode",
                                             "FacilityCodeHex"})
        ' Each listed name goes through Item, so names that are not properties still reach the
        ' Select Case. Each failing name adds its own error carrying Item's message.
        For Each prop In mandatoryProperties
            Dim propertyError As String = Me(prop)
            If Not String.IsNullOrEmpty(propertyError) Then
                validationErrors.Add(New ValvivioValidationError(Me, New List(Of String)({prop}), propertyError))
            End If
        Next

        Return (validationErrors.Count = 0)
    End Function

    Public Overrides Function ToString() As String
        ' Returns Name, which is an empty string when the column was null.
        Return Name
    End Function

    Private Sub InitializePrivateMembers()
        ' Fields are filled straight from the row, bypassing setters, so loading raises no
        ' validation, events or dirty flag. A null Name becomes an empty string.
        _name = If(IsDBNull(_row("Name")), String.Empty, _row("Name"))
        _formatType = CType(_row("Type"), CardFormatTypes)
        _length = CType(_row("Length"), Integer)
        _cardNumberLength = CInt(_row("CardNumberLength"))
        _facilityCodeLength = CInt(_row("FacilityCodeLength"))
        _issueCodeLength = CInt(_row("IssueCodeLength"))
        _cardNumberLocation = CInt(_row("CardNumberLocation"))
        _facilityCodeLocation = CInt(_row("FacilityCodeLocation"))
        _issueCodeLocation = CInt(_row("IssueCodeLocation"))
        _numWiegandEvenBits = CInt(_row("NumWiegandEvenBits"))
        _numWiegandOddBits = CInt(_row("NumWiegandOddBits"))
        _accessControlTrackNumber = CInt(If(IsDBNull(_row("AccessControlTrackNumber")), 0, _row("AccessControlTrackNumber")))
        _facilityCode = CInt(If(IsDBNull(_row("FacilityCode")), 0, _row("FacilityCode")))

        ' Same bit layout as CheckWasModified: bit 2 guest, bit 1 minimum length, bit 0 two-bit
        ' parity.
        Dim myByte As Byte = _row("CardFormatFlags")
        Dim b As New BitArray(New Byte() {myByte})
        _guestTokenFormat = b(2)
        _enableMinimumLengthValidation = b(1)
        _enableTwoBitParityStep = b(0)

        _facilityCodeLeadPadding = CInt(_row("FacilityCodeLeadPadding"))
        _cardNumberLeadPadding = CInt(_row("CardNumberLeadPadding"))
        _issueCodeLeadPadding = CInt(_row("IssueCodeLeadPadding"))
        _facilityCodeTrailPadding = CInt(_row("FacilityCodeTrailPadding"))
        _cardNumberTrailPadding = CInt(_row("CardNumberTrailPadding"))
        _issueCodeTrailPadding = CInt(_row("IssueCodeTrailPadding"))

        ' Undefined Valvivio_Enum values fall back to BEST, which affects MaxFacilityCodeNumber
        ' for Wiegand formats.
        If [Enum].IsDefined(GetType(CredentialType), _row("Valvivio_Enum")) Then
            _valvivioCredentialType = CType(_row("Valvivio_Enum"), CredentialType)
        Else
            _valvivioCredentialType = CredentialType.BEST
        End If

        ' Orders are not stored in the row, so they are rebuilt from the locations just loaded.
        InitializeFieldOrders()


    End Sub

    'If the order of the field's are not initialized we have to figure out how to compare the graphical representation to the actual field designations.
    'This involves a lot of code and indeterminate logic, with an understand assumption where the order is encoded (facility code followed by card number followed by issue code)
    ' if for any reason this assumption breaks or gets overridden then this code WILL BREAK
    ' if there is any need to manually edit an existing DB on any level for encoding issues without this code remaining implemented precisely and setting a client specific format to the defaults and editing the DB manually 
    ' (making none of these assumptions retained in the group product but in the client specific database) then this will break existing databases and and have to be tested
    'Something has changed, presumably with binding, to improve the stability of this we now just initialize the field binging for the new way of doing it.
    Private Sub InitializeFieldOrders()

        ' With all three fields present, each order is the field's rank by location, 1 for the
        ' smallest and 3 for the largest. Example: facility at 0, card number at 3 and issue at 9
        ' give 1, 2 and 3. A field that ties another falls through to 2.
        If _issueCodeLength > 0 And _facilityCodeLength > 0 And _cardNumberLength > 0 Then
            If _issueCodeLocation > _facilityCodeLocation And _issueCodeLocation > _cardNumberLocation Then
                _issueCodeOrder = 3
            ElseIf _issueCodeLocation < _facilityCodeLocation And _issueCodeLocation < _cardNumberLocation Then
                _issueCodeOrder = 1
            Else
                _issueCodeOrder = 2
            End If

            If _facilityCodeLocation > _issueCodeLocation And _facilityCodeLocation > _cardNumberLocation Then
                _facilityCodeOrder = 3
            ElseIf _facilityCodeLocation < _issueCodeLocation And _facilityCodeLocation < _cardNumberLocation Then
                _facilityCodeOrder = 1
            Else
                _facilityCodeOrder = 2
            End If

            If _cardNumberLocation > _facilityCodeLocation And _cardNumberLocation > _issueCodeLocation Then
                _cardNumberOrder = 3
            ElseIf _cardNumberLocation < _facilityCodeLocation And _cardNumberLocation < _issueCodeLocation Then
                _cardNumberOrder = 1
            Else
                _cardNumberOrder = 2
            End If
        ElseIf _issueCodeLength = 0 And _facilityCodeLength > 0 And _cardNumberLength > 0 Then
            If _facilityCodeLocation > _cardNumberLocation Then
                _facilityCodeOrder = 2
                _cardNumberOrder = 1
            Else
                _facilityCodeOrder = 1
                _cardNumberOrder = 2
            End If
        ElseIf _issueCodeLength > 0 And _facilityCodeLength = 0 And _cardNumberLength > 0 Then
            If _cardNumberLocation > _issueCodeLocation Then
                _cardNumberOrder = 2
                _issueCodeOrder = 1
            Else
                _cardNumberOrder = 1
                _issueCodeOrder = 2
            End If
        ElseIf _issueCodeLength > 0 And _facilityCodeLength > 0 And _cardNumberLength = 0 Then
            If _facilityCodeLocation > _issueCodeLocation Then
                _facilityCodeOrder = 2
                _issueCodeOrder = 1
            Else
                _facilityCodeOrder = 1
                _issueCodeOrder = 2
            End If
        ElseIf _issueCodeLength > 0 And _facilityCodeLength = 0 And _cardNumberLength = 0 Then
            _issueCodeOrder = 1
        ElseIf _issueCodeLength = 0 And _facilityCodeLength = 0 And _cardNumberLength > 0 Then
            _cardNumberOrder = 1
        ElseIf _issueCodeLength = 0 And _facilityCodeLength > 0 And _cardNumberLength = 0 Then
            _facilityCodeOrder = 1
        Else
            'There is a situation that happens where we might have a invalid card format in the database, ie 0 bit lengths.
        End If
        ' Orders were written to fields, so bound views are told here.
        OnPropertyChanged(IssueCodeOrderEventArgs)
        OnPropertyChanged(CardNumberOrderEventArgs)
        OnPropertyChanged(FacilityCodeOrderEventArgs)
    End Sub

    Private Sub RecalculateLocationsFromOrder()
        ' Magnetic-stripe only; Wiegand locations are left as they are. Each location starts after
        ' the guest header and the field's own lead padding, then skips the lengths of the fields
        ' ordered before it.
        If Me.FormatType = CardFormatTypes.MagneticStripe Then
            Select Case _cardNumberOrder
                Case 1
                    _cardNumberLocation = Me.GuestTokenLengthModifier + _cardNumberLeadPadding
                Case 2
                    ' For order 2, only the length of whichever field holds order 1 is skipped;
                    ' when neither does, the location keeps its old value. Example: guest on,
                    ' facility order 1 length 3, card order 2 with lead padding 2 gives card
                    ' number location 16+2+3 = 21.
                    If _issueCodeOrder = 1 Then
                        _cardNumberLocation = Me.GuestTokenLengthModifier + _cardNumberLeadPadding + _issueCodeLength
                    ElseIf _facilityCodeOrder = 1 Then
                        _cardNumberLocation = Me.GuestTokenLengthModifier + _cardNumberLeadPadding + _facilityCodeLength
                    End If
                ' Order 3 skips both other field lengths; the other fields' paddings are not
                ' added.
                Case 3
                    _cardNumberLocation = Me.GuestTokenLengthModifier + _cardNumberLeadPadding + _facilityCodeLength + _issueCodeLength
                ' An unencoded field sits at location 0.
                Case 0
                    _cardNumberLocation = 0
            End Select
            ' The same placement rule as the card number, applied to the facility code.
            Select Case _facilityCodeOrder
                Case 1
                    _facilityCodeLocation = Me.GuestTokenLengthModifier + _facilityCodeLeadPadding
                Case 2
                    If _issueCodeOrder = 1 Then
                        _facilityCodeLocation = Me.GuestTokenLengthModifier + _facilityCodeLeadPadding + _issueCodeLength
                    ElseIf _cardNumberOrder = 1 Then
                        _facilityCodeLocation = Me.GuestTokenLengthModifier + _facilityCodeLeadPadding + _cardNumberLength
                    End If
                Case 3
                    _facilityCodeLocation = Me.GuestTokenLengthModifier + _facilityCodeLeadPadding + _cardNumberLength + _issueCodeLength
                Case 0
                    _facilityCodeLocation = 0
            End Select
            ' The same placement rule, applied to the issue code.
            Select Case _issueCodeOrder
                Case 1
                    _issueCodeLocation = Me.GuestTokenLengthModifier + _issueCodeLeadPadding
                Case 2
                    If _facilityCodeOrder = 1 Then
                        _issueCodeLocation = Me.GuestTokenLengthModifier + _issueCodeLeadPadding + _facilityCodeLength
                    ElseIf _cardNumberOrder = 1 Then
                        _issueCodeLocation = Me.GuestTokenLengthModifier + _issueCodeLeadPadding + _cardNumberLength
                    End If
                Case 3
                    _issueCodeLocation = Me.GuestTokenLengthModifier + _issueCodeLeadPadding + _cardNumberLength + _facilityCodeLength
                Case 0
                    _issueCodeLocation = 0
            End Select

            ' Locations were changed through fields, so their notifications are raised here.
            OnPropertyChanged(FacilityCodeLocationEventArgs)
            OnPropertyChanged(CardNumberLocationEventArgs)
            OnPropertyChanged(IssueCodeLocationEventArgs)
        End If
    End Sub

    'special note: private fields are used internally to the data objectand are synchronized with changes and property changed events only with ApplyUserChanges, 
    'so use the property to set values if you want additional management and synchronization through the OnPropertyChanged events.
    Friend Sub ApplyUserChanges()
        'first, simply buffering changes to the property history, want to make sure we can return the original values even if the user has messed around a lot and/or entered invalid values at times.

        'For this object type we just grab the current interface values all the time.. they have already been validated

        Dim rowModified = (_row.RowState = DataRowState.Added)

        ' Only magnetic-stripe formats copy lengths, locations, padding, parity counts, track and
        ' flags to the row; Name and FacilityCode below are copied for every type.
        If Me.FormatType = CardFormatTypes.MagneticStripe Then

            ' Derived values are refreshed first, so the row receives a Length and locations that
            ' match the current lengths, padding, guest header and orders.
            RecalculateLength()
            ' Each column follows one pattern: when the row differs, the row's old value is
            ' recorded in _propertyHistory under the column name, then the row is overwritten and
            ' rowModified set.
            If _row("Length") <> _length Then
                _propertyHistory.Add("Length", _row("Length"), Me)
                _row("Length") = _length
                rowModified = True
            End If

            RecalculateLocationsFromOrder()

            If _row("CardNumberLocation") <> _cardNumberLocation Then
                _propertyHistory.Add("CardNumberLocation", _row("CardNumberLocation"), Me)
                _row("CardNumberLocation") = _cardNumberLocation
                rowModified = True
            End If
            If _row("FacilityCodeLocation") <> _facilityCodeLocation Then
                _propertyHistory.Add("FacilityCodeLocation", _row("FacilityCodeLocation"), Me)
                _row("FacilityCodeLocation") = _facilityCodeLocation
                rowModified = True
            End If
            If _row("IssueCodeLocation") <> _issueCodeLocation Then
                _propertyHistory.Add("IssueCodeLocation", _row("IssueCodeLocation"), Me)
                _row("IssueCodeLocation") = _issueCodeLocation
                rowModified = True
            End If

            If _row("CardNumberLength") <> _cardNumberLength Then
                _propertyHistory.Add("CardNumberLength", _row("CardNumberLength"), Me)
                _row("CardNumberLength") = _cardNumberLength
                rowModified = True
            End If
            If _row("FacilityCodeLength") <> _facilityCodeLength Then
                _propertyHistory.Add("FacilityCodeLength", _row("FacilityCodeLength"), Me)
                _row("FacilityCodeLength") = _facilityCodeLength
                rowModified = True
            End If
            If _row("IssueCodeLength") <> _issueCodeLength Then
                _propertyHistory.Add("IssueCodeLength", _row("IssueCodeLength"), Me)
                _row("IssueCodeLength") = _issueCodeLength
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            Dim currentDbItem = If(IsDBNull(_row("FacilityCodeLeadPadding")), 0, _row("FacilityCodeLeadPadding"))
            ' A null padding column is compared as 0 and recorded as 0 in history, so a null
            ' meeting a zero field is not a change.
            If Me.FacilityCodeLeadPadding <> currentDbItem Then
                _propertyHistory.Add("FacilityCodeLeadPadding", currentDbItem, Me)
                _row("FacilityCodeLeadPadding") = Me.FacilityCodeLeadPadding
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            currentDbItem = If(IsDBNull(_row("CardNumberLeadPadding")), 0, _row("CardNumberLeadPadding"))
            If Me.CardNumberLeadPadding <> currentDbItem Then
                _propertyHistory.Add("CardNumberLeadPadding", currentDbItem, Me)
                _row("CardNumberLeadPadding") = Me.CardNumberLeadPadding
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            currentDbItem = If(IsDBNull(_row("IssueCodeLeadPadding")), 0, _row("IssueCodeLeadPadding"))
            If Me.IssueCodeLeadPadding <> currentDbItem Then
                _propertyHistory.Add("IssueCodeLeadPadding", currentDbItem, Me)
                _row("IssueCodeLeadPadding") = Me.IssueCodeLeadPadding
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            currentDbItem = If(IsDBNull(_row("FacilityCodeTrailPadding")), 0, _row("FacilityCodeTrailPadding"))
            If Me.FacilityCodeTrailPadding <> currentDbItem Then
                _propertyHistory.Add("FacilityCodeTrailPadding", currentDbItem, Me)
                _row("FacilityCodeTrailPadding") = Me.FacilityCodeTrailPadding
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            currentDbItem = If(IsDBNull(_row("CardNumberTrailPadding")), 0, _row("CardNumberTrailPadding"))
            If Me.CardNumberTrailPadding <> currentDbItem Then
                _propertyHistory.Add("CardNumberTrailPadding", currentDbItem, Me)
                _row("CardNumberTrailPadding") = Me.CardNumberTrailPadding
                rowModified = True
            End If

            'DB data returns 0 when null... we grab the data in an accurate format
            currentDbItem = If(IsDBNull(_row("IssueCodeTrailPadding")), 0, _row("IssueCodeTrailPadding"))
            If Me.IssueCodeTrailPadding <> currentDbItem Then
                _propertyHistory.Add("IssueCodeTrailPadding", currentDbItem, Me)
                _row("IssueCodeTrailPadding") = Me.IssueCodeTrailPadding
                rowModified = True
            End If

            If _row("NumWiegandEvenBits") <> _numWiegandEvenBits Then
                _propertyHistory.Add("NumWiegandEvenBits", _row("NumWiegandEvenBits"), Me)
                _row("NumWiegandEvenBits") = _numWiegandEvenBits
                rowModified = True
            End If
            If _row("NumWiegandOddBits") <> _numWiegandOddBits Then
                _propertyHistory.Add("NumWiegandOddBits", _row("NumWiegandOddBits"), Me)
                _row("NumWiegandOddBits") = _numWiegandOddBits
                rowModified = True
            End If

            ' The track column uses the same null-as-0 reading.
            Dim currentTrackNumber As Integer = CInt(If(IsDBNull(_row("AccessControlTrackNumber")), 0, _row("AccessControlTrackNumber")))
            If currentTrackNumber <> _accessControlTrackNumber Then
                _propertyHistory.Add("AccessControlTrackNumber", currentTrackNumber, Me)
                _row("AccessControlTrackNumber") = _accessControlTrackNumber
                rowModified = True
            End If

            'FOR THIS ONE YOU MUST MODIFY SETTINGS ARRAY FIRST AND THEN GO BACK AND MODIFY BindingSource
            'First we have the array reference from the original row, use and recreate instead of mucking around with current values which could confuse this logic
            Dim myByte As Byte = _row("CardFormatFlags")
            ' Flags are rebuilt from the stored byte, not from scratch, so bits 3 to 7 keep their
            ' stored values.
            Dim testBits As New BitArray(New Byte() {myByte})
            Dim flagsChanged = False
            'Do the checks
            If testBits(2) <> _guestTokenFormat Then
                ' Guest changes are recorded under the history name EnableGuestOperation, not
                ' under the property name.
                _propertyHistory.Add("EnableGuestOperation", testBits(2), Me)
                testBits(2) = _guestTokenFormat
                flagsChanged = True
                rowModified = True
            End If
            If testBits(1) <> _enableMinimumLengthValidation Then
                _propertyHistory.Add("EnableMinimumLengthValidation", testBits(1), Me)
                testBits(1) = _enableMinimumLengthValidation
                flagsChanged = True
                rowModified = True
            End If
            If testBits(0) <> _enableTwoBitParityStep Then
                _propertyHistory.Add("EnableTwoBitParityStep", testBits(0), Me)
                testBits(0) = _enableTwoBitParityStep
                flagsChanged = True
                rowModified = True
            End If
            'Apply changes
            If flagsChanged Then
                ' CopyTo packs the eight bits back into one byte, bit 0 lowest. Example: a stored
                ' 1 with guest now on gives 5.
                Dim ret() As Byte = {0}
                testBits.CopyTo(ret, 0)
                _row("CardFormatFlags") = ret(0)
            End If
        End If

        If _row("Name") <> _name Then
            _propertyHistory.Add("Name", _row("Name"), Me)
            _row("Name") = _name
            rowModified = True
        End If

        ' A null facility code reads as 0 here, as it does on load.
        Dim currentFacility As Integer = CInt(If(IsDBNull(_row("FacilityCode")), 0, _row("FacilityCode")))
        If currentFacility <> _facilityCode Then
            _propertyHistory.Add("FacilityCode", currentFacility, Me)
            _row("FacilityCode") = _facilityCode
            rowModified = True
        End If

        ' Only raises the dirty flag and never clears it; rowModified starts True for Added rows.
        If Not _wasModified Then _wasModified = rowModified
    End Sub

    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

#End Region

#Region "Track Data"
    ''' <summary>
    ''' Returns the track data to be sent to a card write process based on this format as a string of characters.
    ''' </summary>
    ''' <param name="cred">The Credential object to write.</param>
    ''' <param name="targetSite">The Site object to write for.</param>
    ''' <param name="incrementIssueCode">A True/False value determining if the issue code should be incremented as part of this operation.</param>
    ''' <returns>A String containing the ABA track data to write.</returns>
    ''' <remarks></remarks>
    Friend Function GetACTrackData(ByVal cred As Credential, ByVal targetSite As Site, ByVal incrementIssueCode As Boolean) As String
        ' A null credential or site yields an empty string. Otherwise the credential's settings
        ' for that site are looked up and passed to the overload below.
        If cred Is Nothing OrElse targetSite Is Nothing Then
            Return String.Empty
        End If
        Dim credSiteSettings As CredentialSettingsBySite = cred.GetSettingsForSite(targetSite)
        Return GetACTrackData(cred, credSiteSettings, incrementIssueCode)
    End Function


    ''' <summary>
    ''' Returns the track data to be sent to a card write process based on this format as a string of characters.
    ''' </summary>
    ''' <param name="cred">The Credential object to write.</param>
    ''' <param name="credSiteSettings">The associated CredentialSettingsBySite object to write for.</param>
    ''' <param name="incrementIssueCode">A True/False value determining if the issue code should be incremented as part of this operation.</param>
    ''' <returns>A String containing the ABA track data to write.</returns>
    ''' <remarks></remarks>
    Friend Function GetACTrackData(ByVal cred As Credential, ByVal credSiteSettings As CredentialSettingsBySite, ByVal incrementIssueCode As Boolean) As String
        'If we're Wiegand, return nothing.
        Dim abaTrackData As String = String.Empty
        ' Formats other than magnetic-stripe have no track string, so an empty string is returned.
        If Me.FormatType <> CardFormatTypes.MagneticStripe Then
            Return abaTrackData
        End If

        If credSiteSettings Is Nothing OrElse cred Is Nothing Then
            Return abaTrackData
        End If

        Dim guestTokenHead As String = String.Empty
        ' Guest header is ValidFrom then ValidTo, eight characters each as MMddyyyy, 16 in all to
        ' match GuestTokenLengthModifier. Both dates need values, since .Value is read.
        If Me.GuestTokenFormat Then
            guestTokenHead = String.Format("{0}{1}", credSiteSettings.ValidFrom.Value.ToString("MMddyyyy"), credSiteSettings.ValidTo.Value.ToString("MMddyyyy"))
        End If

        Dim cardNumStr As String = String.Empty
        If CardNumberOrder > 0 Then
            ' Each encoded field is zero-padded on the left to its configured length. PadLeft
            ' never shortens, so a longer value keeps all its digits.
            cardNumStr = cred.BestNumber.PadLeft(Me.CardNumberLength, "0"c)
        End If

        Dim facilityStr As String = String.Empty
        If FacilityCodeOrder > 0 Then
            ' Example: FacilityCode 42 with length 3 gives 042.
            facilityStr = Me.FacilityCode.ToString.PadLeft(Me.FacilityCodeLength, "0"c)
        End If
        Dim issueStr As String = String.Empty
        If IssueCodeOrder > 0 Then
            ' The issue code comes from the site settings, which receive the incrementIssueCode
            ' flag.
            issueStr = credSiteSettings.GetEncodeIssueCode(incrementIssueCode).ToString.PadLeft(Me.IssueCodeLength, "0"c)
        End If

        abaTrackData = guestTokenHead
        ' Fields follow the guest header in order position; the case is chosen by the card number
        ' and facility orders, and the issue code takes the remaining slot. Example: card number
        ' 2, facility 1 gives facility, card number, issue. With CardNumberOrder 0, or a facility
        ' order not listed under it, only the header is returned.
        Select Case CardNumberOrder
            Case 1
                Select Case FacilityCodeOrder
                    Case 2
                        abaTrackData += cardNumStr + facilityStr + issueStr
                    Case 3
                        abaTrackData += cardNumStr + issueStr + facilityStr
                    Case 0
                        abaTrackData += cardNumStr + issueStr
                End Select
            Case 2
                Select Case FacilityCodeOrder
                    Case 1
                        abaTrackData += facilityStr + cardNumStr + issueStr
                    Case 3
                        abaTrackData += issueStr + cardNumStr + facilityStr
                    Case 0
                        abaTrackData += issueStr + cardNumStr
                End Select
            Case 3
                Select Case FacilityCodeOrder
                    Case 1
                        abaTrackData += facilityStr + issueStr + cardNumStr
                    Case 2
                        abaTrackData += issueStr + facilityStr + cardNumStr
                End Select
        End Select

        Return abaTrackData

    End Function
#End Region

    Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Raised by RejectChanges when the rolled-back row is Detached.
    ''' </summary>
    Public Event CardFormatRejected(sender As CardFormat, e As EventArgs)
End Class
