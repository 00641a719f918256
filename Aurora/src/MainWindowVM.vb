' Holds main-window state: the supported languages, the login state with its visibility flags, and
' the UI culture. The constructor settles the starting culture on a supported one and records it
' as the previous culture. CheckUserLoggedIn compares the login state cached by the last
' UserLoggedIn read with a fresh read, and raises notifications only when the two differ. Setting
' CurrentCulture moves the UI, formatting and localization cultures together, falling back to a
' supported culture.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows

Friend Class MainWindowVM
    Inherits ViewModelBase

    Public Sub New()

        _supportedCultures = New ObservableCollection(Of CultureListItem)
        _supportedCultures.Add(New CultureListItem(New System.Globalization.CultureInfo("en"), "English"))
        _supportedCultures.Add(New CultureListItem(New System.Globalization.CultureInfo("fr"), "Français"))
        _supportedCultures.Add(New CultureListItem(New System.Globalization.CultureInfo("es"), "Español"))
        _supportedCultures.Add(New CultureListItem(New System.Globalization.CultureInfo("pt"), "Português"))
        ' The thread culture, or its neutral parent, must match the culture of an entry, or the UI
        ' culture falls back to English.
        If Not SupportedCultures.Any(Function(x) Object.Equals(x.Culture, Thread.CurrentThread.CurrentUICulture) OrElse
                                         Object.Equals(x.Culture, Thread.CurrentThread.CurrentUICulture.Parent)) Then
            ' For example, fr-CA passes the check through its parent fr, while de-DE fails both
            ' tests and is replaced with English.
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en")
        End If
        ' Seeds PreviousCulture with the resolved starting culture; LanguageHasBeenChanged starts
        ' False.
        _previousCulture = Thread.CurrentThread.CurrentUICulture
        _languageHasBeenChanged = False
    End Sub

    Private _supportedCultures As ObservableCollection(Of CultureListItem)
    Public ReadOnly Property SupportedCultures As ObservableCollection(Of CultureListItem)
        Get
            Return _supportedCultures
        End Get
    End Property

    Public Sub CheckUserLoggedIn()
        ' The left operand is read before the UserLoggedIn getter updates it, so the comparison
        ' sets the old state against the new; a second call with no change raises nothing.
        If _previousUserLoggedIn <> UserLoggedIn Then
            RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedIn"))
            RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("UserLoggedInVisibility"))
            RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("InvertedUserLoggedInVisibility"))
            RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("EnrollNewPeopleInAllSites"))
        End If
    End Sub

    ''' <summary>
    ''' Written only by the UserLoggedIn getter, so each read of that property or of either
    ''' visibility property refreshes it.
    ''' </summary>
    Private _previousUserLoggedIn As Boolean
    Public ReadOnly Property UserLoggedInVisibility As Visibility
        Get
            If UserLoggedIn Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public ReadOnly Property InvertedUserLoggedInVisibility As Visibility
        Get
            If UserLoggedIn Then
                Return Visibility.Collapsed
            Else
                Return Visibility.Visible
            End If
        End Get
    End Property


    Public ReadOnly Property UserLoggedIn As Boolean
        Get
            ' A user counts as logged in only when authenticated with ValvivioAuthentication,
            ' Kerberos, NTLM or Negotiate.
            If Thread.CurrentPrincipal.Identity.IsAuthenticated AndAlso
                (Not (Thread.CurrentPrincipal.Identity.AuthenticationType <> "ValvivioAuthentication" AndAlso
                Thread.CurrentPrincipal.Identity.AuthenticationType <> "Kerberos" AndAlso
                Thread.CurrentPrincipal.Identity.AuthenticationType <> "NTLM") OrElse
                Thread.CurrentPrincipal.Identity.AuthenticationType = "Negotiate") Then
                ' Recording the result here is what lets CheckUserLoggedIn detect a change on its
                ' next call.
                _previousUserLoggedIn = True
                Return True
            Else
                _previousUserLoggedIn = False
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Cached so that each CurrentCulture notification reuses one argument object.
    ''' </summary>
    Private CurrentCulturePropertyChanged As PropertyChangedEventArgs = New PropertyChangedEventArgs("CurrentCulture")

    Private _previousCulture As System.Globalization.CultureInfo
    Public Property PreviousCulture As System.Globalization.CultureInfo
        Get
            Return _previousCulture
        End Get
        Set(value As System.Globalization.CultureInfo)
            _previousCulture = value
        End Set
    End Property

    Private _languageHasBeenChanged As Boolean

    ''' <summary>
    ''' Becomes True on any CurrentCulture assignment, even one that resolves to the culture already
    ''' in use; nothing in this class sets it back to False.
    ''' </summary>
    Public ReadOnly Property LanguageHasBeenChanged As Boolean
        Get
            Return _languageHasBeenChanged
        End Get
    End Property

    Public Property CurrentCulture As System.Globalization.CultureInfo
        Get
            Return Thread.CurrentThread.CurrentUICulture
        End Get
        Set(value As System.Globalization.CultureInfo)
            ' The outgoing UI culture is saved before any change, so PreviousCulture holds what
            ' was in effect when the setter began.
            _languageHasBeenChanged = True
            _previousCulture = Thread.CurrentThread.CurrentUICulture
            ' A value exactly equal to a listed culture is applied to the UI, formatting and
            ' localization cultures alike.
            If SupportedCultures.Where(Function(x) Object.Equals(x.Culture, value)).Count > 0 Then
                Thread.CurrentThread.CurrentUICulture = value
                Thread.CurrentThread.CurrentCulture = value
                Valvivio.ResourceTools.LocalizationExtension.CurrentCulture = value
            Else
                Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en")
                Dim currentUICulture As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentUICulture
                ' The fallback works from the current UI culture rather than from the value: for
                ' pt-BR the part before the hyphen is pt, which is listed, so pt is applied; for
                ' de-DE it is de, which is not listed, so English is applied.
                Dim cultureArray As String() = currentUICulture.ToString.Split("-"c)
                If cultureArray.Length > 0 Then
                    Dim cult As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(cultureArray(0))
                    If SupportedCultures.Any(Function(x) Object.Equals(x.Culture, cult)) Then culture = cult
                End If
                Thread.CurrentThread.CurrentUICulture = culture
                Thread.CurrentThread.CurrentCulture = culture
                Valvivio.ResourceTools.LocalizationExtension.CurrentCulture = culture
            End If
            ' Raised on both branches, so bindings refresh even when the fallback chose the
            ' culture.
            RaisePropertyChangedEvent(Me, CurrentCulturePropertyChanged)
        End Set
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
