Imports System.Timers

''' <summary>
''' The output module columns of the installation. There is one column for each type; changed rows are written together.
''' </summary>
Public Class OutputModuleColumnList
    Inherits HelperClasses.MTObservableCollection(Of OutputModuleColumn)

    Private ReadOnly addedItems As New List(Of OutputModuleColumn)
    Private ReadOnly deletedItems As New List(Of OutputModuleColumn)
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
        MyBase.New(DAL.OutputModuleColumn.GetOutputModuleColumns())
        RefreshTimer.Start()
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
        For Each item In Items
            item.PreSave(rowsToSave)
        Next
        DAL.OutputModuleColumn.Save(rowsToSave.ToArray, transaction)
    End Sub

    Friend Sub AcceptChanges()
        DAL.OutputModuleColumn.AcceptChanges(rowsToSave.ToArray)
        rowsToSave.Clear()
        addedItems.Clear()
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
        Dim modifiedItems = If(keepChanges, Items.Where(Function(x) x.WasModified).Select(Function(x) x.Type).ToList, New List(Of Enums.OutputModuleTypes))
        Dim maxRowVersion As Long = DAL.OutputModuleColumn.GetMaxRowVersion()
        DAL.OutputModuleColumn.Populate(keepChanges, modifiedItems)
        Dim current = DAL.OutputModuleColumn.GetOutputModuleColumns().ToList
        For Each item In Items.ToList
            If Not addedItems.Contains(item) AndAlso Not current.Contains(item) Then MyBase.Remove(item)
        Next
        For Each item In current
            If Not Items.Contains(item) AndAlso Not deletedItems.Contains(item) Then MyBase.Add(item)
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
