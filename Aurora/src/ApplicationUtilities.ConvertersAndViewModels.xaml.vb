' Provides binding helpers for a settings page: a gateway-type view model nested in the page
' class, two one-way value converters, and a firmware view model. GatewayTypeVM starts at
' Ethernet, raises PropertyChanged when the selection changes, and offers every gateway type as a
' collection view. PersonTypeEditable and AnonymousConverter turn a bound object into a flag for
' the view. EPlexFirmwareViewModel finds the non-legacy firmware in ApplicationSettings that
' matches its family and file type. It does the lookup lazily on first read, or on request through
' GetFirmware.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Forms
Imports Telerik.Windows.Controls

Partial Public Class ApplicationUtilities
    Inherits Page
    Implements INotifyPropertyChanged

    ' ------------------------------------------------------------------------------------------------------------------------
    '                                                       Private Delegates
    ' ------------------------------------------------------------------------------------------------------------------------
#Region "Private Delegates"
    Private Delegate Sub PersonTypeAddItemDelegate(ByVal ptype As PersonType, ByVal list As ObservableCollection(Of PersonType))
    Private Delegate Sub PersonTypeRemoveItemDelegate(ByVal ptype As PersonType, ByVal list As ObservableCollection(Of PersonType))
#End Region

    Public Class GatewayTypeVM
        Implements INotifyPropertyChanged

        Public Sub New()
            _selectedType = Enums.GatewayType.Ethernet
        End Sub
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _selectedType As Enums.GatewayType
        Public Property SelectedType As Enums.GatewayType
            Get
                Return _selectedType
            End Get
            Set(ByVal value As Enums.GatewayType)
                _selectedType = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedType"))
            End Set
        End Property

        Public ReadOnly Property Options As ICollectionView
            Get
                ' Enum.GetValues returns the members sorted by underlying value and builds a new
                ' array on each read.
                Return CollectionViewSource.GetDefaultView([Enum].GetValues(GetType(Enums.GatewayType)))
            End Get
        End Property
    End Class

End Class

Public Class PersonTypeEditable
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' A null value casts to Nothing and returns False; any other type than PersonType makes
        ' CType throw.
        Dim pt As PersonType = CType(value, PersonType)
        If pt IsNot Nothing Then

            ' The comparison uses the type's = operator, and a type not in the list gives -1. The
            ' threshold marks the first two entries (indexes 0 and 1) as not editable: index 1
            ' gives False and index 3 gives True.
            Dim ind As Integer = ApplicationSettings.PersonTypes.ToList.FindIndex(Function(epType) epType = pt)

            If ind >= 2 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Throwing here means bindings using this converter must be one-way.
        Throw New NotImplementedException()
    End Function
End Class

Public Class AnonymousConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value IsNot Nothing Then
            ' Only a null value yields Nothing. A bound object of another type makes the cast
            ' throw.
            Dim smtpSettings As SMTP = CType(value, SMTP)
            ' Any authentication type other than Anonymous counts as authenticated.
            If smtpSettings.AuthenticationType = Enums.SMTPAuthenticationType.Anonymous Then
                Return False
            Else
                Return True
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class


Public Class EPlexFirmwareViewModel
    Implements INotifyPropertyChanged

    Private _family As Enums.EPlexFirmwareFamilyTypes
    Private _type As Enums.EPlexFirmwareFileTypes
    ''' <summary>
    ''' Family and file type are set only here, so the match criteria for the lookup stay fixed for
    ''' the life of the instance.
    ''' </summary>
    Public Sub New(ByVal family As Enums.EPlexFirmwareFamilyTypes, ByVal type As Enums.EPlexFirmwareFileTypes)
        _family = family
        _type = type
    End Sub
    Public ReadOnly Property Family As Enums.EPlexFirmwareFamilyTypes
        Get
            Return _family
        End Get
    End Property
    Public ReadOnly Property Type As Enums.EPlexFirmwareFileTypes
        Get
            Return _type
        End Get
    End Property
    Private _ePlexFirmware As EPlexFirmware
    Public Property Firmware As EPlexFirmware
        Get
            ' The lazy lookup does not raise PropertyChanged. If nothing matches, FirstOrDefault
            ' gives Nothing and the search repeats on every read until a match appears.
            If _ePlexFirmware Is Nothing Then
                _ePlexFirmware = ApplicationSettings.EPlexFirmwareFiles.FirstOrDefault(Function(x) x.FirmwareType = Type AndAlso x.Family = Family AndAlso x.IsLegacy = False)
            End If
            Return _ePlexFirmware
        End Get
        Set(ByVal value As EPlexFirmware)
            _ePlexFirmware = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Firmware"))
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub GetFirmware()
        ' Assigning through the property instead of the field raises PropertyChanged, so bound
        ' views refresh with the newly looked-up firmware.
        Firmware = ApplicationSettings.EPlexFirmwareFiles.FirstOrDefault(Function(x) x.FirmwareType = Type AndAlso x.Family = Family AndAlso x.IsLegacy = False)
    End Sub
End Class
