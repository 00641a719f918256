' Lets a user set up a serial magnetic stripe encoder and write one credential's access-control
' data to a card. Assigning CredentialSettingsBySite, either through the constructor or the
' property, loads the credential, card format and issue code, raises change notifications for the
' display properties, and copies the saved port settings into the Selected* properties. Encode
' works out the issue code and track data, loads them into a single track, reopens the selected
' COM port and arms the encoder. The outcome arrives later through the CardSwiped event, which
' CardSwipedEvent handles. _lastCommand carries the issued command across to that handler. On
' success the handler records the transaction, updates the issue code and calls Reset, so
' IncrementIssueCode has to be chosen again before each Encode.
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Windows
Imports Valvivio.ResourceTools

Friend Class MagneticCardEncodingVM
    Inherits ViewModelBase
    Implements IDisposable

    ''' <summary>
    ''' Commands whose result can arrive later through the CardSwiped event. The current one is kept
    ''' in _lastCommand so the handler knows how to report the status.
    ''' </summary>
    Public Enum EncodingCommands
        None
        Encode
        EraseAccessControlTrack
        EraseTrack1
        EraseTrack2
        EraseTrack3
        Read
    End Enum

    ''' <summary>
    ''' Nothing means the user has not chosen yet. Encode refuses to run until this has a value, and
    ''' Reset sets it back to Nothing after a successful encode.
    ''' </summary>
    Private _incrementIssueCode As Boolean?

    ''' <summary>
    ''' Set only after a successful encode, from the choice that was used, and exposed through
    ''' IssueCodeIncremented.
    ''' </summary>
    Private _issueCodeWasIncremented As Boolean
    ''' <summary>
    ''' Encode sets this, and the swipe handler and Reset set it back to None. A success status is
    ''' therefore treated as a finished encode only once per Encode call.
    ''' </summary>
    Private _lastCommand As EncodingCommands = EncodingCommands.None

    ''' <summary>
    ''' The CardSwiped event is wired by AddHandler in the constructor. Dispose sets this field to
    ''' Nothing.
    ''' </summary>
    Private WithEvents _encoder As EncoderComponents.EncoderMSR206
    ''' <summary>
    ''' Persisted port and coercivity settings. They are read in the constructor, copied into the
    ''' Selected* properties when a credential is assigned, and written back only by
    ''' SaveEncoderSettings.
    ''' </summary>
    Private _encoderSettings As EncoderComponents.EncoderConfiguration

    Private _commandStatus As String
    Private _readData As String
    Private _comPortOptions As List(Of String)
    Private _baudRateOptions As List(Of Integer)
    Private _dataBitsOptions As List(Of Integer)
    Private _parityOptions As List(Of Parity)
    Private _selectedComPort As String
    Private _selectedBaudRate As Integer
    Private _selectedDataBits As Integer
    Private _selectedParity As Parity
    Private _isHighCoercivity As Boolean

    Friend ReadOnly Property Credential As Credential
        Get
            Return _credential
        End Get
    End Property

    Friend ReadOnly Property CardFormat As CardFormat
        Get
            Return _cardFormat
        End Get
    End Property

    Public ReadOnly Property ValidFrom As DateTime?
        Get
            Return _credSiteSettings?.ValidFrom
        End Get
    End Property

    Public ReadOnly Property ValidTo As DateTime?
        Get
            Return _credSiteSettings?.ValidTo
        End Get
    End Property

    ''' <summary>
    ''' A negative stored code is replaced by the site settings' GetEncodeIssueCode(False). For
    ''' example, with _issueCode = 3 this returns "3". With -1 and site settings present it returns
    ''' their code, and with no settings it returns "-1".
    ''' </summary>
    Public ReadOnly Property IssueCode As String
        Get
            Dim result As String = _issueCode.ToString()

            If _issueCode < 0 AndAlso _credSiteSettings IsNot Nothing Then
                result = _credSiteSettings.GetEncodeIssueCode(False)
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Shown only for formats flagged GuestTokenFormat. ValidToVisibility uses the same rule.
    ''' </summary>
    Public ReadOnly Property ValidFromVisibility As Visibility
        Get
            If CardFormat Is Nothing OrElse Not CardFormat.GuestTokenFormat Then
                Return Visibility.Collapsed
            End If

            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property ValidToVisibility As Visibility
        Get
            If CardFormat Is Nothing OrElse Not CardFormat.GuestTokenFormat Then
                Return Visibility.Collapsed
            End If

            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property IssueCodeVisibility As Visibility
        Get
            ' An order of 0 is taken to mean the format has no issue code field.
            ' FacilityCodeVisibility uses the same test on FacilityCodeOrder.
            If CardFormat Is Nothing OrElse CardFormat.IssueCodeOrder = 0 Then
                Return Visibility.Collapsed
            End If

            Return Visibility.Visible
        End Get
    End Property

    Public Property IncrementIssueCode As Boolean?
        Get
            Return _incrementIssueCode
        End Get
        Set(value As Boolean?)
            _incrementIssueCode = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IncrementIssueCode)))
        End Set
    End Property

    Public ReadOnly Property IssueCodeIncremented As Boolean?
        Get
            ' Wrapped in a Nullable, so the result always has a value.
            Dim result As New Boolean?(_issueCodeWasIncremented)
            Return result
        End Get
    End Property

    Public ReadOnly Property FacilityCode As String
        Get
            ' Pads with spaces, not zeros, to FacilityCodeDigitLength. For example, 12 with a
            ' length of 5 gives "   12". A value longer than the length is left as it is.
            Return If(CardFormat Is Nothing, String.Empty, CardFormat.FacilityCode.ToString().PadLeft(CardFormat.FacilityCodeDigitLength))
        End Get
    End Property

    Public ReadOnly Property FacilityCodeVisibility As Visibility
        Get
            If CardFormat Is Nothing OrElse CardFormat.FacilityCodeOrder = 0 Then
                Return Visibility.Collapsed
            End If

            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property CardNumber As String
        Get
            ' Pads BestNumber with zeros. For example, 4567 with CardNumberLength 8 gives
            ' "00004567".
            Return If(Credential Is Nothing OrElse CardFormat Is Nothing, String.Empty, Credential.BestNumber.ToString().PadLeft(CardFormat.CardNumberLength, "0"c))
        End Get
    End Property

    Public ReadOnly Property Track As Integer
        Get
            ' Returns 0 when no format is loaded. EraseAccessControlTrack and EraseTrackPrompt use
            ' this value.
            Return If(CardFormat Is Nothing, 0, CardFormat.AccessControlTrackNumber)
        End Get
    End Property

    Public ReadOnly Property ComPortOptions As List(Of String)
        Get
            Return _comPortOptions
        End Get
    End Property

    Public ReadOnly Property BaudRateOptions As List(Of Integer)
        Get
            Return _baudRateOptions
        End Get
    End Property

    Public ReadOnly Property DataBitsOptions As List(Of Integer)
        Get
            Return _dataBitsOptions
        End Get
    End Property


    Public ReadOnly Property ParityOptions As List(Of Parity)
        Get
            Return _parityOptions
        End Get
    End Property

    Public Property SelectedComPort As String
        Get
            Return _selectedComPort
        End Get
        Set(value As String)
            _selectedComPort = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(SelectedComPort)))
        End Set
    End Property

    Public Property SelectedBaudRate As Integer
        Get
            Return _selectedBaudRate
        End Get
        Set(value As Integer)
            _selectedBaudRate = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(SelectedBaudRate)))
        End Set
    End Property

    Public Property SelectedDataBits As Integer
        Get
            Return _selectedDataBits
        End Get
        Set(value As Integer)
            _selectedDataBits = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(SelectedDataBits)))
        End Set
    End Property

    Public Property SelectedParity As Parity
        Get
            Return _selectedParity
        End Get
        Set(value As Parity)
            _selectedParity = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(SelectedParity)))
        End Set
    End Property

    Public Property IsHighCoercivity As Boolean
        Get
            Return _isHighCoercivity
        End Get
        Set(value As Boolean)
            _isHighCoercivity = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IsHighCoercivity)))
        End Set
    End Property

    Public Property CommandStatus As String
        Get
            Return _commandStatus
        End Get
        Private Set(value As String)
            _commandStatus = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(CommandStatus)))
        End Set
    End Property

    Public Property ReadData As String
        Get
            Return _readData
        End Get
        Set(value As String)
            _readData = value
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(ReadData)))
        End Set
    End Property

    ''' <summary>
    ''' Reads the stored encoder settings, obtains the encoder from Init and subscribes to its swipe
    ''' event before any command can be issued.
    ''' </summary>
    Public Sub New()
        _encoderSettings = New EncoderComponents.EncoderConfiguration
        _encoderSettings.RetrieveSettings()
        _encoder = EncoderComponents.EncoderMSR206.Init()

        AddHandler _encoder.CardSwiped, AddressOf CardSwipedEvent

        ' A snapshot of the ports present at construction. The list is not refreshed afterwards.
        _comPortOptions = New List(Of String)(IO.Ports.SerialPort.GetPortNames())
        ' 9600 is the only baud rate offered.
        _baudRateOptions = New List(Of Integer) From {9600}
        _dataBitsOptions = New List(Of Integer) From {5, 6, 7, 8}
        _parityOptions = New List(Of Parity) From {
            Parity.Even,
            Parity.Odd,
            Parity.None,
            Parity.Mark,
            Parity.Space
        }
    End Sub

    Private _credSiteSettings As CredentialSettingsBySite

    ''' <summary>
    ''' The setter validates the value before changing any state, so a rejected value leaves the
    ''' previous credential in place.
    ''' </summary>
    Friend Property CredentialSettingsBySite As CredentialSettingsBySite
        Get
            Return _credSiteSettings
        End Get
        Set(value As CredentialSettingsBySite)
            ' Nothing is rejected with an exception, so this property cannot be cleared once set.
            If value Is Nothing Then Throw New ArgumentException("Please provide a credential settings by site to encode")

            ' Only magnetic stripe formats are accepted.
            If value.Credential.CardFormat Is Nothing OrElse value.Credential.CardFormat.FormatType <> CardFormatTypes.MagneticStripe Then Throw New ArgumentException("You cannot encode this card: format not supported")

            ' The fields are assigned before the notifications below, so bound getters read the
            ' new credential's values.
            _credSiteSettings = value
            _credential = _credSiteSettings.Credential
            _cardFormat = _credential.CardFormat
            _issueCode = _credSiteSettings.IssueCode

            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(ValidFrom)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(ValidTo)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IssueCode)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(CardNumber)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(FacilityCode)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(Track)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IssueCodeVisibility)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(FacilityCodeVisibility)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(ValidFromVisibility)))
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(ValidToVisibility)))

            ' EraseTrackPrompt depends on Track, so it has to be refreshed here as well.
            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(EraseTrackPrompt)))

            CommandStatus = LocalizationExtension.GetResource("None", Nothing)
            ' Every assignment overwrites the Selected* values with the saved settings, which
            ' discards any unsaved edits.
            SelectedComPort = _encoderSettings.ComPort
            SelectedBaudRate = _encoderSettings.BaudRate
            SelectedDataBits = _encoderSettings.DataBits
            SelectedParity = _encoderSettings.Parity
            ' Any coercivity other than hi maps to False.
            IsHighCoercivity = If(_encoderSettings.Coercivity = EncoderComponents.EncoderConfiguration.Coercivities.hi, True, False)
        End Set
    End Property

    ''' <summary>
    ''' Chains to the parameterless constructor so the encoder and option lists exist before the
    ''' setter copies the settings.
    ''' </summary>
    Public Sub New(credSiteSettings As CredentialSettingsBySite)
        Me.New()
        Me.CredentialSettingsBySite = credSiteSettings
    End Sub

    ''' <summary>
    ''' Persists the current selections. Encode, erase and reset use _selectedComPort directly, so a
    ''' changed port takes effect even if it is never saved.
    ''' </summary>
    Public Sub SaveEncoderSettings()
        _encoderSettings.ComPort = _selectedComPort
        _encoderSettings.BaudRate = _selectedBaudRate
        _encoderSettings.DataBits = _selectedDataBits
        _encoderSettings.Parity = _selectedParity
        ' Coercivity is stored as either hi or lo.
        _encoderSettings.Coercivity = If(_isHighCoercivity, EncoderComponents.EncoderConfiguration.Coercivities.hi, EncoderComponents.EncoderConfiguration.Coercivities.lo)

        _encoderSettings.SaveSettings()
    End Sub

    Public Sub Encode()
        ' Both a credential and an explicit increment choice are preconditions; without them
        ' Encode throws.
        If _credSiteSettings Is Nothing Then Throw New InvalidOperationException("Please supply a credential settings by site")
        If Not _incrementIssueCode.HasValue Then Throw New InvalidOperationException("Please indicate whether or not to increment the issue code before encoding")

        ' The code is stored so that IssueCode shows the value being written. UpdateIssueCode is
        ' called only later, from the swipe handler, after a success status.
        Dim incrementedIssueCode As Integer = _credSiteSettings.GetEncodeIssueCode(_incrementIssueCode.Value)

        _issueCode = incrementedIssueCode
        RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IssueCode)))
        ' Set before talking to the hardware so the swipe handler treats the next status as the
        ' result of this encode.
        _lastCommand = EncodingCommands.Encode
        CommandStatus = LocalizationExtension.GetResource("None", Nothing)

        Try
            ' All three tracks are cleared so only the access-control track carries data.
            _encoder.Reset()
            _encoder.Track1 = String.Empty
            _encoder.Track2 = String.Empty
            _encoder.Track3 = String.Empty

            Dim trackData As String = _credSiteSettings.GetCardEncodingData(_incrementIssueCode.Value)
            ' A track number other than 1, 2 or 3 leaves every track empty.
            Select Case _credSiteSettings.Credential.CardFormat.AccessControlTrackNumber
                Case 1
                    _encoder.Track1 = trackData
                Case 2
                    _encoder.Track2 = trackData
                Case 3
                    _encoder.Track3 = trackData
            End Select

            ' Each nesting level maps its own failure to a distinct status: reset, close, or open.
            ' The port is closed and reopened on the selected port so a changed selection takes
            ' effect.
            Try
                _encoder.Close()
                Try
                    _encoder.PortName = _selectedComPort
                    Try
                        _encoder.Open()

                        CommandStatus = LocalizationExtension.GetResource("ConnectedToEncoder", Nothing)

                        Try
                            ' WriteRaw only arms the encoder. The status says it is waiting, and
                            ' the actual result comes later through CardSwiped.
                            _encoder.WriteRaw()
                            CommandStatus = LocalizationExtension.GetResource("EncoderWaitingToWrite", Nothing)
                        Catch ex As Exception
                            CommandStatus = LocalizationExtension.GetEnumResource("WriteError", Nothing)
                        End Try

                    Catch ex As Exception
                        CommandStatus = LocalizationExtension.GetResource("EncoderOpenError", Nothing)
                        ' Tries to close the port after a failed open; any error from that close
                        ' is ignored.
                        Try
                            _encoder.Close()
                        Catch ex2 As Exception
                        End Try
                    End Try

                Catch ex As Exception
                    CommandStatus = LocalizationExtension.GetResource("EncoderOpenError", Nothing)
                End Try
            Catch ex As Exception
                CommandStatus = LocalizationExtension.GetResource("EncoderCloseError", Nothing)
            End Try
        Catch ex As Exception
            CommandStatus = LocalizationExtension.GetResource("EncoderResetError", Nothing)
        End Try
    End Sub

    Public Sub Read()
        Throw New NotImplementedException("The read magnetic stripe card function is not available")
    End Sub

    ''' <summary>
    ''' Uses the same reset, close and reopen sequence as Encode, then erases Track, which is 0 when
    ''' no format is loaded. A failure at any step is reported as a reset error. _lastCommand is not
    ''' changed, so a later swipe only updates CommandStatus.
    ''' </summary>
    Public Sub EraseAccessControlTrack()
        Try
            _encoder.Reset()
            _encoder.Close()

            _encoder.PortName = _selectedComPort
            _encoder.Open()

            _encoder.EraseTrack(Track)

            CommandStatus = LocalizationExtension.GetResource("EncoderWaitingToErase", Nothing)
        Catch ex As Exception
            CommandStatus = LocalizationExtension.GetResource("EncoderResetError", Nothing)
        End Try
    End Sub

    Public ReadOnly Property EraseTrackPrompt As String
        Get
            ' Inserts the track number into the localized "EraseTrack" text. For example, a
            ' resource containing {0} with Track 2 shows 2 in that position.
            Return String.Format(LocalizationExtension.GetResource("EraseTrack", Nothing), Track)
        End Get
    End Property

    ''' <summary>
    ''' Resets before closing and again after reopening, so the encoder starts clean on the newly
    ''' opened port.
    ''' </summary>
    Public Sub ResetEncoder()
        Try
            _encoder.Reset()
            _encoder.Close()

            _encoder.PortName = _selectedComPort
            _encoder.Open()

            _encoder.Reset()

            CommandStatus = LocalizationExtension.GetResource("EncoderReset", Nothing)
        Catch ex As Exception
            CommandStatus = LocalizationExtension.GetResource("EncoderResetError", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the encoder raises CardSwiped. A sender that is not the encoder is ignored, and no
    ''' status is changed.
    ''' </summary>
    Private Sub CardSwipedEvent(sender As Object)
        Dim msr206 As EncoderComponents.EncoderMSR206 = TryCast(sender, EncoderComponents.EncoderMSR206)
        Dim result As String = LocalizationExtension.GetResource("None", Nothing)

        If msr206 IsNot Nothing Then
            Dim statusHex As String = Hex(msr206.Status)

            ' &H30 is the only status treated as success. Values not listed here map to
            ' UndefinedStatus.
            Select Case msr206.Status
                Case &H30
                    result = LocalizationExtension.GetResource("OK", Nothing)

                    ' Records are changed only when an Encode is pending. For example, a &H30
                    ' status after an erase just shows OK.
                    If _lastCommand = EncodingCommands.Encode Then
                        result = LocalizationExtension.GetResource("EncodeCardSuccessful", Nothing)

                        Try
                            _credSiteSettings.RecordEncodingTransaction()

                            ' The flag is captured before Reset sets IncrementIssueCode to
                            ' Nothing. Reset also clears _issueCodeWasIncremented, which is why
                            ' that field is restored from this copy after the call.
                            Dim wasIncremented As Boolean = _incrementIssueCode.Value
                            _credSiteSettings.UpdateIssueCode(wasIncremented)

                            Reset()
                            _issueCodeWasIncremented = wasIncremented
                            RaisePropertyChangedEvent(Me, New PropertyChangedEventArgs(NameOf(IssueCodeIncremented)))

                        Catch ex As Exception
                            ' A failure while recording or updating shows EncodingSaveFailed and
                            ' is logged.
                            result = LocalizationExtension.GetResource("EncodingSaveFailed", Nothing)
                            ErrorManagement.LogError(ex.ToString())
                        End Try

                        ' The person is refreshed whether or not the save succeeded.
                        _credential.Person.Refresh(False)
                    End If

                Case &H31
                    result = LocalizationExtension.GetResource("WriteError", Nothing)
                Case &H32
                    result = LocalizationExtension.GetResource("EncodeCommandFormatFail", Nothing)
                Case &H34
                    result = LocalizationExtension.GetResource("EncoderInvalidCommand", Nothing)
                Case &H39
                    result = LocalizationExtension.GetResource("EncoderCardSwipeError", Nothing)
                Case &H41
                    result = LocalizationExtension.GetResource("EncoderFail", Nothing)
                Case Else
                    result = LocalizationExtension.GetResource("UndefinedStatus", Nothing)
            End Select

            ' For reads, the track contents go into ReadData instead of CommandStatus, one "
            ' TrackN: value" line per track.
            If _lastCommand = EncodingCommands.Read Then
                ReadData = String.Format(" Track1: {1}{0} Track2: {2}{0} Track3: {3}{0}", Environment.NewLine, msr206.Track1, msr206.Track2, msr206.Track3)
            Else
                CommandStatus = result
            End If

            ' Clearing the command means a repeated status cannot record the encode twice. The
            ' encoder is also reset, ready for the next command.
            _lastCommand = EncodingCommands.None
            msr206.Reset()
        End If
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

    Private _credential As Credential
    Private _cardFormat As CardFormat
    Private _issueCode As Integer

    ''' <summary>
    ''' Clears only the per-encode state. _issueCode, CommandStatus and the port selections are left
    ''' unchanged.
    ''' </summary>
    Public Sub Reset()
        IncrementIssueCode = Nothing
        _issueCodeWasIncremented = False
        _lastCommand = EncodingCommands.None
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Reset and Close each have their own Try, so a failed reset still lets the port close.
        ' Failures are reported through CommandStatus. disposedValue makes any later call do
        ' nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._encoder IsNot Nothing Then
                    Try
                        _encoder.Reset()
                    Catch ex As Exception
                        CommandStatus = $"Could not Reset encoder .{Environment.NewLine}{ex.ToString()}"
                    End Try
                    Try
                        _encoder.Close()
                    Catch ex As Exception
                        CommandStatus = $"Could not close encoder on port.{Environment.NewLine}{ex.ToString()}"
                    End Try
                    _encoder = Nothing
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector that finalization is not needed for this object, since its
        ' cleanup has already run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
