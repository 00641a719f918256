Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports Belikov.GenuineChannels.GenuineTcp
Imports Belikov.GenuineChannels.Parameters
Imports Belikov.GenuineChannels.Security
Imports Belikov.GenuineChannels.TransportContext
Imports GenericToolBox
Imports Valvivio.Enums
Imports KIM.EPLEX.BLayer
Imports KIM.EPLEX.BLayer.EPLEXTools
Imports KIM.EPLEX.BLayer.ServerInterfaces
Imports KIM.Wireless.BLayer.ServerInterface
Imports Symelor.Wireless.BLayer.WirelessTools

Partial Public NotInheritable Class EPlexIntegration
    Private Shared m_tools As KIM.GEN.Tools.KIMTools = New KIM.GEN.Tools.KIMTools
    ''' <summary>
    ''' Read once, when the class is first used. VerifySession passes it to EstablishConnection for
    ''' the DNS and ping checks, while the proxy URLs and ConfigureGateway read
    ''' DAL.Common.EPlexServer afresh on every call.
    ''' </summary>
    Private Shared m_sHostComputer As String = DAL.Common.EPlexServer

    ''' <summary>
    ''' Remoting proxies to the server's objects. EstablishConnection replaces all four each time it
    ''' runs, and the Send methods use them only after VerifySession has returned True.
    ''' </summary>
    Public Shared objLockManager As IEPLEXLockManagement
    Public Shared objConfigurator As IEPLEXConfigurator
    Public Shared objWiCommandManager As IWirelessCommandInterface
    Public Shared objWirelessManager As IWirelessInterface

    ''' <summary>
    ''' True once the proxies are built and the server has reported ready. A successful Logout
    ''' clears it, so the next VerifySession rebuilds the channel registration and the proxies from
    ''' scratch.
    ''' </summary>
    Private Shared _connectionEstablished As Boolean

    ''' <summary>
    ''' One authentication token per principal. Login stores the entry under
    ''' Thread.CurrentPrincipal, VerifySession and the Send methods look it up by the principal they
    ''' are given, and Logout removes the current principal's entry.
    ''' </summary>
    Private Shared _sessions As New System.Collections.Concurrent.ConcurrentDictionary(Of System.Security.Principal.IPrincipal, Session)

    ''' <summary>
    ''' Built on the first EstablishConnection and kept for the life of the process. Later
    ''' reconnects therefore unregister and re-register the same channel object rather than creating
    ''' a second one.
    ''' </summary>
    Private Shared channelProperties As System.Collections.IDictionary = Nothing
    Private Shared remotingChannel As System.Runtime.Remoting.Channels.IChannel

