Imports System.ComponentModel
Imports System.Windows.Data

Friend Class OptionalFieldViewModel
    Public Property OptionalFieldValueTypeOptions As ObjectModel.ObservableCollection(Of TypeListItem)

    Public Sub New()
        OptionalFieldValueTypeOptions = New ObjectModel.ObservableCollection(Of TypeListItem)()
        ' Each entry pairs a resource key with the .NET type stored for the field.
        ' OptionalFieldAssignmentViewModel maps the same types back to the same keys.
        OptionalFieldValueTypeOptions.Add(New TypeListItem("StringPrompt", GetType(String)))
        OptionalFieldValueTypeOptions.Add(New TypeListItem("IntegerPrompt", GetType(Double)))
        OptionalFieldValueTypeOptions.Add(New TypeListItem("DatePrompt", GetType(DateTime)))
    End Sub
End Class

#Region "Optional Field Level Assignment"
Friend Class SiteOptionalFieldAssignmentViewModel
    Inherits ViewModelBase


    Private SitePropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("Site")
    Private SelectAllPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("SelectAll")
    Public Property OptionalFieldAssignments As ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel)


    Private _site As Site
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
            ConfigureForSite(_site)
            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        End Set
    End Property

    Public Property SelectAll As Boolean
        Get
            If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
                ' SelectAll is true only when every configured site field is ticked. With 5
                ' configured and 5 ticked it is true; with 4 ticked it is false. With no fields
                ' configured, 0 equals 0 and it reads true.
                Dim SiteOptionalFieldCount = ApplicationSettings.SiteOptionalFields.Count
                Dim BoundSiteOptionalFieldCount = Me.OptionalFieldAssignments.Where(Function(x) x.IsInSite).Count
                Return SiteOptionalFieldCount = BoundSiteOptionalFieldCount
            Else
                ' With no configured list there is nothing to tick, so SelectAll reports false.
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' Each child raises IsInSite, which ChildPropertyChangedHandler turns into a SelectAll
            ' notification. The checkbox therefore refreshes once per child as well as once at the
            ' end.
            For Each optFieldBinding In Me.OptionalFieldAssignments
                optFieldBinding.IsInSite = value
            Next
            RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
        End Set
    End Property

    Public Sub New()
        Me.OptionalFieldAssignments = New ObjectModel.ObservableCollection(Of OptionalFieldAssignmentViewModel)
        ' The sort is set on the collection's default view. It survives the Clear and refill in
        ' ConfigureForSite and applies to every binding that uses that view.
        CollectionViewSource.GetDefaultView(Me.OptionalFieldAssignments).SortDescriptions.Add(New ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending))
    End Sub

    Public Sub New(site As Site)
        Me.New()
        _site = site
        ConfigureForSite(site)
    End Sub

    Private Sub ConfigureForSite(Site As Site)
        ' Handlers are detached before Clear so that discarded children can no longer raise
        ' SelectAll on this instance.
        For Each binding In Me.OptionalFieldAssignments
            RemoveHandler binding.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        OptionalFieldAssignments.Clear()
        If (ApplicationSettings.SiteOptionalFields IsNot Nothing) Then
            ' One row is built for each globally configured field, whether or not the site already
            ' has it, and IsInSite reflects the site's own list. With Site Nothing every row reads
            ' false and cannot be ticked.
            For Each optField In ApplicationSettings.SiteOptionalFields
                Dim binding As New OptionalFieldAssignmentViewModel(Site, optField)
                AddHandler binding.PropertyChanged, AddressOf ChildPropertyChangedHandler
                Me.OptionalFieldAssignments.Add(binding)
            Next
        End If
        RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

    Private Sub ChildPropertyChangedHandler(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "IsInSite" Then RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

End Class

Friend Class OptionalFieldAssignmentViewModel
    Inherits ViewModelBase

    Private _optionalField As OptionalField
    Private _site As Site
    Private _typeText As String

    Private Shared IsInSitePropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("IsInSite")

    Public Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
        Set(value As OptionalField)
            _optionalField = value
        End Set
    End Property
    Public ReadOnly Property Type As String
        Get
            Return _typeText
        End Get
    End Property
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property
    Public Property IsInSite As Boolean
        Get
            Return If(Me.Site Is Nothing OrElse Me.OptionalField Is Nothing, False, Me.Site.OptionalFields.Contains(Me.OptionalField))
        End Get
        Set(value As Boolean)
            ' With no site or no field, the setter changes nothing and raises no event.
            If (Me.Site IsNot Nothing AndAlso Me.OptionalField IsNot Nothing) Then
                If value Then
                    ' The Contains check keeps a field from being added to the site twice.
                    If Not (Me.Site.OptionalFields.Contains(Me.OptionalField)) Then Me.Site.OptionalFields.Add(Me.OptionalField)
                Else
                    Me.Site.OptionalFields.Remove(Me.OptionalField)
                End If
                RaisePropertyChangedEvent(Me, IsInSitePropertyChangedEventArgs)
            End If
        End Set
    End Property

    Public Sub New(site As Site, optField As OptionalField)
        Me.Site = site
        Me.OptionalField = optField
        ' These mappings must stay in step with the options in OptionalFieldViewModel: Double
        ' shows IntegerPrompt, DateTime shows DatePrompt, and anything else shows StringPrompt.
        ' optField must not be Nothing, since ValueType is read directly. The text is read once
        ' here and does not follow later culture changes.
        Select Case _optionalField.ValueType
            Case GetType(Double)
                _typeText = ResourceTools.LocalizationExtension.GetResource("IntegerPrompt", Nothing)
            Case GetType(DateTime)
                _typeText = ResourceTools.LocalizationExtension.GetResource("DatePrompt", Nothing)
            Case Else
                _typeText = ResourceTools.LocalizationExtension.GetResource("StringPrompt", Nothing)
        End Select
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
#End Region

Friend Class TypeListItem
    Inherits ViewModelBase

    Private _valueType As Type

    Private _name As String
    Private _nameResourceKey As String

    Private ValueTypeChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("ValueType")
    Private NameChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("Name")

    Public Property ValueType As Type
        Get
            Return _valueType
        End Get
        Set(value As Type)
            _valueType = value
            RaisePropertyChangedEvent(Me, ValueTypeChangedEventArgs)
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaisePropertyChangedEvent(Me, NameChangedEventArgs)
        End Set
    End Property

    Public Sub New(nameResourceKey As String, type As Type)
        _nameResourceKey = nameResourceKey
        Me.Name = ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, Nothing)
        Me.ValueType = type
        ' The key is kept so Name can be re-read from resources when the culture changes, keeping
        ' the list in the current language.
        AddHandler ResourceTools.LocalizationExtension.CurrentCultureChanged, AddressOf CultureChanged
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

    Private Sub CultureChanged()
        Me.Name = ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, Nothing)
    End Sub

