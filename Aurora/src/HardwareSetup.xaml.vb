Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Markup

Partial Public Class HardwareSetup
	Inherits Page
	Implements IAuroraSetupControl, IComponentConnector


#Region "Properties "

	''' <summary>
	''' Shared, so every instance of the page uses this one command object. Command bindings match
	''' it by reference, so the same field must be used wherever the command is raised or handled.
	''' </summary>
	Public Shared CreateHardwareCommand As New Windows.Input.RoutedCommand
	''' <summary>
	''' Registered under the name "SiteVM", not "SiteViewModel", so bindings and GetValue calls must
	''' use "SiteVM". No metadata is passed, so the value is Nothing until one is set.
	''' </summary>
	Friend Shared SiteViewModelProperty As DependencyProperty = DependencyProperty.Register("SiteVM",
																							GetType(SiteViewModel),
																							GetType(HardwareSetup))

	''' <summary>
	''' Filled only in the constructor, by setting Source to a pack URI after InitializeComponent. A
	''' URI that does not resolve makes the constructor throw.
	''' </summary>
	Private stylesDictionary As New ResourceDictionary

	''' <summary>
	''' Declared WithEvents, so any Handles clauses on this field move to the new view whenever it
	''' is reassigned, and detach when it is set to Nothing.
	''' </summary>
	Private WithEvents mainTabCollectionView As System.Windows.Data.CollectionView

	''' <summary>
	''' Caches the previous main tab's index.
	''' </summary>
	Private _previousTabIndex As Integer = 0
	''' <summary>
	'''  Manages the navigation of the Setup controls('sub pages').
	''' </summary>
	Private _pageManager As AuroraSetupPageManager
	''' <summary>
	''' A class-level Dim is Private, the same as the fields above.
	''' </summary>
	Dim clickSenderPopup As Primitives.Popup

#End Region

#Region "Controls "

#End Region

#Region "Event "

#End Region

#Region "Constructors "

	''' <summary>
	''' Order matters here: the page manager first, then the markup, then the style dictionary. Code
	''' run during InitializeComponent sees stylesDictionary still empty.
	''' </summary>
	Public Sub New()

		MyBase.New()


		' Created before InitializeComponent so that _pageManager is already set while the markup
		' builds and connects the child controls and their events. Owner points back at this page.
		Me._pageManager = New AuroraSetupPageManager() With {.Owner = Me}

		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		Me.stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")

	End Sub

#End Region

End Class
