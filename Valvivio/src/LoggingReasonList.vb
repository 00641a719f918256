Imports System.Timers

''' <summary>
''' The logging reasons of the installation. Changed rows are gathered by PreSave and written together.
''' </summary>
Public Class LoggingReasonList
    Inherits HelperClasses.MTObservableCollection(Of LoggingReason)

    Private ReadOnly addedItems As New List(Of LoggingReason)
    Private ReadOnly deletedItems As New List(Of LoggingReason)
    Private ReadOnly rowsToSave As New List(Of DataRow)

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

    Public ReadOnly Property WasModified As Boolean
        Get
            Return addedItems.Count > 0 OrElse deletedItems.Count > 0 OrElse Items.Any(Function(x) x.WasModified)
        End Get
    End Property

    Protected Friend Sub New()
        MyBase.New(DAL.LoggingReason.GetLoggingReasons())
        RefreshTimer.Start()
    End Sub

    Public Function CreateLoggingReason() As LoggingReason
        Dim item As New LoggingReason()
        addedItems.Add(item)
        MyBase.Add(item)
        Return item
    End Function

    Public Shadows Sub Remove(ByVal item As LoggingReason)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an item")
        If Not Contains(item) Then Return
        If Not addedItems.Remove(item) Then deletedItems.Add(item)
        MyBase.Remove(item)
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each item In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    Public Sub Save()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Using connection As DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    rowsToSave.Clear()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    rowsToSave.Clear()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        AcceptChanges()
        Refresh(False)
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        rowsToSave.Clear()
        For Each item In deletedItems
            item.Delete()
            item.PreSave(rowsToSave)
        Next
        For Each item In Items
            item.PreSave(rowsToSave)
        Next
        DAL.LoggingReason.Save(rowsToSave.ToArray, transaction)
    End Sub

    Friend Sub AcceptChanges()
        DAL.LoggingReason.AcceptChanges(rowsToSave.ToArray)
        rowsToSave.Clear()
        addedItems.Clear()
        For Each item In deletedItems
            item.Release()
        Next
        deletedItems.Clear()
    End Sub

    Public Sub RejectChanges()
        For Each item In addedItems
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        For Each item In deletedItems
            MyBase.Add(item)
        Next
        addedItems.Clear()
        deletedItems.Clear()
        For Each item In Items.ToList
            item.RejectChanges()
        Next
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim modifiedItems = If(keepChanges, Items.Where(Function(x) x.WasModified).Select(Function(x) x.ID).ToList, New List(Of Guid))
        Dim maxRowVersion As Long = DAL.LoggingReason.GetMaxRowVersion()
        DAL.LoggingReason.Populate(keepChanges, modifiedItems)
        Dim current = DAL.LoggingReason.GetLoggingReasons().ToList
        ' Objects that are dropped here, or that were read only to compare, stop listening to the
        ' data layer.
        For Each item In Items.ToList
            If Not addedItems.Contains(item) AndAlso Not current.Contains(item) Then
                MyBase.Remove(item)
                item.Release()
            End If
        Next
        For Each item In current
            If Not Items.Contains(item) AndAlso Not deletedItems.Contains(item) Then
                MyBase.Add(item)
            Else
                item.Release()
            End If
        Next
        For Each item In Items
            item.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        If Not WasModified Then Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

End Class
