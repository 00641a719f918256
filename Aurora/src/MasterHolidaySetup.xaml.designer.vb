Option Strict On
Option Explicit On

Partial Public Class MasterHolidaySetup
    Inherits Global.System.Windows.Controls.Page
    Implements Global.System.Windows.Markup.IComponentConnector, Global.System.Windows.Markup.IStyleConnector
    
    
    Friend WithEvents AddButton As Global.System.Windows.Controls.Button
    
    Friend WithEvents HolidayListing As Global.System.Windows.Controls.ListView
    
    Friend WithEvents HolidayDetails As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents HolidayDetailsContent As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents RecurrenceDetails As Global.System.Windows.Controls.Grid
    
    Friend WithEvents HolidayRecurrenceModes As Global.System.Windows.Controls.ComboBox
    
    Private _contentLoaded As Boolean
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/Aurora;component/masterholidaysetup.xaml", Global.System.UriKind.Relative)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Private Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.AddButton = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 2) Then
            Me.HolidayListing = CType(target,Global.System.Windows.Controls.ListView)
            Return
        End If
        If (connectionId = 4) Then
            Me.HolidayDetails = CType(target,Global.System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.HolidayDetailsContent = CType(target,Global.System.Windows.Controls.DockPanel)
            Return
        End If
        If (connectionId = 6) Then
            Me.RecurrenceDetails = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 7) Then
            Me.HolidayRecurrenceModes = CType(target,Global.System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 8) Then
            
            AddHandler CType(target,Global.System.Windows.Controls.Button).Click, New Global.System.Windows.RoutedEventHandler(AddressOf Me.FirmwareInformation)
            Return
        End If
        Me._contentLoaded = true
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never), _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"), _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"), _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")> _
    Private Sub System_Windows_Markup_IStyleConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IStyleConnector.Connect

        If (connectionId = 3) Then
            AddHandler CType(target,Global.System.Windows.Controls.Button).Click, New Global.System.Windows.RoutedEventHandler(AddressOf Me.DeleteButton_Click)
        End If


    End Sub
End Class
