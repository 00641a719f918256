Imports System.ComponentModel

''' <summary>
''' The system's licenses as SoftwareRegistration holds them: the main licenses (Basic,
''' Enterprise, the modules) or, for additionalLicenses, the client and reverse network packs.
''' The rows come from DAL.License.
''' </summary>
Public Class LicenseList
    Inherits HelperClasses.MTObservableCollection(Of License)

    Private ReadOnly _additional As Boolean

    Friend Event ChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

    Protected Friend Sub New(additionalLicenses As Boolean)
        MyBase.New(If(additionalLicenses, DAL.License.GetAdditionalLicenses(), DAL.License.GetLicenses()))
        _additional = additionalLicenses
        For Each l As License In Items
            AddHandler l.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
    End Sub

    Private Sub ChildPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Adds a new, unsaved license of the given type.
    ''' </summary>
    Public Function Create(type As LicenseType) As License
        Dim newLicense As New License(type)
        AddHandler newLicense.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Add(newLicense)
        Return newLicense
    End Function

    ''' <summary>
    ''' Reloads the rows; licenses added since are appended and those whose row is gone are removed.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        DAL.License.Populate(keepChanges)
        Dim current As List(Of License) = If(_additional, DAL.License.GetAdditionalLicenses(), DAL.License.GetLicenses()).ToList()
        For Each l As License In Items.ToList()
            If Not current.Any(Function(c) c.ID = l.ID) Then
                RemoveHandler l.PropertyChanged, AddressOf ChildPropertyChangedHandler
                Remove(l)
            End If
        Next
        For Each l As License In current
            If Not Items.Any(Function(i) i.ID = l.ID) Then
                AddHandler l.PropertyChanged, AddressOf ChildPropertyChangedHandler
                Add(l)
            End If
        Next
    End Sub

    Friend Sub Save(transaction As DbTransaction)
        For Each l As License In Items
            l.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each l As License In Items
            l.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' After a registration, only the licenses that became registered keep their changes.
    ''' </summary>
    Friend Sub AcceptRegisterChanges()
        For Each l As License In Items
            If l.IsRegistered Then l.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each l As License In Items
            l.RejectChanges()
        Next
    End Sub

    Public Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        For Each l As License In Items
            l.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    Public Function ValidateForRegistration(validationErrors As List(Of ValvivioValidationError)) As Boolean
        For Each l As License In Items
            l.ValidateForRegistration(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Registers each license whose unlock code is entered. The owner IDs are handed out in turn
    ''' to the enterprise client licenses.
    ''' </summary>
    Friend Sub Register(machineKey As String, validationErrors As List(Of ValvivioValidationError), ownerIDs As List(Of Guid), transaction As DbTransaction)
        Dim ownerIndex As Integer = 0
        For Each l As License In Items
            l.Register(machineKey, validationErrors, ownerIDs, ownerIndex, transaction)
        Next
    End Sub

End Class
