' Wraps one DataRow of panel communication settings as a bindable object. Each property getter
' reads a column and falls back to a default when the value is null or the row is deleted. Each
' setter validates the value against its data annotations, records the old value in the property
' history, writes the column and raises PropertyChanged. The indexer adds rules on top of the
' attribute checks that depend on the communication type and the parent panel's type, and Validate
' turns its messages into validation errors. Create writes defaults straight to a new row, and
' PreSave clears the columns the current type does not use.
Option Explicit On

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.DAL

''' <summary>
''' Constructed with the owning Panel as parent. MasterPanel and the indexer rules cast Parent to
''' Panel and Panel.Parent to Site, so other parents fail those casts.
''' </summary>
Public Class PanelCommunication
    Inherits Base
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Cache for the resolved master panel. The MasterPanel getter fills it lazily, and
    ''' RaisePropertyChangedEvents resets it so the next read resolves it again from the row.
    ''' </summary>
    Private _masterPanel As Panel
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Private Validation Context Objects"

    ''' <summary>
    ''' Each setter checks its value against the context whose MemberName selects that property's
    ''' attributes. ValidateProperty throws a ValidationException on failure before the history or
    ''' the row is touched.
    ''' </summary>
    Private BaudRateValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BaudRate"}
    Private CommsLocationValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CommsLocation"}
    Private CommsServerValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CommsServer"}
    Private FailoverCommsIPAddressValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FailoverCommsIPAddress"}
    Private PortValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Port"}
    Private TargetCommsIPAddressValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TargetCommsIPAddress"}
    Private IPValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IP"}
    Private TypeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Type"}
    Private MasterPanelValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "MasterPanel"}
    Private AccountNumberValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccountNumber"}

#End Region

#Region "PropertyChangedEventArgs"
    ''' <summary>
    ''' Shared argument instances, one per property name, reused for every raise so each
    ''' notification allocates nothing new.
    ''' </summary>
    Protected Shared ReadOnly BaudRateEventArgs As New PropertyChangedEventArgs("BaudRate")
    Protected Shared ReadOnly CommsLocationEventArgs As New PropertyChangedEventArgs("CommsLocation")
    Protected Shared ReadOnly FailoverCommsIPAddressArgs As New PropertyChangedEventArgs("FailoverCommsIPAddress")
    Protected Shared ReadOnly MasterPanelEventArgs As New PropertyChangedEventArgs("MasterPanel")
    Protected Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly PortEventArgs As New PropertyChangedEventArgs("Port")
    Protected Shared ReadOnly TargetCommsIPAddressArgs As New PropertyChangedEventArgs("TargetCommsIPAddress")
    Protected Shared ReadOnly IPEventArgs As New PropertyChangedEventArgs("IP")
    Protected Shared ReadOnly AccountNumberEventArgs As New PropertyChangedEventArgs("AccountNumber")
#End Region

#Region "Type - Required"

    <EnumDataType(GetType(Enums.PanelCommunicationType), ErrorMessageResourceName:="EnumCommsType",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Type As Enums.PanelCommunicationType
        Get
            ' A deleted row's current values cannot be read, so deleted rows and null columns both
            ' report Serial.
            If _row.RowState <> DataRowState.Deleted Then
                Return If(IsDBNull(_row("CommsType")), Enums.PanelCommunicationType.Serial,
                          CType(_row("CommsType"), Enums.PanelCommunicationType))
            Else
                Return Enums.PanelCommunicationType.Serial
            End If
        End Get
        Set(value As Enums.PanelCommunicationType)
            Validator.ValidateProperty(value, TypeValidationContext)
            ' The old value is recorded before the write, here as its name text.
            _propertyHistory.Add("Type", Type.ToString(), Me)
            ' CommsType is written before Port is assigned, so the Port setter's serial range
            ' check sees the new type. For example, switching to Serial sets Port to 1, which
            ' passes both the 1 to 256 and the MaxPortNumber checks.
            _row("CommsType") = value
            If value = Enums.PanelCommunicationType.Serial Then
                Port = 1
            Else
                Port = 3001
            End If
            ' A type change can make other properties' validity and defaults change, so every
            ' property is re-announced and the master panel cache is cleared.
            RaisePropertyChangedEvents()
        End Set
    End Property

#End Region

#Region "CommsLocation - Required"

    <Required(ErrorMessageResourceName:="RequiredCommsLocation",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CommsLocation As CommunicationServer
        Get
            ' Maps the stored Guid back to a server object. It gives Nothing when the column is
            ' null, the server list is missing or no server has that ID.
            If Not IsDBNull(_row("CommsLocation")) AndAlso ApplicationSettings.CommunicationServers IsNot Nothing Then
                Return ApplicationSettings.CommunicationServers.ToList.Find(Function(x) x.ID = CType(_row("CommsLocation"), Guid))
            End If
            Return Nothing
        End Get
        Set(value As CommunicationServer)
            ' Required rejects Nothing here with a ValidationException, so value.ID below is never
            ' read on a null value.
            Validator.ValidateProperty(value, CommsLocationValidationContext)
            _propertyHistory.Add("CommsLocation", CommsLocation, Me)
            _row("CommsLocation") = value.ID
            OnPropertyChanged(CommsLocationEventArgs)
        End Set
    End Property

#End Region

#Region "Port - Required"

    <Required(ErrorMessageResourceName:="RequiredCommsPort",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Port As Integer
        Get
            If _row.RowState <> DataRowState.Deleted Then
                Return If(IsDBNull(_row("CommsPort")), 0, CType(_row("CommsPort"), Integer))
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            Validator.ValidateProperty(value, PortValidationContext)
            If Type = Enums.PanelCommunicationType.Serial Then
                ' Serial ports must lie in 1 to 256, and every type must also lie in 1 to
                ' MaxPortNumber. For example, 300 on Serial fails the first check. A failing value
                ' throws before history or the row changes.
                If value < 1 Or value > 256 Then Throw New ArgumentException(GetResource("SelectValueForCommPort"))
            End If
            If value < 1 Or value > ApplicationSettings.MaxPortNumber Then Throw New ArgumentException(GetResource("SelectValidPortNumber"))
            _propertyHistory.Add("Port", Port, Me)
            _row("CommsPort") = value
            OnPropertyChanged(PortEventArgs)
        End Set
    End Property

#End Region

#Region "BaudRate - Conditional"

    <EnumDataType(GetType(Enums.BaudRate), ErrorMessageResourceName:="EnumBaudRate",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property BaudRate As Enums.BaudRate
        Get
            ' The getter has a side effect: for a Serial row with a null baud rate, reading it
            ' stores 57600 in the row. Other types keep null.
            If Type = Enums.PanelCommunicationType.Serial And (_row.RowState <> DataRowState.Deleted AndAlso _row("CommsBaudRate") Is DBNull.Value) Then
                _row("CommsBaudRate") = Enums.BaudRate.baud57600
            End If
            ' Deleted rows and null values for non-serial types come back as -1 cast to the enum,
            ' which matches none of its named members.
            Return CType(If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("CommsBaudRate")),
                      -1, _row("CommsBaudRate")), Enums.BaudRate)
        End Get
        Set(value As Enums.BaudRate)
            Validator.ValidateProperty(value, BaudRateValidationContext)
            _propertyHistory.Add("BaudRate", BaudRate, Me)
            _row("CommsBaudRate") = value
            OnPropertyChanged(BaudRateEventArgs)
        End Set
    End Property

#End Region

#Region "IP - Conditional"

    <StringLength(50, ErrorMessageResourceName:="LengthIPAddress",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IP As String
        Get
            If _row.RowState <> DataRowState.Deleted Then
                Return If(IsDBNull(_row("CommsIPAddress")), String.Empty, _row("CommsIPAddress").ToString)
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, IPValidationContext)
            _propertyHistory.Add("IP", IP, Me)
            _row("CommsIPAddress") = value
            OnPropertyChanged(IPEventArgs)
        End Set
    End Property

#End Region

#Region "TargetCommsIPAddress - Conditional"

    <StringLength(100, ErrorMessageResourceName:="ReverseNetworkIPAddress",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TargetCommsIPAddress As String
        Get
            ' Null and deleted rows both read as an empty string, so callers never get DBNull.
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("CommsReceiverIPAddress") Is DBNull.Value, String.Empty, _row("CommsReceiverIPAddress")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, TargetCommsIPAddressValidationContext)
            _propertyHistory.Add("TargetCommsIPAddress", TargetCommsIPAddress, Me)
            _row("CommsReceiverIPAddress") = value
            OnPropertyChanged(TargetCommsIPAddressArgs)
        End Set
    End Property

#End Region

#Region "FailoverCommsIPAddress - Conditional"

    <StringLength(100, ErrorMessageResourceName:="ReverseNetworkIPAddress",
        ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FailoverCommsIPAddress As String
        Get
            Return CStr(If(_row.RowState = DataRowState.Deleted OrElse _row("CommsFailoverIPAddress") Is DBNull.Value, String.Empty, _row("CommsFailoverIPAddress")))
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, FailoverCommsIPAddressValidationContext)
            _propertyHistory.Add("FailoverCommsIPAddress", FailoverCommsIPAddress, Me)
            _row("CommsFailoverIPAddress") = value
            OnPropertyChanged(FailoverCommsIPAddressArgs)
        End Set
    End Property

#End Region

#Region "MasterPanel - Conditional"

    Public Property MasterPanel As Panel
        Get
            If _row.RowState <> DataRowState.Deleted Then
                ' Looks up the panel in the same Site as the parent panel whose ID equals the
                ' stored column value. Object.Equals compares the boxed values. If no panel
                ' matches, the cache stays Nothing and the lookup repeats on the next read.
                If _masterPanel Is Nothing AndAlso Not IsDBNull(_row("CommsMasterPanel_ID")) Then _
                    _masterPanel = DirectCast(DirectCast(Parent, Panel).Parent, Site).Panels.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("CommsMasterPanel_ID")))
            End If
            Return _masterPanel
        End Get
        Set(value As Panel)
            ' The setter has no annotation check, and any Panel or Nothing is accepted. Nothing
            ' stores DBNull in the column.
            _propertyHistory.Add("CommsMasterPanel_ID", MasterPanel, Me)
            _masterPanel = value
            If _masterPanel Is Nothing Then _row("CommsMasterPanel_ID") = DBNull.Value Else _row("CommsMasterPanel_ID") = _masterPanel.ID
            OnPropertyChanged(MasterPanelEventArgs)
        End Set
    End Property

#End Region

#Region "AccountNumber - Conditional"
    Public Property AccountNumber As Integer
        Get
            If _row.RowState <> DataRowState.Deleted Then
                ' An account number of 12345 is reported whenever the column is null or the row is
                ' deleted, so the getter never yields zero for a missing value.
                Return If(IsDBNull(_row("AccountNumber")), 12345, CType(_row("AccountNumber"), Integer))
            Else
                Return 12345
            End If
        End Get
        Set(value As Integer)
            Validator.ValidateProperty(value, AccountNumberValidationContext)
            _propertyHistory.Add("AccountNumber", AccountNumber, Me)
            _row("AccountNumber") = value
            OnPropertyChanged(AccountNumberEventArgs)
        End Set
    End Property
#End Region

#Region "Indexer for custom validation"
    ''' <summary>
    ''' Runs the attribute checks first, joining their messages one per line. The custom rules below
    ''' run only when those gave no message. Names outside the list fall through to the base
    ''' indexer.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "Type", "CommsLocation", "CommsServer", "Port", "BaudRate", "IP", "TargetCommsIPAddress", "FailoverCommsIPAddress", "MasterPanel", "AccountNumber"
                    Try
                        ' A fresh context and result list per call keep repeated lookups
                        ' independent of the setters' shared contexts.
                        Dim validationResults = New List(Of ValidationResult)
                        Dim context = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' For a name the type has no property for, such as CommsServer, prop is
                        ' Nothing and Nothing is validated. The validator then throws an
                        ' ArgumentException, which the Catch below absorbs, leaving the result
                        ' empty.
                        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
                        ' A null baud rate is passed as Nothing, so the read neither fills in the default
                        ' nor gives -1, which the enum check would refuse.
                        Validator.TryValidateProperty(If(prop IsNot Nothing AndAlso Not (propertyName = "BaudRate" AndAlso _row.RowState <> DataRowState.Deleted AndAlso IsDBNull(_row("CommsBaudRate"))), prop.GetValue(Me), Nothing), context, validationResults)
                        If validationResults.Count > 0 Then
                            Dim sb As New Text.StringBuilder
                            For Each validationResult As ValidationResult In validationResults
                                sb.AppendLine(validationResult.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If
                    Catch ex As ArgumentException
                    End Try
                    If String.IsNullOrEmpty(result) Then
                        Select Case propertyName
                            Case "Type"
                                ' For these three parent panel types, only Network is accepted.
                                If CType(Parent, Panel).PanelType = Enums.PanelType.KC2A OrElse CType(Parent, Panel).PanelType = Enums.PanelType.KC4A OrElse CType(Parent, Panel).PanelType = Enums.PanelType.KC8A Then
                                    If Type <> Enums.PanelCommunicationType.Network Then
                                        result = GetResource("InvalidCommunicationsType")
                                    End If
                                End If
                            Case "Port"
                                ' Uses the same ranges as the Port setter, so a value written
                                ' straight to the row is still reported.
                                If Type = Enums.PanelCommunicationType.Serial AndAlso (Port < 1 Or Port > 256) Then
                                    result = GetResource("SelectValueForCommPort")
                                ElseIf Port < 1 Or Port > ApplicationSettings.MaxPortNumber Then
                                    result = GetResource("SelectValidPortNumber")
                                End If
                            Case "BaudRate"
                                ' Reads the column rather than the property so the getter's
                                ' default-filling does not hide a missing serial baud rate.
                                If Type = Enums.PanelCommunicationType.Serial And _row("CommsBaudRate") Is DBNull.Value Then
                                    result = GetResource("ProvideBaudRate")
                                End If
                            Case "IP"
                                ' Network requires a non-empty address. Otherwise, for an ICU
                                ' parent with a communication server set,
                                ' IsDSCPanelUsingIpAndComms decides the message. CommsLocation is
                                ' checked first because that call reads its ID.
                                If Type = Enums.PanelCommunicationType.Network AndAlso (_row("CommsIPAddress") Is DBNull.Value OrElse _row("CommsIPAddress") = String.Empty) Then
                                    result = GetResource("ProvideIPAddress")
                                ElseIf TypeOf (Parent) Is ICU AndAlso CommsLocation IsNot Nothing AndAlso IsDSCPanelUsingIpAndComms() Then
                                    result = GetDataValidationResource("IntrusionIPComms")
                                End If
                            Case "TargetCommsIPAddress"
                                ' ReverseNetwork requires a receiver address that is neither null
                                ' nor empty.
                                If Type = Enums.PanelCommunicationType.ReverseNetwork AndAlso (_row("CommsReceiverIPAddress") Is DBNull.Value OrElse _row("CommsReceiverIPAddress") = String.Empty) Then
                                    result = GetResource("ProvideRecieverCommsIP")
                                End If
                            Case "AccountNumber"
                                If CType(Parent, Panel).PanelType = Enums.PanelType.DMPXR550 Then
                                    ' For this panel type, the account number must be 1 to 99999.
                                    ' For example, 0 and 100000 both fail, while the default 12345
                                    ' passes.
                                    If AccountNumber < 1 Or AccountNumber > 99999 Then
                                        result = GetDataValidationResource("InvalidAccountNumber")
                                    End If
                                End If
                        End Select
                    End If
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Exposes the list that every setter appends the prior value to, keyed by property or column
    ''' name.
    ''' </summary>
    Friend ReadOnly Property PropertyHistory As PropertyHistoryList
        Get
            Return _propertyHistory
        End Get
    End Property

    Protected Friend Sub New(row As DataRow, parent As Panel)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Writes defaults directly to the row, so no validation, history entries or events occur. The
    ''' type becomes Network on port 3001, or 8000 for the three listed panel types. This assumes
    ''' ApplicationSettings.CommunicationServers is set, because it is used without a null check.
    ''' </summary>
    Protected Friend Shared Shadows Function Create(row As DataRow, parent As Panel) As PanelCommunication
        Dim retVal As New PanelCommunication(row, parent)
        retVal._row("CommsType") = Enums.PanelCommunicationType.Network
        retVal._row("CommsPort") = 3001
        If parent.PanelType = Enums.PanelType.KC2A Or parent.PanelType = Enums.PanelType.KC4A Or parent.PanelType = Enums.PanelType.KC8A Then
            retVal._row("CommsPort") = 8000
        End If
        If parent.PanelType = Enums.PanelType.DMPXR550 Then
            retVal._row("AccountNumber") = 12345
        End If
        ' Picks the server whose Name equals this machine's name. If none matches, Find returns
        ' Nothing, the index is -1 and CommsLocation stays as it was.
        Dim idx As Integer = ApplicationSettings.CommunicationServers.IndexOf(ApplicationSettings.CommunicationServers.ToList.Find(Function(x) x.Name = Environment.MachineName))
        If idx <> -1 Then retVal._row("CommsLocation") = ApplicationSettings.CommunicationServers(idx).ID
        Return retVal
    End Function

    Friend Sub PreSave()
        ' Runs only for added or modified rows. Unchanged rows need no cleanup, and deleted rows
        ' cannot be written.
        If _row.RowState <> DataRowState.Unchanged AndAlso _row.RowState <> DataRowState.Deleted Then
            Select Case Type
                ' Serial keeps the port and baud rate, and drops every address and the master
                ' panel.
                Case Enums.PanelCommunicationType.Serial
                    _row("CommsIPAddress") = DBNull.Value
                    _row("CommsReceiverIPAddress") = DBNull.Value
                    _row("CommsFailoverIPAddress") = DBNull.Value
                    _row("CommsMasterPanel_ID") = DBNull.Value
                ' Network keeps its own IP and drops the baud rate, the reverse addresses and the
                ' master panel.
                Case Enums.PanelCommunicationType.Network
                    _row("CommsBaudRate") = DBNull.Value
                    _row("CommsReceiverIPAddress") = DBNull.Value
                    _row("CommsFailoverIPAddress") = DBNull.Value
                    _row("CommsMasterPanel_ID") = DBNull.Value
                ' ReverseNetwork keeps the receiver address, the failover address and the master
                ' panel, and drops the baud rate and direct IP. Other types leave the row
                ' unchanged.
                Case Enums.PanelCommunicationType.ReverseNetwork
                    _row("CommsBaudRate") = DBNull.Value
                    _row("CommsIPAddress") = DBNull.Value
            End Select
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
    End Sub

    ''' <summary>
    ''' Adds one error per property whose indexer message is non-empty. EncryptionKey is not in the
    ''' indexer's list, so it is handled by the base indexer.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        Dim propertyError = Item("Type")
        Dim propertyError2 = Item("IP")
        Dim propertyError3 = Item("Port")
        Dim propertyError4 = Item("BaudRate")
        Dim propertyError5 = Item("TargetCommsIPAddress")
        Dim propertyError6 = Item("MasterPanel")
        Dim propertyError7 = Item("EncryptionKey")
        Dim propertyError8 = Item("AccountNumber")
        Dim propertyError9 = Item("CommsLocation")

        If Not String.IsNullOrEmpty(propertyError) Then validationErrors.Add(New ValvivioValidationError(Me, {"Type"}, propertyError))
        If Not String.IsNullOrEmpty(propertyError3) Then validationErrors.Add(New ValvivioValidationError(Me, {"Port"}, propertyError3))
        If Not String.IsNullOrEmpty(propertyError4) Then validationErrors.Add(New ValvivioValidationError(Me, {"BaudRate"}, propertyError4))
        If Not String.IsNullOrEmpty(propertyError5) Then validationErrors.Add(New ValvivioValidationError(Me, {"TargetCommsIPAddress"}, propertyError5))
        If Not String.IsNullOrEmpty(propertyError6) Then validationErrors.Add(New ValvivioValidationError(Me, {"MasterPanel"}, propertyError6))

        If Not String.IsNullOrEmpty(propertyError2) Then validationErrors.Add(New ValvivioValidationError(Me, {"IP"}, propertyError2))
        If Not String.IsNullOrEmpty(propertyError7) Then validationErrors.Add(New ValvivioValidationError(Me, {"EncryptionKey"}, propertyError7))
        If Not String.IsNullOrEmpty(propertyError8) Then validationErrors.Add(New ValvivioValidationError(Me, {"AccountNumber"}, propertyError8))
        If Not String.IsNullOrEmpty(propertyError9) Then validationErrors.Add(New ValvivioValidationError(Me, {"CommsLocation"}, propertyError9))

        ' Returns True when the list holds any entry, including entries the caller or the base
        ' added before these checks.
        Return validationErrors.Count > 0
    End Function

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' Re-announces all properties when the row version recorded for this object is newer than
        ' the given maximum.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' Re-announces all properties unless the row is detached.
        If _row.RowState <> DataRowState.Detached Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Function IsDSCPanelUsingIpAndComms() As Object
        ' Needs CommsLocation to be set, since its ID is read without a null check.
        Return DAL.Panel.IsUsingIPandComms(Me.IP, Me.CommsLocation.ID, Me.ID)
    End Function

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Clearing the cache first means MasterPanel handlers re-resolve the panel from the
        ' current column value.
        _masterPanel = Nothing
        OnPropertyChanged(TypeEventArgs)
        OnPropertyChanged(CommsLocationEventArgs)
        OnPropertyChanged(PortEventArgs)
        OnPropertyChanged(BaudRateEventArgs)
        OnPropertyChanged(IPEventArgs)
        OnPropertyChanged(TargetCommsIPAddressArgs)
        OnPropertyChanged(FailoverCommsIPAddressArgs)
        OnPropertyChanged(MasterPanelEventArgs)
        OnPropertyChanged(AccountNumberEventArgs)
    End Sub

    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' Passes the raise to MTDispatchHelper.BeginInvoke rather than raising it directly inside
        ' the setter.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

End Class
