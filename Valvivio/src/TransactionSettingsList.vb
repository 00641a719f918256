' Holds the transaction settings of one site and keeps them in step with the DAL. It starts from
' the site's loaded settings, adds rows the DAL raises for that site unless they are already
' present, drops rows the DAL reports as deleted, and reloads on a timer. Add and Remove require a
' role of the current principal before they change the list. Settings created here or taken from
' the DAL are removed again when they raise their rejected event. The timer fires once and is
' re-armed after each refresh, so timer-driven refreshes never overlap; Dispose stops it and
' detaches the DAL handlers.
Imports System.Timers
Imports System.Threading

Public Class TransactionSettingsList
    Inherits HelperClasses.MTObservableCollection(Of TransactionSettings)
    Implements IDisposable

#Region "Fields and Properties"

    ''' <summary>
    ''' The parent of the transaction settings list.
    ''' </summary>
    ''' <remarks></remarks>
    Private parent As Site

    Private _refreshTimer As Timers.Timer

    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                ' One-shot: AutoRefresh restarts the timer only after a refresh has finished, so a
                ' slow refresh is never started again by the next tick.
                _refreshTimer.AutoReset = False
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(parentSite As Site)
        MyBase.New(DAL.TransactionSettings.GetTransactionSettings(parentSite))
        parent = parentSite
        AddHandler DAL.TransactionSettings.RowDeletedEvent, AddressOf RowDeletedEventHandler
        AddHandler DAL.TransactionSettings.RowAddedEvent, AddressOf RowAddedEventHandler
        RefreshTimer.Start()
    End Sub

#End Region

#Region "DO NOT USE These Methods"

    Public Overloads Sub Add(item As TransactionSettings)
        ' The current principal must be a ValvivioPrincipal. The role check comes before the
        ' argument checks, so a caller without the role gets a SecurityException even for a null
        ' item.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-EventSettings") Then
            Throw New Security.SecurityException
        End If

        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an event setting")
        End If

        If MyBase.Contains(item) Then
            Throw New ArgumentException("This event setting already exists")
        End If

        MyBase.Add(item)
    End Sub

    Public Overloads Function Remove(item As TransactionSettings) As Boolean
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-EventSettings") Then
            Throw New Security.SecurityException
        End If

        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an event setting")
        End If

        If Not MyBase.Contains(item) Then
            Return False
        Else
            ' Only a stored setting is marked deleted; a new one is just dropped from the list.
            If Not item.IsNew Then
                item.Delete()
            End If

            Return MyBase.Remove(item)
        End If
    End Function
#End Region

#Region "Public Methods"

    Friend Sub Delete()
        For Each item In Items
            item.Delete(False)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item In Items
            item.AcceptChanges()
        Next
    End Sub

    Friend Sub RejectChanges()
        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        Dim modifiedItems As New List(Of Guid)

        ' Modified IDs are gathered only with keepChanges; otherwise Populate gets an empty list.
        If keepChanges Then
            For Each item In MyBase.Items
                If item.WasModified Then
                    modifiedItems.Add(item.ID)
                End If
            Next
        End If

        ' The row version is read before Populate runs, and each item is then checked against that
        ' value.
        Dim rowVersion = DAL.TransactionSettings.GetMaxRowVersion(parent.ID)
        DAL.TransactionSettings.Populate(parent.ID, keepChanges, modifiedItems)

        For Each item In MyBase.Items
            item.RefreshChildren(keepChanges)
            item.CheckForChanges(rowVersion)
        Next

    End Sub

    Public Function Create() As TransactionSettings
        Dim setting As New TransactionSettings(parent, Nothing)
        ' If this new setting is rejected later, the handler below removes it from the list.
        AddHandler setting.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
        ' Going through Add applies the Add-EventSettings role check.
        Add(setting)
        Return setting
    End Function

#End Region

#Region "Event handlers"

    Private Sub RowAddedEventHandler(ByVal row As DataRow, e As EventArgs)
        ' Rows of other sites are skipped, and so are IDs already in the list, such as one loaded
        ' by the constructor or by an earlier refresh.
        If DirectCast(row("Site_ID"), Guid) = parent.ID AndAlso
            MyBase.Items.FirstOrDefault(Function(x) x.ID = DirectCast(row("ID"), Guid)) Is Nothing Then
            Dim s As New TransactionSettings(row, parent)
            AddHandler s.TransactionSettingsRejectedEvent, AddressOf TransactionSettingsRejectedEventHandler
            MyBase.Add(s)

        End If
    End Sub

    Private Sub RowDeletedEventHandler(sender As Guid, e As EventArgs)
        Dim index = MyBase.Items.ToList.FindIndex(Function(x) Equals(x.ID, sender))
        If index >= 0 Then MyBase.RemoveAt(index)
    End Sub

    Private Sub TransactionSettingsRejectedEventHandler(sender As TransactionSettings)
        ' The base Remove skips both the role check and the Delete call of the overloaded Remove.
        MyBase.Remove(sender)
    End Sub

    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        ' Finally re-arms the timer even when Refresh throws, and reads RefreshTime again so a
        ' changed setting applies to the next wait.
        Try
            Refresh(True)
        Finally
            RefreshTimer.Interval = ApplicationSettings.RefreshTime
            RefreshTimer.Start()
        End Try
    End Sub

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean

    ''' <summary>
    ''' Stops the refresh and drops the shared DAL handlers, so a discarded list is no longer kept
    ''' alive or refreshed.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' The field is read instead of the property, so disposing never builds a timer.
                If _refreshTimer IsNot Nothing Then
                    _refreshTimer.Stop()
                    RemoveHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
                    _refreshTimer.Dispose()
                End If
                RemoveHandler DAL.TransactionSettings.RowDeletedEvent, AddressOf RowDeletedEventHandler
                RemoveHandler DAL.TransactionSettings.RowAddedEvent, AddressOf RowAddedEventHandler
            End If
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
