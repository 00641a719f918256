' Wraps a license-assignment DataRow and exposes its license, workstation and assignment date as
' read-only properties, with change notifications raised through MTDispatchHelper. The row and
' parent are held by Base, and each subclass narrows Parent to a concrete owner type and routes
' persistence through its own DAL.AvailableLicenses calls. Principal licenses are released rather
' than saved or deleted. Reverse-network and enterprise licenses are claimed and released against
' their Panel, and the row the data layer returns replaces the held one. After AcceptChanges or
' RejectChanges those two subclasses drop their row, so afterwards they read as unclaimed.
Imports System.ComponentModel

Public Class AssignableLicense
  Inherits Base
  Implements INotifyPropertyChanged


#Region "Fields"
  ''' <summary>
  ''' Lazily resolved License for the row's License_ID, filled on the first read of License and
  ''' cleared on Dispose.
  ''' </summary>
  Private _license As License
#End Region


#Region " EventArgs "

  ''' <summary>
  ''' Shared instances are reused for every notification, and their names match the properties they
  ''' announce.
  ''' </summary>
  Protected Shared ReadOnly LicenseEventArgs As New PropertyChangedEventArgs("License")
  Protected Shared ReadOnly WorkstationEventArgs As New PropertyChangedEventArgs("Workstation")
  Protected Shared ReadOnly ParentEventArgs As New PropertyChangedEventArgs("Parent")
  Protected Shared ReadOnly DateAssignedEventArgs As New PropertyChangedEventArgs("DateAssigned")

#End Region

#Region "Properties"
  Public ReadOnly Property License As License
    Get
      ' AdditionalLicenses is searched before Licenses. Only a found license is cached, so if
      ' neither list matches, the lookup runs again on the next read.
      If _row IsNot Nothing AndAlso _license Is Nothing Then
        _license = SoftwareRegistration.AdditionalLicenses.FirstOrDefault(Function(x) Equals(x.ID, _row("License_ID")))
        If _license Is Nothing Then
          _license = SoftwareRegistration.Licenses.FirstOrDefault(Function(x) Equals(x.ID, _row("License_ID")))
        End If
      End If

      Return _license
    End Get
  End Property

  Public ReadOnly Property Workstation As String
    Get
      ' Returns Nothing when there is no row or the column is DBNull, rather than throwing on the
      ' cast.
      If _row Is Nothing OrElse IsDBNull(_row("Workstation")) Then
        Return Nothing
      Else
        Return CStr(_row("Workstation"))
      End If
    End Get
  End Property

  Public ReadOnly Property DateAssigned As Date?
    Get
      If _row Is Nothing OrElse IsDBNull(_row("DateAssigned")) Then
        Return Nothing
      Else
        ' The column holds a UTC value, which is converted back through ConvertDateFromUTCDate
        ' before it is returned.
        Return ConvertDateFromUTCDate(CType(_row("DateAssigned"), Date))
      End If
    End Get
  End Property
#End Region


