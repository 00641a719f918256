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
        AddHandler DAL.License.LicenseAdded, AddressOf LicenseAdded
        AddHandler DAL.License.LicenseRemoved, AddressOf LicenseRemoved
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
    ''' Reloads the rows (keeping pending edits when asked); licenses the reload adds or removes
    ''' reach the list through DAL.License's LicenseAdded and LicenseRemoved events.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If DbExtensions.DatabaseState.CanConnect Then
            Dim modifiedItems As New List(Of Guid)
            If keepChanges Then
                For Each l As License In Items
                    If l.WasModified Then modifiedItems.Add(l.ID)
                Next
            End If

            Dim maxRowVersion As Long = DAL.License.GetMaxRowVersion()
            DAL.License.Populate(keepChanges, modifiedItems)

            For Each l As License In Items
                l.CheckForChanges(maxRowVersion)
            Next
        End If
    End Sub

    Private Sub LicenseAdded(row As DataRow)
        If BelongsHere(CType(row("LicenseType"), LicenseType)) AndAlso Not Items.Any(Function(l) l.ID = CType(row("ID"), Guid)) Then
            Dim added As New License(row)
            AddHandler added.PropertyChanged, AddressOf ChildPropertyChangedHandler
            Add(added)
        End If
    End Sub

    Private Sub LicenseRemoved(id As Guid)
        Dim removed As License = Items.FirstOrDefault(Function(l) l.ID = id)
        If removed IsNot Nothing Then
            RemoveHandler removed.PropertyChanged, AddressOf ChildPropertyChangedHandler
            Remove(removed)
        End If
    End Sub

    ''' <summary>
    ''' Whether a license of this type is one of this list's: the types DAL.License.GetLicenses or
    ''' GetAdditionalLicenses select.
    ''' </summary>
    Private Function BelongsHere(type As LicenseType) As Boolean
        Select Case type
            Case LicenseType.AdditionalSingleClient, LicenseType.AdditionalFivePackClient, LicenseType.AdditionalTenPackClient,
                 LicenseType.EnterpriseSingleClient, LicenseType.EnterpriseFivePackClient, LicenseType.EnterpriseTenPackClient,
                 LicenseType.ReverseNetworkSingle, LicenseType.ReverseNetworkFivePack, LicenseType.ReverseNetworkTenPack
                Return _additional
            Case LicenseType.Basic, LicenseType.Enterprise, LicenseType.Web, LicenseType.Video, LicenseType.SDK, LicenseType.ActiveDirectory,
                 LicenseType.Intrusion, LicenseType.CardScanning, LicenseType.FullSQL, LicenseType.EnhancedLockdown, LicenseType.VirtualElevator
                Return Not _additional
            Case Else
                Return False
        End Select
    End Function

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
