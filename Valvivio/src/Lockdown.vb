Imports System.ComponentModel

''' <summary>
''' A lockdown: a named set of sites, panels, wireless doors and schedules that are switched
''' together, with the code and password that start it.
''' </summary>
Public Class Lockdown
    Inherits UniqueBase

    Private _sites As LockdownDeviceList
    Private _panels As LockdownDeviceList
    Private _ePlexDoors As LockdownDeviceList
    Private _timeZones As LockdownDeviceList

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Private Function Value(column As String) As Object
        If Not _row.Table.Columns.Contains(column) Then Return Nothing
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Public ReadOnly Property Name As String
        Get
            Return CStr(If(Value("Name"), String.Empty))
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return CStr(If(Value("Description"), String.Empty))
        End Get
    End Property

    Public ReadOnly Property Code As String
        Get
            Return CStr(If(Value("Code"), String.Empty))
        End Get
    End Property

    ''' <summary>Nothing when no password is set.</summary>
    Public ReadOnly Property Password As String
        Get
            Return CStr(Value("Password"))
        End Get
    End Property

    Public ReadOnly Property Active As Boolean
        Get
            Return CBool(If(Value("Active"), False))
        End Get
    End Property

    Public ReadOnly Property Sites As LockdownDeviceList
        Get
            If _sites Is Nothing Then _sites = New LockdownDeviceList(Me, Enums.LockdownDeviceType.Site)
            Return _sites
        End Get
    End Property

    Public ReadOnly Property Panels As LockdownDeviceList
        Get
            If _panels Is Nothing Then _panels = New LockdownDeviceList(Me, Enums.LockdownDeviceType.Panel)
            Return _panels
        End Get
    End Property

    Public ReadOnly Property EPlexDoors As LockdownDeviceList
        Get
            If _ePlexDoors Is Nothing Then _ePlexDoors = New LockdownDeviceList(Me, Enums.LockdownDeviceType.EPlexDoor)
            Return _ePlexDoors
        End Get
    End Property

    Public ReadOnly Property TimeZones As LockdownDeviceList
        Get
            If _timeZones Is Nothing Then _timeZones = New LockdownDeviceList(Me, Enums.LockdownDeviceType.TimeZone)
            Return _timeZones
        End Get
    End Property

    Private Iterator Function LoadedLists() As IEnumerable(Of LockdownDeviceList)
        If _sites IsNot Nothing Then Yield _sites
        If _panels IsNot Nothing Then Yield _panels
        If _ePlexDoors IsNot Nothing Then Yield _ePlexDoors
        If _timeZones IsNot Nothing Then Yield _timeZones
    End Function

    ''' <summary>
    ''' Deletes the lockdown and its devices at once.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Using connection As DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction
                Try
                    For Each list In {Sites, Panels, EPlexDoors, TimeZones}
                        list.Delete(transaction)
                    Next
                    DAL.Lockdown.Delete(_row)
                    DAL.Lockdown.Save(_row, transaction)
                    transaction.Commit()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                End Try
            End Using
        End Using
        For Each list In LoadedLists()
            list.AcceptChanges()
        Next
        If _row.RowState <> DataRowState.Detached Then DAL.Lockdown.AcceptChanges(_row)
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        For Each list In LoadedLists.ToList
            DAL.LockdownDevice.Populate(ID, keepChanges)
        Next
        RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        For Each propertyName In {"Name", "Description", "Code", "Password", "Active"}
            OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
