' Decides what the current user may do with people, their credentials and user accounts. The
' converter first works out which Person the bound object belongs to. It may replace the parameter
' with an add role when that object is new. It then tests the thread principal against the role or
' roles. When EditVisitorsOnly is held, a granted role still counts only for people whose type is
' a visitor. User accounts are answered straight away without a Person check, and unknown types
' yield Nothing.
Imports System.Globalization
Imports System.Windows.Data


Friend Class VOURoleToVisibilityConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (value Is Nothing) Then Return Nothing
        Dim systemprincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim person As Person = Nothing
        ' Types are compared exactly, so a subclass of any listed type falls to Case Else, leaves
        ' person as Nothing and ends in Nothing.
        Select Case value.GetType
            Case GetType(Person)
                person = TryCast(value, Person)
                ' An unsaved Person is judged by Add-People. Bindings whose parameter mentions
                ' PersonPhotos keep their own roles, so photo controls stay separately controlled.
                If person.IsNew AndAlso Not HasPhotoRole(parameter) Then
                    'trick to force only one option on people.. hard-coded parameters are bad...
                    parameter = "Add-People"
                End If
            Case GetType(Credential)
                ' A Credential's Parent must be a Person; the new-credential override then
                ' replaces the parameter with Add-Credentials.
                person = CType(CType(value, Credential).Parent, Person)
                If CType(value, Credential).IsNew Then
                    parameter = "Add-Credentials"
                End If
            Case GetType(CredentialSiteViewModel)
                ' The view model reaches its person through the wrapped Credential, and that
                ' credential's IsNew decides the override.
                person = CType(value, CredentialSiteViewModel).Credential.Person
                If CType(value, CredentialSiteViewModel).Credential.IsNew Then
                    parameter = "Add-Credentials"
                End If
            Case GetType(CredentialSettingsBySite)
                person = CType(CType(value, CredentialSettingsBySite).Parent, Person)
                If CType(value, CredentialSettingsBySite).IsNew Then
                    parameter = "Add-Credentials"
                End If
            ' User accounts return here with a result shaped by target type. The EditVisitorsOnly
            ' rule below never applies to them.
            Case GetType(ValvivioPrincipal) 'yes its bad form to hardcode parameter.. but we have to check IsNew 
                Dim User As ValvivioPrincipal = TryCast(value, ValvivioPrincipal)
                If User.IsNew Then
                    parameter = "Add-Users"
                End If
                'Convert as appropriate
                Select Case targetType
                    Case GetType(Boolean)
                        Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), True, False)
                    Case GetType(Visibility)
                        Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), Visibility.Visible, Visibility.Collapsed)
                    Case Else
                        Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), True, False)
                End Select
            Case Else

        End Select
        If systemprincipal IsNot Nothing AndAlso person IsNot Nothing Then
            'Convert as appropriate
            Select Case targetType
                Case GetType(Boolean)
                    ' When the role test passes, holding EditVisitorsOnly still denies
                    ' non-visitors. A user with Edit-People and EditVisitorsOnly gets False for an
                    ' employee and True for a visitor.
                    Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), If(Not person.Type.IsVisitor AndAlso systemprincipal.IsInRole("EditVisitorsOnly"), False, True), False)
                Case GetType(Visibility)
                    ' The same rule expressed as Visibility: a granted role shows the control
                    ' unless the visitors-only restriction hides it for a non-visitor.
                    Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), If(Not person.Type.IsVisitor AndAlso systemprincipal.IsInRole("EditVisitorsOnly"), Visibility.Collapsed, Visibility.Visible), Visibility.Collapsed)
                Case Else
                    Return If(CBool(TestIsInRole(systemprincipal, parameter, True, False)), If(Not person.Type.IsVisitor AndAlso systemprincipal.IsInRole("EditVisitorsOnly"), False, True), False)
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An array parameter matches when any non-empty element contains "PersonPhotos". A single
    ''' parameter is read through ToString, so it must not be Nothing.
    ''' </summary>
    Private Function HasPhotoRole(parameter As Object) As Boolean
        If TypeOf parameter Is Array Then 'allow for multiple parameters in xaml
            For Each role As Object In CType(parameter, Array)
                If role IsNot Nothing AndAlso CStr(role).Contains("PersonPhotos") Then Return True
            Next
            Return False
        End If
        Return parameter.ToString.Contains("PersonPhotos")
    End Function

    ''' <summary>
    ''' Any one matching role in an array grants truePart. A single parameter is tested as one role
    ''' name.
    ''' </summary>
    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        If TypeOf parameter Is Array Then 'allow for multiple parameters in xaml
            For Each role As Object In CType(parameter, Array)
                If principal.IsInRole(CStr(role)) Then Return truePart
            Next
            Return falsePart
        Else 'assume single parameter
            Return If(principal.IsInRole(CStr(parameter)), truePart, falsePart)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