End Class

Friend Class PanelViewModel
    Inherits DeviceViewModelBase
    Implements IEquatable(Of PanelViewModel)

#Region "Declarations"
    Private _panel As Panel
#End Region

#Region "Constructors"
    Public Sub New(panel As Panel)
        ' Me.New runs first to create the Ping command and a fresh Guid. The panel's ID then
        ' replaces that Guid.
        Me.New()
        Me.ID = panel.ID
        _panel = panel
    End Sub

    Public Sub New()
        Me.ID = Guid.NewGuid
        ' CanExecute goes through Validate, which here always returns true, so Ping stays enabled.
        Me.Ping = New Commands.RelayCommand(Sub() PingPanel(), Function(a) Validate(a))
    End Sub
#End Region

#Region "Properties"
    Private Shared PanelPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("Panel")

    Public Property Ping As Commands.RelayCommand
    Public Property Version As Commands.RelayCommand
    Public Property Panel As Panel
        Get
            Return _panel
        End Get
        Set(value As Panel)
            _panel = value
            RaisePropertyChangedEvent(Me, PanelPropertyChangedEventArgs)
        End Set
    End Property
#End Region

#Region "Methods"
    Private Sub PingPanel()
        Dim title As String = ResourceTools.LocalizationExtension.GetResource("Ping", Nothing)
        ' A blank or whitespace-only IP never reaches Ping; the user is asked for an address
        ' instead.
        If String.IsNullOrWhiteSpace(_panel.Communication.IP) Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("ProvideIPAddress", Nothing), title)
        Else
            Using pinger As New System.Net.NetworkInformation.Ping
            Try
                ' Send is synchronous, so the caller waits until a reply arrives or the default
                ' timeout passes.
                Dim reply = pinger.Send(_panel.Communication.IP)
                If (reply.Status = System.Net.NetworkInformation.IPStatus.Success) Then
                    ' The PingSuccess resource is filled with the address, the buffer length, the
                    ' round-trip time in milliseconds and the TTL, in that order.
                    HelperFunctions.DisplayInfoMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("PingSuccess", Nothing), reply.Address.ToString, reply.Buffer.Length, reply.RoundtripTime, reply.Options.Ttl), title)
                Else
                    HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("PingFailed", Nothing), _panel.Communication.IP), title)
                End If
            Catch ex As Exception
                Dim msg As String = String.Format(ResourceTools.LocalizationExtension.GetResource("PingFailed", Nothing), _panel.Communication.IP)
                Valvivio.ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Ping Failed", Environment.NewLine, ex.ToString, ex.StackTrace))
                ' Ping.Send wraps most failures, such as a host that cannot be resolved, in a
                ' PingException whose InnerException carries the cause. That inner message is
                ' shown in preference to the outer one.
                If (ex.InnerException IsNot Nothing) Then
                    msg = String.Format("{0}{1}{2}", msg, Environment.NewLine, ex.InnerException.Message)
                Else
                    msg = String.Format("{0}{1}{2}", msg, Environment.NewLine, ex.Message)
                End If
                HelperFunctions.DisplayErrorMessage(msg, title)
            End Try
            End Using
        End If
    End Sub
