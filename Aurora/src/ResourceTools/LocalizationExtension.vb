Imports System.Globalization
Imports System.Resources
Imports System.Threading
Imports System.Windows.Markup

Namespace ResourceTools

    ''' <summary>
    ''' Looks up localized text by key, in code (GetResource, GetEnumResource) and in XAML as a markup
    ''' extension: {RT:Localization Key}. resourceFile names a resource set ("BubbleBarResources",
    ''' "BaseDataValidation"); Nothing looks in the client's AuroraResources, then in the library's
    ''' resources.
    ''' </summary>
    <MarkupExtensionReturnType(GetType(Object))>
    Public Class LocalizationExtension
        Inherits MarkupExtension

        Private Shared _currentCulture As CultureInfo

        ''' <summary>Raised when CurrentCulture is set to another culture.</summary>
        Public Shared Event CurrentCultureChanged()

        Public Sub New()
        End Sub

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub

        <ConstructorArgument("key")>
        Public Property Key As String

        Public Property ResourceFile As String

        ''' <summary>The text shown when the key has no resource (else the key itself).</summary>
        Public Property DefaultText As String

        ''' <summary>The culture the lookups use; the thread's UI culture until it is set.</summary>
        Public Shared Property CurrentCulture As CultureInfo
            Get
                If _currentCulture Is Nothing Then Return Thread.CurrentThread.CurrentUICulture
                Return _currentCulture
            End Get
            Set(value As CultureInfo)
                Dim changed As Boolean = _currentCulture Is Nothing OrElse Not _currentCulture.Equals(value)
                _currentCulture = value
                If changed Then RaiseEvent CurrentCultureChanged()
            End Set
        End Property

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Dim value As Object = GetResource(Key, ResourceFile)
            If IsNothingOrEmpty(value) Then Return If(DefaultText, Key)
            Return value
        End Function

        ''' <summary>
        ''' The resource under key: a string, or for an image key the image. An unknown key gives
        ''' Nothing.
        ''' </summary>
        Public Shared Function GetResource(ByVal key As String, Optional ByVal resourceFile As String = Nothing) As Object
            If String.IsNullOrEmpty(key) Then Return Nothing
            Dim culture As CultureInfo = CurrentCulture
            Dim value As Object = Nothing
            Select Case resourceFile
                Case "BubbleBarResources"
                    value = My.Resources.BubbleBarResources.ResourceManager.GetObject(key, culture)
                Case "RadImageEditor"
                    value = My.Resources.RadImageEditor.ResourceManager.GetObject(key, culture)
                Case "BaseDataValidation"
                    value = Utils.DataValidationResourceManager.GetString(key, culture)
                Case "EnumResource"
                    value = Utils.GetEnumResource(key, culture)
            End Select
            If IsNothingOrEmpty(value) Then value = My.Resources.AuroraResources.ResourceManager.GetObject(key, culture)
            If IsNothingOrEmpty(value) Then value = Utils.GetResource(key, culture)
            Return value
        End Function

        Private Shared Function IsNothingOrEmpty(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0)
        End Function

        ''' <summary>The text of an enumeration value, or of its name.</summary>
        Public Shared Function GetEnumResource(ByVal value As Object, Optional ByVal resourceFile As String = Nothing) As String
            If value Is Nothing Then Return Nothing
            If TypeOf value Is [Enum] Then Return Utils.GetEnumResource(DirectCast(value, [Enum]))
            Dim text As String = Utils.GetEnumResource(CStr(value), CurrentCulture)
            If String.IsNullOrEmpty(text) Then text = CStr(GetResource(CStr(value), resourceFile))
            Return text
        End Function

        ''' <summary>Text by key for XAML bindings: Path='[Key]' on this source.</summary>
        Public Shared ReadOnly Property LocalizationManager As New LocalizationIndexer()

        ''' <summary>
        ''' Attached (inherited): the resource namespace a page's texts come from, e.g.
        ''' BaseNameSpace="Valvivio.Resources".
        ''' </summary>
        Public Shared ReadOnly BaseNameSpaceProperty As DependencyProperty = DependencyProperty.RegisterAttached("BaseNameSpace", GetType(String), GetType(LocalizationExtension), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

        Public Shared Function GetBaseNameSpace(ByVal element As DependencyObject) As String
            Return CStr(element.GetValue(BaseNameSpaceProperty))
        End Function

        Public Shared Sub SetBaseNameSpace(ByVal element As DependencyObject, ByVal value As String)
            element.SetValue(BaseNameSpaceProperty, value)
        End Sub

        ''' <summary>
        ''' Attached: True keeps the element's Language on CurrentCulture, now and whenever it changes.
        ''' </summary>
        Public Shared ReadOnly BindLanguageProperty As DependencyProperty = DependencyProperty.RegisterAttached("BindLanguage", GetType(Boolean), GetType(LocalizationExtension), New PropertyMetadata(False, AddressOf OnBindLanguageChanged))

        Public Shared Function GetBindLanguage(ByVal element As DependencyObject) As Boolean
            Return CBool(element.GetValue(BindLanguageProperty))
        End Function

        Public Shared Sub SetBindLanguage(ByVal element As DependencyObject, ByVal value As Boolean)
            element.SetValue(BindLanguageProperty, value)
        End Sub

        Private Shared Sub OnBindLanguageChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim element As FrameworkElement = TryCast(d, FrameworkElement)
            If element Is Nothing OrElse Not CBool(e.NewValue) Then Return
            Dim apply As CurrentCultureChangedEventHandler =
                Sub()
                    If GetBindLanguage(element) Then element.Language = XmlLanguage.GetLanguage(CurrentCulture.IetfLanguageTag)
                End Sub
            apply()
            AddHandler CurrentCultureChanged, apply
        End Sub

    End Class

    ''' <summary>Looks a key up as LocalizationExtension.GetResource does, through an indexer.</summary>
    Public Class LocalizationIndexer

        Default Public ReadOnly Property Item(ByVal key As String) As Object
            Get
                Return LocalizationExtension.GetResource(key, Nothing)
            End Get
        End Property

    End Class

End Namespace
