Imports System.Security
Imports System.Timers

''' <summary>
''' The sounds of one site, with tracked additions and deletions saved in one transaction.
''' </summary>
Public Class SoundList
    Inherits HelperClasses.MTObservableCollection(Of Sound)

    Private ReadOnly parent As Site
    Private ReadOnly addedItems As New List(Of Sound)
    Private ReadOnly deletedItems As New List(Of Sound)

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
            Return addedItems.Count > 0 OrElse deletedItems.Count > 0 OrElse Items.Any(Function(s) s.WasModified)
        End Get
    End Property

    Protected Friend Sub New(parentSite As Site)
        MyBase.New(DAL.Sound.GetSounds(parentSite))
        parent = parentSite
        AddHandler DAL.Sound.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.Sound.RowDeletedEvent, AddressOf RowDeletedEventHandler
        For Each s In Items
            AddHandler s.SoundRejectedEvent, AddressOf SoundRejectedEventHandler
        Next
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Adds a sound named name and loads its contents from the file at path.
    ''' </summary>
    Public Function Create(name As String, path As String) As Sound
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Sounds") Then Throw New SecurityException()
        Dim newSound As New Sound(parent, name)
        newSound.LoadSound(path)
        addedItems.Add(newSound)
        AddHandler newSound.SoundRejectedEvent, AddressOf SoundRejectedEventHandler
        MyBase.Add(newSound)
        Return newSound
    End Function

    Public Shadows Sub Remove(item As Sound)
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-Sounds") Then Throw New SecurityException()
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a sound")
        If Not Contains(item) Then Return
        If Not addedItems.Remove(item) Then deletedItems.Add(item)
        MyBase.Remove(item)
    End Sub

    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each s In Items
            s.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Sounds") Then Throw New SecurityException()
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return

        For Each s In Items
            s.PreSave()
        Next
        Using connection As DbConnection = DAL.Common.GetNewConnection
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction
                Try
                    For Each s In deletedItems
                        s.Delete()
                        s.Save(transaction)
                    Next
                    For Each s In Items
                        s.Save(transaction)
                    Next
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using

        For Each s In deletedItems
            s.AcceptChanges()
        Next
        For Each s In Items
            s.AcceptChanges()
        Next
        If deletedItems.Count > 0 Then parent.RefreshTransactionSettings()
        addedItems.Clear()
        deletedItems.Clear()
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim modifiedItems = If(keepChanges, Items.Where(Function(s) s.WasModified).Select(Function(s) s.ID).ToList, New List(Of Guid))
        Dim maxRowVersion As Long = DAL.Sound.GetMaxRowVersion(parent.ID)
        DAL.Sound.Populate(parent.ID, keepChanges, modifiedItems)
        For Each s In Items
            s.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Public Sub RejectChanges()
        For Each s In addedItems
            s.RejectChanges()
            MyBase.Remove(s)
        Next
        addedItems.Clear()
        For Each s In deletedItems
            MyBase.Add(s)
        Next
        deletedItems.Clear()
        For Each s In Items.ToList
            s.RejectChanges()
        Next
    End Sub

    Private Sub RowAddedEventHandler(row As DataRow, e As EventArgs)
        If Object.Equals(row("Site_ID"), parent.ID) AndAlso Not Items.Any(Function(s) Object.Equals(s.ID, row("ID"))) Then
            Dim s As New Sound(row, parent)
            AddHandler s.SoundRejectedEvent, AddressOf SoundRejectedEventHandler
            MyBase.Add(s)
        End If
    End Sub

    Private Sub RowDeletedEventHandler(id As Guid, e As EventArgs)
        Dim found = Items.FirstOrDefault(Function(s) s.ID = id)
        If found IsNot Nothing Then MyBase.Remove(found)
    End Sub

    Private Sub SoundRejectedEventHandler(item As Sound)
        MyBase.Remove(item)
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

End Class