#End Region

#Region "Interface Overrides"
    ''' <summary>
    ''' Equality rests on ID alone, so two distinct view models built from the same panel are equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As PanelViewModel) As Boolean Implements IEquatable(Of PanelViewModel).Equals
        If (other IsNot Nothing) Then Return Object.Equals(ID, other.ID)
        Return False
    End Function
    Public Overloads Shared Operator <>(ByVal left As PanelViewModel, ByVal right As PanelViewModel) As Boolean
        Return Not left.Equals(right)
    End Operator
    ''' <summary>
    ''' The mixed-type overloads compare only when both runtime types are exactly PanelViewModel.
    ''' Any other pairing, a derived type included, counts as not equal here and not equal under =
    ''' as well.
    ''' </summary>
    Public Overloads Shared Operator <>(ByVal left As PanelViewModel, ByVal right As Object) As Boolean
        If (right IsNot Nothing AndAlso left.GetType Is GetType(PanelViewModel) AndAlso right.GetType Is GetType(PanelViewModel)) Then
            Return Not left.Equals(right)
        End If
        Return True
    End Operator
    Public Overloads Shared Operator <>(ByVal left As Object, ByVal right As PanelViewModel) As Boolean
        If (left IsNot Nothing AndAlso left.GetType Is GetType(PanelViewModel) AndAlso right.GetType Is GetType(PanelViewModel)) Then
            Return Not left.Equals(right)
        End If
        Return True
    End Operator
    Public Overloads Shared Operator =(ByVal left As PanelViewModel, ByVal right As PanelViewModel) As Boolean
        Return left.Equals(right)
    End Operator
    Public Overloads Shared Operator =(ByVal left As Object, ByVal right As PanelViewModel) As Boolean
        If (left IsNot Nothing AndAlso left.GetType Is GetType(PanelViewModel) AndAlso right.GetType Is GetType(PanelViewModel)) Then
            Return left.Equals(right)
        End If
        Return False
    End Operator
    Public Overloads Shared Operator =(ByVal left As PanelViewModel, ByVal right As Object) As Boolean
        If (right IsNot Nothing AndAlso left.GetType Is GetType(PanelViewModel) AndAlso right.GetType Is GetType(PanelViewModel)) Then
            Return left.Equals(right)
        End If
        Return False
    End Operator
#End Region

#Region "Overrides"
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
#End Region
End Class

Public Class PersonOptionalFieldViewModel
    Implements INotifyPropertyChanged

#Region "Declarations"
    Private _optionalField As OptionalField
    Private _person As Person
    Private _existingOptionalFieldValues As List(Of Object)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Constructors"
    Friend Sub New(optionalField As OptionalField)
        _optionalField = optionalField
        ' The field definition's own PropertyChanged feeds the same handler. A rename therefore
        ' raises OptionalFieldName, while a change to a person's value raises OptionalFieldValue.
        AddHandler _optionalField.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
    End Sub
#End Region

#Region "Properties"

    Friend Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            Dim pof As Valvivio.PersonOptionalField = Nothing
            ' The old person's collection and entry are unhooked before the switch, so their later
            ' changes cannot update this view model.
            If (_person IsNot Nothing) Then
                If (_person.CommonFields IsNot Nothing) Then pof = _person.CommonFields.GetPersonOptionalField(_optionalField)
                If (_person.CommonFields IsNot Nothing) Then RemoveHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionFieldValue
                If (pof IsNot Nothing) Then RemoveHandler pof.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
            _person = value
            If (_person IsNot Nothing) Then
                If (_person.CommonFields IsNot Nothing) Then
                    pof = _person.CommonFields.GetPersonOptionalField(_optionalField)
                    AddHandler _person.CommonFields.CollectionChanged, AddressOf PersonOptionFieldValue
                End If
                If (pof IsNot Nothing) Then AddHandler pof.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
            ' Clearing the cache makes the next GetExistingValues call reload instead of keeping
            ' the earlier list.
            _existingOptionalFieldValues = Nothing
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalField"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExistingValues"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
        End Set
    End Property

    Friend ReadOnly Property OptionalField As OptionalField
        Get
            Return _optionalField
        End Get
    End Property

    Public ReadOnly Property OptionalFieldName As String
        Get
            Return _optionalField.Name
        End Get
    End Property

    Public Property OptionalFieldValue As Object
        Get
            ' Person must be set before this is read. A person with no entry for the field yields
            ' Nothing.
            Dim pof = _person.CommonFields.GetPersonOptionalField(_optionalField)
            If (pof Is Nothing) Then
                Return Nothing
            Else
                Return pof.Value
            End If

        End Get
        Set(value As Object)
            Dim pof = _person.CommonFields.GetPersonOptionalField(_optionalField)
            ' The person's entry is created only on the first write, so reading an unset field
            ' never adds one.
            If (pof Is Nothing) Then
                pof = _person.CommonFields.Create(_optionalField)
                AddHandler pof.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
            pof.Value = value
        End Set
    End Property

    Friend ReadOnly Property PersonOptionalField As PersonOptionalField
        Get
            Return _person.CommonFields.GetPersonOptionalField(_optionalField)
        End Get
    End Property

    Private Sub PersonOptionalField_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Name"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldName"))
            Case "Value"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
        End Select
    End Sub

    Private Sub PersonOptionFieldValue(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Dim pof = _person.CommonFields.GetPersonOptionalField(_optionalField)
        ' Add and Remove keep the value handler attached only while the entry is in the
        ' collection. Every other action, such as Reset, only refreshes the value.
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            If e.NewItems.Contains(pof) Then
                AddHandler pof.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            End If
        End If
        If e.Action = Specialized.NotifyCollectionChangedAction.Remove Then
            For Each oldPof In e.OldItems.OfType(Of PersonOptionalField)()
                RemoveHandler oldPof.PropertyChanged, AddressOf PersonOptionalField_PropertyChanged
            Next
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OptionalFieldValue"))
    End Sub

    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            Return _existingOptionalFieldValues
        End Get
    End Property

    Friend Sub GetExistingValues()
        ' Values are loaded at most once per Person assignment. ExistingValues stays Nothing until
        ' this is called.
        If (_existingOptionalFieldValues Is Nothing) Then
            _existingOptionalFieldValues = Valvivio.PersonOptionalField.GetExistingValues(_optionalField)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ExistingValues"))
        End If
    End Sub

#End Region

End Class
