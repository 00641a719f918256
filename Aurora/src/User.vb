Imports System.Device
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Linq.Mapping
Imports System.DirectoryServices
Imports System.Runtime.Serialization
Imports System.Security.Principal

Partial Public Class [User]
    Inherits Template

    ''' <summary>
    ''' A new account reads "New User" until renamed. The values go through the setters, not
    ''' straight into the fields.
    ''' </summary>
    Sub New()
        MyBase.New()

        GivenName = "New"
        Surname = "User"
    End Sub

#Region "Properties"


    ''' <summary>
    ''' Auto-property with no change notification, so a view bound to APIKey won't refresh when code
    ''' replaces it.
    ''' </summary>
    Public Property APIKey As String

    ''' <summary>
    ''' Each property-name constant must match its property's name exactly. NotifyPropertyChanged
    ''' passes it on, and a mismatch leaves bindings stale with no error.
    ''' </summary>
    Public Const _UsernamePropertyName As String = "Username"
    Private _Username As String
    ''' <summary>
    ''' Sets and gets the Username property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            ' VB string <> treats Nothing and "" as equal, so assigning "" over Nothing (or the
            ' reverse) keeps the old value and raises nothing. Every string setter below follows
            ' this pattern.
            If _Username <> value Then
                _Username = value
                NotifyPropertyChanged(_UsernamePropertyName)
            End If
        End Set
    End Property

    Public Const _TimeZonePropertyName As String = "TimeZone"
    Private _TimeZone As String
    ''' <summary>
    ''' Sets and gets the TimeZone property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property TimeZone() As String
        Get
            Return _TimeZone
        End Get
        Set(ByVal value As String)
            If _TimeZone <> value Then
                _TimeZone = value
                NotifyPropertyChanged(_TimeZonePropertyName)
            End If
        End Set
    End Property

    Public Const _ThemePropertyName As String = "Theme"
    Private _Theme As String
    ''' <summary>
    ''' Sets and gets the Theme property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property Theme() As String
        Get
            Return _Theme
        End Get
        Set(ByVal value As String)
            If _Theme <> value Then
                _Theme = value
                NotifyPropertyChanged(_ThemePropertyName)
            End If
        End Set
    End Property

    Public Const _LocalePropertyName As String = "Locale"
    Private _Locale As String
    ''' <summary>
    ''' Sets and gets the Locale property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property Locale() As String
        Get
            Return _Locale
        End Get
        Set(ByVal value As String)
            If _Locale <> value Then
                _Locale = value
                NotifyPropertyChanged(_LocalePropertyName)
            End If
        End Set
    End Property

    Public Const _RolePropertyName As String = "Role"
    Private _Role As String
    ''' <summary>
    ''' Sets and gets the Role property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property Role() As String
        Get
            Return _Role
        End Get
        Set(ByVal value As String)
            If _Role <> value Then
                _Role = value
                NotifyPropertyChanged(_RolePropertyName)
            End If
        End Set
    End Property

    Public Const _DateFormatPropertyName As String = "DateFormat"
    Private _DateFormat As String
    ''' <summary>
    ''' Sets and gets the DateFormat property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property DateFormat() As String
        Get
            Return _DateFormat
        End Get
        Set(ByVal value As String)
            If _DateFormat <> value Then
                _DateFormat = value
                NotifyPropertyChanged(_DateFormatPropertyName)
            End If
        End Set
    End Property

    Public Const _PhoneNumberPropertyName As String = "PhoneNumber"
    Private _PhoneNumber As String
    ''' <summary>
    ''' Sets and gets the PhoneNumber property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property PhoneNumber() As String
        Get
            Return _PhoneNumber
        End Get
        Set(ByVal value As String)
            If _PhoneNumber <> value Then
                _PhoneNumber = value
                NotifyPropertyChanged(_PhoneNumberPropertyName)
            End If
        End Set
    End Property

    Public Const _MiddleNamePropertyName As String = "MiddleName"
    Private _MiddleName As String
    ''' <summary>
    ''' Sets and gets the MiddleName property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property MiddleName() As String
        Get
            Return _MiddleName
        End Get
        Set(ByVal value As String)
            If _MiddleName <> value Then
                _MiddleName = value
                NotifyPropertyChanged(_MiddleNamePropertyName)
            End If
        End Set
    End Property

    Public Const _SurnamePropertyName As String = "Surname"
    Private _Surname As String
    ''' <summary>
    ''' Sets and gets the Surname property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    <DataMember>
    Public Property Surname() As String
        Get
            Return _Surname
        End Get
        Set(ByVal value As String)
            ' Surname is the only member here marked DataMember. The other properties carry no
            ' serialization attribute.
            If _Surname <> value Then
                _Surname = value
                NotifyPropertyChanged(_SurnamePropertyName)
            End If
        End Set
    End Property

    Public Const _EmailPropertyName As String = "Email"
    Private _Email As String
    ''' <summary>
    ''' Sets and gets the Email property.
    ''' Changes to that property's value raise the PropertyChanged event.
    ''' </summary>
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            If _Email <> value Then
                _Email = value
                NotifyPropertyChanged(_EmailPropertyName)
            End If
        End Set
    End Property

#Region "Live Values"

    ''' <summary>
    ''' A live value rather than one of the notifying properties. Its setter raises no
    ''' PropertyChanged, so bindings to TimeZoneInfo don't refresh on change.
    ''' </summary>
    Private _TimeZoneInfo As TimeZoneInfo
    Public Property TimeZoneInfo As TimeZoneInfo
        Get
            Return _TimeZoneInfo
        End Get
        Set(ByVal value As TimeZoneInfo)
            ' Compares by reference, so a different instance for the same zone still replaces the
            ' field.
            If _TimeZoneInfo IsNot value Then
                _TimeZoneInfo = value

            End If
        End Set
    End Property

#End Region

#End Region

End Class
