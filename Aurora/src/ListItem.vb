' Provides list-item view models whose display Name is looked up from localized resources.
' ValvivioListItem resolves Name at construction, and subclasses add a value, a number, an enum or
' a selection flag. ListItem copies name-like property changes from a value that raises
' PropertyChanged. DeviceTransactionEnumListItem builds one TransactionEnumListItem per member of
' an enum type and pushes its own IsSelected to the enabled children, but only when it was given
' TransactionSettings.
Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Base for every item type here; Validate returns True unconditionally, so these items never
''' report errors.
''' </summary>
Friend MustInherit Class ValvivioListItem
    Inherits ViewModelBase

    Private NameChangedEventArgs As New PropertyChangedEventArgs("Name")

    Protected _nameResourceKey As String
    Protected _resourceKey As String
    Private WithEvents locResources As Valvivio.ResourceTools.LocalizationExtension


    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaisePropertyChangedEvent(Me, NameChangedEventArgs)
        End Set
    End Property
    Private _name As String


    Public Sub New(nameResourceKey As String, Optional resourceKey As String = "")

        _nameResourceKey = nameResourceKey
        _resourceKey = resourceKey

        ' An empty resourceKey uses the default resource source, "TransactionTypes" goes through
        ' Utils.GetEnumResource, and any other key is passed to GetResource as the source.
        If String.IsNullOrEmpty(resourceKey) Then
            ' Assigning the field, not the property, keeps construction from raising a Name change
            ' notification.
            _name = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, Nothing))
        Else
            If _resourceKey = "TransactionTypes" Then
                _name = Utils.GetEnumResource(_nameResourceKey)
            Else
                _name = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, _resourceKey))
            End If

        End If

    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Re-reads Name with the stored keys through the property setter, so bound views receive a
    ''' Name change; unlike the constructor, it sends every non-empty resourceKey to GetResource.
    ''' </summary>
    Private Sub CultureChanged()
        If String.IsNullOrEmpty(_resourceKey) Then
            Name = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, Nothing))
        Else
            Name = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, _resourceKey))
        End If
    End Sub

End Class

Friend Class ListItem
    Inherits ValvivioListItem

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value

            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)

        End Set
    End Property
    Private _isSelected As Boolean
    Private IsSelectedPropertyChangedEventArgs = New PropertyChangedEventArgs(propertyName:="IsSelected")

    Public Property Value As Object
        Get
            Return _value

        End Get
        Set(value As Object)

            _value = value

            RaisePropertyChangedEvent(Me, ValuePropertyChangedEventArgs)

        End Set
    End Property
    Private _value As Object
    Private ValuePropertyChangedEventArgs = New PropertyChangedEventArgs(propertyName:="Value")

    Public Sub New()
        ' With empty keys, the base constructor looks up an empty resource key for Name.
        MyBase.New(nameResourceKey:="", resourceKey:="")
    End Sub

''' <summary>
''' Name is chosen in order: a resolved resource key, then the explicit name, then value.ToString().
''' Example: New(42) gives Name "42".
''' </summary>
Public Sub New(value As Object, Optional nameResourceKey As String = "", Optional ByRef name As String = "")
        MyBase.New(nameResourceKey:=nameResourceKey, resourceKey:="")

        If String.IsNullOrEmpty(nameResourceKey) Then
            Me.Name = name
            If String.IsNullOrEmpty(Me.Name) And value IsNot Nothing Then
                Me.Name = value.ToString
            End If

        End If

        Me.Value = value

        ' When the value itself raises PropertyChanged, the item subscribes so that renames of the
        ' value flow into this item's Name.
        If value IsNot Nothing AndAlso GetType(INotifyPropertyChanged).IsAssignableFrom(value.GetType()) Then
            AddHandler DirectCast(value, INotifyPropertyChanged).PropertyChanged, AddressOf ValuePropertyChanged
        End If

    End Sub

    Private Sub ValuePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Any property name containing "Name" triggers the copy; its current value is read by
        ' reflection from Value and assigned through the Name setter, which raises the
        ' notification.
        If e.PropertyName IsNot Nothing AndAlso e.PropertyName.Contains("Name") Then
            'Appearently the object has been modified, lets get the property and force a change notification

            Dim prop = Value.GetType().GetProperty(e.PropertyName)
            Dim nameProp = Me.GetType().GetProperty("Name")

            Name = prop.GetValue(Value, Nothing)

        End If

    End Sub

End Class

