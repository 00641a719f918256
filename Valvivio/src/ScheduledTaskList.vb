Imports System.Timers

''' <summary>
''' The scheduled tasks (reports and backups). Each task saves itself; removing a saved task
''' deletes it at once.
''' </summary>
Public Class ScheduledTaskList
    Inherits HelperClasses.MTObservableCollection(Of ScheduledTask)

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

    Protected Friend Sub New()
        MyBase.New(DAL.ScheduledTask.GetScheduledTasks())
        RefreshTimer.Start()
    End Sub

    Public Function Create(ByVal type As Enums.ScheduleType) As ScheduledTask
        Dim task As New ScheduledTask(type)
        MyBase.Add(task)
        Return task
    End Function

    Public Shadows Sub Remove(ByVal task As ScheduledTask)
        If task Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a scheduled task")
        If Not task.IsNew Then task.Delete()
        MyBase.Remove(task)
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim modifiedItems = If(keepChanges, Items.Where(Function(x) x.WasModified).Select(Function(x) x.ID).ToList, New List(Of Guid))
        Dim maxRowVersion As Long = DAL.ScheduledTask.GetMaxRowVersion()
        DAL.ScheduledTask.Populate(keepChanges, modifiedItems)
        Dim current = DAL.ScheduledTask.GetScheduledTasks().ToList
        For Each item In Items.ToList
            If Not item.IsNew AndAlso Not current.Contains(item) Then MyBase.Remove(item)
        Next
        For Each item In current
            If Not Items.Contains(item) Then MyBase.Add(item)
        Next
        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

End Class