#Region "xxTEA"

    ''' <summary>
    ''' Native block encoder used by LockProgramFileEncrypt and Encrypt. It works on the byte array
    ''' in place with the shared XKey, so lock files written here and audit files read back by
    ''' Decrypt use one key. Its integer return value is not checked by either caller.
    ''' </summary>
    <DllImport("xxTEA.dll")>
    Private Shared Function xxTEA_Encode(Block2Encrypt() As Byte, len As Integer, key() As UInt32) As Integer
    End Function

    ''' <summary>
    ''' Native decoder behind Decrypt. Decrypt treats a return of zero as success and then reads the
    ''' decoded bytes back from the same array it passed in.
    ''' </summary>
    <DllImport("xxTEA.dll")>
    Private Shared Function xxTEA_Decode(Block2Decrypt() As Byte, len As Integer, key() As UInt32) As Integer
    End Function

    'lock file encryption key
    Private Shared ReadOnly XKey() As UInt32 = {&H0UI, &H0UI, &H0UI, &H0UI}

#End Region

#Region "CONSTANTS"

    'user flags   (values ORed together for a particular user to form user flag value)
    Const UserFlagUserEnabled As UInt16 = &H8000US
    ''' <summary>
    ''' Bits of the 16-bit user flag word, written high byte first into bytes 21 and 22 of the
    ''' master record and each user-list record. Some values overlap: HasProxCard and
    ''' MagIsResidentUser share &amp;H100, and UserTempCardInUse (&amp;H850) is the union of
    ''' &amp;H800, &amp;H40 and &amp;H10, so it sets the keypad-menu, remote-emergency and service
    ''' bits together.
    ''' </summary>
    Const UserFlagFirstEntryPassAuth As UInt16 = &H4000US
    Const UserFlagDBOverride As UInt16 = &H2000US
    Const UserFlagHolOverride As UInt16 = &H1000US
    Const UserTempCardInUse As UInt16 = &H850US
    Const UserFlagAccessKeypadMenu As UInt16 = &H800US
    Const UserFlagAutoExpire As UInt16 = &H400US
    Const UserFlagOpenLock As UInt16 = &H200US
    Const UserFlagHasProxCard As UInt16 = &H100US
    Const UserFlagMagIsResidentUser As UInt16 = &H100US
    Const UserFlagOp3RemoteComEnabled As UInt16 = &H80US
    Const UserFlagOp3RemoteEmergencyEnabled As UInt16 = &H40US
    Const UserFlagMUUser As UInt16 = &H20US
    Const UserFlagServiceUser As UInt16 = &H10US
    Const UserFlagGuestUser As UInt16 = &H8US
    Const UserFlagAccessUser As UInt16 = &H4US
    Const UserFlagManagerUser As UInt16 = &H2US
    Const UserFlagMasterUser As UInt16 = &H1US

    'Add User Flag Values
    Const AddUserFlagOverrideLockout As Byte = &H1
    ''' <summary>
    ''' Bits of the single additional-flags byte, stored as byte 23 of the master record and of each
    ''' user-list record.
    ''' </summary>
    Const allowP3 As Byte = &H2

    'sch select flags, one bit per schedule record (bit 15 = always access)
    Private Shared ReadOnly m_SchSelectFlags As UInt16() = {&H1US, &H2US, _
                                               &H4US, &H8US, _
                                               &H10US, &H20US, _
                                               &H40US, &H80US, _
                                               &H100US, &H200US, _
                                               &H400US, &H800US, _
                                               &H1000US, &H2000US, _
                                               &H4000US, &H8000US}

    ''' <summary>
    ''' m_SchSelectFlags(i) is the bit for schedule record i as numbered by WriteScheduleFile, so it
    ''' covers records 0 to 15 only. Entry 15 is the roster slot. It is also the always-access bit
    ''' given to managers, careroom and service users whatever their schedule list says.
    ''' </summary>
    Private Shared ReadOnly SchSelectFlagAlways As UInt16 = m_SchSelectFlags(15)

#End Region

#Region "MEMBER VARIABLES"
    ''' <summary>
    ''' Maps ACCESSSCHEDULEID to a schedule record number: 0 to 14 for ordinary schedules, 15 for
    ''' the roster. WriteScheduleFile rebuilds it and WriteUserFile reads it, so the schedule
    ''' section must be written before the user list. Being Shared, it is overwritten by every file
    ''' generation.
    ''' </summary>
    Private Shared m_HT_AccessScheduleID As Hashtable
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is used only through its static
    ''' methods.
    ''' </summary>
    Private Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Connects once per established state. It resolves the target and, for a non-local host, pings
    ''' it. It then registers the remoting channel with its default security key, creates the four
    ''' proxies and blocks until the server reports ready. On a failed ping it returns quietly with
    ''' _connectionEstablished still False, which VerifySession turns into an unverified session.
    ''' </summary>
    Private Shared Sub EstablishConnection(ByVal target As String)

        If Not _connectionEstablished Then

            ' A resolution failure is logged and rethrown with the target appended, so the caller
            ' sees which host could not be resolved.
            Dim hostReply As IPHostEntry
            Try
                hostReply = Dns.GetHostEntry(target)
            Catch ex As Exception
                ErrorManagement.LogError($"{"E-Plex Establish Connection"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                Throw New Exception($"{ex.Message} - {target}")
            End Try

            ' A host that resolves to either loopback address is this machine, so the reachability
            ' ping is skipped for it.
            If Not hostReply.AddressList.Contains(IPAddress.Loopback) AndAlso Not hostReply.AddressList.Contains(IPAddress.IPv6Loopback) Then

                Dim pingReply As PingReply
                Dim pingSender As New Ping() 'http://msdn.microsoft.com/en-us/library/system.net.networkinformation.ping.send.aspx#Y101
                Try
                    ' Only the first resolved address is pinged. A timeout or unreachable status
                    ' does not throw here; it leads to the early exit below instead.
                    pingReply = pingSender.Send(hostReply.AddressList.First()) 'http://msdn.microsoft.com/en-us/library/system.net.networkinformation.ping.status(v=vs.110).aspx
                Catch ex As Exception
                    ErrorManagement.LogError($"{"E-Plex Establish Connection"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                    Throw New Exception($"{ex.Message} - {target}")
                End Try
                If pingReply.Status <> IPStatus.Success Then
                    Exit Sub
                End If
            End If

            ' The properties cap the queue at 100 items, allow 5000 ms to reconnect and limit
            ' message sizes to 60000000 bytes. They apply only when the channel is first built;
            ' later calls reuse the existing channel.
            If channelProperties Is Nothing Then
                channelProperties = New Hashtable()
                channelProperties("MaxQueuedItems") = "100"
                channelProperties("MaxTimeSpanToReconnect") = "5000"
                channelProperties("MaxContentSize") = "60000000"
                channelProperties("MaxTotalSize") = "60000000"
                remotingChannel = New GenuineTcpChannel(channelProperties, Nothing, Nothing)
            End If

            'Search the previously registered channel to avoid duplication
            If System.Runtime.Remoting.Channels.ChannelServices.RegisteredChannels.Contains(remotingChannel) Then
                ' RegisterChannel throws when the same channel is already registered, so a
                ' reconnect first removes the earlier registration.
                System.Runtime.Remoting.Channels.ChannelServices.UnregisterChannel(remotingChannel)
            End If

            'Register the created channel
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(remotingChannel, False)

            'For this channel we create a SES key provider. It means that it authenticate itself with itself.
            'Key is stored in the channel-wide key store.
            'We define /Chat/SES key as a user default key to make this channel to be used as default.
            'It will allow to avoid specifying authentication properties for each server proxy.

            'Get transport context from our channel
            Dim ctx As ITransportContext = CType(System.Runtime.Remoting.Channels.ChannelServices.GetChannel("gtcp"), ITransportContextProvider).ITransportContext

            'The following line sets the channel-wide key store key.
            'To use some individual key between channel and the server
            'use the different URI when registering a key provider and setting the security specific parameter
            'Note that the same keys are shared among both sides

            ctx.IKeyStore.SetKey("/Chat/SES", New KeyProvider_SelfEstablishingSymmetric())

            'Here we set the default key which is used if the key is not specified in the proxy
            ctx.IParameterProvider(GenuineParameter.DefaultSecurityKey) = "/Chat/SES"

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            Dim RemoteTarget As String = String.Format("gtcp://{0}:8740", DAL.Common.EPlexServer)

            ' Activator.GetObject only builds a proxy and makes no network call. An unreachable
            ' server therefore first shows up in the readiness loop below.
            objLockManager = CType(Activator.GetObject(GetType(IEPLEXLockManagement), String.Format("{0}/objEPLEXLockManagement", RemoteTarget)), IEPLEXLockManagement)

            objConfigurator = CType(Activator.GetObject(GetType(IEPLEXConfigurator), String.Format("{0}/objEPLEXConfigurator", RemoteTarget)), IEPLEXConfigurator)

            objWiCommandManager = CType(Activator.GetObject(GetType(IWirelessCommandInterface), String.Format("{0}/objWirelessCommandManager", RemoteTarget)), IWirelessCommandInterface)

            objWirelessManager = CType(Activator.GetObject(GetType(IWirelessInterface), String.Format("{0}/objWirelessManager", RemoteTarget)), IWirelessInterface)

            ' Polls the configurator every 100 ms and waits with no time limit. The method returns
            ' only when the server reports ready or the remote call throws; a throw leaves the
            ' flag below False.
            Task.Factory.StartNew(Sub()
                                      While Not objConfigurator.GetIsEPlexServiceReady()
                                          Threading.Thread.Sleep(100)
                                      End While
                                  End Sub).Wait()

            _connectionEstablished = True

        End If

    End Sub

#Region "Authentication Related Methods"

    ''' <summary>
    ''' Authenticates with the configurator. A reset-master check runs first: eOK or
    ''' eChangeResetMasterPwd is returned at once without storing a session, and any other code
    ''' except eInitialize is returned unchanged. Only eInitialize goes on to the real Login, whose
    ''' eOK or eOK_ModifyResetMasterPwd stores the token for Thread.CurrentPrincipal.
    ''' </summary>
    Private Shared Function Login(ByVal username As String, ByVal password As String, ByVal newSession As Boolean) As KIM.GEN.Tools.KIMTools.eMonRetCodes
        Dim enRetCode As KIM.GEN.Tools.KIMTools.eMonRetCodes = KIM.GEN.Tools.KIMTools.eMonRetCodes.eInitialize

        ' The remote calls fill in this object. The fields set here identify the workstation and
        ' bypass site filtering, and the ticket starts out invalid.
        Dim authenticationInfo As New KIM.EPLEX.BLayer.EPLEXTools.CSessionAuthenticationInfo()
        authenticationInfo.Init()
        authenticationInfo.ClientType = KIM.EPLEX.BLayer.Common.ClientTypeEnum.eClientTypeUninitialized
        authenticationInfo.OperatorID = 0
        authenticationInfo.OperatorType = CULng(KIM.EPLEX.BLayer.Common.ClientTypeEnum.eClientTypeClientAuthenticationManager)
        authenticationInfo.SiteID = KIM.GEN.Common.BypassSiteFiltering
        authenticationInfo.Workstation = Environment.MachineName

        '// reset the current session ticket used
        authenticationInfo.SessionTicket = KIM.GEN.Common.INVALID_SESSION_TICKET
        '// What kind of languages and customers the session should be using is determined
        '// from the DSN's Config db settings.  What language the user interface should
        '// display is determined through this field.  If this field is not specified, the
        '// user interface will default to English (Canadian).
        authenticationInfo.Language = KIM.GEN.Tools.eSymelorLanguages.eLanguageEnglishCanadian

        Try
            ' A remote failure is logged and rethrown unchanged to VerifySession, and from there
            ' to the calling Send method's own handler.
            enRetCode = CType(objConfigurator.IsResetMasterUser(username, password, authenticationInfo), KIM.GEN.Tools.KIMTools.eMonRetCodes)
        Catch ex As Exception
            ErrorManagement.LogError($"{"E-Plex Login Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw
        End Try

        Select Case enRetCode
            Case KIM.GEN.Tools.KIMTools.eMonRetCodes.eOK, KIM.GEN.Tools.KIMTools.eMonRetCodes.eChangeResetMasterPwd
                Return enRetCode
            Case Else
                '// for security reasons do not allow blank pwd for any user types.
                If enRetCode = KIM.GEN.Tools.KIMTools.eMonRetCodes.eInitialize Then

                    enRetCode = objConfigurator.Login(username, password, authenticationInfo, newSession, False)

                    Select Case enRetCode
                        Case KIM.GEN.Tools.KIMTools.eMonRetCodes.eOK
                            ' AddOrUpdate keeps one entry per principal. A repeat login replaces
                            ' the token inside the existing Session rather than adding a second
                            ' entry.
                            _sessions.AddOrUpdate(Threading.Thread.CurrentPrincipal,
                                                  Function(key) New Session(authenticationInfo),
                                                  Function(key, existing)
                                                      existing.Token = authenticationInfo
                                                      Return existing
                                                  End Function)
                        ' Rejected credentials store nothing, so VerifySession returns False for
                        ' them.
                        Case KIM.GEN.Tools.KIMTools.eMonRetCodes.eLoginPwdBlank, KIM.GEN.Tools.KIMTools.eMonRetCodes.eInvalidAccount, KIM.GEN.Tools.KIMTools.eMonRetCodes.eInvalidPwd, KIM.GEN.Tools.KIMTools.eMonRetCodes.eSessionResetPwd, KIM.GEN.Tools.KIMTools.eMonRetCodes.eLCDConfigurator
                            Exit Select
                        ' eInitialize has no action of its own; a VB Select Case never falls
                        ' through into the next Case.
                        Case KIM.GEN.Tools.KIMTools.eMonRetCodes.eInitialize
                        Case KIM.GEN.Tools.KIMTools.eMonRetCodes.eOK_ModifyResetMasterPwd
                            ' Still send the OK value in case the client wants to change the default password
                            _sessions.AddOrUpdate(Threading.Thread.CurrentPrincipal,
                                                  Function(key) New Session(authenticationInfo),
                                                  Function(key, existing)
                                                      existing.Token = authenticationInfo
                                                      Return existing
                                                  End Function)
                    End Select
                End If

        End Select

        ' Returns the Login result. VerifySession treats only eOK as success, even though
        ' eOK_ModifyResetMasterPwd also stores a session.
        Return enRetCode
    End Function

    ''' <summary>
    ''' Ends the current principal's session on the server. Only when the server answers eOK and the
    ''' entry is removed is _connectionEstablished cleared, which makes the next VerifySession
    ''' reconnect. Errors are logged and swallowed, so a failed logout never hides the exception of
    ''' the Send method whose Finally calls it. The result is eInitialize when there was no session.
    ''' </summary>
    Private Shared Function Logout() As KIM.GEN.Tools.KIMTools.eMonRetCodes
        Dim m_enRetCode As KIM.GEN.Tools.KIMTools.eMonRetCodes = KIM.GEN.Tools.KIMTools.eMonRetCodes.eInitialize

        Try
            ' Do the EpLex logout.
            If _sessions.ContainsKey(Threading.Thread.CurrentPrincipal) Then

                Dim token = _sessions(Threading.Thread.CurrentPrincipal)
                m_enRetCode = CType(objConfigurator.Logout(token.Token), KIM.GEN.Tools.KIMTools.eMonRetCodes)
                ' TryRemove fails only if the entry has already been removed elsewhere. In that
                ' case the connection flag is left unchanged.
                If m_enRetCode = KIM.GEN.Tools.KIMTools.eMonRetCodes.eOK AndAlso _sessions.TryRemove(Threading.Thread.CurrentPrincipal, token) Then
                    ' We succeeded in doing a logout
                    _connectionEstablished = False
                End If
            End If

        Catch ex As Exception
            ErrorManagement.LogError($"{"E-Plex Logout Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
        End Try

        Return m_enRetCode
    End Function

    ''' <summary>
    ''' Ensures a connection exists and the principal has a session, logging in when it does not. A
    ''' Windows identity logs in with its security identifier string as the user name, any other
    ''' identity with its Name. Returns True only for an existing session or an eOK login. A failed
    ''' connection, a refused login or a reset-master result gives False.
    ''' </summary>
    Private Shared Function VerifySession(ByVal principal As IPrincipal) As Boolean

        If Not _connectionEstablished Then
            EstablishConnection(m_sHostComputer)
        End If

        If _connectionEstablished Then

            ' The lookup uses the principal passed in, while Login stores under
            ' Thread.CurrentPrincipal. The two must be the same object for later calls to find the
            ' stored session.
            If _sessions.ContainsKey(principal) Then
                Return True
            Else
                'Only Applies for Windows Users
                Dim result As KIM.GEN.Tools.KIMTools.eMonRetCodes
                If principal.Identity.GetType Is GetType(WindowsIdentity) Then
                    result = Login(DirectCast(principal.Identity, WindowsIdentity).User.Value, "<service-password>", True)
                Else
                    result = Login(principal.Identity.Name, "<service-password>", True)
                End If

                If result = KIM.GEN.Tools.KIMTools.eMonRetCodes.eOK Then
                    Return True
                End If

            End If

        End If

        Return False
    End Function

#End Region

#Region "Send Lock Command"

    ''' <summary>
    ''' Convenience overload: one minute, ten audits and no full programming.
    ''' </summary>
    Public Shared Sub SendLockCommand(ByVal principal As IPrincipal, ByVal command As eWirelessCommandType, ByVal door As EPlexDoor)
        SendLockCommand(principal, command, door, 1, 10, False)
    End Sub

    ''' <summary>
    ''' Sends one wireless command for a single door through the command manager. An undefined
    ''' command, an unverified session or a door without a gateway ends the call with nothing sent
    ''' and no error; a remote failure is logged and rethrown. Finally always logs out, so each call
    ''' is a full connect, login, send and logout cycle.
    ''' </summary>
    Public Shared Sub SendLockCommand(ByVal principal As IPrincipal, ByVal command As eWirelessCommandType, ByVal door As EPlexDoor, minutes As UShort, Optional ByVal NumberOfAudits As Integer = 10, Optional ByVal FullProgramming As Boolean = False)

        Try
            ' The early Exit Sub still runs the Finally block, so Logout is attempted even though
            ' no login happened.
            If Not [Enum].IsDefined(GetType(eWirelessCommandType), command) Then
                Exit Sub
            End If
            If VerifySession(principal) Then

                If door IsNot Nothing AndAlso door.Gateway IsNot Nothing Then

                    Dim EPlexCommandMessage As New CWirelessCommandMessage()

                    EPlexCommandMessage.CommandType = command

                    EPlexCommandMessage.Priority = ePriorityLevel.ePriority1

                    ' These CType conversions throw OverflowException for values outside the
                    ' target type's range; the Catch logs and rethrows it.
                    EPlexCommandMessage.DeviceID = CType(door.DeviceID, UInteger)

                    EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeDoor

                    EPlexCommandMessage.NbOfMinutes = minutes

                    EPlexCommandMessage.GatewayID = CType(door.Gateway.Number, UShort)

                    EPlexCommandMessage.DoorID = CType(door.Number, UShort)

                    EPlexCommandMessage.IsLegacy = door.Gateway.IsLegacy

                    ' Only the multi-sync command carries the caller's FullProgramming value;
                    ' other commands keep the message's default.
                    If command = eWirelessCommandType.ControlCommand_BiometricMultiSync Then
                        EPlexCommandMessage.FullProgramming = FullProgramming
                    End If

                    ' Biometric commands address doors through DoorIDList. The single door is
                    ' therefore also placed there as a one-entry list, with its gateway number and
                    ' legacy flag.
                    If command = eWirelessCommandType.ControlCommand_BiometricMultiSync _
                            OrElse command = eWirelessCommandType.ControlCommand_BiometricEnroll _
                            OrElse command = eWirelessCommandType.ControlCommand_BiometricVerify Then
                        EPlexCommandMessage.DoorIDList = New ArrayList({New CWirelessCommandMessage.DoorDeviceGatwayCombo() With {.DoorID = CType(door.Number, UShort), .GatewayID = CType(door.Gateway.Number, UShort), .IsLegacy = door.Gateway.IsLegacy}})
                    ElseIf command = eWirelessCommandType.ControlCommand_FetchLastAuditsCommand Then
                        EPlexCommandMessage.NbrOfAudits = NumberOfAudits
                    ElseIf command = eWirelessCommandType.ControlCommand_DirectTimeSync Then
                        ' A time sync is addressed to the gateway itself. Device type becomes
                        ' gateway and device ID 0, overriding the door values set above.
                        EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeGateway
                        EPlexCommandMessage.DeviceID = 0
                    End If

                    ' Uses the token stored for this principal, so the command runs under the
                    ' session that VerifySession confirmed or created.
                    objWiCommandManager.SendCommand(_sessions(principal).Token, EPlexCommandMessage)
                End If
            End If
        Catch ex As Exception
            ErrorManagement.LogError($"{"Lock Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try
    End Sub

#End Region

#Region "Send Door Group Command"

    ''' <summary>
    ''' Sends a biometric command to every wireless door of a group, one message per gateway kind
    ''' (legacy or not). Doors without a gateway are skipped, and a kind whose filtered list is
    ''' empty sends nothing. Any other command leaves at the first pass through Exit Sub, so nothing
    ''' is sent for it.
    ''' </summary>
    Public Shared Sub SendDoorGroupCommand(ByVal principal As IPrincipal, ByVal command As eWirelessCommandType, ByVal DG As DoorGroup, ByVal minutes As UShort)

        Try
            If Not [Enum].IsDefined(GetType(eWirelessCommandType), command) Then
                Exit Sub
            End If

            If VerifySession(principal) Then
                If DG IsNot Nothing Then

                    ' Example: doors A (legacy, wireless), B (newer, wireless) and C (legacy, not
                    ' wireless) give two passes. The legacy message lists A only, and the other
                    ' lists B.
                    For Each bLegacy As Boolean In (From d In DG.AssignedDoors Where d.Gateway IsNot Nothing Select d.Gateway.IsLegacy).Distinct

                        Dim EPlexCommandMessage As New CWirelessCommandMessage()

                        EPlexCommandMessage.IsLegacy = bLegacy

                        EPlexCommandMessage.CommandType = command

                        EPlexCommandMessage.Priority = ePriorityLevel.ePriority1

                        EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeDoor

                        EPlexCommandMessage.NbOfMinutes = minutes

                        If command = eWirelessCommandType.ControlCommand_BiometricMultiSync Then
                            ' Group multi-sync always uses full programming, unlike
                            ' SendMultiSyncCommand, which takes the value from its caller.
                            EPlexCommandMessage.FullProgramming = True
                        End If

                        If command = eWirelessCommandType.ControlCommand_BiometricMultiSync _
                                OrElse command = eWirelessCommandType.ControlCommand_BiometricEnroll _
                                OrElse command = eWirelessCommandType.ControlCommand_BiometricVerify Then

                            EPlexCommandMessage.DoorIDList = New ArrayList

                            For Each door In (From d In DG.AssignedDoors Where d.IsWireless AndAlso d.Gateway IsNot Nothing AndAlso d.Gateway.IsLegacy = bLegacy)
                                EPlexCommandMessage.DoorIDList.Add(New CWirelessCommandMessage.DoorDeviceGatwayCombo() With {.DoorID = CType(door.Number, UShort), .GatewayID = CType(door.Gateway.Number, UShort), .IsLegacy = bLegacy})
                            Next

                            ' A message with an empty door list is not sent.
                            If EPlexCommandMessage.DoorIDList.Count > 0 Then
                                objWiCommandManager.SendCommand(_sessions(principal).Token, EPlexCommandMessage)
                            End If

                        Else
                            Exit Sub
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ErrorManagement.LogError($"{"Door Group Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try
    End Sub

#End Region

#Region "Send MultiSync Command"

    ''' <summary>
    ''' Sends a biometric multi-sync for any list of doors, grouped as in SendDoorGroupCommand: one
    ''' message per legacy flag, listing only wireless doors with a gateway, and skipped when that
    ''' list is empty. A null list sends nothing, and Logout still runs in Finally.
    ''' </summary>
    Public Shared Sub SendMultiSyncCommand(principal As IPrincipal, ByVal Doors As List(Of EPlexDoor), FullProgramming As Boolean, ByVal minutes As UShort)

        Try
            If VerifySession(principal) Then
                If Doors IsNot Nothing Then
                    ' Distinct yields at most two values, so at most two messages are sent per
                    ' call.
                    For Each bLegacy As Boolean In (From d In Doors Where d.Gateway IsNot Nothing Select d.Gateway.IsLegacy).Distinct

                        Dim EPlexCommandMessage As New CWirelessCommandMessage()

                        EPlexCommandMessage.IsLegacy = bLegacy

                        EPlexCommandMessage.CommandType = eWirelessCommandType.ControlCommand_BiometricMultiSync

                        EPlexCommandMessage.Priority = ePriorityLevel.ePriority1

                        EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeDoor

                        EPlexCommandMessage.NbOfMinutes = minutes

                        EPlexCommandMessage.FullProgramming = FullProgramming

                        EPlexCommandMessage.DoorIDList = New ArrayList

                        For Each door In (From d In Doors Where d.IsWireless AndAlso d.Gateway IsNot Nothing AndAlso d.Gateway.IsLegacy = bLegacy)
                            EPlexCommandMessage.DoorIDList.Add(New CWirelessCommandMessage.DoorDeviceGatwayCombo() With {.DoorID = CType(door.Number, UShort), .GatewayID = CType(door.Gateway.Number, UShort), .IsLegacy = bLegacy})
                        Next

                        If EPlexCommandMessage.DoorIDList.Count > 0 Then
                            objWiCommandManager.SendCommand(_sessions(principal).Token, EPlexCommandMessage)
                        End If

                    Next
                End If
            End If

        Catch ex As Exception
            ErrorManagement.LogError($"{"MultiSync Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try
    End Sub

#End Region

#Region "Send Gateway Command"

    ''' <summary>
    ''' Sends a control command addressed to a gateway rather than a door, with priority 127 and a
    ''' one-minute default duration. JoinOn replaces the duration with JoinOnMinutes, and
    ''' SetZigbeeChannel adds the channel. ClearFirmware bypasses the command manager entirely and
    ''' goes through the lock manager instead.
    ''' </summary>
    Public Shared Sub SendGatewayCommand(ByVal principal As IPrincipal, ByVal command As eWirelessCommandType, ByVal gateway As Gateway, Optional ByVal Channel As Integer = 0, Optional ByVal JoinOnMinutes As Integer = 10)

        Try
            If VerifySession(principal) Then
                Dim EPlexCommandMessage As New CWirelessCommandMessage()

                EPlexCommandMessage.CommandType = command

                EPlexCommandMessage.Priority = ePriorityLevel.ePriority127

                EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeGateway

                EPlexCommandMessage.NbOfMinutes = 1

                ' A null gateway fails here with NullReferenceException, which the Catch logs and
                ' rethrows.
                EPlexCommandMessage.GatewayID = CType(gateway.Number, UShort)

                EPlexCommandMessage.IsLegacy = gateway.IsLegacy

                Select Case command
                    Case eWirelessCommandType.ControlCommand_JoinOn
                        ' CType to UShort throws for a negative value or one above 65535.
                        ' Likewise, a channel above 255 fails the Byte conversion below.
                        EPlexCommandMessage.NbOfMinutes = CType(JoinOnMinutes, UShort)
                    Case eWirelessCommandType.ControlCommand_SetZigbeeChannel
                        EPlexCommandMessage.ZigbeeChannel = CType(Channel, Byte)
                    Case eWirelessCommandType.ControlCommand_ClearFirmware
                        ' The firmware update is requested only when the clear command reports
                        ' success. The Exit Sub skips the generic send but still runs Logout in
                        ' Finally.
                        If objLockManager.SendClearFirmwareCommand(_sessions(principal).Token, CType(gateway.Number, UShort), gateway.IsLegacy) Then
                            objLockManager.SendFirmwareUpdateCommand(_sessions(principal).Token, CType(gateway.Number, UShort), gateway.IsLegacy)
                        End If
                        Exit Sub
                End Select

                objWiCommandManager.SendCommand(_sessions(principal).Token, EPlexCommandMessage)

            End If

        Catch ex As Exception
            ErrorManagement.LogError($"{"Gateway Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try
    End Sub

#End Region

#Region "Send Emergency Command"

    ''' <summary>
    ''' Sends an emergency command to doors grouped by gateway kind. Each message has priority 255,
    ''' is addressed to gateway device 0 for ten minutes, and lists every door of that kind with its
    ''' number, gateway, device ID and name.
    ''' </summary>
    Public Shared Sub SendEmergencyCommand(ByVal principal As IPrincipal, ByVal command As eWirelessCommandType, ByVal doors() As EPlexDoor)

        Try
            If VerifySession(principal) Then

                ' When choosing the groups, a door without a gateway counts as non-legacy, but the
                ' inner query drops such doors. Unlike the door group methods, a message is sent
                ' even if its door list ends up empty.
                For Each IsLegacy As Boolean In (From d As EPlexDoor In doors Select d.Gateway IsNot Nothing AndAlso d.Gateway.IsLegacy).Distinct

                    Dim EPlexCommandMessage As New CWirelessCommandMessage()

                    EPlexCommandMessage.CommandType = command

                    EPlexCommandMessage.Priority = ePriorityLevel.ePriority255

                    EPlexCommandMessage.DeviceID = 0

                    EPlexCommandMessage.DeviceType = eDeviceTypes.eDeviceTypeGateway

                    EPlexCommandMessage.NbOfMinutes = 10

                    EPlexCommandMessage.DoorIDList = New ArrayList

                    EPlexCommandMessage.IsLegacy = IsLegacy

                    For Each door As EPlexDoor In (From d As EPlexDoor In doors Where d.Gateway IsNot Nothing AndAlso d.Gateway.IsLegacy = IsLegacy)
                        Dim doorCombo = New CWirelessCommandMessage.DoorDeviceGatwayCombo() With {.DoorID = CType(door.Number, UShort), .GatewayID = CType(door.Gateway.Number, UShort), .DeviceID = door.DHSPDevID, .DoorName = door.Name}
                        EPlexCommandMessage.DoorIDList.Add(doorCombo)
                    Next
                    objWiCommandManager.SendCommand(_sessions(principal).Token, EPlexCommandMessage)
                Next

            End If
        Catch ex As Exception
            ErrorManagement.LogError($"{"Emergency Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try
    End Sub

    ''' <summary>
    ''' Variant that hands a whole table of doors to a separate API object on the same host and
    ''' port. The session is verified, but its token is not passed along. An unverified session
    ''' throws here, whereas the other Send methods return silently.
    ''' </summary>
    Public Shared Sub SendEmergencyCommand(ByVal principal As IPrincipal, ByVal lockdownCommand As eWirelessCommandType, ByVal dtEplexDoor As DataTable)

        Try
            If VerifySession(principal) Then

                ' The proxy is built on every call and not kept in a shared field.
                Dim objWirelessWebServiceAPI As IWirelessWebServiceAPI = CType(Activator.GetObject(GetType(IWirelessWebServiceAPI), String.Format("gtcp://{0}:8740/objWirelessWebServiceAPI", DAL.Common.EPlexServer)), IWirelessWebServiceAPI)
                objWirelessWebServiceAPI.SendEmergencyCommand(dtEplexDoor, lockdownCommand)

            Else
                Throw New Exception(Utils.GetResource("UserNotVerifiedCommandAborted"))
            End If

        Catch ex As Exception
            ErrorManagement.LogError($"{"Emergency Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            Logout()
        End Try

    End Sub

#End Region

#Region "ConfigEPlexGateway"

    ''' <summary>
    ''' Configures a gateway plugged in over USB. When the server runs on this machine, it first
    ''' requires administrator rights and ends the named processes. It then detects the device and
    ''' checks its kind and MAC against the database. Two particular port values need the user's
    ''' confirmation before the configuration is sent. Returns False when no device is detected or
    ''' the user declines.
    ''' </summary>
    Public Shared Function ConfigureGateway(ByVal principal As IPrincipal, ByVal gate As Gateway) As Boolean

        Dim serverAddress As IPAddress = Nothing

        Try
            If DAL.Common.EPlexServer.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse
                    DAL.Common.EPlexServer.Equals(My.Computer.Name, StringComparison.OrdinalIgnoreCase) OrElse
                    DAL.Common.EPlexServer.Equals("127.0.0.1") OrElse
                    (IPAddress.TryParse(DAL.Common.EPlexServer, serverAddress) AndAlso Dns.GetHostEntry(Environment.MachineName).AddressList.Contains(IPAddress.Parse(DAL.Common.EPlexServer))) Then

                'Do some checking
                If New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator) = False Then
                    Throw New Exception(Utils.GetResource("RunAuroraAsAdministrator"))
                End If

                'Shutdown the HMS application prior to configuring gateway
                For Each p As Process In Process.GetProcessesByName("renrara HMS")
                    ' Each matching process is killed, followed by a five-second pause before the
                    ' next step.
                    p.Kill()
                    Threading.Thread.Sleep(5000)
                Next

            End If

            Dim GatewayDiscovery As New CGatewayRouterDiscoveryManager()

            Try

                ' When no gateway is found, InitializeUSBConnection has already released the port,
                ' and the method falls through to Return False.
                If GatewayDiscovery.InitializeUSBConnection() Then

                    ' A non-legacy device cannot be set up for a USB connection. The exception
                    ' reaches the caller after being logged twice, once by each Catch.
                    If Not GatewayDiscovery.IsLegacy AndAlso gate.ConnectionType = ConnectionType.USB Then
                        Throw New IO.InvalidDataException(Utils.GetDataValidationResource("MultiSegmentGatewayNetworkOnly"))
                    End If

                    ' The MAC read from the device must not belong to a different gateway record.
                    ' When it differs from this record's stored value, the record is updated with
                    ' the detected kind and MAC, and the gateway cache is reloaded.
                    If DAL.Gateway.MACExists(gate.ID, Utils.FormatMAC(GatewayDiscovery.MAC)) Then
                        Throw New IO.InvalidDataException(Utils.GetDataValidationResource("MACAddressIsAssociatedWithAnotherGateway"))
                    ElseIf gate.MACAddress <> Utils.FormatMAC(GatewayDiscovery.MAC) Then
                        DAL.Gateway.UpdateDuringConfig(gate.ID, GatewayDiscovery.IsLegacy, Utils.FormatMAC(GatewayDiscovery.MAC))
                        ApplicationSettings.Gateways.Refresh(True)
                    End If

                    ' Port 28002 with a legacy device, or 27702 with a non-legacy one, needs the
                    ' user's confirmation. The default button is No, and declining returns False
                    ' without sending anything.
                    If GatewayDiscovery.IsLegacy AndAlso
                        gate.ServerListeningPort = 28002 Then

                        If System.Windows.MessageBox.Show(Utils.GetResource("UsingMultiSegmentGatewayDefaultPort"), Utils.GetResource("PortConflict"), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then
                            Return False
                        End If

                    ElseIf Not GatewayDiscovery.IsLegacy AndAlso
                        gate.ServerListeningPort = 27702 Then

                        If System.Windows.MessageBox.Show(Utils.GetResource("UsingLegacyGatewayDefaultPort"), Utils.GetResource("PortConflict"), System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Exclamation, System.Windows.MessageBoxResult.No) <> System.Windows.MessageBoxResult.Yes Then
                            Return False
                        End If

                    End If

                    ' SendGatewayConfig catches its own errors and returns False. It also releases
                    ' the USB port, so the release in Finally below finds nothing left to do.
                    Return GatewayDiscovery.SendGatewayConfig(gate)

                End If

            Catch ex As Exception
                ErrorManagement.LogError($"{"Configure Gateway Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                Throw ex
            Finally
                ' Always terminate the USB connection
                GatewayDiscovery.DisposeUSBPortForDevice()
            End Try

        Catch ex As Exception
            ErrorManagement.LogError($"{"Configure Gateway Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Throw ex
        Finally
            ' This method opens no session, so Logout acts only if the current principal still has
            ' one from an earlier call.
            Logout()
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Restarts the server-side processes, but only when the configured server is this machine;
    ''' otherwise it does nothing. Both named processes are killed, and after five seconds each
    ''' service is started if it reports Stopped. ServiceController.Status throws
    ''' InvalidOperationException when no service of that name is installed.
    ''' </summary>
    Public Shared Sub RestartEPlexServices()

        Dim serverAddress As IPAddress = Nothing

        If DAL.Common.EPlexServer.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse
                DAL.Common.EPlexServer.Equals(My.Computer.Name, StringComparison.OrdinalIgnoreCase) OrElse
                DAL.Common.EPlexServer.Equals("127.0.0.1") OrElse
                (IPAddress.TryParse(DAL.Common.EPlexServer, serverAddress) AndAlso Dns.GetHostEntry(Environment.MachineName).AddressList.Contains(IPAddress.Parse(DAL.Common.EPlexServer))) Then

            'Do some checking
            If New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator) = False Then
                Throw New Exception(Utils.GetResource("RunAuroraAsAdministrator"))
            End If

            'Shutdown the E-Plex server and the HMS application
            For Each p As Process In Process.GetProcessesByName("renrara HMS")
                p.Kill()
            Next
            For Each p As Process In Process.GetProcessesByName("EPLEXServer")
                p.Kill()
            Next

            ' A single five-second pause follows all the kills, before either service's status is
            ' read.
            Threading.Thread.Sleep(5000)

            'Start Services
            Dim sc As ServiceController

            sc = New ServiceController("EPLEX Server")

            ' A service that is still stopping or is already running is left alone.
            If sc IsNot Nothing AndAlso sc.Status = ServiceControllerStatus.Stopped Then
                sc.Start()
            End If

            sc = New ServiceController("renrara HMS")

            If sc IsNot Nothing AndAlso sc.Status = ServiceControllerStatus.Stopped Then
                sc.Start()
            End If

        End If

    End Sub

#End Region

#Region "Lock Specific File Generator/Methods"

    ''' <summary>
    ''' Fields of a section header. WriteFileHeader packs FileType into the high nibble of byte 12,
    ''' with the open, wrapped and write-protect bits below it. It then writes the record size, the
    ''' first empty record and the next pointer, the two 16-bit values high byte first.
    ''' </summary>
    Private Class LockHeaderFile

        Public Property NextFilePtr As Integer
        Public Property Version As Integer
        Public Property FirstEmptyRecord As Integer
        Public Property RecordSize As Integer
        Public Property WriteProtected As Boolean
        Public Property CircBufferFull As Boolean
        Public Property FileOpen As Boolean
        Public Property FileType As EPlexFileTypes
        Public Property FileID As EPlexLockFile

    End Class

#Region "Lock File Header Creation"

    ''' <summary>
    ''' Writes the complete offline program for one door into a single text file, one encrypted hex
    ''' line per packet. The file is emptied first, then sections are appended in a fixed order. The
    ''' order is identity, settings, settings2 for the 7900, 5700, 5200 and 5600 models, schedules,
    ''' holidays, the master user if one exists, and the user list.
    ''' </summary>
    Public Shared Sub CreateMUnitFiles(ByVal door As EPlexDoor, ByVal filepath As String)
        'Create M3 Unit Files To Download

        If String.IsNullOrWhiteSpace(filepath) Then

            Throw New Exception("File path is required")

        End If

        Dim dtOffLineHolidays As DataTable = DAL.EPlexDoor.GetOffLineHolidays(door)
        Dim dtOffLineSchedules As DataTable = DAL.EPlexDoor.GetOffLineSchedules(door)
        Dim dtOFFLINEUsers As DataTable = DAL.EPlexDoor.GetOffLineUsers(door)

        'create key file bytes for identity file
        Dim bKeyfile(15) As Byte
        ' Key bytes 0 to 7 hold the eight decimal digits of this number as character codes. Bytes
        ' 8 to 15 hold the last eight digits of the external code, zero-padded.
        Dim iLockThumbprint As Integer = 46805308  'must match bootfile and locks

        ' The door's grandparent is passed to the external-code lookup. A missing parent fails
        ' here, before the file is created.
        Dim iExternalSiteCode As Integer = DAL.Site.GetEPlexExternalCode(door.Parent.Parent)
        Dim iDiv As Integer
        Dim iPow As Integer
        Dim iRemValue As Byte
        For i As Integer = 0 To 7
            iPow = 7 - i
            iDiv = Convert.ToInt32(10 ^ iPow)
            ' The value is divided by 10^iPow and reduced mod 10 to give one digit. The first
            ' character of that digit's text form is then converted to its character code. For an
            ' external code of 1234, bytes 8 to 15 become 48, 48, 48, 48, 49, 50, 51, 52, the
            ' characters 00001234. Digits above the eighth are dropped.
            iRemValue = Convert.ToByte(Convert.ToString(Convert.ToInt32(Math.Truncate(CType(iLockThumbprint, Double) / CType(iDiv, Double))) Mod 10)(0))
            bKeyfile(i) = iRemValue
        Next

        For i As Integer = 8 To 15
            iPow = 15 - i
            iDiv = Convert.ToInt32(10 ^ iPow)
            iRemValue = Convert.ToByte(Convert.ToString(Convert.ToInt32(Math.Truncate(CType(iExternalSiteCode, Double) / CType(iDiv, Double))) Mod 10)(0))
            bKeyfile(i) = iRemValue
        Next
        ' File.Create empties an existing file. Every later write appends, so without this the new
        ' sections would follow old content.
        File.Create(filepath).Dispose()

        Select Case door.LockModel
            Case EPlexLocks.EPlex7900, EPlexLocks.EPlex5700, EPlexLocks.EPlex5200, EPlexLocks.EPlex5600
                WriteIdentityFile(door, bKeyfile, filepath)
                WriteSettingsFile(door, filepath)
                WriteSettings2File(door, filepath)
            Case Else
                WriteIdentityFile(door, bKeyfile, filepath)
                WriteSettingsFile(door, filepath)
        End Select
        WriteScheduleFile(dtOffLineSchedules, filepath)
        WriteHolidaysFile(dtOffLineHolidays, filepath)
        ' Only the first row with USERTYPEID 5 becomes the master record; WriteUserFile excludes
        ' that type from the user list.
        Dim masterRow As DataRow = dtOFFLINEUsers.Select("USERTYPEID = 5").FirstOrDefault
        If masterRow IsNot Nothing Then
            WriteMasterUserFile(door, masterRow, filepath)
        End If
        WriteUserFile(door, dtOFFLINEUsers, filepath)

    End Sub

    ''' <summary>
    ''' Writes a file holding only the 16-byte key for a site, built exactly as in CreateMUnitFiles:
    ''' eight digit characters of the fixed number, then eight of the site's external code. Sixteen
    ''' bytes need no padding, so the file ends up as a single 32-character hex line.
    ''' </summary>
    Public Shared Sub CreateCustomerKeyFile(ByVal s As Site, ByVal filepath As String)

        If String.IsNullOrWhiteSpace(filepath) Then

            Throw New Exception("File path is required")

        End If

        Dim bKeyfile(15) As Byte
        Dim iLockThumbprint As Integer = 46805308
        Dim iExternalSiteCode As Integer = DAL.Site.GetEPlexExternalCode(s)

        Dim iDiv As Integer
        Dim iPow As Integer
        Dim iRemValue As Byte
        For i As Integer = 0 To 7
            iPow = 7 - i
            iDiv = Convert.ToInt32(10 ^ iPow)
            iRemValue = Convert.ToByte(Convert.ToString(Convert.ToInt32(Math.Truncate(CType(iLockThumbprint, Double) / CType(iDiv, Double))) Mod 10)(0))
            bKeyfile(i) = iRemValue
        Next

        For i As Integer = 8 To 15
            iPow = 15 - i
            iDiv = Convert.ToInt32(10 ^ iPow)
            iRemValue = Convert.ToByte(Convert.ToString(Convert.ToInt32(Math.Truncate(CType(iExternalSiteCode, Double) / CType(iDiv, Double))) Mod 10)(0))
            bKeyfile(i) = iRemValue
        Next
        File.Create(filepath).Dispose()
        LockProgramFileEncrypt(bKeyfile, filepath)

    End Sub

    ''' <summary>
    ''' Writes the identity section as three 33-byte records, numbered 0, 1 and 2. The first holds
    ''' the parent's name; the second the door's name, function code and device ID; the third the
    ''' key, model code and door number. Each begins with its length minus one, so CalcLRC accepts
    ''' it and the check byte lands in position 32.
    ''' </summary>
    Private Shared Sub WriteIdentityFile(ByVal door As EPlexDoor, ByVal key() As Byte, ByVal FilePath As String)
        Dim tempString As String
        WriteOpenFile(EPlexLockFile.Identity, FilePath)

#Region "First part of identity file"
        ' Byte 0 is the packet length minus one (32 for 33 bytes), byte 4 the record number and
        ' byte 5 the data length. Byte 1 is 52 in every data record, while the open, header and
        ' close packets use 48, 50 and 53.
        Dim CustomerBuf(32) As Byte
        CustomerBuf(0) = 32
        CustomerBuf(1) = Convert.ToByte(52)
        CustomerBuf(2) = 2
        CustomerBuf(3) = 0
        CustomerBuf(4) = 0
        CustomerBuf(5) = 25 'Data length
        For i As Integer = 6 To 26
            ' Names fill bytes 6 to 26, up to 21 characters. Longer names are truncated and
            ' shorter ones zero-filled. Convert.ToByte throws OverflowException for any character
            ' with a code above 255.
            If i - 6 < door.Parent.Name.Length Then
                CustomerBuf(i) = Convert.ToByte(door.Parent.Name.Chars(i - 6))
            Else
                CustomerBuf(i) = 0
            End If
        Next
        For i As Integer = 27 To 30
            CustomerBuf(i) = 0
        Next
        CustomerBuf(31) = 0
        CustomerBuf(32) = CalcLRC(CustomerBuf)
        LockProgramFileEncrypt(CustomerBuf, FilePath)
#End Region

#Region "Second part of identity file"
        CustomerBuf = New Byte(32) {}
        CustomerBuf(0) = 32
        CustomerBuf(1) = Convert.ToByte(52)
        CustomerBuf(2) = 2
        CustomerBuf(3) = 0
        CustomerBuf(4) = 1
        CustomerBuf(5) = 25
        For i As Integer = 6 To 26
            If i - 6 < door.Name.Length Then
                CustomerBuf(i) = Convert.ToByte(door.Name.Chars(i - 6))
            Else
                CustomerBuf(i) = 0
            End If
        Next
        ' A function type not listed here leaves byte 27 at zero.
        Select Case door.FunctionType
            Case FunctionType.EntryLock
                CustomerBuf(27) = 4
            Case FunctionType.PrivacyLock
                CustomerBuf(27) = 21
            Case FunctionType.ResidenceLock
                CustomerBuf(27) = 8
            Case FunctionType.SwingboltLock
                CustomerBuf(27) = 101
            Case FunctionType.DeadlatchLock
                CustomerBuf(27) = 84
        End Select

        For i As Integer = 28 To 30
            CustomerBuf(i) = 0
        Next
        ' The low 16 bits of the device ID, high byte first: an ID of &H1234 gives 18 and 52 in
        ' bytes 29 and 30.
        CustomerBuf(29) = Convert.ToByte(Math.Truncate(CType(((door.DHSPDevID >> 8) And &HFF), Decimal)))
        CustomerBuf(30) = Convert.ToByte(Math.Truncate(CType((door.DHSPDevID And &HFF), Decimal)))
        CustomerBuf(31) = Convert.ToByte(0)
        CustomerBuf(32) = CalcLRC(CustomerBuf)
        LockProgramFileEncrypt(CustomerBuf, FilePath)

#End Region

#Region "Third part of identity file"
        CustomerBuf = New Byte(32) {}
        CustomerBuf(0) = 32
        CustomerBuf(1) = Convert.ToByte(52)
        CustomerBuf(2) = 2
        CustomerBuf(3) = 0
        CustomerBuf(4) = 2
        CustomerBuf(5) = 25
        ' Bytes 6 to 21 take the 16 key bytes unchanged.
        For i As Integer = 6 To 21
            CustomerBuf(i) = key(i - 6)
        Next
        ' A model not listed here leaves bytes 22 and 23 at zero.
        Select Case door.LockModel
            Case EPlexLocks.EPlex5700
                CustomerBuf(22) = 87
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex5600
                CustomerBuf(22) = 86
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex5200
                CustomerBuf(22) = 82
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex3700
                CustomerBuf(22) = 55
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex3600
                CustomerBuf(22) = 54
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex3200
                CustomerBuf(22) = 50
                CustomerBuf(23) = 0
            Case EPlexLocks.EPlex7900
                CustomerBuf(22) = 121
                CustomerBuf(23) = 0
        End Select
        ' The door number is padded to four digits, and each digit is stored as its numeric value,
        ' not its character code as in the key. Door 42 gives 0, 0, 4, 2. A five-digit number
        ' keeps only its first four digits.
        tempString = door.Number.ToString.PadLeft(4, "0"c)
        CustomerBuf(24) = CByte(tempString.Substring(0, 1))
        CustomerBuf(25) = CByte(tempString.Substring(1, 1))
        CustomerBuf(26) = CByte(tempString.Substring(2, 1))
        CustomerBuf(27) = CByte(tempString.Substring(3, 1))
        For i As Integer = 28 To 30
            CustomerBuf(i) = CByte(0)
        Next

        If door.LockModel = EPlexLocks.EPlex7900 Then CustomerBuf(28) = CByte(0)

        CustomerBuf(31) = 0
        CustomerBuf(32) = CalcLRC(CustomerBuf)
        LockProgramFileEncrypt(CustomerBuf, FilePath)
#End Region

        WriteCloseFile(FilePath)
    End Sub

    ''' <summary>
    ''' Writes the settings section as three 23-byte records. The check byte goes in position 21:
    ''' CalcLRC XORs bytes 0 to 21 while byte 21 is still zero, and byte 22 stays zero. Record 0
    ''' holds model-dependent flags, record 1 the door's timing values, and record 2 the
    ''' daylight-saving transitions of the local time zone.
    ''' </summary>
    Private Shared Sub WriteSettingsFile(ByVal door As EPlexDoor, ByVal FilePath As String)

        WriteOpenFile(EPlexLockFile.Settings, FilePath)

        'Settings Part1
        Dim bSettingsBufferPartOne(22) As Byte
        bSettingsBufferPartOne(0) = 22
        bSettingsBufferPartOne(1) = Convert.ToByte(52)
        bSettingsBufferPartOne(2) = 2
        bSettingsBufferPartOne(3) = 0
        bSettingsBufferPartOne(4) = 0
        bSettingsBufferPartOne(5) = 15

        Dim gst As Globalization.DaylightTime

        ' These loops divide zero, so bytes 6 to 13 come out zero. The same holds for bytes 16 to
        ' 19 below, and for bytes 14 and 15 on models other than the 7900.
        For i As Integer = 6 To 9
            Dim iDiv As Integer = CInt(Convert.ToUInt32(256 ^ (9 - i)))
            Dim iValue As Integer = CInt(0 / iDiv) Mod 256
            bSettingsBufferPartOne(i) = Convert.ToByte(iValue)
        Next

        For i As Integer = 10 To 13
            Dim iDiv As Integer = CInt(Convert.ToUInt32(256 ^ (13 - i)))
            Dim iValue As Integer = CInt(0 / iDiv) Mod 256
            bSettingsBufferPartOne(i) = Convert.ToByte(iValue)
        Next

        ' For the 7900, byte 14 is a bit set: bit 0 when Present3Mode is in use (with the unlock
        ' time in byte 15), bit 1 for lockdown and bit 2 for emergency passage. Lockdown with an
        ' unlock time of 5 gives 3 and 5.
        If door.LockModel = EPlexLocks.EPlex7900 Then
            bSettingsBufferPartOne(14) = 0
            bSettingsBufferPartOne(15) = 0

            If door.Present3Mode <> EPlexPresent3Modes.NotUsed Then
                bSettingsBufferPartOne(14) = (bSettingsBufferPartOne(14) Or 1) ' Turn On Bit 0
                bSettingsBufferPartOne(15) = CType(door.UnlockTime, Byte)
            End If
            Select Case door.Present3Mode
                Case EPlexPresent3Modes.Lockdown
                    bSettingsBufferPartOne(14) = (bSettingsBufferPartOne(14) Or 2) ' Turn On Bit 1
                Case EPlexPresent3Modes.EmergencyPassage
                    bSettingsBufferPartOne(14) = (bSettingsBufferPartOne(14) Or 4) ' Turn On Bit 2
            End Select

        Else
            For i As Integer = 14 To 15
                Dim iDiv As Integer = CInt(Convert.ToUInt32(256 ^ (15 - i)))
                Dim iValue As Integer = CInt(0 / iDiv) Mod 256
                bSettingsBufferPartOne(i) = Convert.ToByte(iValue)
            Next
        End If

        For i As Integer = 16 To 19
            Dim iDiv As Integer = CInt(Convert.ToUInt32(256 ^ (19 - i)))
            Dim iValue As Integer = CInt(0 / iDiv) Mod 256
            bSettingsBufferPartOne(i) = Convert.ToByte(iValue)
        Next

        bSettingsBufferPartOne(20) = 0
        ' Byte 20 of record 0 is the fixed value 16 for every door.
        bSettingsBufferPartOne(20) = (bSettingsBufferPartOne(20) Or 16)

        bSettingsBufferPartOne(21) = CalcLRC(bSettingsBufferPartOne)
        LockProgramFileEncrypt(bSettingsBufferPartOne, FilePath)

        'Settings part2
        bSettingsBufferPartOne = New Byte(22) {}
        bSettingsBufferPartOne(0) = 22
        bSettingsBufferPartOne(1) = Convert.ToByte(52)
        bSettingsBufferPartOne(2) = 2
        bSettingsBufferPartOne(3) = 0
        bSettingsBufferPartOne(4) = 1
        bSettingsBufferPartOne(5) = 15
        bSettingsBufferPartOne(6) = 0 'default first entry pin as its not supported
        For i As Integer = 7 To 10
            bSettingsBufferPartOne(i) = CByte(255)
        Next
        bSettingsBufferPartOne(11) = Convert.ToByte(8)
        ' 7 when the ExtendedPin application setting is on, otherwise 5.
        bSettingsBufferPartOne(12) = If(ApplicationSettings.AppSettings.ExtendedPin, Convert.ToByte(7), Convert.ToByte(5))
        ' Convert.ToByte throws OverflowException for any door value below 0 or above 255, so each
        ' of these door settings must fit in one byte.
        bSettingsBufferPartOne(13) = Convert.ToByte(door.TamperCount)
        bSettingsBufferPartOne(14) = Convert.ToByte(door.ShuntTimer)
        bSettingsBufferPartOne(15) = Convert.ToByte(door.UnlockTime)
        bSettingsBufferPartOne(16) = Convert.ToByte(door.BuzzerVolume)
        bSettingsBufferPartOne(17) = 1  ' LED Indicator Active is per door value until EPE-3783
        bSettingsBufferPartOne(18) = 1
        bSettingsBufferPartOne(19) = Convert.ToByte(door.ManualPassageDuration)
        ' Convert.ToByte(True) is 1.
        bSettingsBufferPartOne(20) = Convert.ToByte(True)
        bSettingsBufferPartOne(21) = CalcLRC(bSettingsBufferPartOne)
        LockProgramFileEncrypt(bSettingsBufferPartOne, FilePath)

        'Settings part3 (daylight saving)
        bSettingsBufferPartOne = New Byte(22) {}
        bSettingsBufferPartOne(0) = 22
        bSettingsBufferPartOne(1) = Convert.ToByte(52)
        bSettingsBufferPartOne(2) = 2
        bSettingsBufferPartOne(3) = 0
        bSettingsBufferPartOne(4) = 2
        bSettingsBufferPartOne(5) = 15
        ' Transitions are taken for the current year from the local time zone of the machine
        ' running this code.
        gst = System.TimeZone.CurrentTimeZone.GetDaylightChanges(DateTime.Now.Year)
        If gst.Delta.Ticks > 0 Then
            bSettingsBufferPartOne(6) = Convert.ToByte(gst.Start.Year Mod 100)
            bSettingsBufferPartOne(7) = Convert.ToByte(gst.Start.Month)
            bSettingsBufferPartOne(8) = 0
            bSettingsBufferPartOne(9) = Convert.ToByte(gst.Start.Hour)
            bSettingsBufferPartOne(10) = Convert.ToByte(gst.Start.Minute)
            ' The shift in minutes, for example 60 for a one-hour change.
            bSettingsBufferPartOne(11) = Convert.ToByte(gst.Delta.TotalMinutes)
            Dim s As Integer = GetWeekOfMonth(gst.Start)
            Dim d As Integer = Convert.ToInt32(gst.Start.DayOfWeek)
            ' Week of month goes in the high nibble and day of week (Sunday is 0) in the low
            ' nibble. A Sunday in the third calendar week gives 3*16+0 = 48.
            Dim Combined As Integer = (s * 16) + d
            bSettingsBufferPartOne(12) = Convert.ToByte(Combined)

            bSettingsBufferPartOne(13) = Convert.ToByte(gst.[End].Year Mod 100)
            bSettingsBufferPartOne(14) = Convert.ToByte(gst.[End].Month)
            bSettingsBufferPartOne(15) = 0
            bSettingsBufferPartOne(16) = Convert.ToByte(gst.[End].Hour)
            bSettingsBufferPartOne(17) = Convert.ToByte(gst.[End].Minute)
            bSettingsBufferPartOne(18) = Convert.ToByte(gst.Delta.TotalMinutes)
            Dim e As Integer = GetWeekOfMonth(gst.[End])
            d = Convert.ToInt32(gst.[End].DayOfWeek)
            Combined = (e * 16) + d
            bSettingsBufferPartOne(19) = Convert.ToByte(Combined)

            bSettingsBufferPartOne(20) = 0
            ' The flag byte is 130 (bits 128 and 2) when daylight saving applies. The Else branch
            ' writes placeholder transitions and a flag of 0.
            bSettingsBufferPartOne(20) = (bSettingsBufferPartOne(20) Or 128)
            bSettingsBufferPartOne(20) = (bSettingsBufferPartOne(20) Or 2)
        Else
            bSettingsBufferPartOne(6) = Convert.ToByte(DateTime.Now.Year Mod 100)
            bSettingsBufferPartOne(7) = Convert.ToByte(1)
            bSettingsBufferPartOne(8) = 0
            bSettingsBufferPartOne(9) = Convert.ToByte(0)
            bSettingsBufferPartOne(10) = Convert.ToByte(0)
            bSettingsBufferPartOne(11) = Convert.ToByte(0)
            ' Placeholders: week 1 and Sunday, giving 16.
            Dim s As Integer = 1
            Dim d As Integer = Convert.ToInt32(0)
            Dim CombinedByte As Integer = (s * 16) + d
            bSettingsBufferPartOne(12) = Convert.ToByte(CombinedByte)

            bSettingsBufferPartOne(13) = Convert.ToByte(DateTime.Now.Year Mod 100)
            bSettingsBufferPartOne(14) = Convert.ToByte(1)
            bSettingsBufferPartOne(15) = 0
            bSettingsBufferPartOne(16) = Convert.ToByte(0)
            bSettingsBufferPartOne(17) = Convert.ToByte(0)
            bSettingsBufferPartOne(18) = Convert.ToByte(0)
            Dim e As Integer = 1
            d = Convert.ToInt32(0)
            CombinedByte = (e * 16) + d
            bSettingsBufferPartOne(19) = Convert.ToByte(CombinedByte)
            bSettingsBufferPartOne(20) = 0
        End If

        bSettingsBufferPartOne(21) = CalcLRC(bSettingsBufferPartOne)
        LockProgramFileEncrypt(bSettingsBufferPartOne, FilePath)

        WriteCloseFile(FilePath)
    End Sub

    ''' <summary>
    ''' Returns the calendar week of the month, counting weeks that end on Saturday. The date is
    ''' first moved forward to its week's Saturday; full seven-day spans from the 1st are then
    ''' counted, plus one. If the 1st is a Friday, the 3rd is a Sunday whose Saturday is the 9th, 8
    ''' days on, so 8/7 truncates to 1 and the result is 2.
    ''' </summary>
    Private Shared Function GetWeekOfMonth(ByVal [date] As DateTime) As Integer
        Dim beginningOfMonth As New DateTime([date].Year, [date].Month, 1)
        While [date].Date.AddDays(1).DayOfWeek <> DayOfWeek.Sunday
            [date] = [date].AddDays(1)
        End While
        Return CInt(Math.Truncate([date].Subtract(beginningOfMonth).TotalDays / 7.0)) + 1
    End Function

    ''' <summary>
    ''' Writes the single settings2 record, used only for the 7900, 5700, 5200 and 5600 models.
    ''' </summary>
    Private Shared Sub WriteSettings2File(ByVal door As EPlexDoor, ByVal FilePath As String)

        WriteOpenFile(EPlexLockFile.Settings2, FilePath)

        'Settings Part1
        Dim bSettingsBufferPartOne(22) As Byte
        bSettingsBufferPartOne(0) = 22
        bSettingsBufferPartOne(1) = Convert.ToByte(52)
        bSettingsBufferPartOne(2) = 2
        bSettingsBufferPartOne(3) = 0
        bSettingsBufferPartOne(4) = 0
        bSettingsBufferPartOne(5) = 15
        Dim ValueToConvert As Integer = door.DoorHeldOpenTime
        bSettingsBufferPartOne(6) = 0
        ' Byte 6 is the fixed value 29 (16, 8, 4 and 1 combined).
        bSettingsBufferPartOne(6) = (bSettingsBufferPartOne(6) Or 16)
        bSettingsBufferPartOne(6) = (bSettingsBufferPartOne(6) Or 8)
        bSettingsBufferPartOne(6) = (bSettingsBufferPartOne(6) Or 4)
        bSettingsBufferPartOne(6) = (bSettingsBufferPartOne(6) Or 1)
        ' DoorHeldOpenTime is written as a 16-bit value, high byte first: 300 gives 1 and 44.
        ' Since each byte is reduced mod 256, 65536 or more keeps only its low 16 bits (70000
        ' gives 17 and 112).
        For i As Integer = 7 To 8
            Dim iDiv As Integer = CInt(Convert.ToUInt32(256 ^ (8 - i)))
            Dim iValue As Integer = CInt(Math.Truncate(CType(ValueToConvert, Double) / CType(iDiv, Double))) Mod 256
            bSettingsBufferPartOne(i) = Convert.ToByte(iValue)
        Next
        For i As Integer = 9 To 20
            bSettingsBufferPartOne(i) = CByte(255)
        Next
        bSettingsBufferPartOne(21) = CalcLRC(bSettingsBufferPartOne)
        LockProgramFileEncrypt(bSettingsBufferPartOne, FilePath)

        WriteCloseFile(FilePath)
    End Sub

    ''' <summary>
    ''' Writes the schedule section in four parts. First a header, then one 14-byte record per
    ''' non-roster row in row order, then zero records up to record 14. Last, when a roster row
    ''' (SCHEDULEID 1) exists, a full-day record 15 with its passage and credential modes. The
    ''' method also rebuilds m_HT_AccessScheduleID, which WriteUserFile needs to turn schedule lists
    ''' into bit masks.
    ''' </summary>
    Private Shared Sub WriteScheduleFile(ByVal schTable As DataTable, ByVal FilePath As String)

        WriteOpenFile(EPlexLockFile.Schedules, FilePath)
        ' Record size 7, next pointer 39 and first empty record &HFFFF are fixed for this section,
        ' whatever the row count.
        WriteFileHeader(New LockHeaderFile With {.CircBufferFull = False,
                                       .FileID = EPlexLockFile.Schedules,
                                       .FileOpen = False,
                                       .FileType = EPlexFileTypes.RecordFile,
                                       .FirstEmptyRecord = &HFFFFUS,
                                       .NextFilePtr = 39,
                                       .RecordSize = 7,
                                       .Version = 0,
                                       .WriteProtected = False}, FilePath)

        Dim record As Integer
        Dim bSchLock(13) As Byte
        Dim roster As DataRow = Nothing

        m_HT_AccessScheduleID = New Hashtable

        For Each schRow In schTable.Rows
            ' A late-bound comparison. A roster row is only remembered here and written after the
            ' padding, so its record number stays 15 however many other schedules there are.
            If schRow("SCHEDULEID") <> 1 Then
                ' Hashtable.Add throws ArgumentException when the same ACCESSSCHEDULEID appears
                ' twice.
                m_HT_AccessScheduleID.Add(Convert.ToInt64(schRow("ACCESSSCHEDULEID")), record)
                bSchLock = New Byte(13) {}
                ' Byte 0 is 13 (length minus one) and byte 5 is 6, the data length.
                bSchLock(0) = Convert.ToByte(bSchLock.Length - 1)
                bSchLock(1) = Convert.ToByte(52)
                bSchLock(2) = 2
                bSchLock(3) = 0
                bSchLock(4) = Convert.ToByte(record)
                bSchLock(5) = Convert.ToByte(bSchLock.Length - 8)
                bSchLock(6) = 0

                ' Day bits run from Sunday = 1 to Saturday = 64; a Monday-to-Friday schedule gives
                ' 62.
                If Convert.ToBoolean(schRow("SUNDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 1)
                End If
                If Convert.ToBoolean(schRow("MONDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 2)
                End If
                If Convert.ToBoolean(schRow("TUESDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 4)
                End If
                If Convert.ToBoolean(schRow("WEDNESDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 8)
                End If
                If Convert.ToBoolean(schRow("THURSDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 16)
                End If
                If Convert.ToBoolean(schRow("FRIDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 32)
                End If
                If Convert.ToBoolean(schRow("SATURDAY")) Then
                    bSchLock(6) = (bSchLock(6) Or 64)
                End If

                Dim sTime As DateTime = Convert.ToDateTime(schRow("SCHEDULESTART"))
                Dim s As TimeSpan = sTime.TimeOfDay
                ' Start and end are stored as minutes since midnight, high byte first: 08:30 is
                ' 510, written as 1 and 254.
                Dim Achange As Integer = CInt(s.TotalMinutes)
                bSchLock(7) = Convert.ToByte(Math.Truncate(CType(Achange, Double) / 256.0))
                bSchLock(8) = Convert.ToByte(Achange Mod 256)

                sTime = Convert.ToDateTime(schRow("SCHEDULEEND"))
                s = sTime.TimeOfDay
                Dim Bchange As Integer = CInt(s.TotalMinutes)
                bSchLock(9) = Convert.ToByte(Math.Truncate(CType(Bchange, Double) / 256.0))
                bSchLock(10) = Convert.ToByte(Bchange Mod 256)

                bSchLock(11) = 0  '0000rrrr
                ' Byte 11 holds bit 7 for auto passage, bit 6 for first-authorized passage, bit 1
                ' for card and bit 0 for PIN. Card-or-keypad sets both low bits, giving 3.
                Select Case schRow("PASSAGEMODEID")
                    Case PassageMode.Auto
                        bSchLock(11) = (bSchLock(11) Or 128)
                    Case PassageMode.FirstAuthorizedPassage
                        bSchLock(11) = (bSchLock(11) Or 64)
                End Select

                Select Case schRow("CREDENTIALTYPEID")

                    Case EPlexTimeZoneMode.CardOnly
                        bSchLock(11) = (bSchLock(11) Or 2)
                    Case EPlexTimeZoneMode.PINOnly
                        bSchLock(11) = (bSchLock(11) Or 1)
                    Case EPlexTimeZoneMode.CardOrKeypad
                        bSchLock(11) = (bSchLock(11) Or 1)
                        bSchLock(11) = (bSchLock(11) Or 2)
                End Select

                ' 0000rrrr for zli ram device, not supported and do not set validation bits
                bSchLock(12) = 0

                bSchLock(bSchLock.Length - 1) = CalcLRC(bSchLock)
                LockProgramFileEncrypt(bSchLock, FilePath)
                ' Only non-roster rows use up a record number.
                record += 1
            Else
                roster = CType(schRow, DataRow)
                m_HT_AccessScheduleID.Add(Convert.ToInt64(schRow("ACCESSSCHEDULEID")), &HF)
            End If
        Next

        ' Records up to 14 are filled with zero days and times, so the section always has 15
        ' regular records. With more than 15 schedule rows this loop writes nothing, and the extra
        ' record numbers fall outside the 0 to 15 range of m_SchSelectFlags.
        Do While record < 15
            bSchLock = New Byte(13) {}
            bSchLock(0) = Convert.ToByte(bSchLock.Length - 1)
            bSchLock(1) = Convert.ToByte(52)
            bSchLock(2) = 2
            bSchLock(3) = 0
            bSchLock(4) = Convert.ToByte(record)
            bSchLock(5) = Convert.ToByte(bSchLock.Length - 8)
            For i As Integer = 6 To 11
                bSchLock(i) = CByte(0)
            Next
            bSchLock(12) = 0 '0000rrrr
            bSchLock(bSchLock.Length - 1) = CalcLRC(bSchLock)
            LockProgramFileEncrypt(bSchLock, FilePath)
            record += 1
        Loop

        If roster IsNot Nothing Then
            bSchLock = New Byte(13) {}
            bSchLock(0) = Convert.ToByte(bSchLock.Length - 1)
            bSchLock(1) = Convert.ToByte(52)
            bSchLock(2) = 2
            bSchLock(3) = 0
            bSchLock(4) = 15
            bSchLock(5) = Convert.ToByte(bSchLock.Length - 8)
            ' The roster record covers all seven days (127), from minute 0 to minute 1440
            ' (5*256+160), i.e. the whole day.
            bSchLock(6) = 127
            bSchLock(7) = 0
            bSchLock(8) = 0
            bSchLock(9) = 5
            bSchLock(10) = 160
            bSchLock(11) = 0    '0000rrrr

            Select Case roster("PASSAGEMODEID")
                Case PassageMode.Auto
                    bSchLock(11) = (bSchLock(11) Or 128)
                Case PassageMode.FirstAuthorizedPassage
                    bSchLock(11) = (bSchLock(11) Or 64)
            End Select

            Select Case roster("CREDENTIALTYPEID")

                Case EPlexTimeZoneMode.CardOnly
                    bSchLock(11) = (bSchLock(11) Or 2)
                Case EPlexTimeZoneMode.PINOnly
                    bSchLock(11) = (bSchLock(11) Or 1)
                Case EPlexTimeZoneMode.CardOrKeypad
                    bSchLock(11) = (bSchLock(11) Or 1)
                    bSchLock(11) = (bSchLock(11) Or 2)
            End Select

            ' 0000rrrr for zli ram device, not supported and do not set validation bits
            bSchLock(12) = 0

            bSchLock(bSchLock.Length - 1) = CalcLRC(bSchLock)
            LockProgramFileEncrypt(bSchLock, FilePath)
        End If
        WriteCloseFile(FilePath)

    End Sub

    ''' <summary>
    ''' Writes the holiday section: a header, then one 17-byte record per row. Each record holds
    ''' start and end as seconds since the reference below, four bytes each, high byte first.
    ''' </summary>
    Private Shared Sub WriteHolidaysFile(ByVal holidayTable As DataTable, ByVal FilePath As String)

        WriteOpenFile(EPlexLockFile.Holidays, FilePath)

        Dim header As New LockHeaderFile With {.CircBufferFull = False, _
                                     .FileID = EPlexLockFile.Holidays, _
                                     .FileOpen = False, _
                                     .FileType = EPlexFileTypes.RecordFile}

        ' The first empty record is the row count, or 65535 once there are 32 or more rows.
        Dim firstEmptyRecord As Integer = Convert.ToUInt16(holidayTable.Rows.Count)

        If firstEmptyRecord >= 32 Then
            firstEmptyRecord = 65535
        End If

        header.FirstEmptyRecord = firstEmptyRecord
        header.NextFilePtr = 31
        header.RecordSize = 10

        header.Version = 0
        header.WriteProtected = False
        WriteFileHeader(header, FilePath)

        Dim record As Integer = 0

        Dim dtmStartDate As DateTime = DateTime.MinValue
        Dim TimeSinceStartDate As TimeSpan = TimeSpan.MinValue
        ' Seconds are counted from this local reference. A start exactly one day after it gives
        ' 86400, written as 0, 1, 81, 128.
        Dim ltdDateTimeReference As New DateTime(2000, 1, 1)
        Dim lHolidayTime As UInt32 = 0
        Dim BKfullDataLock As Byte()

        For Each holidayRow In holidayTable.Rows
            BKfullDataLock = New Byte(16) {}

            BKfullDataLock(0) = Convert.ToByte(BKfullDataLock.Length - 1)
            BKfullDataLock(1) = Convert.ToByte(52)
            BKfullDataLock(2) = 2
            BKfullDataLock(3) = 0
            BKfullDataLock(4) = Convert.ToByte(record)
            BKfullDataLock(5) = Convert.ToByte(BKfullDataLock.Length - 8)

            dtmStartDate = Convert.ToDateTime(holidayRow("STARTDATE"))

            TimeSinceStartDate = dtmStartDate - ltdDateTimeReference
            ' Convert.ToUInt32 throws OverflowException for a date before the reference, since the
            ' difference in seconds is negative.
            lHolidayTime = Convert.ToUInt32(TimeSinceStartDate.TotalSeconds)
            BKfullDataLock(6) = Convert.ToByte(Math.Truncate(lHolidayTime / 16777216.0))
            BKfullDataLock(7) = Convert.ToByte(Math.Truncate(lHolidayTime / 65536.0) Mod 256.0)
            BKfullDataLock(8) = Convert.ToByte(Math.Truncate(lHolidayTime / 256.0) Mod 256.0)
            BKfullDataLock(9) = Convert.ToByte(lHolidayTime Mod 256)

            Dim dtmEndDate As DateTime = Convert.ToDateTime(holidayRow("ENDDATE"))
            TimeSinceStartDate = dtmEndDate - ltdDateTimeReference
            lHolidayTime = Convert.ToUInt32(TimeSinceStartDate.TotalSeconds)
            BKfullDataLock(10) = Convert.ToByte(Math.Truncate(lHolidayTime / 16777216.0))
            BKfullDataLock(11) = Convert.ToByte(Math.Truncate(lHolidayTime / 65536.0) Mod 256.0)
            BKfullDataLock(12) = Convert.ToByte(Math.Truncate(lHolidayTime / 256.0) Mod 256.0)
            BKfullDataLock(13) = Convert.ToByte(lHolidayTime Mod 256)

            BKfullDataLock(14) = 0
            BKfullDataLock(15) = 0
            BKfullDataLock(16) = CalcLRC(BKfullDataLock)

            LockProgramFileEncrypt(BKfullDataLock, FilePath)

            record += 1
        Next
        WriteCloseFile(FilePath)
    End Sub

    ''' <summary>
    ''' Writes the master user record (39 bytes, record 0): packed PIN, card data, a fixed flag set
    ''' and the additional flags. The PIN text needs at least eight digits; a shorter one makes
    ''' Substring throw.
    ''' </summary>
    Private Shared Sub WriteMasterUserFile(ByVal door As EPlexDoor, ByVal row As DataRow, ByVal FilePath As String)
        Dim tempString As String

        WriteOpenFile(EPlexLockFile.MasterUser, FilePath)
        Dim pin As String = CStr(row("USERPIN"))
        Dim bMasterRecord(38) As Byte
        bMasterRecord(0) = Convert.ToByte(bMasterRecord.Length - 1)
        bMasterRecord(1) = Convert.ToByte(52)
        bMasterRecord(2) = 2
        bMasterRecord(3) = 0
        bMasterRecord(4) = 0
        bMasterRecord(5) = Convert.ToByte(bMasterRecord.Length - 8)
        Dim digitByte As Byte
        For j As Integer = 6 To 9
            ' Two decimal digits per byte, high nibble first: PIN 12345678 gives 18, 52, 86 and
            ' 120.
            digitByte = Convert.ToByte(Convert.ToInt32(pin.Substring((2 * j) - 12, 1)))
            bMasterRecord(j) = digitByte
            bMasterRecord(j) = CByte(bMasterRecord(j) * 16)
            digitByte = Convert.ToByte(Convert.ToInt32(pin.Substring((2 * j) - 11, 1)))
            bMasterRecord(j) += digitByte
        Next

        tempString = String.Empty
        ' Only the 7900 uses card data here, and it requires it. For other models tempString stays
        ' empty and bytes 10 to 20 become 255.
        If door.LockModel = EPlexLocks.EPlex7900 Then
            If IsDBNull(row("CardDataSmart")) Then
                Throw New ValvivioEPlexProgramException(Utils.GetDataValidationResource("MasterCredentialRequired"))
            End If
            tempString = Convert.ToString(row("CardDataSmart"))
        End If
        ' An optional 0x prefix is removed and the hex text right-padded with zeros to 22 digits,
        ' i.e. 11 bytes. 0xAB12 becomes AB12 followed by 18 zeros, giving 171, 18 and nine zero
        ' bytes.
        If tempString.Length > 2 Then
            If tempString.Substring(0, 2).ToUpper.CompareTo("0X") = 0 Then
                tempString = tempString.Substring(2)
            End If
            While tempString.Length < 22
                tempString = tempString + "0"
            End While

        End If

        For j As Integer = 10 To 20
            If tempString.Length > 0 Then
                Dim testNumber As Integer = Convert.ToInt32(tempString.Substring((2 * j) - 20, 1), 16)
                Dim cardByte As Byte = Convert.ToByte(testNumber)
                cardByte = CByte(cardByte * 16)
                testNumber = Convert.ToInt32(tempString.Substring((2 * j) - 19, 1), 16)
                cardByte += Convert.ToByte(testNumber)
                bMasterRecord(j) = cardByte
            Else
                bMasterRecord(j) = 255
            End If
        Next

        ' User Flags
        Dim userflag As Integer = 0
        ' Without a card this fixed set gives &HFA01, written as 250 and 1; the card bit below
        ' makes it &HFB01.
        userflag = userflag Or UserFlagUserEnabled
        userflag = userflag Or UserFlagFirstEntryPassAuth
        userflag = userflag Or UserFlagDBOverride
        userflag = userflag Or UserFlagHolOverride
        userflag = userflag Or UserFlagAccessKeypadMenu
        ' Card type 15 adds the &H850 bit combination.
        Dim carTypeId As Integer = If(IsDBNull(row("CARDTYPEID")), 0, row("CARDTYPEID"))
        If carTypeId = 15 Then
            userflag = userflag Or UserTempCardInUse
        End If
        userflag = userflag Or UserFlagOpenLock

        ' The card bit is set only for card types 0 and 1 that also have card data.
        If carTypeId < 2 AndAlso tempString.Length > 0 Then
            userflag = userflag Or UserFlagHasProxCard
        End If

        userflag = userflag Or UserFlagMasterUser
        bMasterRecord(21) = Convert.ToByte(Math.Truncate(CType(userflag, Double) / 256.0))
        bMasterRecord(22) = Convert.ToByte(userflag Mod 256)
        Dim AddUserFlag As Byte = 0
        If Not IsDBNull(row("OVERRIDELOCKOUT")) AndAlso Convert.ToInt32(row("OVERRIDELOCKOUT")) <> 0 Then
            AddUserFlag = CByte(AddUserFlag Or AddUserFlagOverrideLockout)
        End If

        If door.LockModel = EPlexLocks.EPlex7900 Then
            AddUserFlag = CByte(AddUserFlag Or allowP3)
        End If

        bMasterRecord(23) = AddUserFlag
        '*****************Do not currently support PC server UI settings, timezone exception, allowp3 in db
        For I2 As Integer = 24 To 36
            bMasterRecord(I2) = CByte(&H0)  'corrects Bug952 2011-12-12
        Next
        bMasterRecord(37) = 0
        bMasterRecord(38) = CalcLRC(bMasterRecord)
        LockProgramFileEncrypt(bMasterRecord, FilePath)
        WriteCloseFile(FilePath)
    End Sub

    ''' <summary>
    ''' Writes the user list as an AVL file: a header, then a root record 0 pointing at the roots of
    ''' the card tree and the PIN tree. Then comes one 45-byte record per user with a PIN. Each
    ''' record holds the packed PIN, card bytes, flags, schedule mask and validity window. It also
    ''' holds the record numbers of its left and right children in both trees, so the lock can
    ''' search by either key.
    ''' </summary>
    Private Shared Sub WriteUserFile(ByVal door As EPlexDoor, ByVal userTable As DataTable, ByVal FilePath As String)

        WriteOpenFile(EPlexLockFile.UserList, FilePath)

        Dim header As New LockHeaderFile
        header.CircBufferFull = False
        header.FileID = EPlexLockFile.UserList
        header.FileOpen = False
        header.FileType = EPlexFileTypes.AVLFile

        ' The count covers every row of the table, master rows included.
        header.FirstEmptyRecord = userTable.Rows.Count

        ' The next pointer is 44909 (175, 109) for the 7900 and 7171 (28, 3) otherwise.
        If door.LockModel = EPlexLocks.EPlex7900 Then
            header.NextFilePtr = 44909
        Else
            header.NextFilePtr = 7171
        End If

        header.RecordSize = 38

        header.Version = 0
        header.WriteProtected = False

        WriteFileHeader(header, FilePath)

        Dim BKmasterRecord As Byte()

        Dim proxTree As New PPCLists.SortedList()
        Dim pinTree As New PPCLists.SortedList()
        Dim userHash As New Hashtable()
        Dim currentAvl As AVLData
        Dim childAvl As AVLData

        Dim proxRootIndex As Integer = -1
        Dim pinRootIndex As Integer = -1

        ' User record numbers start at 1, because record 0 is the root record.
        Dim IC1 As Integer = 1 'used to set record # for user file ID = 53h

        'populate the trees
        For Each row As DataRow In userTable.Select("USERTYPEID <> 5")
            Dim pin As String = Convert.ToString(row("USERPIN"))
            Dim idkey = row("USERPIN")
            If (pin.Length > 0) Then
                ' Add returns the resulting tree, so its result must be assigned back. Users
                ' without a PIN are in neither tree, but they still take a record number below,
                ' which leaves gaps in the numbering.
                pinTree = pinTree.Add(idkey, row("USERID"))
                ' Models 3600, 5600 and 7900 key the card tree on smart-card data, and models 3700
                ' and 5700 on prox data. Other models have no card tree.
                Select Case door.LockModel
                    Case EPlexLocks.EPlex3600, EPlexLocks.EPlex5600, EPlexLocks.EPlex7900
                        If Not IsDBNull(row("CardDataSmart")) Then
                            proxTree = proxTree.Add(row("CardDataSmart"), row("USERID"))
                        End If
                    Case EPlexLocks.EPlex3700, EPlexLocks.EPlex5700
                        If Not IsDBNull(row("CardDataProx")) Then
                            proxTree = proxTree.Add(row("CardDataProx"), row("USERID"))
                        End If

                End Select

            End If
            With currentAvl
                .Index = IC1
                .UserID = Convert.ToInt64(row("USERID"))
                .IsPINRoot = False
                .IsProxRoot = False
                .LeftPINChildUserID = -1
                .RightPINChildUserID = -1
                .LeftProxChildUserID = -1
                .RightProxChildUserID = -1
                .ProxBalance = 0
                .PINBalance = 0
            End With

            ' userHash maps USERID to that user's AVLData. Because AVLData is a structure, every
            ' change made below must be stored back into the table.
            userHash.Add(row("USERID"), currentAvl)
            IC1 += 1
        Next

        'traverse the PIN tree with an enumerator and modify hash values
        Dim Avle1 As New PPCLists.AvlEnumerator(pinTree.Root)
        Avle1.Reset()

        Dim tempLong As Object

        While Avle1.MoveNext()

            currentAvl = CType(userHash(Avle1.UserID), AVLData)

            currentAvl.IsPINRoot = Avle1.IsRoot
            ' pinRootIndex holds the root's USERID, not its record number; it is translated
            ' through userHash further down.
            If currentAvl.IsPINRoot Then pinRootIndex = CInt(Convert.ToInt64(Avle1.UserID))

            tempLong = Avle1.LeftChildValue
            If tempLong Is Nothing Then
                currentAvl.LeftPINChildUserID = -1
            Else
                currentAvl.LeftPINChildUserID = Convert.ToInt64(tempLong)
            End If

            tempLong = Avle1.RightChildValue
            If tempLong Is Nothing Then
                currentAvl.RightPINChildUserID = -1
            Else
                currentAvl.RightPINChildUserID = Convert.ToInt64(tempLong)
            End If

            currentAvl.PINBalance = Avle1.Balance

            userHash(Avle1.UserID) = currentAvl

        End While

        'traverse the prox tree with an enumerator and modify hash values
        Dim Avle2 As New PPCLists.AvlEnumerator(proxTree.Root)
        Avle2.Reset()
        While Avle2.MoveNext()

            currentAvl = CType(userHash(Avle2.UserID), AVLData)

            currentAvl.IsProxRoot = Avle2.IsRoot
            If currentAvl.IsProxRoot Then proxRootIndex = CInt(Convert.ToInt64(Avle2.UserID))

            tempLong = Avle2.LeftChildValue

            If tempLong Is Nothing Then
                currentAvl.LeftProxChildUserID = -1
            Else
                currentAvl.LeftProxChildUserID = Convert.ToInt64(tempLong)
            End If

            tempLong = Avle2.RightChildValue

            If tempLong Is Nothing Then
                currentAvl.RightProxChildUserID = -1
            Else
                currentAvl.RightProxChildUserID = Convert.ToInt64(tempLong)
            End If

            currentAvl.ProxBalance = Avle2.Balance

            userHash(Avle2.UserID) = currentAvl

        End While

        '**********Special Fleet Schedule Bytes For Both Pin and Prox Trees for now
        'build data for file for manager and user records 127-104-NNNN
        'NNNNN are the 5LSD of fleet record for user with multiple cards attached
        'build master records
        '(next set of bytes should be identical except for byte 2 to match older PPC system from PC and Locks)

        BKmasterRecord = New Byte(44) {}
        BKmasterRecord(0) = Convert.ToByte(BKmasterRecord.Length - 1)
        BKmasterRecord(1) = Convert.ToByte(52)
        BKmasterRecord(2) = 2
        BKmasterRecord(3) = 0
        BKmasterRecord(4) = 0
        BKmasterRecord(5) = Convert.ToByte(BKmasterRecord.Length - 8)

        For i As Integer = 6 To 33
            BKmasterRecord(i) = CByte(255)
        Next

        Dim proxRootIndexPosition As Integer = 65535
        ' A root USERID of 0 or less counts as no root, leaving 65535, written as 255 and 255.
        If proxRootIndex > 0 Then
            currentAvl = CType(userHash(proxRootIndex), AVLData)
            proxRootIndexPosition = Convert.ToUInt16(currentAvl.Index)
        End If

        ' Bytes 34 and 35 carry the card-tree root's record number and bytes 38 and 39 the
        ' PIN-tree root's. A root at record 3 gives 0 and 3.
        BKmasterRecord(34) = Convert.ToByte(Math.Truncate(proxRootIndexPosition / 256.0))
        BKmasterRecord(35) = Convert.ToByte(proxRootIndexPosition Mod 256)
        BKmasterRecord(36) = 255
        BKmasterRecord(37) = 255

        Dim pinRootIndexPosition As Integer = 65535
        If pinRootIndex > 0 Then
            currentAvl = CType(userHash(pinRootIndex), AVLData)
            pinRootIndexPosition = Convert.ToUInt16(currentAvl.Index)
        End If

        BKmasterRecord(38) = Convert.ToByte(Math.Truncate(CType(pinRootIndexPosition, Double) / 256.0))
        BKmasterRecord(39) = Convert.ToByte(pinRootIndexPosition Mod 256)
        For i As Integer = 40 To 42
            BKmasterRecord(i) = CByte(255)
        Next
        BKmasterRecord(43) = 0 '0000rrrr
        BKmasterRecord(44) = CalcLRC(BKmasterRecord)
        LockProgramFileEncrypt(BKmasterRecord, FilePath)
        '***********End Special Fleet Schedule Bytes******************************

        Dim currentPIN As String = String.Empty
        Dim tempUserID As Integer = -1
        Dim carDataSmart As String = String.Empty

        ' The same row order as the first pass, so each user finds the record number assigned to
        ' it there.
        For Each row As DataRow In userTable.Select("USERTYPEID <> 5")
            currentPIN = Convert.ToString(row("USERPIN"))
            If currentPIN.Length > 0 Then
                tempUserID = CInt(row("USERID"))
                currentAvl = CType(userHash(tempUserID), AVLData)
                IC1 = currentAvl.Index

                BKmasterRecord = New Byte(44) {}
                BKmasterRecord(0) = Convert.ToByte(BKmasterRecord.Length - 1)
                BKmasterRecord(1) = Convert.ToByte(52)
                BKmasterRecord(2) = 2
                ' Bytes 3 and 4 are the record number, high byte first.
                BKmasterRecord(3) = Convert.ToByte(Math.Truncate(CType(IC1, Double) / 256.0))
                BKmasterRecord(4) = Convert.ToByte(IC1 Mod 256)
                BKmasterRecord(5) = Convert.ToByte(BKmasterRecord.Length - 8)

                'PIN digits, two per byte
                Dim pinValue As Integer = Convert.ToInt32(currentPIN)
                ' The PIN is parsed as an integer, and its last eight digits are packed two per
                ' byte, so leading zeros are implied: PIN 1234 gives 0, 0, 18, 52. Text that is
                ' not a number, or exceeds Int32, throws here.
                Dim highDigit As Byte = Convert.ToByte((Math.Truncate(pinValue / 10000000.0) Mod 10.0) * 16.0)
                Dim lowDigit As Byte = Convert.ToByte(Math.Truncate(pinValue / 1000000.0) Mod 10.0)
                BKmasterRecord(6) = Convert.ToByte(highDigit + lowDigit)
                highDigit = Convert.ToByte((Math.Truncate(pinValue / 100000.0) Mod 10.0) * 16.0)
                lowDigit = Convert.ToByte(Math.Truncate(pinValue / 10000.0) Mod 10.0)
                BKmasterRecord(7) = Convert.ToByte(highDigit + lowDigit)
                highDigit = Convert.ToByte((Math.Truncate(pinValue / 1000.0) Mod 10.0) * 16.0)
                lowDigit = Convert.ToByte(Math.Truncate(pinValue / 100.0) Mod 10.0)
                BKmasterRecord(8) = Convert.ToByte(highDigit + lowDigit)
                highDigit = Convert.ToByte((Math.Truncate(pinValue / 10.0) Mod 10.0) * 16.0)
                lowDigit = Convert.ToByte(Math.Truncate(pinValue / 1.0) Mod 10.0)
                BKmasterRecord(9) = Convert.ToByte(highDigit + lowDigit)

                Select Case door.LockModel
                    Case EPlexLocks.EPlex3600, EPlexLocks.EPlex5600, EPlexLocks.EPlex7900
                        ' Convert.ToString of DBNull is empty, so a user without card data gets
                        ' 255 in bytes 10 to 20. For models not listed, carDataSmart is never
                        ' assigned and stays empty.
                        carDataSmart = Convert.ToString(row("CardDataSmart"))
                    Case EPlexLocks.EPlex3700, EPlexLocks.EPlex5700
                        carDataSmart = Convert.ToString(row("CardDataProx"))
                End Select
                If Not String.IsNullOrWhiteSpace(carDataSmart) Then
                    'removes the hexadecimal prefix
                    If carDataSmart.Substring(0, 2).ToUpper.CompareTo("0X") = 0 Then
                        carDataSmart = carDataSmart.Substring(2)
                    End If
                    While carDataSmart.Length < 22
                        carDataSmart = carDataSmart + "0"
                    End While
                End If

                For IC2 As Integer = 10 To 20
                    If Not String.IsNullOrWhiteSpace(carDataSmart) Then
                        Dim digitCode As Integer = Convert.ToInt32(carDataSmart.Substring((2 * IC2) - 20, 1), 16)
                        Dim digitByte As Byte = Convert.ToByte(digitCode)
                        digitByte = CType(digitByte * 16, Byte)
                        digitCode = Convert.ToInt32(carDataSmart.Substring((2 * IC2) - 19, 1), 16)
                        digitByte = CByte(digitByte + Convert.ToByte(digitCode))
                        BKmasterRecord(IC2) = digitByte
                    Else
                        BKmasterRecord(IC2) = 255
                    End If
                Next

                'UserFlag
                Dim userFlag As Integer = 0
                ' Example: a UserUser with a card and no overrides gets &H8000, &H200, &H100,
                ' &H80, &H40 and &H4 combined, which is &H83C4, written as 131 and 196.
                userFlag = userFlag Or UserFlagUserEnabled
                If Not IsDBNull(row("FIRSTAUTHORIZED")) AndAlso row("FIRSTAUTHORIZED") <> 0 Then
                    userFlag = userFlag Or UserFlagFirstEntryPassAuth
                End If
                If Not IsDBNull(row("OVERRIDEPRIVACY")) AndAlso row("OVERRIDEPRIVACY") <> 0 Then
                    userFlag = userFlag Or UserFlagDBOverride
                End If
                If Not IsDBNull(row("OVERRIDEHOLYDAY")) AndAlso row("OVERRIDEHOLYDAY") <> 0 Then
                    userFlag = userFlag Or UserFlagHolOverride
                End If

                If row("USERTYPEID") = EPLEXTools.UserTypes.ManagerUser OrElse row("USERTYPEID") = EPLEXTools.UserTypes.CareroomUser Then
                    userFlag = userFlag Or UserFlagAccessKeypadMenu
                End If

                ' Guests get the auto-expire bit here and again in the type switch below; ORing it
                ' twice changes nothing.
                If row("USERTYPEID") = EPLEXTools.UserTypes.GuestUser Then
                    userFlag = userFlag Or UserFlagAutoExpire
                End If

                userFlag = userFlag Or UserFlagOpenLock

                If carDataSmart.Length > 0 Then
                    userFlag = userFlag Or UserFlagHasProxCard
                End If

                If row("USERTYPEID") = EPLEXTools.UserTypes.UserUser Then
                    userFlag = userFlag Or UserFlagOp3RemoteComEnabled
                    userFlag = userFlag Or UserFlagOp3RemoteEmergencyEnabled
                End If

                Select Case CType(row("USERTYPEID"), EPLEXTools.UserTypes)
                    Case EPLEXTools.UserTypes.UserUser
                        userFlag = userFlag Or UserFlagAccessUser
                    Case EPLEXTools.UserTypes.GuestUser
                        userFlag = userFlag Or UserFlagGuestUser
                        userFlag = userFlag Or UserFlagAutoExpire
                    Case EPLEXTools.UserTypes.ManagerUser
                        userFlag = userFlag Or UserFlagManagerUser
                    Case EPLEXTools.UserTypes.CareroomUser
                        userFlag = userFlag Or UserFlagMUUser
                    Case EPLEXTools.UserTypes.ServiceUser
                        userFlag = userFlag Or UserFlagServiceUser
                End Select

                BKmasterRecord(21) = Convert.ToByte(Math.Truncate(CType(userFlag, Double) / 256.0))
                BKmasterRecord(22) = Convert.ToByte(userFlag Mod 256)

                Dim AddUserFlag As Byte = 0

                ' With the EnhancedLockdown licence, the lockout override comes from each row's
                ' setting. Without it, every manager gets the override and no other user does.
                If SoftwareRegistration.IsLicensedFor(LicenseType.EnhancedLockdown) = True Then
                    'override lockout flag is only set for EnhancedLockDown licences
                    If Not IsDBNull(row("OVERRIDELOCKOUT")) AndAlso row("OVERRIDELOCKOUT") <> 0 Then AddUserFlag = CByte(AddUserFlag Or AddUserFlagOverrideLockout)
                ElseIf row("USERTYPEID") = EPLEXTools.UserTypes.ManagerUser Then
                    'override lockout flag is set for Managers except for when Enhanced Lockdown licence is installed
                    AddUserFlag = CByte(AddUserFlag Or AddUserFlagOverrideLockout)
                End If

                ' Writing the "Allow P3" flag for users when writing data to the locks. This flag denotes whether a user should be able to trigger and reset
                ' P3 from any door they have access to. This flag only applies to locks with a "LockModel" of 7900
                If (door.LockModel = EPlexLocks.EPlex7900 AndAlso CBool(row("AllowP3"))) Then
                    AddUserFlag = CByte(AddUserFlag Or allowP3)
                End If

                BKmasterRecord(23) = AddUserFlag

                ' Managers, careroom and service users get only the always-access bit, &H8000,
                ' written as 128 and 0.
                If row("USERTYPEID") = EPLEXTools.UserTypes.ManagerUser OrElse row("USERTYPEID") = EPLEXTools.UserTypes.CareroomUser OrElse row("USERTYPEID") = EPLEXTools.UserTypes.ServiceUser Then
                    BKmasterRecord(24) = Convert.ToByte(Math.Truncate(SchSelectFlagAlways / 256.0))
                    BKmasterRecord(25) = Convert.ToByte(SchSelectFlagAlways Mod 256)
                Else
                    'other user types require setting the schedule bits
                    Dim schedule As String = Convert.ToString(row("SCHEDULELIST"))
                    If schedule.Length > 0 Then
                        ' SCHEDULELIST is a semicolon-separated list of ACCESSSCHEDULEIDs. Each ID
                        ' is mapped to its record number, and that record's bit is ORed in. IDs
                        ' that map to record 0 and to the roster give &H8001, written as 128 and
                        ' 1.
                        Dim scheduleList As List(Of String) = KIM.GEN.Tools.StringUtils.GetSubstrings(schedule, ";"c)
                        Dim schBitMask As UInt16 = 0

                        For Each i As String In scheduleList
                            Dim id As Long = Convert.ToInt64(i)
                            ' An ID missing from the map yields Nothing, which Convert.ToInt32
                            ' turns into 0, so it selects record 0's bit.
                            Dim valueOfFour As Integer = Convert.ToInt32(m_HT_AccessScheduleID(id))
                            Dim value As UInt16 = m_SchSelectFlags(valueOfFour)
                            schBitMask = CType(schBitMask Or value, UInt16)
                        Next

                        BKmasterRecord(24) = Convert.ToByte(Math.Truncate(schBitMask / 256.0))
                        BKmasterRecord(25) = Convert.ToByte(schBitMask Mod 256)
                    Else
                        BKmasterRecord(24) = 0
                        BKmasterRecord(25) = 0
                    End If
                End If

                If row("USERTYPEID") = EPLEXTools.UserTypes.ServiceUser Then
                    ' SERVICEUSEREXPIRY is in hours. -1 means no expiry: 127, 255, 255, 255 here
                    ' and 255 in all four end bytes. Otherwise the hours are converted to seconds,
                    ' so 24 hours is 86400, written as 0, 1, 81, 128.
                    Dim uiServiceUserExpiresInHours As Integer = Convert.ToInt32(row("SERVICEUSEREXPIRY"))
                    If uiServiceUserExpiresInHours = -1 Then
                        BKmasterRecord(26) = 127
                        BKmasterRecord(27) = 255
                        BKmasterRecord(28) = 255
                        BKmasterRecord(29) = 255
                    Else
                        uiServiceUserExpiresInHours = uiServiceUserExpiresInHours * 3600
                        BKmasterRecord(26) = Convert.ToByte(Math.Truncate(uiServiceUserExpiresInHours / 16777216.0))
                        BKmasterRecord(27) = Convert.ToByte(Math.Truncate(uiServiceUserExpiresInHours / 65536.0) Mod 256.0)
                        BKmasterRecord(28) = Convert.ToByte(Math.Truncate(uiServiceUserExpiresInHours / 256.0) Mod 256.0)
                        BKmasterRecord(29) = Convert.ToByte(uiServiceUserExpiresInHours Mod 256)
                    End If
                Else
                    ' Other users store their start as the value from
                    ' EPlexConvert.ToSecondsSinceY2K, four bytes high first.
                    Dim ValidFrom As UInt32 = CUInt(EPlexConvert.ToSecondsSinceY2K(Convert.ToDateTime(row("ValidFrom"))))
                    BKmasterRecord(26) = Convert.ToByte(Math.Truncate(ValidFrom / 16777216.0))
                    BKmasterRecord(27) = Convert.ToByte(Math.Truncate(ValidFrom / 65536.0) Mod 256.0)
                    BKmasterRecord(28) = Convert.ToByte(Math.Truncate(ValidFrom / 256.0) Mod 256.0)
                    BKmasterRecord(29) = Convert.ToByte(ValidFrom Mod 256)
                End If

                'End Validity Date/Time
                Dim bUserHasNoExpiryDate As Boolean = False
                If row("USERTYPEID") = EPLEXTools.UserTypes.ServiceUser AndAlso Convert.ToInt32(row("SERVICEUSEREXPIRY")) = -1 Then
                    bUserHasNoExpiryDate = True
                End If

                If bUserHasNoExpiryDate = True Then
                    BKmasterRecord(30) = 255
                    BKmasterRecord(31) = 255
                    BKmasterRecord(32) = 255
                    BKmasterRecord(33) = 255
                Else
                    ' The end is compared in UTC against the same reference, and an end at or
                    ' before it is written as 0.
                    Dim ltdValidTo As DateTime = Convert.ToDateTime(row("VALIDTO")).ToUniversalTime
                    Dim lValidTo As UInt32 = 0
                    Dim ltdDateTimeReference As DateTime = New DateTime(2000, 1, 1).ToUniversalTime
                    Dim TimeSinceReference As TimeSpan
                    If ltdValidTo > ltdDateTimeReference Then
                        TimeSinceReference = ltdValidTo - ltdDateTimeReference
                        lValidTo = Convert.ToUInt32(TimeSinceReference.TotalSeconds)
                    End If
                    BKmasterRecord(30) = Convert.ToByte(Math.Truncate(lValidTo / 16777216.0))
                    BKmasterRecord(31) = Convert.ToByte(Math.Truncate(lValidTo / 65536.0) Mod 256.0)
                    BKmasterRecord(32) = Convert.ToByte(Math.Truncate(lValidTo / 256.0) Mod 256.0)
                    BKmasterRecord(33) = Convert.ToByte(lValidTo Mod 256)
                End If

                ' Add the tree indexes.
                If currentAvl.LeftProxChildUserID >= 0 Then
                    ' Children are looked up by USERID and written as record numbers, high byte
                    ' first, with 255, 255 for no child. The order is card left, card right, PIN
                    ' left, PIN right.
                    childAvl = CType(userHash(CInt(currentAvl.LeftProxChildUserID)), AVLData)
                    BKmasterRecord(34) = Convert.ToByte(Math.Truncate(childAvl.Index / 256.0))
                    BKmasterRecord(35) = Convert.ToByte(childAvl.Index Mod 256)
                Else
                    BKmasterRecord(34) = 255
                    BKmasterRecord(35) = 255
                End If
                If currentAvl.RightProxChildUserID >= 0 Then
                    childAvl = CType(userHash(CInt(currentAvl.RightProxChildUserID)), AVLData)
                    BKmasterRecord(36) = Convert.ToByte(Math.Truncate(childAvl.Index / 256.0))
                    BKmasterRecord(37) = Convert.ToByte(childAvl.Index Mod 256)
                Else
                    BKmasterRecord(36) = 255
                    BKmasterRecord(37) = 255
                End If
                If currentAvl.LeftPINChildUserID >= 0 Then
                    childAvl = CType(userHash(CInt(currentAvl.LeftPINChildUserID)), AVLData)
                    BKmasterRecord(38) = Convert.ToByte(Math.Truncate(childAvl.Index / 256.0))
                    BKmasterRecord(39) = Convert.ToByte(childAvl.Index Mod 256)
                Else
                    BKmasterRecord(38) = 255
                    BKmasterRecord(39) = 255
                End If
                If currentAvl.RightPINChildUserID >= 0 Then
                    childAvl = CType(userHash(CInt(currentAvl.RightPINChildUserID)), AVLData)
                    BKmasterRecord(40) = Convert.ToByte(Math.Truncate(childAvl.Index / 256.0))
                    BKmasterRecord(41) = Convert.ToByte(childAvl.Index Mod 256)
                Else
                    BKmasterRecord(40) = 255
                    BKmasterRecord(41) = 255
                End If

                'set 4msb of byte 42 from the prox balance
                BKmasterRecord(42) = 0
                ' Byte 42 holds the card-tree balance in the high nibble (-1 as &HF, +1 as 1) and
                ' the PIN-tree balance in the low nibble. Balances -1 and +1 give &HF1 = 241; a
                ' balanced node gives 0.
                Select Case currentAvl.ProxBalance
                    Case -1
                        BKmasterRecord(42) = CByte(BKmasterRecord(42) Or 240)
                    Case 1
                        BKmasterRecord(42) = CByte(BKmasterRecord(42) Or 16)
                End Select

                'set 4lsb of byte 42 from the PIN balance
                Select Case currentAvl.PINBalance
                    Case -1
                        BKmasterRecord(42) = CByte(BKmasterRecord(42) Or 15)
                    Case 1
                        BKmasterRecord(42) = CByte(BKmasterRecord(42) Or 1)
                End Select

                'calc 8lrc byte (44)
                BKmasterRecord(44) = CalcLRC(BKmasterRecord)
                LockProgramFileEncrypt(BKmasterRecord, FilePath)
            End If
        Next
        WriteCloseFile(FilePath)
    End Sub

    Public Shared Sub WriteZACFile(ByVal site As Site)
        DAL.EPlexDoor.GetZACs(site)
    End Sub

#End Region

#Region "Core File Header Creation Functions"

    ''' <summary>
    ''' Writes the packet that opens a section: length byte 11, type 48, the eight-character section
    ''' name as character codes, a zero and the check byte. Twelve bytes need no padding before
    ''' encoding.
    ''' </summary>
    Private Shared Sub WriteOpenFile(ByVal FileType As EPlexLockFile, ByVal FilePath As String)

        Dim FileTypeString As String = ConvertLockFileToString(FileType)
        Dim OpenBuff As Byte() = New Byte(11) {}
        OpenBuff(0) = 11
        OpenBuff(1) = Convert.ToByte(48)
        ' Exactly eight characters are read, so the section name must be at least that long; every
        ' name listed in ConvertLockFileToString has eight.
        For i As Integer = 2 To 9
            OpenBuff(i) = Convert.ToByte(FileTypeString.Chars(i - 2))
        Next
        OpenBuff(10) = 0
        OpenBuff(11) = CalcLRC(OpenBuff)
        LockProgramFileEncrypt(OpenBuff, FilePath)

    End Sub

    ''' <summary>
    ''' Closes a section with the four bytes 3, 53, 0 and check byte 54 (3 xor 53 xor 0).
    ''' LockProgramFileEncrypt then extends them to eight bytes with 255.
    ''' </summary>
    Private Shared Sub WriteCloseFile(ByVal FilePath As String)

        Dim CloseBuff As Byte() = New Byte(3) {}
        CloseBuff(0) = 3
        CloseBuff(1) = Convert.ToByte(53)
        CloseBuff(2) = 0
        CloseBuff(3) = CalcLRC(CloseBuff)
        LockProgramFileEncrypt(CloseBuff, FilePath)

    End Sub

    ''' <summary>
    ''' Writes a section header after the open packet. Byte 3 is 15, bytes 4 to 11 are the section
    ''' name, and the remaining fields come from the LockHeaderFile. The 21 bytes are padded to 24
    ''' before encoding.
    ''' </summary>
    Private Shared Sub WriteFileHeader(ByVal HeaderFile As LockHeaderFile, ByVal FilePath As String)

        Dim FileTypeString As String = ConvertLockFileToString(HeaderFile.FileID)
        Dim HeaderBuff As Byte() = New Byte(20) {}
        HeaderBuff(0) = 20
        HeaderBuff(1) = Convert.ToByte(50)
        HeaderBuff(2) = 2
        HeaderBuff(3) = CByte(15)   'x__Atms_Error_Code on Lock (By Default 15 = NONE)
        For i As Integer = 4 To 11
            HeaderBuff(i) = Convert.ToByte(FileTypeString.Chars(i - 4))
        Next

        '13th byte includes file type and other info
        'bits 0001 file open, 0100 write protect file from updates
        '     0011 circular file, write pointer and read pointer locked together
        '     0010 file is circular, buffer has wrapped at least once
        HeaderBuff(12) = Convert.ToByte(HeaderFile.FileType * 16)

        ' FileOpen is bit 0, CircBufferFull bit 1 and WriteProtected bit 2. Every caller in this
        ' class leaves all three off.
        If HeaderFile.FileOpen Then HeaderBuff(12) = HeaderBuff(12) Or Convert.ToByte(1)
        If HeaderFile.CircBufferFull Then HeaderBuff(12) = HeaderBuff(12) Or Convert.ToByte(2)
        If HeaderFile.WriteProtected Then HeaderBuff(12) = HeaderBuff(12) Or Convert.ToByte(4)

        HeaderBuff(13) = Convert.ToByte(HeaderFile.RecordSize)
        ' 16-bit values are split high byte first: &HFFFF gives 255, 255 and 39 gives 0, 39.
        HeaderBuff(14) = Convert.ToByte(Math.Truncate(HeaderFile.FirstEmptyRecord / 256.0))
        HeaderBuff(15) = Convert.ToByte(HeaderFile.FirstEmptyRecord Mod 256)
        HeaderBuff(16) = Convert.ToByte(HeaderFile.Version)
        HeaderBuff(17) = Convert.ToByte(Math.Truncate(HeaderFile.NextFilePtr / 256.0))
        HeaderBuff(18) = Convert.ToByte(HeaderFile.NextFilePtr Mod 256)
        HeaderBuff(19) = 0  '0000rrrr
        HeaderBuff(20) = CalcLRC(HeaderBuff)
        LockProgramFileEncrypt(HeaderBuff, FilePath)

    End Sub

    ''' <summary>
    ''' XORs bytes 0 to buf(0)-1, where buf(0) holds the length minus one, leaving the last byte
    ''' free for the result. A buffer whose length does not match its first byte gives 0. Example:
    ''' 3, 53, 0 gives 3 xor 53 = 54.
    ''' </summary>
    Private Shared Function CalcLRC(ByVal buf As Byte()) As Byte
        Dim lrc As Byte = 0
        Dim temp As Byte = 0
        If buf.Length = (Convert.ToInt32(buf(0)) + 1) Then
            While temp < buf(0)
                lrc = lrc Xor buf(temp)
                temp = CByte(temp + 1)
            End While
        End If
        Return lrc
    End Function

    ''' <summary>
    ''' Maps a section to the eight-character name written into its open and header packets.
    ''' </summary>
    Private Shared Function ConvertLockFileToString(ByVal FileType As EPlexLockFile) As String
        Dim TypeValue As String
        Select Case FileType
            Case EPlexLockFile.Identity
                TypeValue = "IDENTITY"
            Case EPlexLockFile.Settings
                TypeValue = "SETTINGS"
            Case EPlexLockFile.Settings2
                TypeValue = "SETTING2"
            Case EPlexLockFile.Holidays
                TypeValue = "HOLIDAYS"
            Case EPlexLockFile.Schedules
                TypeValue = "SCHEDULE"
            Case EPlexLockFile.MasterUser
                TypeValue = "MASTRUSR"
            Case EPlexLockFile.UserList
                TypeValue = "USERLIST"
            Case EPlexLockFile.VoidFile
                TypeValue = "VOIDFILE"
            Case EPlexLockFile.AuditList
                TypeValue = "AUDITLST"
            Case EPlexLockFile.BootFile
                TypeValue = "BOOTFILE"
            Case Else
                TypeValue = "Unknown"
        End Select
        Return TypeValue
    End Function

#End Region

#Region "Data Encryption/Decryption Methods"

    ''' <summary>
    ''' Pads a packet with 255 to a multiple of 4 bytes and to at least 8 bytes. It then encodes the
    ''' packet with the shared key and appends it to the file as one line of uppercase hex without
    ''' separators. Sizes used here: 12 stays 12, 14 becomes 16, 17 becomes 20, 21 becomes 24, 33
    ''' becomes 36, 39 becomes 40 and 45 becomes 48.
    ''' </summary>
    Private Shared Sub LockProgramFileEncrypt(ByVal message As Byte(), ByVal FilePath As String)

        'The E-Plex Code requires packets that are a multiple of 4
        Dim originalSize As Integer = message.Length

        If (message.Length Mod 4) <> 0 Then
            ' Array.Resize gives the local variable a new, longer array holding the old bytes; the
            ' added positions are then set to 255.
            Array.Resize(Of Byte)(message, message.Length + (4 - (message.Length Mod 4)))
            For i As Integer = originalSize To message.Length - 1
                message(i) = 255
            Next
        End If

        ' A four-byte packet, the close packet, is doubled to eight bytes.
        If message.Length = 4 Then
            originalSize = message.Length
            Array.Resize(Of Byte)(message, message.Length + 4)
            For i As Integer = originalSize To message.Length - 1
                message(i) = 255
            Next
        End If

        xxTEA_Encode(message, message.Length, XKey)

        ' AppendText opens and closes the file for each packet, so sections accumulate in exactly
        ' the order they are written.
        Using firstStreamWriter As StreamWriter = File.AppendText(FilePath)
            firstStreamWriter.WriteLine(BitConverter.ToString(message).Replace("-", String.Empty)) 'Write the file.
        End Using

    End Sub

    ''' <summary>
    ''' Parses hex text two characters at a time: 0A1F gives 10 and 31. An odd length makes the last
    ''' Substring throw.
    ''' </summary>
    Public Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length).Where(Function(x) x Mod 2 = 0).[Select](Function(x) Convert.ToByte(hex.Substring(x, 2), 16)).ToArray()
    End Function

    ''' <summary>
    ''' Decodes the array in place with the shared key and returns True when the native decoder
    ''' returns 0.
    ''' </summary>
    Public Shared Function Decrypt(ByRef message As Byte()) As Boolean

        ' decrypt the message
        Dim result As Boolean
        Dim t As Long = xxTEA_Decode(message, message.Length, XKey)

        ' success
        If t = 0 Then
            result = True
        Else ' failure
            result = False
        End If

        Return result

    End Function

    ''' <summary>
    ''' Same padding and encoding as LockProgramFileEncrypt, but returns the encoded array instead
    ''' of writing it. A 5-byte message comes back as 8 bytes, the last three of which were 255
    ''' before encoding.
    ''' </summary>
    Public Shared Function Encrypt(ByVal message As Byte()) As Byte()

        'The E-Plex Code requires packets that are a multiple of 4
        Dim originalSize As Integer = message.Length

        If message.Length Mod 4 <> 0 Then
            Array.Resize(Of Byte)(message, message.Length + (4 - (message.Length Mod 4)))
            For i As Integer = originalSize To message.Length - 1
                message(i) = 255
            Next
        End If

        If message.Length = 4 Then
            originalSize = message.Length
            Array.Resize(Of Byte)(message, message.Length + 4)
            For i As Integer = originalSize To message.Length - 1
                message(i) = 255
            Next
        End If

        xxTEA_Encode(message, message.Length, XKey)

        Return message

    End Function

    Public Shared Sub ImportingAudits(ByVal FilePath As String)

        ' This is an unscientific way to get to the file content.  It is especially
        ' problematic if we don't control how we open/read the file.  This is particularly
        ' problematic as the file generated by other means does not have the same pattern
        ' it can have either 0d0a or 0a0d (even within its own body)
        ' Just wrote a kludge to follow the pattern.

        ' message assumed to look like this
        ' 1.00bytes for length
        ' 2.plain text 0d0a
        ' 3.plain text 0d0a
        ' 4.plain text if validated, system-to-lock crypto format
        ' 5.plain text 0d0a
        ' etc. until 4-digit hexadecimal number

        Dim FileBuffer As New List(Of String)()

        ' b always keeps one spare byte at its end. Each new byte is written at Length-2 after the
        ' array grows, so the collected data is b(0) to b(Length-2).
        Dim b As Byte() = New Byte(0) {}
        Dim cReturnCounter As Integer = 0
        Dim bPrevious As Byte = Nothing
        For Each bCurrent As Byte In IO.File.ReadAllBytes(FilePath)
            ' On CR LF, the first three lines always end. Later lines end only once at least 19
            ' bytes, data plus the CR, have been collected. Shorter CR LF pairs are kept because
            ' they can occur inside encoded event bytes.
            If bCurrent = 10 AndAlso bPrevious = 13 Then
                If cReturnCounter < 3 Then
                    ' Takes Length-2 bytes, dropping the CR and the spare byte. For data ABC plus
                    ' CR, b has 5 slots and 3 bytes are kept.
                    Dim tempByteList1 As Byte() = New Byte(b.Length - 3) {}
                    System.Array.Copy(b, tempByteList1, b.Length - 2)
                    FileBuffer.Add(System.Text.Encoding.[Default].GetString(tempByteList1))
                    b = New Byte(0) {}
                    cReturnCounter += 1
                ElseIf b.Length >= 20 Then
                    Dim tempByteList1 As Byte() = New Byte(b.Length - 3) {}
                    System.Array.Copy(b, tempByteList1, b.Length - 2)
                    FileBuffer.Add(System.Text.Encoding.[Default].GetString(tempByteList1))
                    b = New Byte(0) {}
                    cReturnCounter += 1
                Else
                    Array.Resize(b, b.Length + 1)
                    b(b.Length - 2) = bCurrent
                End If
            Else
                Array.Resize(b, b.Length + 1)
                b(b.Length - 2) = bCurrent
            End If

            bPrevious = bCurrent
        Next
        ' A trailing line without CR LF is kept only if it is long enough to be an event. Here
        ' Length-1 bytes are all data.
        If b.Length >= 20 Then
            Dim tempByteList1 As Byte() = New Byte(b.Length - 2) {}
            System.Array.Copy(b, tempByteList1, b.Length - 1)
            FileBuffer.Add(System.Text.Encoding.[Default].GetString(tempByteList1))
        End If

        Dim serialNumber As String = String.Empty
        Dim doorID As Integer = 0
        Dim model As EPlexLocks = EPlexLocks.EPlex7900

        If FileBuffer(0) IsNot Nothing Then
            serialNumber = FileBuffer(0)
        End If
        If FileBuffer(1) IsNot Nothing Then
            ' The model line must match one of the seven model numbers exactly; anything else
            ' throws.
            Select Case FileBuffer(1)
                Case "3200"
                    model = EPlexLocks.EPlex3200
                Case "3600"
                    model = EPlexLocks.EPlex3600
                Case "3700"
                    model = EPlexLocks.EPlex3700
                Case "5200"
                    model = EPlexLocks.EPlex5200
                Case "5600"
                    model = EPlexLocks.EPlex5600
                Case "5700"
                    model = EPlexLocks.EPlex5700
                Case "7900"
                    model = EPlexLocks.EPlex7900
                Case Else
                    Throw New Exception(Utils.GetResource("LockModelNotFound"))
            End Select
        End If

        ' The door line must start with four numeric characters; otherwise doorID stays 0 for the
        ' lookup below.
        If FileBuffer(2) IsNot Nothing AndAlso FileBuffer(2).Length >= 4 AndAlso IsNumeric(FileBuffer(2).Substring(0, 4)) Then
            doorID = CInt(FileBuffer(2).Substring(0, 4))
        End If

        Dim result As Guid = DAL.EPlexDoor.GetDoorID(doorID, model)

        'Make sure we found the corresponding door.
        If result = Guid.Empty Then Throw New ValvivioImportingAuditException(Utils.GetResource("AuditDoorNotFound"))

        'Actual events start from 3rd index
        If FileBuffer.Count > 3 Then
            'Create a string builder to construct the data to xml.
            Dim returnValue As String = Nothing
            Using stringWriter As New System.IO.StringWriter()
                Dim xmlBuilder As New System.Xml.XmlTextWriter(stringWriter)
                xmlBuilder.Formatting = System.Xml.Formatting.Indented

                'start the document root 
                xmlBuilder.WriteStartElement("DoorAuditInfoSet")

                ' Each event line is turned back into bytes with the same default encoding used to
                ' read it, decoded in place, and read as text again.
                For Each encryptedEvent As String In FileBuffer.Skip(3)
                    Try
                        Dim eventByte As Byte() = System.Text.Encoding.[Default].GetBytes(encryptedEvent)

                        If Not Decrypt(eventByte) Then

                            Throw New ValvivioImportingAuditException(Utils.GetResource("FailedToDecryptAuditFile"))

                        End If

                        Dim decryptedEvent As String = System.Text.Encoding.[Default].GetString(eventByte)
                        Dim byteValue As Byte
                        ' Decoded text layout: characters 0-1 are the user type in hex, 2-3 the
                        ' event code in hex, 4-11 the PIN in decimal, and 12 onward the event time
                        ' as hex seconds from the reference. An event whose codes or time do not
                        ' parse is skipped without error.
                        Dim dateTimeValue As Long = 0

                        'Convert this to pass away the ispin card check.
                        If Byte.TryParse(String.Format("{0:X}", decryptedEvent.Substring(0, 2)), Globalization.NumberStyles.HexNumber, Nothing, byteValue) AndAlso Byte.TryParse(String.Format("{0:X}", decryptedEvent.Substring(2, 2)), Globalization.NumberStyles.HexNumber, Nothing, byteValue) AndAlso Long.TryParse(decryptedEvent.Substring(12), Globalization.NumberStyles.HexNumber, Nothing, dateTimeValue) Then

                            'Write the event to the xml.
                            xmlBuilder.WriteStartElement("Table") 'start a node.

                            ' Example: 04 21 00001234 00000E10 gives user type UserUser, event 31,
                            ' PIN 1234 and a time one hour after the reference, written as
                            ' 01/01/2000 01:00:00 AM.
                            xmlBuilder.WriteStartAttribute("DoorID")
                            xmlBuilder.WriteString(result.ToString()) 'Write primary key value.
                            xmlBuilder.WriteStartAttribute("LOCKEVENTID")
                            'Decode the user type and event type from the next two bytes.
                            xmlBuilder.WriteString(CStr(GetAuditType(LockByteToUserType(Convert.ToByte(String.Format("{0:X}", decryptedEvent.Substring(0, 2)), 16)), Convert.ToByte(String.Format("{0:X}", decryptedEvent.Substring(2, 2)), 16))))
                            'Write pin user value.
                            xmlBuilder.WriteStartAttribute("PIN")
                            Dim pin As Long
                            ' A PIN field that is not a decimal number is recorded as -1.
                            If Not Long.TryParse(decryptedEvent.Substring(4, 8), pin) Then
                                xmlBuilder.WriteString(CStr(-1))
                            Else
                                xmlBuilder.WriteString(CStr(pin))
                            End If

                            'Convert the datetime and write it to xml.
                            xmlBuilder.WriteStartAttribute("EventDateTime")
                            Dim initialDateTime As New Date(2000, 1, 1)
                            Dim eventDateTime As Date = initialDateTime + New TimeSpan(dateTimeValue * 10000000L) 'multiplier is to convert to ticks
                            ' The time is written with the fixed MM/dd/yyyy hh:mm:ss tt pattern,
                            ' formatted with the current culture.
                            xmlBuilder.WriteString(eventDateTime.ToString("MM/dd/yyyy hh:mm:ss tt"))
                            xmlBuilder.WriteEndAttribute()

                            xmlBuilder.WriteEndElement()
                        End If

                    Catch ex As Exception
                        ErrorManagement.LogError($"{"Importing Audits Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                        Throw
                    End Try

                Next

                'end the root node
                xmlBuilder.WriteEndElement()

                'Send the xml to the database for processing.
                returnValue = stringWriter.ToString() 'Get the full xml string.
            End Using

            ' A failed open also marks the database as unreachable for the rest of the application
            ' before throwing.
            Using connection As DbConnection = DAL.Common.GetNewConnection()

                Try

                    connection.Open()

                Catch ex As Exception

                    ErrorManagement.LogError(ex.ToString)
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception("Error connecting to database.")

                End Try
                Using command As DbCommand = DAL.Common.GetNewCommand("spAddLockAuditEvents", connection, 0)

                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@NewLockAuditID", DbDataType.Int, 4, -1))

                    Dim message As DbParameter = DAL.Common.CreateParameterWithValue("@ERRORMESSAGE", DbDataType.NVarChar, -1, String.Empty)
                    message.Direction = ParameterDirection.Output
                    command.Parameters.Add(message)

                    ' Offsets are stripped from ISO-style timestamps before the XML is sent.
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LockAuditEventList", DbDataType.NVarChar, -1, ConvertWithoutDateTimeTZ(returnValue)))

                    command.ExecuteNonQuery()

                End Using
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Replaces every ISO-style timestamp that carries a +hh:mm or -hh:mm offset with the same
    ''' timestamp minus the offset, using getDateTimeWithoutTZ on each match.
    ''' </summary>
    Private Shared Function ConvertWithoutDateTimeTZ(ByVal xmlString As String) As String
        'This regex aims to find any datetimeoffset format in the xml and capture the value without the timezone offset info.
        Dim expression As String = "(?<DATE>\d{4}-\d{2}-\d{2})(?<TIME>T\d{2}:\d{2}:\d{2})((-|\+)|(.\d{7}(-|\+))|(.\d{6}(-|\+))|(.\d{5}(-|\+))|(.\d{4}(-|\+))|(.\d{3}(-|\+))|(.\d{2}(-|\+))|(.\d{1}(-|\+)))(?<HOUR>\d{2})(?<LAST>:\d{2})"
        Return Regex.Replace(xmlString, expression, New MatchEvaluator(AddressOf getDateTimeWithoutTZ))
    End Function

    ''' <summary>
    ''' A 25-character match of the form yyyy-MM-ddTHH:mm:ss+05:00 keeps its first 19 characters,
    ''' dropping the offset. A 33-character match with a seven-digit fraction keeps 23 characters,
    ''' i.e. three fraction digits.
    ''' </summary>
    Private Shared Function getDateTimeWithoutTZ(ByVal m As Match) As String
        'TZ info from datetimeoffset comes with the format +/-00:00. No need to check for and dash/plus.
        Dim match As String = m.Value
        Dim result As String = match

        If match.Length > 25 Then
            result = match.Substring(0, 23)
        ElseIf match.Length > 19 Then
            result = match.Substring(0, 19)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Maps the single-bit user type code of an audit event to a user type. Any other value becomes
    ''' enum value 6.
    ''' </summary>
    Private Shared Function LockByteToUserType(ByVal Value As Byte) As EPLEXTools.UserTypes

        Dim UserType As EPLEXTools.UserTypes

        Select Case Value
            Case &H0
                UserType = EPLEXTools.UserTypes.MasterUser
            Case &H1
                UserType = EPLEXTools.UserTypes.FleetUser  'hope that facilities user = fleet user
            Case &H2
                UserType = EPLEXTools.UserTypes.ManagerUser
            Case &H4
                UserType = EPLEXTools.UserTypes.UserUser
            Case &H8
                UserType = EPLEXTools.UserTypes.GuestUser
            Case &H10
                UserType = EPLEXTools.UserTypes.ServiceUser
            Case &H20
                UserType = EPLEXTools.UserTypes.CareroomUser
            Case &H40
                UserType = EPLEXTools.UserTypes.ZigbeeUser
            Case Else
                UserType = CType(&H6, EPLEXTools.UserTypes) 'User Type is unknown
        End Select

        Return UserType

    End Function

    ''' <summary>
    ''' Maps a user type and an event code to the audit type ID sent to the database. The master
    ''' user has its own table and every other known type shares a second one. An unknown code or
    ''' type gives 999.
    ''' </summary>
    Private Shared Function GetAuditType(ByVal UserType As EPLEXTools.UserTypes, ByVal EventType As Byte) As Integer

        Dim auditType As Integer

        Select Case UserType
            Case EPLEXTools.UserTypes.MasterUser
                Select Case EventType
                    Case &H0 : auditType = 0
                    Case &H1 : auditType = 1
                    Case &H2 : auditType = 2
                    Case &H3 : auditType = 3
                    Case &H4 : auditType = 4
                    Case &H5 : auditType = 5
                    Case &H6 : auditType = 6
                    Case &H7 : auditType = 7
                    Case &H8 : auditType = 8
                    Case &H9 : auditType = 9
                    Case &HA : auditType = 10
                    Case &HB : auditType = 11
                    Case &HC : auditType = 12
                    Case &HD : auditType = 13
                    Case &HE : auditType = 14
                    Case &HF : auditType = 15
                    Case &H10 : auditType = 16
                    Case &H11 : auditType = 17
                    Case &H12 : auditType = 18
                    Case &H13 : auditType = 19
                    Case &H14 : auditType = 20
                    Case &H15 : auditType = 21
                    Case &H16 : auditType = 22
                    Case &H17 : auditType = 23
                    Case &H18 : auditType = 24
                    Case &H19 : auditType = 70
                    Case &H1A : auditType = 71
                    Case &H1B : auditType = 72
                    Case &H1C : auditType = 111
                    Case &H1D : auditType = 112
                    Case &H1E : auditType = 113
                    Case &H1F : auditType = 114
                    Case &H20 : auditType = 115
                    Case &H21 : auditType = 116
                    Case &H22 : auditType = 117
                    Case &H23 : auditType = 118
                    Case &H24 : auditType = 120
                    Case &H25 : auditType = 121
                    Case &H26 : auditType = 122
                    Case &H27 : auditType = 125
                    Case &H28 : auditType = 126
                    Case &H29 : auditType = 127
                    Case Else : auditType = 999
                End Select
            Case EPLEXTools.UserTypes.ManagerUser, EPLEXTools.UserTypes.UserUser, EPLEXTools.UserTypes.GuestUser, EPLEXTools.UserTypes.ServiceUser, EPLEXTools.UserTypes.CareroomUser, EPLEXTools.UserTypes.FleetUser, EPLEXTools.UserTypes.ZigbeeUser
                Select Case EventType
                    Case &H0 : auditType = 25
                    Case &H1 : auditType = 26
                    Case &H2 : auditType = 27
                    Case &H3 : auditType = 28
                    Case &H4 : auditType = 29
                    Case &H5 : auditType = 73
                    Case &H6 : auditType = 74
                    Case &H7 : auditType = 75
                    Case &H8 : auditType = 76
                    Case &H9 : auditType = 77
                    Case &H20 : auditType = 30
                    Case &H21 : auditType = 31
                    Case &H22 : auditType = 32
                    Case &H23 : auditType = 33
                    Case &H24 : auditType = 34
                    Case &H25 : auditType = 35
                    Case &H26 : auditType = 36
                    Case &H40 : auditType = 37
                    Case &H41 : auditType = 38
                    Case &H42 : auditType = 39
                    Case &H43 : auditType = 40
                    Case &H44 : auditType = 41
                    Case &H45 : auditType = 42
                    Case &H46 : auditType = 43
                    Case &H47 : auditType = 44
                    Case &H48 : auditType = 45
                    Case &H49 : auditType = 46
                    Case &H4A : auditType = 47
                    Case &H4B : auditType = 48
                    Case &H4C : auditType = 49
                    Case &H4D : auditType = 50
                    Case &H4E : auditType = 51
                    Case &H4F : auditType = 52
                    Case &H50 : auditType = 53
                    Case &H51 : auditType = 54
                    Case &H52 : auditType = 55
                    Case &H53 : auditType = 56
                    Case &H54 : auditType = 57
                    Case &H55 : auditType = 58
                    Case &H56 : auditType = 78
                    Case &H57 : auditType = 79
                    Case &H60 : auditType = 59
                    Case &H61 : auditType = 60
                    Case &H62 : auditType = 61
                    Case &H63 : auditType = 62
                    Case &H64 : auditType = 63
                    Case &H70 : auditType = 64
                    Case &H71 : auditType = 65
                    Case &H72 : auditType = 66
                    Case &H73 : auditType = 67
                    Case &H74 : auditType = 68
                    Case &H75 : auditType = 80
                    Case &H76 : auditType = 81
                    Case &H80 : auditType = 69
                    Case &H90 : auditType = 82
                    Case &H91 : auditType = 83
                    Case &H92 : auditType = 84
                    Case &H93 : auditType = 85
                    Case &H94 : auditType = 86
                    Case &H95 : auditType = 87
                    Case &H96 : auditType = 88
                    Case &H97 : auditType = 89
                    Case &H98 : auditType = 90
                    Case &H99 : auditType = 91
                    Case &H9A : auditType = 92
                    Case &H9B : auditType = 93
                    Case &H9C : auditType = 94
                    Case &H9D : auditType = 95
                    Case &H9E : auditType = 96
                    Case &H9F : auditType = 97
                    Case &HA0 : auditType = 98
                    Case &HA1 : auditType = 99
                    Case &HA2 : auditType = 100
                    Case &HA3 : auditType = 101
                    Case &HA4 : auditType = 102
                    Case &HA5 : auditType = 103
                    Case &HA6 : auditType = 104
                    Case &HA7 : auditType = 105
                    Case &HA8 : auditType = 106
                    Case &HA9 : auditType = 107
                    Case Else : auditType = 999
                End Select
            Case Else
                auditType = 999  'bogus audit
        End Select

        Return auditType

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Holds the token stored per principal. Login replaces Token in place on a repeat login, so
    ''' the dictionary entry keeps the same object.
    ''' </summary>
    Private Class Session
        Public Property Token As EPLEXTools.CSessionAuthenticationInfo
        Public Sub New(ByVal token As EPLEXTools.CSessionAuthenticationInfo)
            Me.Token = token
        End Sub
    End Class

#Region "Gateway Discovery"

    ''' <summary>
    ''' Drives one USB gateway configuration: it finds the device, records its serial as MAC and
    ''' whether it is legacy, sends the configuration message and releases the port.
    ''' InitializeUSBConnection must run first, because SendGatewayConfig sends through the
    ''' CUSBInterface that it creates.
    ''' </summary>
    Private Class CGatewayRouterDiscoveryManager
        Private USBObj As CUSBInterface
        Public MAC As String = String.Empty
        Public IsLegacy As Boolean = True
        Private Const RSSIReportingMinutesVal As Integer = 10
        Private Const StatusReportingHoursVal As Integer = 1

        ''' <summary>
        ''' USB product IDs. InitializeUSBConnection tries the multi-segment device first, then the
        ''' legacy gateway.
        ''' </summary>
        Public Const Gateway_Product_ID As Integer = &HC000
        Public Const Multi_Segment_Product_ID As Integer = &HC002

        ''' <summary>
        ''' Builds a legacy or multi-segment configuration message from the gateway record and
        ''' queues it to the device. The branch follows targetGateway.IsLegacy, not the detected
        ''' device. Any exception, including a missing certificate, is logged and gives False. The
        ''' port is released in Finally either way.
        ''' </summary>
        Public Function SendGatewayConfig(ByVal targetGateway As Gateway) As Boolean
            Try

                Dim buf As Byte() = Nothing

                If targetGateway.IsLegacy Then

                    Dim GatewayTemplate As New M_XDHSP(eLegacyMessageClass.GatewayConfiguration)
                    Dim GatewayConfig As XDHSP_GatewayConfiguration = TryCast(GatewayTemplate.GetMessage(), XDHSP_GatewayConfiguration)

                    If GatewayConfig Is Nothing Then Return False

                    GatewayConfig.CfgGatewayID = CUShort(targetGateway.Number)
                    GatewayConfig.ClientTransactionID = 0
                    GatewayConfig.ClientTransactionStatus = eTransactionStatus.eRequestReceived

                    ' ConnectionType 0 keeps the legacy gateway off IP. Other values use IP, with
                    ' every address zero under DHCP.
                    If targetGateway.ConnectionType = 0 Then
                        GatewayConfig.CommModeIP = False
                        ' Addresses become a UInt32 whose most significant byte is the first
                        ' octet. The bytes are reversed and BitConverter reads them little-endian,
                        ' so a.b.c.d gives a*2^24 + b*2^16 + c*2^8 + d.
                        GatewayConfig.GatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                    Else
                        GatewayConfig.CommModeIP = True
                        If targetGateway.DHCP = True Then
                            GatewayConfig.GatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                            GatewayConfig.DefaultGatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                            GatewayConfig.SubnetMaskIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                        Else
                            GatewayConfig.GatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.IP).GetAddressBytes()), 0)
                            GatewayConfig.DefaultGatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.DefaultGateway).GetAddressBytes()), 0)
                            GatewayConfig.SubnetMaskIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.SubnetMask).GetAddressBytes()), 0)
                        End If
                    End If

                    'unknown how to set the DHSP.DetailEventID field above
                    GatewayConfig.DetailEventID = 0
                    GatewayConfig.DeviceID = 0
                    GatewayConfig.DeviceType = eDeviceTypes.eDeviceTypeGateway
                    GatewayConfig.GatewayID = CUShort(targetGateway.Number)
                    GatewayConfig.MessageTime = DateTime.Now
                    GatewayConfig.MessageTTL = 255
                    GatewayConfig.OperatorName = "OPERATOR"
                    GatewayConfig.Priority = 0
                    GatewayConfig.RSSIReportInterval = 2    ' 2 Minutes by default (hardcoded for now)
                    ' Only the first label of the server name is sent, at most 30 characters.
                    Dim ServerName As String = targetGateway.ServerName.Split("."c)(0)

                    ' A blank server IP is sent as 0. Text that does not parse as an address is
                    ' replaced by the address that Ping2.GetIPEndPoint fills in.
                    If String.IsNullOrWhiteSpace(targetGateway.ServerIP) Then
                        GatewayConfig.ServerIP = 0
                        GatewayConfig.ServerName = ServerName.Substring(0, Math.Min(ServerName.Length, 30))
                    Else

                        Dim temp As IPAddress = Nothing
                        If IPAddress.TryParse(targetGateway.ServerIP, temp) Then
                            GatewayConfig.ServerIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(temp.GetAddressBytes()), 0)
                            GatewayConfig.ServerName = ServerName.Substring(0, Math.Min(ServerName.Length, 30))
                        Else
                            Dim currentIP As System.Net.IPEndPoint = Nothing
                            KIM.GEN.Tools.Ping2.GetIPEndPoint(currentIP)
                            GatewayConfig.ServerIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(currentIP.Address.GetAddressBytes()), 0)
                            GatewayConfig.ServerName = ServerName.Substring(0, Math.Min(ServerName.Length, 30))
                        End If

                    End If

                    GatewayConfig.ServerPort = CType(targetGateway.ServerListeningPort, UInt32)
                    GatewayConfig.StatusReportInterval = 1
                    GatewayConfig.TransactionID = 0
                    GatewayConfig.TransactionStatus = 0
                    GatewayConfig.ZigbeeChannelMask = CType(targetGateway.Channels, UInt32)

                    Dim MacID As Byte() = New Byte(5) {}
                    ' The MAC text is read as six hex pairs at positions 0, 3, 6, 9, 12 and 15, so
                    ' any separator character works. Text shorter than 17 characters leaves six
                    ' zero bytes.
                    If Not String.IsNullOrWhiteSpace(targetGateway.MACAddress) AndAlso targetGateway.MACAddress.Length >= 17 Then
                        MacID(0) = Convert.ToByte(targetGateway.MACAddress.Substring(0, 2), 16)
                        MacID(1) = Convert.ToByte(targetGateway.MACAddress.Substring(3, 2), 16)
                        MacID(2) = Convert.ToByte(targetGateway.MACAddress.Substring(6, 2), 16)
                        MacID(3) = Convert.ToByte(targetGateway.MACAddress.Substring(9, 2), 16)
                        MacID(4) = Convert.ToByte(targetGateway.MACAddress.Substring(12, 2), 16)
                        MacID(5) = Convert.ToByte(targetGateway.MACAddress.Substring(15, 2), 16)
                    End If
                    GatewayConfig.GatewayUniqueID = MacID

                    buf = GatewayTemplate.Serialize(True) 'NOTE:: Serialize == false is for loading a message template from the database

                Else ' New Protocol

                    Dim GatewayTemplate As New M_uDHSP(eMultiSegmentMessageClass.GatewayConfig, eWirelessTechnology.Zigbee)
                    Dim GatewayConfig As uDHSP_GatewayConfiguration = TryCast(GatewayTemplate.GetMessage(), uDHSP_GatewayConfiguration)

                    If GatewayConfig Is Nothing Then Return False

                    GatewayConfig.GatewayID = CUShort(targetGateway.Number)
                    GatewayConfig.ClientTransactionID = 0
                    GatewayConfig.ClientTransactionStatus = eTransactionStatus.eRequestReceived

                    If targetGateway.DHCP = True Then
                        GatewayConfig.DeviceStaticIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                        GatewayConfig.DefaultGatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                        GatewayConfig.SubNetMask = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse("0.0.0.0").GetAddressBytes()), 0)
                    Else
                        GatewayConfig.DeviceStaticIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.IP).GetAddressBytes()), 0)
                        GatewayConfig.DefaultGatewayIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.DefaultGateway).GetAddressBytes()), 0)
                        GatewayConfig.SubNetMask = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.SubnetMask).GetAddressBytes()), 0)
                    End If

                    'unknown how to set the DHSP.DetailEventID field above
                    GatewayConfig.DetailEventID = 0
                    GatewayConfig.DeviceID = 0
                    GatewayConfig.DeviceType = eDeviceTypes.eDeviceTypeGateway
                    GatewayConfig.MessageTime = DateTime.Now
                    GatewayConfig.OperatorName = "OPERATOR"
                    GatewayConfig.Priority = 0
                    ' The extended PAN ID is sent as eight zero bytes, and the gateway mode is
                    ' fixed at 1.
                    GatewayConfig.ExtendedPANID = New Byte(7) {}
                    GatewayConfig.GatewayMode = 1
                    GatewayConfig.ServerPort = CType(targetGateway.ServerListeningPort, UInt32)
                    GatewayConfig.TransactionID = 0
                    GatewayConfig.ChannelMask = CType(targetGateway.Channels, UInt32)
                    ' The multi-segment message also carries the current Windows user's domain (up
                    ' to 60 characters), the DNS server address and the full server name (up to 50
                    ' characters). The DNS server must parse as an address, or IPAddress.Parse
                    ' throws.
                    GatewayConfig.LocalDomainName = System.Environment.UserDomainName.Substring(0, Math.Min(System.Environment.UserDomainName.Length, 60))
                    GatewayConfig.LocalDNSIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(IPAddress.Parse(targetGateway.DNSServer).GetAddressBytes()), 0)
                    GatewayConfig.ServerName = targetGateway.ServerName.Substring(0, Math.Min(targetGateway.ServerName.Length, 50))
                    GatewayConfig.StatusReportInterval = 1
                    GatewayConfig.LinkStatusInterval = CByte(RSSIReportingMinutesVal)

                    If String.IsNullOrWhiteSpace(targetGateway.ServerIP) Then
                        GatewayConfig.ServerStaticIP = 0
                    Else
                        Dim temp As IPAddress = Nothing
                        If IPAddress.TryParse(targetGateway.ServerIP, temp) Then
                            GatewayConfig.ServerStaticIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(temp.GetAddressBytes()), 0)
                        Else
                            Dim currentIP As System.Net.IPEndPoint = Nothing
                            KIM.GEN.Tools.Ping2.GetIPEndPoint(currentIP)
                            GatewayConfig.ServerStaticIP = BitConverter.ToUInt32(KIM.GEN.Tools.EndianConverter.ReverseBytes(currentIP.Address.GetAddressBytes()), 0)
                        End If
                    End If

                    Dim MacID As Byte() = New Byte(5) {}
                    If Not String.IsNullOrWhiteSpace(targetGateway.MACAddress) AndAlso targetGateway.MACAddress.Length >= 17 Then
                        MacID(0) = Convert.ToByte(targetGateway.MACAddress.Substring(0, 2), 16)
                        MacID(1) = Convert.ToByte(targetGateway.MACAddress.Substring(3, 2), 16)
                        MacID(2) = Convert.ToByte(targetGateway.MACAddress.Substring(6, 2), 16)
                        MacID(3) = Convert.ToByte(targetGateway.MACAddress.Substring(9, 2), 16)
                        MacID(4) = Convert.ToByte(targetGateway.MACAddress.Substring(12, 2), 16)
                        MacID(5) = Convert.ToByte(targetGateway.MACAddress.Substring(15, 2), 16)
                    End If
                    GatewayConfig.GatewayUniqueID = MacID

                    ' The CA certificate and a client certificate issued for the server IP are
                    ' both required. A missing one throws, which the Catch turns into False.
                    If ApplicationSettings.AppSettings.RootCertificate IsNot Nothing Then
                        GatewayConfig.CACert = DirectCast(ApplicationSettings.AppSettings.RootCertificate, X509Certificate2).Export(X509ContentType.Cert)
                    Else
                        Throw New IO.InvalidDataException("Database does not contain CA root certificate")
                    End If

                    Dim clientCertificate As X509Certificate2 = ApplicationSettings.AppSettings.CreateGatewayCertificate(targetGateway.ServerIP)

                    If ApplicationSettings.AppSettings.RootCertificate IsNot Nothing AndAlso clientCertificate IsNot Nothing Then
                        GatewayConfig.ClientCert = clientCertificate.Export(X509ContentType.Cert)
                        ' DirectCast requires a CNG ECDSA private key, which is exported as a
                        ' PKCS#8 blob.
                        GatewayConfig.ClientKey = DirectCast(clientCertificate.GetECDsaPrivateKey(), ECDsaCng).Key.Export(CngKeyBlobFormat.Pkcs8PrivateBlob)
                        'TLS Option TLS1.2
                        'It would normally end up communicating with the backup server
                        '*DANGER* Don't alter this option until all gateways are updated with a new option
                        GatewayConfig.TLSOption = 2
                    Else
                        Throw New IO.InvalidDataException($"Error Creating Gateway Certificate CN={targetGateway.ServerIP}")
                    End If

                    buf = GatewayTemplate.Serialize()

                End If

                ' SendMessageToGateway only queues the buffer and returns at once. The 17-second
                ' wait gives the queue pump time to deliver it before Finally stops routing. True
                ' therefore means queued, not confirmed by the device.
                If USBObj.SendMessageToGateway(buf) = True Then
                    System.Threading.Thread.Sleep(17000)
                Else
                    Return False
                End If

            Catch ex As Exception
                ErrorManagement.LogError($"{"Gateway Config Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                Return False
            Finally
                DisposeUSBPortForDevice()
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Opens the USB device, trying the multi-segment product ID first and then the legacy one,
        ''' and starts routing. A multi-segment device also needs the root certificate in the
        ''' database, and counts as detected once routing starts. A legacy device must answer an
        ''' identification request within 20 polls, 1.5 s apart. On failure the port is released and
        ''' the call waits 3 s before returning False.
        ''' </summary>
        Public Function InitializeUSBConnection() As Boolean
            Dim Detect As Boolean = False

            USBObj = New CUSBInterface

            ' MAC is filled ByRef with the device serial. If this check fails, the second
            ' InitializeConnection call disposes the port the first one opened.
            If USBObj.InitializeConnection(Multi_Segment_Product_ID, 7446, MAC) Then
                IsLegacy = False

#Region "Check for CA Root Certificate"

                If DAL.X509Certificate.GetRootCertificate Is Nothing Then

                    Throw New IO.InvalidDataException("Database does not contain CA root certificate")

                End If

#End Region

                Detect = USBObj.StartUSBHandshaking
            ElseIf USBObj.InitializeConnection(Gateway_Product_ID, 7446, MAC) Then
                IsLegacy = True
                If USBObj.StartUSBHandshaking Then
                    Dim i As Integer = 0
                    If USBObj.bGatewayRouterIdentified = False Then
                        USBObj.RequestRouterIdentification()
                        While USBObj.bGatewayRouterIdentified = False AndAlso i < 20
                            System.Threading.Thread.Sleep(1500)
                            i += 1
                        End While
                    End If
                    Detect = USBObj.bGatewayRouterIdentified
                End If
            End If

            If Detect = False Then
                ErrorManagement.LogInfo($"Gateway Not Identified")
                DisposeUSBPortForDevice()
                System.Threading.Thread.Sleep(3000)
            End If

            Return Detect
        End Function

        ''' <summary>
        ''' Requests identification, waits 1 s, and then lets IsDeviceIdentified poll 30 times at
        ''' 100 ms. On success the serial becomes MAC and the call waits 5 s more.
        ''' </summary>
        Private Function DetectHub(ByRef MACAddress As Byte()) As Boolean
            Try
                Me.USBObj.RequestRouterIdentification()
                Threading.Thread.Sleep(1000)
                If Me.USBObj.IsDeviceIdentified(MACAddress) = True Then
                    MAC = USBObj.sDeviceSN
                    System.Threading.Thread.Sleep(5000)
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ErrorManagement.LogError($"{"Door Group Command Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Repeated calls do nothing once USBObj is Nothing; both SendGatewayConfig and
        ''' ConfigureGateway call this.
        ''' </summary>
        Public Function DisposeUSBPortForDevice() As Boolean

            If Me.USBObj IsNot Nothing Then
                Me.USBObj.StopRouting()
                Me.USBObj = Nothing
            End If
            Return True
        End Function

    End Class

#End Region

#Region "CUSBInterface class for routing between Gateway Watcher and ePlex Server"
    <Serializable()>
    Partial Private Class CUSBInterface

#Region "Enums"
        ''' <summary>
        ''' Single-byte handshake codes. A send starts with ENQ and waits for ACK, and an ENQ from
        ''' the device starts a receive.
        ''' </summary>
        Private Enum eHandShake
            STX = &H0
            ENQ = &H5
            ACK = &H6
            NAK = &H15
            BUSY = &H11
        End Enum
#End Region

#Region "Variables"
        ''' <summary>
        ''' Set by ReceiveMessageFromUSBGateway when an identification message arrives, and cleared
        ''' by InitializeConnection.
        ''' </summary>
        Public bGatewayRouterIdentified As Boolean = False
        Public GatewayRouterIdentificationLegacy As XDHSP_GatewayRouterIdentification
        Public GatewayRouterIdentification As uDHSP_GatewayRouterIdentification

        Public bStopService As Boolean = False
        Public usb As UsbLibrary.UsbHidPort = Nothing

        Public bDeviceConnected As Boolean = False  'Flag to watch for device connection
        Public sDeviceSN As String = String.Empty

        Private ReceiveGatewayThreadID As System.Threading.Thread
        Private bStopReceiveGatewayThread As Boolean = False
        Private bReceiveGatewayThreadStopped As Boolean = False
        ''' <summary>
        ''' Lock objects. objUSBStreaming keeps the send path and the receive thread from using the
        ''' port at the same time; objSendUSBMessageSync serializes the two queue consumers.
        ''' </summary>
        Private objUSBStreaming As Object = "USBCommSync"
        Private objSendUSBMessageSync As Object = "SendUSBMessageSync"
        ''' <summary>
        ''' ReceivingFromGateway is reset while the receive thread holds the port, and
        ''' SendingToGateway while a send is under way, so each side waits for the other to finish.
        ''' StartRouting sets both.
        ''' </summary>
        Private ReceivingFromGateway As New System.Threading.ManualResetEvent(False)
        Private SendingToGateway As New System.Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Holds the last report the receive thread read. ReadUSB replaces this array reference
        ''' rather than filling it.
        ''' </summary>
        Private ReceiveBuffer(99999) As Byte
        Public bRoutingActive As Boolean = False
        ''' <summary>
        ''' The from-queue collects raw reports from the data event. The to-queue and the retry
        ''' queue hold outgoing messages, whose consumers call SendMessageToUSBGateway.
        ''' </summary>
        Public m_USBMessageFromGWYQueue As New KIM.GEN.Tools.CQueueManager
        Public m_USBMessageToGWYQueue As New KIM.GEN.Tools.CQueueManager
        Public m_USBMessageToGWYRetryQueue As New KIM.GEN.Tools.CQueueManager
        Private deviceNotifyHandle As IntPtr
        Private directoryHandle As IntPtr
        Public CurrentRoutingUSBSN As String = String.Empty
        Private m_GatewayID As Integer = 0

        ' Config Collision Delays
        Private ConfigCollisionMinDelay As Integer = 100 '100 ms
        ''' <summary>
        ''' A failed send is retried after a random delay between these bounds, at most MAXRETRYCNT
        ''' times per fresh message.
        ''' </summary>
        Private ConfigCollisionMaxDelay As Integer = 10000 '10 s
        Private iRetryCnt As Integer = 0
        Private MAXRETRYCNT As Integer = 10

        Private IsLegacy As Boolean = True
#End Region

        ''' <summary>
        ''' Waits about 3 s (30 checks, 100 ms apart) for an identification. It returns the gateway
        ''' unique ID from whichever message kind matches IsLegacy.
        ''' </summary>
        Public Function IsDeviceIdentified(ByRef MACAddress As Byte()) As Boolean
            Dim iLoopCnt As Integer = 0
            Do While iLoopCnt <= 29
                System.Threading.Thread.Sleep(100)
                If bGatewayRouterIdentified = True Then
                    If IsLegacy Then
                        MACAddress = GatewayRouterIdentificationLegacy.GatewayUniqueID
                    Else
                        MACAddress = GatewayRouterIdentification.GatewayUniqueID
                    End If
                    Return True
                End If
                iLoopCnt += 1
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Releases any native handles held and zeroes them; errors are ignored.
        ''' </summary>
        Private Sub UnregisterHandles()
            Try
                'unregister all resources
                If Me.directoryHandle <> IntPtr.Zero Then
                    Win32.CloseHandle(Me.directoryHandle)
                    Me.directoryHandle = IntPtr.Zero
                End If
                If Me.deviceNotifyHandle <> IntPtr.Zero Then
                    Win32.UnregisterDeviceNotification(Me.deviceNotifyHandle)
                    Me.deviceNotifyHandle = IntPtr.Zero
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the HID port with one for the given product and vendor IDs, resets
        ''' identification and the retry count, and checks for the device. Returns True when a
        ''' serial number was found; the serial is also passed back in MAC.
        ''' </summary>
        Public Function InitializeConnection(ByVal ProductID As Integer, ByVal VendorID As Integer, Optional ByRef MAC As String = "") As Boolean

            Try
                iRetryCnt = 0
                ' Removing the old handler before disposal keeps a single handler attached across
                ' repeated calls.
                If usb IsNot Nothing Then
                    RemoveHandler usb.OnDataRecieved, AddressOf usb_OnDataRecieved
                    usb.Dispose()
                End If
                usb = New UsbLibrary.UsbHidPort()
                bGatewayRouterIdentified = False
                Dim sSN As String = String.Empty

                usb.ProductId = ProductID
                usb.VendorId = VendorID
                AddHandler usb.OnDataRecieved, AddressOf usb_OnDataRecieved

                usb.CheckDevicePresent(Me.bDeviceConnected, sSN)

                ' Only a found device with the multi-segment product ID switches to the newer
                ' protocol. IsLegacy is never set back to True here.
                If Not String.IsNullOrWhiteSpace(sSN) AndAlso ProductID = &HC002 Then
                    IsLegacy = False
                End If

                MAC = sSN

                Return (sSN <> String.Empty)
            Catch ex As Exception
                ErrorManagement.LogError($"{"Configure Gateway Error"}{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Starts routing messages with the USB device that was found.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function StartUSBHandshaking() As Boolean

            ' Starts routing for the port's device and marks it connected. It returns True
            ' whenever a port exists, without reporting whether routing started.
            If usb Is Nothing Then Return False

            Call Me.StartRouting(usb.SpecifiedDevice.sSerialNumber)

            Me.sDeviceSN = usb.SpecifiedDevice.sSerialNumber
            Me.bDeviceConnected = True

            Return True

        End Function

        ''' <summary>
        ''' Enqueueing message received from device
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="args"></param>
        ''' <remarks></remarks>
        Private Sub usb_OnDataRecieved(ByVal sender As Object, ByVal args As UsbLibrary.DataRecievedEventArgs)

            m_USBMessageFromGWYQueue.EnqueueMessage(args.data)

        End Sub

        ''' <summary>
        ''' Sends message to the USB gateway --> This is the place when messages are transmitted to device.
        ''' </summary>
        ''' <param name="anObj"></param>
        ''' <remarks></remarks>
        Private Function SendMessageToUSBGateway(ByVal anObj As Object, ByVal bRetryPostponedMessage As Boolean) As Boolean

            ' The exchange: send ENQ and expect a report whose byte 1 is ACK within 100 ms; send
            ' the message; then expect F0 FE 30 00 in bytes 1 to 4 within 2 s. Byte 0 of every
            ' report is its ID, hence the checks start at index 1.
            Dim SendBuffer As Byte() = DirectCast(anObj, Byte())

            Try
                Dim bCollision As Boolean = False
                ' WaitOne without a timeout blocks until the receive thread has released the port.
                If ReceivingFromGateway.WaitOne = True Then
                    SyncLock objUSBStreaming

                        SendingToGateway.Reset()
                        Dim tempbyte(0) As Byte
                        tempbyte(0) = CByte(eHandShake.ENQ)
                        If Me.SendUSB(tempbyte) = 1 Then
                            Me.ReadUSB(tempbyte, 100)
                            If tempbyte.Length >= 2 Then
                                If tempbyte(1) = eHandShake.ACK Then
                                    If Me.SendUSB(SendBuffer) = SendBuffer.Length Then
                                        Dim ReceiveBuffer(3) As Byte
                                        Me.ReadUSB(ReceiveBuffer, 2000)

                                        'confirmation ACK message
                                        If ReceiveBuffer(1) = &HF0 AndAlso ReceiveBuffer(2) = &HFE AndAlso ReceiveBuffer(3) = &H30 AndAlso ReceiveBuffer(4) = &H0 Then
                                            ' Only a confirmed send resumes the main queue with
                                            ' True and returns True.
                                            m_USBMessageToGWYQueue.ResumeQueue(True)
                                            Me.SendingToGateway.Set()
                                            Return True
                                        Else  ' the message was not sent entirely
                                            bCollision = True
                                        End If
                                    Else   ' the message was not sent entirely
                                        bCollision = True
                                    End If
                                Else
                                    bCollision = True
                                End If
                            Else
                                bCollision = True
                            End If
                        Else    ' ENQ was not sent probably The USB device has been removed from the system or is otherwise inactive.
                            bCollision = True
                        End If

                    End SyncLock
                Else ' issue with reading from gateway
                    bCollision = True
                End If

                SendingToGateway.Set()
                ' A failed send is retried only once the router has been identified. It goes to
                ' the retry queue while iRetryCnt is below MAXRETRYCNT; otherwise the main queue
                ' is resumed and the message is dropped.
                If bCollision AndAlso bGatewayRouterIdentified Then  ' postponing the message
                    If iRetryCnt < MAXRETRYCNT Then
                        m_USBMessageToGWYRetryQueue.EnqueueMessage(SendBuffer)
                        m_USBMessageToGWYQueue.ResumeQueue(False)   ' mark the main queue so the consumer can proceed even without a message in the queue
                    Else
                        m_USBMessageToGWYQueue.ResumeQueue(True)
                    End If
                End If
            Catch ex As Exception
                m_USBMessageToGWYQueue.ResumeQueue(True)
                SendingToGateway.Set()

            End Try

            Return False
        End Function

        ''' <summary>
        ''' Retries one postponed message after a random wait of 100 to 9999 ms; Random.Next
        ''' excludes its upper bound. The count incremented here is reset by the next fresh message.
        ''' </summary>
        Private Sub ConsumerOfToGatewayMessageRetry(ByVal anObj As Object)
            Try
                ' add delay
                iRetryCnt += 1

                Dim seed As Integer = System.DateTime.Now.Millisecond
                Threading.Thread.Sleep(New Random(seed).Next(ConfigCollisionMinDelay, ConfigCollisionMaxDelay))

                Threading.Monitor.Enter(objSendUSBMessageSync)
                SendMessageToUSBGateway(CType(anObj, Byte()), True)
                Threading.Monitor.Exit(objSendUSBMessageSync)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Consumer of the messages queued for the gateway
        ''' </summary>
        ''' <param name="anObj">message to send</param>
        Private Sub ConsumerOfToGatewayMessage(ByVal anObj As Object)
            Try
                ' Resetting here gives each new message its own budget of MAXRETRYCNT retries.
                iRetryCnt = 0 ' reset the retry counter
                Threading.Monitor.Enter(objSendUSBMessageSync)
                SendMessageToUSBGateway(anObj, False)
                Threading.Monitor.Exit(objSendUSBMessageSync)

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Queues a status request that makes the gateway identify itself. sDeviceSN is read as 12
        ''' hex digits without separators for the unique ID; otherwise six zero bytes are sent. The
        ''' legacy request asks for channel, extended PAN ID and report interval, and the newer one
        ''' sends a status-request command.
        ''' </summary>
        Public Function RequestRouterIdentification() As Boolean

            Try

                Dim buf As Byte() = Nothing

                Dim macAddress As Byte() = New Byte(5) {}

                If Not String.IsNullOrWhiteSpace(sDeviceSN) AndAlso sDeviceSN.Length >= 12 Then
                    macAddress(0) = Convert.ToByte(sDeviceSN.Substring(0, 2), 16)
                    macAddress(1) = Convert.ToByte(sDeviceSN.Substring(2, 2), 16)
                    macAddress(2) = Convert.ToByte(sDeviceSN.Substring(4, 2), 16)
                    macAddress(3) = Convert.ToByte(sDeviceSN.Substring(6, 2), 16)
                    macAddress(4) = Convert.ToByte(sDeviceSN.Substring(8, 2), 16)
                    macAddress(5) = Convert.ToByte(sDeviceSN.Substring(10, 2), 16)
                End If

                If IsLegacy Then

                    Dim HandShaking As New M_XDHSP(eLegacyMessageClass.StatusRequest)

                    Dim StatusRequestMessage As XDHSP_StatusRequest = DirectCast(HandShaking.GetMessage(), XDHSP_StatusRequest)

                    StatusRequestMessage.ClientTransactionID = 0
                    StatusRequestMessage.ClientTransactionStatus = eTransactionStatus.eImmediateResponse
                    StatusRequestMessage.DetailEventID = 0
                    StatusRequestMessage.DeviceID = 0
                    StatusRequestMessage.DeviceType = eDeviceTypes.eDeviceTypeGateway
                    StatusRequestMessage.GatewayID = CUShort(m_GatewayID)
                    StatusRequestMessage.GatewayUniqueID = macAddress
                    StatusRequestMessage.MessageTime = DateTime.Now
                    StatusRequestMessage.MessageTTL = 255
                    StatusRequestMessage.OperatorName = "Discover"
                    StatusRequestMessage.Priority = 0
                    StatusRequestMessage.TransactionID = 0
                    StatusRequestMessage.TransactionStatus = eTransactionStatus.eImmediateResponse

                    StatusRequestMessage.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.R_PARAM_ZIGBEE_CHANNEL Or XDHSP_StatusRequest.eStatusRequestAttributes.R_PARAM_EXTENDED_PAN_ID Or XDHSP_StatusRequest.eStatusRequestAttributes.R_PARAM_STS_REPORT_INTERVAL
                    buf = HandShaking.Serialize(True) 'NOTE:: Serialize == false is for loading a message template from the database

                Else ' New Protocol

                    Dim HandShaking As New M_uDHSP(eMultiSegmentMessageClass.GatewayControl, eWirelessTechnology.Zigbee)

                    Dim StatusRequestMessage As uDHSP_GatewayControl = DirectCast(HandShaking.GetMessage(), uDHSP_GatewayControl)

                    StatusRequestMessage.ClientTransactionID = 0
                    StatusRequestMessage.ClientTransactionStatus = eTransactionStatus.eImmediateResponse
                    StatusRequestMessage.DetailEventID = 0
                    StatusRequestMessage.DeviceID = 0
                    StatusRequestMessage.DeviceType = eDeviceTypes.eDeviceTypeGateway
                    StatusRequestMessage.GatewayID = CUShort(m_GatewayID)
                    StatusRequestMessage.GatewayUniqueID = macAddress
                    StatusRequestMessage.MessageTime = DateTime.Now
                    StatusRequestMessage.MessageExpiry = 255
                    StatusRequestMessage.OperatorName = "Discover"
                    StatusRequestMessage.Priority = 0
                    StatusRequestMessage.TransactionID = 0
                    StatusRequestMessage.TransactionStatus = eTransactionStatus.eImmediateResponse

                    StatusRequestMessage.SelectedCommand = uDHSP_GatewayControl.eCommandTypeMasks.GS_COMMAND_MASK_REQ_STS
                    buf = HandShaking.Serialize()

                End If

                Return SendMessageToGateway(buf)

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Stops any current routing, starts the receive thread and opens both events. It then
        ''' starts pumping the retry and main outgoing queues with their consumers.
        ''' </summary>
        Private Sub StartRouting(ByVal sSN As String)

            Try

                StopRouting()

                If Me.bRoutingActive = False Then

                    ' Start the thread that will be receiving messages from the gateway
                    StartReceiveGatewayThread()

                    ' Both events start signaled, so neither the first send nor the first read
                    ' waits for the other.
                    Me.ReceivingFromGateway.Set()
                    Me.SendingToGateway.Set()
                    ' Mark that routing is now active
                    Me.bRoutingActive = True
                    Me.CurrentRoutingUSBSN = sSN

                    Me.m_USBMessageToGWYRetryQueue.QueueName = "m_USBMessageToGWYRetryQueue"
                    Me.m_USBMessageToGWYRetryQueue.ConsumerCallback = AddressOf ConsumerOfToGatewayMessageRetry
                    Me.m_USBMessageToGWYRetryQueue.PumpMessages(True, 500)

                    Me.m_USBMessageToGWYQueue.QueueName = "m_USBMessageToGWYQueue"
                    Me.m_USBMessageToGWYQueue.ConsumerCallback = AddressOf ConsumerOfToGatewayMessage
                    Me.m_USBMessageToGWYQueue.PumpMessages(True, 500)

                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Tears down in order: queue consumers and pumps, then the receive thread (waiting until
        ''' it exits), then native handles and the HID port. Last, it clears the state so
        ''' StartRouting can run again.
        ''' </summary>
        Public Sub StopRouting()

            Try
                If Me.bRoutingActive = True Then

                    Me.m_USBMessageToGWYRetryQueue.ConsumerCallback = Nothing
                    Me.m_USBMessageToGWYRetryQueue.PumpMessages(False)
                    Me.m_USBMessageToGWYRetryQueue.Dispose()

                    Me.m_USBMessageToGWYQueue.ConsumerCallback = Nothing
                    Me.m_USBMessageToGWYQueue.PumpMessages(False)
                    Me.m_USBMessageToGWYQueue.Dispose()

                    Me.m_USBMessageFromGWYQueue.ConsumerCallback = Nothing
                    Me.m_USBMessageFromGWYQueue.PumpMessages(False)
                    Me.m_USBMessageFromGWYQueue.Dispose()

                    ' close the ReceiveGatewayThread
                    StopReceiveGatewayThread()

                    UnregisterHandles()

                    usb.UnregisterHandle()
                    usb.Dispose()
                    System.GC.Collect()
                    CurrentRoutingUSBSN = String.Empty

                    ' Marked that routing is no longer active
                    bRoutingActive = False

                    bDeviceConnected = False
                    sDeviceSN = String.Empty

                End If
            Catch ex As Exception

            End Try
        End Sub

#Region "Device Messaging Code"

        ''' <summary>
        ''' Starts the background reader; the reader clears its own stopped flag once it is running.
        ''' </summary>
        Private Sub StartReceiveGatewayThread()
            Try

                Me.bStopReceiveGatewayThread = False
                Me.ReceiveGatewayThreadID = New System.Threading.Thread(AddressOf Me.ReceiveGatewayThread)
                Me.ReceiveGatewayThreadID.Start()
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Blocks, checking every millisecond, until the reader sets its stopped flag; there is no
        ''' time limit.
        ''' </summary>
        Private Sub StopReceiveGatewayThread()
            Try
                Me.bStopReceiveGatewayThread = True
                Do
                    System.Threading.Thread.Sleep(1)
                Loop Until Me.bReceiveGatewayThreadStopped
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Background reader. After a 1 s start delay, it repeatedly takes the port whenever no
        ''' send is under way and reads one report. A report whose byte 1 is ENQ starts the receive
        ''' of a message.
        ''' </summary>
        Private Sub ReceiveGatewayThread()
            Try
                Me.bReceiveGatewayThreadStopped = False

                System.Threading.Thread.Sleep(1000)

                Do
                    If SendingToGateway.WaitOne(10) = True Then
                        SyncLock objUSBStreaming
                            ' While this event is reset, SendMessageToUSBGateway waits before
                            ' starting its ENQ.
                            Me.ReceivingFromGateway.Reset()

                            Try
                                ' A 10 ms limit still gives one check of the queue, because
                                ' ReadUSB always tries at least once and sleeps 100 ms after an
                                ' empty check.
                                Me.ReadUSB(ReceiveBuffer, 10)
                                If Me.ReceiveBuffer(1) = eHandShake.ENQ Then
                                    Me.ReceiveMessageFromUSBGateway()
                                End If
                            Catch ex As Exception
                            End Try
                            Me.ReceivingFromGateway.Set()
                        End SyncLock
                    End If
                Loop Until Me.bStopReceiveGatewayThread = True

                Me.bReceiveGatewayThreadStopped = True

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Only enqueues; the main queue's consumer performs the actual send. Returns False only if
        ''' enqueuing throws.
        ''' </summary>
        Public Function SendMessageToGateway(ByVal SendData As Byte()) As Boolean

            Try
                Me.m_USBMessageToGWYQueue.EnqueueMessage(SendData)
                Return True
            Catch
                Return False

            End Try

        End Function

        ''' <summary>
        ''' Sends a buffer to the USB device in 32 byte packets
        ''' </summary>
        ''' <param name="SendBuffer"></param>
        ''' <returns></returns>
        Private Function SendUSB(ByVal SendBuffer As Byte()) As Integer

            ' Splits the buffer into 32-byte pieces, each copied to offset 1 of a zeroed 34-byte
            ' report, so a 45-byte message goes as 32 bytes and then 13. It waits 1 s after the
            ' last report and returns the full length, even when no device is present. Any
            ' exception gives 0.
            Try

                Dim iTempSDIALBufferIndex As Integer = 0

                Dim iPacketSizeRemaining As Integer = SendBuffer.Length

                Do While iPacketSizeRemaining <> 0
                    Dim TempSDIAL_USBBuffer(33) As Byte
                    System.Array.Clear(TempSDIAL_USBBuffer, 0, TempSDIAL_USBBuffer.Length)
                    If iPacketSizeRemaining > 32 Then
                        System.Array.Copy(SendBuffer, iTempSDIALBufferIndex, TempSDIAL_USBBuffer, 1, 32)
                        iPacketSizeRemaining = iPacketSizeRemaining - 32
                        iTempSDIALBufferIndex = iTempSDIALBufferIndex + 32
                    Else
                        System.Array.Copy(SendBuffer, iTempSDIALBufferIndex, TempSDIAL_USBBuffer, 1, iPacketSizeRemaining)
                        iTempSDIALBufferIndex = iTempSDIALBufferIndex + iPacketSizeRemaining
                        iPacketSizeRemaining = 0
                    End If

                    If usb.SpecifiedDevice IsNot Nothing Then
                        usb.SpecifiedDevice.SendData(TempSDIAL_USBBuffer)
                    End If

                    iPacketSizeRemaining = SendBuffer.Length - iTempSDIALBufferIndex
                Loop

                System.Threading.Thread.Sleep(1000)
                Return SendBuffer.Length
            Catch ex As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Takes the next report from the from-queue, checking every 100 ms up to iReadMs/100
        ''' times, and always at least once: 500 ms gives five checks, 2000 ms twenty. On success
        ''' the caller's array is replaced by the report and its length is returned. Otherwise the
        ''' array is left as it was and 0 is returned.
        ''' </summary>
        Private Function ReadUSB(ByRef ReceiveBuffer As Byte(), ByVal iReadMs As Integer) As Integer

            Try

                Dim iCurrentTry As Integer = 0
                Do
                    If m_USBMessageFromGWYQueue.GetQueueCount > 0 Then
                        ReceiveBuffer = DirectCast(m_USBMessageFromGWYQueue.DequeueMsgSync(), Byte())
                        Return ReceiveBuffer.Length
                    End If

                    System.Threading.Thread.Sleep(100)
                    iCurrentTry = iCurrentTry + 1
                Loop Until iCurrentTry >= iReadMs / 100
                Return 0
            Catch
                Return 0

            End Try

        End Function

#End Region

        ''' <summary>
        ''' The gateway announced a message (ENQ): it is answered with ACK, the reports that follow
        ''' are joined (the first byte of each report is its ID) and deserialized. A router
        ''' identification is kept for IsDeviceIdentified.
        ''' </summary>
        Private Sub ReceiveMessageFromUSBGateway()
            Dim tempbyte(0) As Byte
            tempbyte(0) = CByte(eHandShake.ACK)
            ' The ACK answers the device's ENQ; if it cannot be sent, the message is not read.
            If Me.SendUSB(tempbyte) <> 1 Then Return

            Dim message As New List(Of Byte)
            Dim report As Byte() = Nothing
            ' Reading stops after half a second with no report, or at a report of a single byte.
            While Me.ReadUSB(report, 500) > 1
                message.AddRange(report.Skip(1))
            End While
            If message.Count = 0 Then Return

            If IsLegacy Then
                Dim received As New M_XDHSP()
                If received.DeSerialize(message.ToArray(), True) AndAlso TypeOf received.GetMessage() Is XDHSP_GatewayRouterIdentification Then
                    GatewayRouterIdentificationLegacy = DirectCast(received.GetMessage(), XDHSP_GatewayRouterIdentification)
                    bGatewayRouterIdentified = True
                End If
            Else
                Dim received As New M_uDHSP()
                If received.DeSerialize(message.ToArray(), True) AndAlso TypeOf received.GetMessage() Is uDHSP_GatewayRouterIdentification Then
                    GatewayRouterIdentification = DirectCast(received.GetMessage(), uDHSP_GatewayRouterIdentification)
                    bGatewayRouterIdentified = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reports the serial through the ByRef parameter, together with the connected flag that
        ''' StartUSBHandshaking sets and StopRouting clears.
        ''' </summary>
        Public Function IsDeviceConnected(ByRef sDeviceSerialNumber As String) As Boolean
            sDeviceSerialNumber = Me.sDeviceSN
            Return Me.bDeviceConnected
        End Function

    End Class
#End Region

#Region "Win32"
    ''' <summary>
    ''' Native declarations for service control handlers, device notifications and closing handles.
    ''' </summary>
    Private Class Win32

        Public Const DEVICE_NOTIFY_SERVICE_HANDLE As Integer = &H1
        Public Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Integer = &H4
        Public ReadOnly INVALID_HANDLE_VALUE As New System.IntPtr(-1)
        Public Const DBT_DEVTYP_DEVICEINTERFACE As Integer = &H5

        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function RegisterServiceCtrlHandlerEx(ByVal lpServiceName As String, ByVal cbex As ServiceControlHandlerEx, ByVal context As IntPtr) As IntPtr
        End Function

        Public Delegate Function ServiceControlHandlerEx(ByVal control As Int32, ByVal eventType As Int32, ByVal eventData As IntPtr, ByVal context As IntPtr) As Int32

        ''' <summary>
        ''' Layout of a device-interface broadcast: size, device type, a reserved field, a 16-byte
        ''' class GUID and a 128-character name.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Public Structure DEV_BROADCAST_DEVICEINTERFACE
            Public dbcc_size As Int32
            Public dbcc_devicetype As Int32
            Public dbcc_reserved As Int32
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16, ArraySubType:=UnmanagedType.U1)>
            Public dbcc_classguid As Byte()
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
            Public dbcc_name As Char()
        End Structure

        <DllImport("user32.dll", SetLastError:=True)>
        Public Shared Function RegisterDeviceNotification(ByVal IntPtr As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Integer) As IntPtr
        End Function

        <DllImport("user32.dll", CharSet:=CharSet.Auto)>
        Public Shared Function UnregisterDeviceNotification(ByVal hHandle As IntPtr) As UInteger
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        End Function
    End Class
#End Region

#Region "Structures"

    ''' <summary>
    ''' Per-user tree data for WriteUserFile. Index is the user's record number, counted from 1. The
    ''' child fields hold USERIDs, with -1 for none. The balances come from the enumerator, and only
    ''' -1 and 1 change byte 42.
    ''' </summary>
    Private Structure AVLData

        Public Index As Integer
        Public IsPINRoot As Boolean
        Public IsProxRoot As Boolean
        Public UserID As Long
        Public LeftPINChildUserID As Long
        Public RightPINChildUserID As Long
        Public LeftProxChildUserID As Long
        Public RightProxChildUserID As Long
        Public ProxBalance As Integer
        Public PINBalance As Integer

    End Structure

#End Region

End Class
