' Keeps the list of transaction reports in step with the DAL. It starts from the reports the DAL
' loads, applies report rows the DAL raises as added or removed, and reloads the reports and their
' filters on a repeating timer. Create and Delete change the list directly, and Validate gathers
' errors from every report into one list.
Imports System.Timers

Public Class TransactionReportList
    Inherits HelperClasses.MTObservableCollection(Of TransactionReport)

#Region "Constructors"

    Private _refreshTimer As Timers.Timer

    ''' <summary>
    ''' Built on first use with the configured refresh period. AutoReset keeps its default, so the
    ''' timer fires repeatedly, each time on a thread-pool thread.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Protected Friend Sub New()
        MyBase.New(DAL.TransactionReport.GetReports)
        AddHandler DAL.TransactionReport.ReportAdded, AddressOf ReportAdded
        AddHandler DAL.TransactionReport.ReportRemoved, AddressOf ReportRemoved
        ' Starting the timer here means refreshes begin as soon as the list exists.
        RefreshTimer.Start()
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' A caller-supplied list collects errors from every report. The result is True only when that
    ''' list ends up empty, so any errors already in a passed list also give False.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        For Each report In Items
            report.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0
    End Function

#End Region

#Region "Do Not Use These Methods"

    Public Overloads Sub Add(item As TransactionReport)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a report")
        End If

        If MyBase.Contains(item) Then
            Throw New ArgumentException("This report already exists")
        End If

        MyBase.Add(item)
    End Sub

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' Adds a new, unsaved report to the list. Its Save writes it to the database.
    ''' </summary>
    Public Function Create() As TransactionReport
        Dim report As New TransactionReport(DAL.TransactionReport.Create())
        MyBase.Add(report)
        Return report
    End Function

    Public Sub Delete(item As TransactionReport)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a transaction report")
        End If

        ' A report that is not in the list is ignored rather than deleted.
        If MyBase.Contains(item) Then
            item.Delete()
            MyBase.Remove(item)
        End If
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        ' Nothing is reloaded while the database cannot be reached. Each report's own filters
        ' are reloaded with the same keepChanges setting.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            DAL.TransactionReport.Populate(keepChanges)
            For Each report In Items
                report.Refresh(keepChanges)
            Next
        End If
    End Sub

#End Region

#Region "Events"

    Private Sub ReportAdded(ByVal row As DataRow, e As EventArgs)
        MyBase.Add(New TransactionReport(row))
    End Sub

    Private Sub ReportRemoved(ByVal sender As Guid, e As EventArgs)
        ' The sender is the removed report's ID; an ID that is not in the list is ignored.
        Dim index = MyBase.Items.ToList.FindIndex(Function(x) Equals(x.ID, sender))
        If index >= 0 Then MyBase.RemoveAt(index)
    End Sub

    Private Sub AutoRefresh(ByVal sender As Object, e As ElapsedEventArgs)
        ' Refresh(True) keeps unsaved edits. The interval is then read again so that a changed
        ' RefreshTime applies to later cycles.
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

#End Region

End Class
