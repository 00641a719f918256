Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Class RegularExpressions

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.RegularExpressions", GetType(RegularExpressions).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Byte17CardFormat() As String
            Get
                Return ResourceManager.GetString("Byte17CardFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property emailRegPattern() As String
            Get
                Return ResourceManager.GetString("emailRegPattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GenericCardAndBatchFormat() As String
            Get
                Return ResourceManager.GetString("GenericCardAndBatchFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GenericCardAndDecBatchFormat() As String
            Get
                Return ResourceManager.GetString("GenericCardAndDecBatchFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GenericOEMCardAndBatchFormat() As String
            Get
                Return ResourceManager.GetString("GenericOEMCardAndBatchFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property hexColorPattern() As String
            Get
                Return ResourceManager.GetString("hexColorPattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KCDevicePattern() As String
            Get
                Return ResourceManager.GetString("KCDevicePattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ValvivioCardFormat() As String
            Get
                Return ResourceManager.GetString("ValvivioCardFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LargeCardDecimalFormat() As String
            Get
                Return ResourceManager.GetString("LargeCardDecimalFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LargeCardHexFormat() As String
            Get
                Return ResourceManager.GetString("LargeCardHexFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LicensePattern() As String
            Get
                Return ResourceManager.GetString("LicensePattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property MACAddressPattern() As String
            Get
                Return ResourceManager.GetString("MACAddressPattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PasswordComplexityPattern() As String
            Get
                Return ResourceManager.GetString("PasswordComplexityPattern", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SerialNumberPattern() As String
            Get
                Return ResourceManager.GetString("SerialNumberPattern", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