#Region "Construction"
  Protected Friend Sub New(row As DataRow,
                           parent As Object)
    MyBase.New(row, parent)
  End Sub

  ''' <summary>
  ''' Builds a fresh row from DAL.AvailableLicenses.Create. Owner, workstation (this machine's name)
  ''' and a UTC timestamp are written only when ownerID has a value, so with Nothing those columns
  ''' stay as Create left them.
  ''' </summary>
  Protected Friend Sub New(licenseID As Guid, ownerID As Guid?, type As Enums.LicenseType)
    MyBase.New(DAL.AvailableLicenses.Create)

    _row.Item("License_ID") = licenseID
    _row.Item("LicenseType") = type
    If ownerID.HasValue Then
      _row.Item("Owner_ID") = ownerID.Value
      _row.Item("WorkStation") = Environment.MachineName
      _row.Item("DateAssigned") = ConvertDateToUTCDate(Now)
    End If
  End Sub
#End Region

#Region "Methods"
  Protected Friend Overrides Sub Delete()
    DAL.AvailableLicenses.Delete(_row)
  End Sub

  Protected Friend Overridable Sub Save(transaction As DbTransaction)
    DAL.AvailableLicenses.Save(_row, transaction)
  End Sub

  ''' <summary>
  ''' Once the data layer accepts the row, a row that is still attached is taken out of its table. A
  ''' detached row is skipped entirely.
  ''' </summary>
  Friend Overridable Sub AcceptChanges()
    If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then
      DAL.AvailableLicenses.AcceptChanges(_row)
      If _row.RowState <> DataRowState.Detached Then
        _row.Table.Rows.Remove(_row)
      End If
    End If
  End Sub

  ''' <summary>
  ''' DataRow.RejectChanges detaches a row that was in the Added state. For such a row, the inner
  ''' check skips both the notifications and the removal.
  ''' </summary>
  Public Overrides Sub RejectChanges()
    If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then
      _row.RejectChanges()
      If _row.RowState <> DataRowState.Detached Then
        RaisePropertyChangedEvents()
        _row.Table.Rows.Remove(_row)
      End If
    End If
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    OnPropertyChanged(LicenseEventArgs)
    OnPropertyChanged(WorkstationEventArgs)
    OnPropertyChanged(ParentEventArgs)
    OnPropertyChanged(DateAssignedEventArgs)
  End Sub

  ''' <summary>
  ''' maxRowVersion is not consulted. Every call re-announces all four properties.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    RaisePropertyChangedEvents()
  End Sub

#End Region

#Region "INotifyPropertyChanged Members"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
    ' The event is queued through MTDispatchHelper.BeginInvoke instead of being raised inline, so
    ' handlers may run after this method returns.
    MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
  End Sub
#End Region

#Region " IDisposable Support "

  ''' <summary>
  ''' disposedValue is set even when disposing is False, but the base Dispose and the clearing of
  ''' fields happen only on the disposing path.
  ''' </summary>
  Protected Overrides Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      If disposing Then
        MyBase.Dispose(disposing)
        If _row IsNot Nothing Then
          _row = Nothing
        End If
        If _license IsNot Nothing Then
          _license = Nothing
        End If
      End If
    End If
    disposedValue = True
  End Sub

#End Region


End Class

''' <summary>
''' Principal-owned assignment whose Save and Delete always throw. It leaves the data layer only
''' through Release.
''' </summary>
Public Class AssignablePrincipalLicense
  Inherits AssignableLicense

#Region "Properties"

#Region "Parent Property"
  Public Shadows ReadOnly Property Parent As ValvivioPrincipal
    Get
      Return DirectCast(MyBase.Parent, ValvivioPrincipal)
    End Get
  End Property
#End Region

#End Region

#Region "Constructor"
  Protected Friend Sub New(row As DataRow, owner As ValvivioPrincipal)
    MyBase.New(row, owner)
  End Sub

  Protected Friend Sub New(licenseID As Guid, type As Enums.LicenseType)
    ' Passing Nothing as owner leaves Owner_ID, WorkStation and DateAssigned unset on the new row.
    MyBase.New(licenseID, Nothing, type)
  End Sub
#End Region

#Region "Methods"
  Protected Friend Overrides Sub Save(transaction As DbTransaction)
    Throw New InvalidOperationException("You cannot Save an AssignablePrincipalLicense")
  End Sub

  Protected Friend Overrides Sub Delete()
    Throw New InvalidOperationException("You cannot Delete an AssignablePrincipalLicense")
  End Sub

  Friend Sub Release(transaction As DbTransaction)
    DAL.AvailableLicenses.Release(_row, transaction)
  End Sub

  ''' <summary>
  ''' Unlike the transactional overload, this one does nothing when the row is missing or detached.
  ''' </summary>
  Friend Sub Release()
    If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then
      DAL.AvailableLicenses.Release(_row)
    End If
  End Sub
#End Region

End Class

Public Class AssignableReverseNetworkLicense
  Inherits AssignableLicense

#Region "Properties"
  ''' <summary>
  ''' True when there is no row or DateAssigned is DBNull. For example, after AcceptChanges drops
  ''' the row, this reads True.
  ''' </summary>
  Public ReadOnly Property Unclaimed As Boolean
    Get
      Return _row Is Nothing OrElse IsDBNull(_row("DateAssigned"))
    End Get
  End Property

#Region "Parent Property"
  Public Shadows ReadOnly Property Parent As Panel
    Get
      Return DirectCast(MyBase.Parent, Panel)
    End Get
  End Property
#End Region

#End Region

#Region "Constructor"
  Protected Friend Sub New(row As DataRow, p As Panel)
    MyBase.New(row, p)
  End Sub

  ''' <summary>
  ''' The base constructor runs first and creates a row, then this constructor always throws. Usable
  ''' instances come only from the row-based constructor.
  ''' </summary>
  Protected Friend Sub New(licenseID As Guid, type As Enums.LicenseType)
    MyBase.New(licenseID, Nothing, type)
    Throw New InvalidOperationException("You cannot create a new AssignableReverseNetworkLicense license using this constructor")
  End Sub
#End Region

#Region "Methods"
  Friend Sub Claim(transaction As DbTransaction)
    ' The data layer may hand back a different row. Whatever it returns becomes the held row that
    ' all properties read from.
    _row = DAL.AvailableLicenses.ClaimReverseNetworkLicense(Parent, _row, transaction)
  End Sub

  Friend Sub Release(transaction As DbTransaction)
    _row = DAL.AvailableLicenses.ReleaseReverseNetwork(Parent, _row, transaction)
  End Sub

  Friend Overrides Sub AcceptChanges()
    ' The base call accepts the row and removes it from its table, and clearing _row then makes
    ' the license read as unclaimed.
    MyBase.AcceptChanges()
    _row = Nothing
  End Sub

  Public Overrides Sub RejectChanges()
    ' Unlike the base override, this raises no notifications and does not remove the row from its
    ' table. It only rolls back and drops the row.
    If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then _row.RejectChanges()
    _row = Nothing
  End Sub

  Protected Friend Overrides Sub Save(transaction As DbTransaction)
    Throw New InvalidOperationException("You cannot save an AssignableReverseNetworkLicense")
  End Sub

  Protected Friend Overrides Sub Delete()
    Throw New InvalidOperationException("You cannot Delete an AssignableReverseNetworkLicense")
  End Sub

#End Region

End Class

''' <summary>
''' Mirrors the reverse-network class but claims and releases through the enterprise lockout calls
''' of DAL.AvailableLicenses.
''' </summary>
Public Class AssignableEnterpriseLicense
  Inherits AssignableLicense

#Region "Properties"
  Public ReadOnly Property Unclaimed As Boolean
    Get
      Return _row Is Nothing OrElse IsDBNull(_row("DateAssigned"))
    End Get
  End Property


#Region "Parent Property"
  Public Shadows ReadOnly Property Parent As Panel
    Get
      Return DirectCast(MyBase.Parent, Panel)
    End Get
  End Property
#End Region

#End Region

#Region "Constructors"
  Protected Friend Sub New(row As DataRow, p As Panel)
    MyBase.New(row, p)
    ' The parent passed to the base constructor is assigned again through MyBase.Parent.
    MyBase.Parent = p
  End Sub

  Protected Friend Sub New(licenseId As Guid, type As Enums.LicenseType)
    MyBase.New(licenseId, Nothing, type)
    Throw New InvalidOperationException("You cannot create a new AssignableEliteEditionLockoutLicense license using this constructor")
  End Sub
#End Region

#Region "Methods"
  Friend Sub Claim(transaction As DbTransaction)
    _row = DAL.AvailableLicenses.ClaimEnterpriseLockoutLicense(Parent, _row, transaction)
  End Sub

  Friend Sub Release(transaction As DbTransaction)
    _row = DAL.AvailableLicenses.ReleaseEnterpriseLockout(Parent, _row, transaction)
  End Sub

  Friend Overrides Sub AcceptChanges()
    MyBase.AcceptChanges()
    _row = Nothing
  End Sub

  Public Overrides Sub RejectChanges()
    If _row IsNot Nothing AndAlso _row.RowState <> DataRowState.Detached Then _row.RejectChanges()
    _row = Nothing
  End Sub

  Protected Friend Overrides Sub Save(transaction As DbTransaction)
    Throw New InvalidOperationException("You cannot save an AssignableEliteEditionLicense")
  End Sub

  Protected Friend Overrides Sub Delete()
    Throw New InvalidOperationException("You cannot Delete an AssignableEliteEditionLicense")
  End Sub

  ''' <summary>
  ''' Shared query, so availability can be checked without any instance or row.
  ''' </summary>
  Public Shared Function NewPanelLicenseAvailable() As Boolean
    Return DAL.AvailableLicenses.EnterpriseHardwareLicenseIsAvailable
  End Function

#End Region

End Class