Friend Class NumberedListItem
    Inherits ValvivioListItem
    Public Property Number As Integer

    ''' <summary>
    ''' Number is stored as given and plays no part in resolving Name.
    ''' </summary>
    Public Sub New(number As Integer, nameResourceKey As String)
        MyBase.New(nameResourceKey:=nameResourceKey, resourceKey:="")
        Me.Number = number
    End Sub
End Class

Friend Class EnumListItem
	Inherits ValvivioListItem
    Public Property TheEnum As [Enum]
        Get
            Return _theEnum
        End Get
        Set(ByVal value As [Enum])
            _theEnum = value
            RaisePropertyChangedEvent(Me, TheEnumPropertyChangedEventArgs)
        End Set
    End Property
    Private _theEnum As [Enum]
    Private TheEnumPropertyChangedEventArgs = New PropertyChangedEventArgs(propertyName:="TheEnum")

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)
        End Set
    End Property
    Private _isSelected As Boolean
    Private IsSelectedPropertyChangedEventArgs = New PropertyChangedEventArgs(propertyName:="IsSelected")

	''' <summary>
	''' A non-empty nameKey lets the base constructor resolve Name with resourceKey. Otherwise the
	''' enum member's name becomes the key and is looked up in the default source. Example: a member
	''' Open with no matching resource displays "Open".
	''' </summary>
	Public Sub New(theEnum As [Enum], Optional ByVal nameKey As String = "", Optional ByVal resourceKey As String = "")
        MyBase.New(nameKey, resourceKey)

        If Not String.IsNullOrEmpty(nameKey) Then
            _nameResourceKey = nameKey
        Else
            _nameResourceKey = [Enum].GetName(theEnum.GetType(), theEnum)
            ' This replaces the Name the base constructor produced from the empty key.
            Name = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource(_nameResourceKey, Nothing))
            If String.IsNullOrEmpty(Name) Then
                Name = _nameResourceKey
            End If
        End If

        Me.TheEnum = theEnum

	End Sub

End Class

''' <summary>
''' Every instance passes "TransactionTypes", so its Name comes from Utils.GetEnumResource(nameKey).
''' IsEnabled is fixed at construction, and the two-argument constructor enables the item.
''' </summary>
Friend Class TransactionEnumListItem
    Inherits EnumListItem


    Public ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property
    Private _isEnabled As Boolean


    Public Sub New(theEnum As [Enum], nameKey As String)
        MyBase.New(theEnum, nameKey, resourceKey:="TransactionTypes")
        Me._isEnabled = True
    End Sub

    Public Sub New(theEnum As [Enum], isEnabled As Boolean, nameKey As String)
        MyBase.New(theEnum, nameKey, resourceKey:="TransactionTypes")
        Me._isEnabled = isEnabled
    End Sub
End Class
''' <summary>
''' Groups every member of one enum type under a device-type label, as TransactionEnumListItem
''' children.
''' </summary>
Friend Class DeviceTransactionEnumListItem
    Inherits ValvivioListItem

    Private IsSelectedPropertyChangedEventArgs As New PropertyChangedEventArgs(propertyName:="IsSelected")
    Private IsVisiblePropertyChangedEventArgs As New PropertyChangedEventArgs(propertyName:="IsVisible")
    Private TransactionSettingsPropertyChangedEventArgs As New PropertyChangedEventArgs(propertyName:="TransactionSettings")

    Public ReadOnly Property Enums As List(Of TransactionEnumListItem)
        Get
            Return _enums
        End Get
    End Property
    Private _enums As New List(Of TransactionEnumListItem)

    Public Property IsVisible As Visibility
        Get
            Return _isVisible
        End Get
        Set(value As Visibility)
            _isVisible = value

            RaisePropertyChangedEvent(Me, IsVisiblePropertyChangedEventArgs)

        End Set
    End Property
    Private _isVisible As Visibility = Visibility.Collapsed


    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            ' Without TransactionSettings the flag is forced to False, and the notification is
            ' still raised so a bound checkbox snaps back. With settings, disabled children keep
            ' their own selection.
            If transactionSettings IsNot Nothing Then
                _isSelected = value
                For Each enumListItem In Me.Enums
                    If enumListItem.IsEnabled Then
                        enumListItem.IsSelected = value
                    End If
                Next

            Else
                _isSelected = False
            End If

            RaisePropertyChangedEvent(Me, IsSelectedPropertyChangedEventArgs)

        End Set
    End Property
    Private _isSelected As Boolean

    Private transactionSettings As TransactionSettings

    Public Sub New(deviceType As Enums.DeviceType, theEnum As [Enum], newTransactionSettings As TransactionSettings)
        ' CInt(deviceType) is passed to a String parameter, so the device type's numeric value, as
        ' text, becomes the resource key.
        MyBase.New(nameResourceKey:=CInt(deviceType), resourceKey:="")

        Dim enumValues = [Enum].GetValues(theEnum.GetType())

        For Each enm In enumValues
            ' Each member's ToString() text is the nameKey, and each child is created enabled.
            Dim enumListItem = New TransactionEnumListItem(DirectCast(enm, [Enum]), enm.ToString())
            Me.Enums.Add(enumListItem)
        Next

        Me.transactionSettings = newTransactionSettings

    End Sub

    ''' <summary>
    ''' This overload leaves transactionSettings Nothing, so IsSelected on such an item always stays
    ''' False.
    ''' </summary>
    Public Sub New(deviceType As Enums.DeviceType, theEnum As [Enum])
        MyBase.New(nameResourceKey:=CInt(deviceType), resourceKey:="")

        Dim enumValues = [Enum].GetValues(theEnum.GetType())

        For Each enm In enumValues
            Dim enumListItem = New TransactionEnumListItem(DirectCast(enm, [Enum]), enm.ToString())
            Me.Enums.Add(enumListItem)
        Next

    End Sub


End Class
