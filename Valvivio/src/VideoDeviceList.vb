Imports System.Security
Imports System.Timers

''' <summary>
''' The video devices (recorders) of one site. A device is saved by itself; deleting one writes the
''' delete at once.
''' </summary>
Public Class VideoDeviceList
    Inherits HelperClasses.MTObservableCollection(Of VideoDevice)

    Private ReadOnly parent As Site

    Private _refreshTimer As Timer
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Protected Friend Sub New(parentSite As Site)
        MyBase.New(DAL.VideoDevice.GetVideoDevices(parentSite))
        parent = parentSite
        AddHandler DAL.VideoDevice.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.VideoDevice.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each v In Items
            AddHandler v.VideoDeviceRejectedEvent, AddressOf VideoDeviceRejectedEventHandler
        Next
        RefreshTimer.Start()
    End Sub

    Public Function Create(type As Enums.VideoDeviceManufacturerEnum) As VideoDevice
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Hardware") Then Throw New SecurityException()
        Dim device As New VideoDevice(parent, type)
        AddHandler device.VideoDeviceRejectedEvent, AddressOf VideoDeviceRejectedEventHandler
        MyBase.Add(device)
        Return device
    End Function

    Public Sub Delete(item As VideoDevice)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-Hardware") Then Throw New SecurityException()
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a video device")
        If Not item.IsNew Then item.Delete()
        MyBase.Remove(item)
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim modifiedItems = If(keepChanges, Items.Where(Function(v) v.WasModified).Select(Function(v) v.ID).ToList, New List(Of Guid))
        Dim maxRowVersion As Long = DAL.VideoDevice.GetMaxRowVersion(parent.ID)
        DAL.VideoDevice.Populate(parent.ID, keepChanges, modifiedItems)
        For Each v In Items.ToList
            v.RefreshChildren(keepChanges)
            v.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub RowAddedEventHandler(row As DataRow, siteID As Guid)
        If siteID = parent.ID AndAlso Not Items.Any(Function(v) Object.Equals(v.ID, row("ID"))) Then
            Dim v As New VideoDevice(row, parent)
            AddHandler v.VideoDeviceRejectedEvent, AddressOf VideoDeviceRejectedEventHandler
            MyBase.Add(v)
        End If
    End Sub

    Private Sub RowDeletedEventHandler(id As Guid, siteID As Guid)
        If siteID <> parent.ID Then Return
        Dim found = Items.FirstOrDefault(Function(v) v.ID = id)
        If found IsNot Nothing Then MyBase.Remove(found)
    End Sub

    Private Sub VideoDeviceRejectedEventHandler(sender As VideoDevice)
        MyBase.Remove(sender)
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

End Class
