Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Aurora_Update_Process.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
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
        Friend ReadOnly Property ACSNetEplex_exe() As String
            Get
                Return ResourceManager.GetString("ACSNetEplex_exe", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Aurora_Virtual_Elevator_Communications() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Aurora_Virtual_Elevator_Communications", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraAgent() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraAgent", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraBaseClassLibrary() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraBaseClassLibrary", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraBaseClassLibraryExt() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraBaseClassLibraryExt", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraClientEXE() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraClientEXE", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraClientHelp() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraClientHelp", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property JallaTra() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("JallaTra", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraDBMaintenance() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraDBMaintenance", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraDSCComms() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraDSCComms", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraEnhancedLockdown() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraEnhancedLockdown", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraReverseComms() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraReverseComms", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property AuroraStandardComms() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("AuroraStandardComms", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property BouncyCastle_Crypto() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("BouncyCastle_Crypto", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Device_ClientService() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Device_ClientService", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Renrara_Devices_Encoders() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Renrara_Devices_Encoders", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property EPLEXKnownObjects() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("EPLEXKnownObjects", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property EPLEXTools() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("EPLEXTools", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property es_Aurora_resources1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("es_Aurora_resources1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property es_BaseClassLibrary_resources1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("es_BaseClassLibrary_resources1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property fr_Aurora_resources1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("fr_Aurora_resources1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property fr_BaseClassLibrary_resources1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("fr_BaseClassLibrary_resources1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property GCPublisherSubscriberManager() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("GCPublisherSubscriberManager", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property GenericToolBox() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("GenericToolBox", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property GenuineChannels() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("GenuineChannels", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ICSharpCode_SharpZipLib() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ICSharpCode_SharpZipLib", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property InTheHand_Net_Personal() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("InTheHand_Net_Personal", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property InTheHand_Net_Personal1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("InTheHand_Net_Personal1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_DeviceMessage_Lib() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_DeviceMessage_Lib", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Common_Encoding() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Common_Encoding", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Common_Interfaces() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Common_Interfaces", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Common_Logging() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Common_Logging", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Common_SignalR() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Common_SignalR", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Mifare_Cards() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Mifare_Cards", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Mifare_Common() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Mifare_Common", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Lodging_Tool_Helper() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Lodging_Tool_Helper", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_Serialization_Helper() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_Serialization_Helper", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Symelor_USBDevices_Lib() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Symelor_USBDevices_Lib", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property SymelorKnownObjects() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SymelorKnownObjects", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property SymelorToolbox() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SymelorToolbox", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Valvivio_Aurora_Logo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Valvivio_Aurora_Logo", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Valvivio_Aurora_Milestone_Viewer() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Valvivio_Aurora_Milestone_Viewer", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Valvivio_Cryptography() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Valvivio_Cryptography", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property log4net() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("log4net", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_AspNet_SignalR_Client() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_AspNet_SignalR_Client", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_Expression_Encoder() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_Expression_Encoder", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_ConnectionInfo() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_ConnectionInfo", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_Management_Sdk_Sfc() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_Management_Sdk_Sfc", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_Smo() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_Smo", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_SmoExtended() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_SmoExtended", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_SqlClrProvider() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_SqlClrProvider", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Microsoft_SqlServer_SqlEnum() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Microsoft_SqlServer_SqlEnum", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property MSR206() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("MSR206", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Multi_Segment_Gateway_Commmands() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Multi_Segment_Gateway_Commmands", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Newtonsoft_Json() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Newtonsoft_Json", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property PPCListsWin() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("PPCListsWin", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property pt_Aurora_resources() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("pt_Aurora_resources", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property pt_BaseClassLibrary_resources() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("pt_BaseClassLibrary_resources", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Registration_Client_NetFramework() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Registration_Client_NetFramework", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property SolusCommunicationLibrary() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("SolusCommunicationLibrary", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property System_Net_Http_Formatting() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("System_Net_Http_Formatting", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property System_Windows_Interactivity() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("System_Windows_Interactivity", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Telerik_Reporting() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Telerik_Reporting", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property ToolResources() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("ToolResources", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property usbLib() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("usbLib", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property UsbLibrary() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("UsbLibrary", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property VideoOS_Platform_SDK() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("VideoOS_Platform_SDK", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property VistaDB_5_NET40() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("VistaDB_5_NET40", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property WirelessTools() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("WirelessTools", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property WirelessToolsExtension() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("WirelessToolsExtension", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property xxTEA() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("xxTEA", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Byte[].
        '''</summary>
        Friend ReadOnly Property Zigbee_Framing_Library() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Zigbee_Framing_Library", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
    End Module
End Namespace
