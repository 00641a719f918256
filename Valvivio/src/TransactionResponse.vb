' Wraps one DataRow holding a text comment tied to a transaction, with length validation, save and
' reject support, and a timer-driven reload from the database. Responses loaded from an existing
' row start a timer whose Elapsed handler refreshes the parent's responses while keeping local
' edits. New responses built from a comment do not start it. Shared methods clear a site's alarms
' under role checks and query transactions through the DAL.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports System.Timers

Public Class TransactionResponse
    Inherits UniqueBase

#Region " Field Declarations "
    Private _maxRowVersion As Long
    ''' <summary>
    ''' Built lazily by RefreshTimer; its interval comes from ApplicationSettings.RefreshTime and is
    ''' read again on every tick.
    ''' </summary>
    Private _refreshTimer As Timer
#End Region
#Region " Constructor "

    Protected Friend Sub New(ByVal row As DataRow, ByVal Trans As Transaction)
        MyBase.New(row, Trans)
        ' Only loaded responses poll for updates; the other constructor never starts the timer.
        RefreshTimer.Start()
    End Sub

    Protected Friend Sub New(ByVal Trans As Transaction, ByVal Response As String)
        ' The new row gets the transaction's ID and the response text directly, without going
        ' through the Comment setter's validation.
        MyBase.New(DAL.TransactionResponse.Create, Trans)
        _row.Item("Transaction_ID") = Trans.ID
        _row.Item("Comment") = Response
    End Sub
#End Region
#Region " Properties "
    Private ReadOnly Property RefreshTimer() As Timer
        Get
            If _refreshTimer Is Nothing Then
                'set up the refresh timer here
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Protected Shared ReadOnly CommentEventArgs As New PropertyChangedEventArgs("Comment")
    <StringLength(255, ErrorMessageResourceName:="LengthComment", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Comment() As String
        Get
            ' A DBNull comment reads as an empty string through ToString, never Nothing.
            Return _row.Item("Comment").ToString
        End Get
        Set(ByVal value As String)
            ' Text over 255 characters throws ValidationException before the row is touched.
            Validator.ValidateProperty(value, CommentValidationContext)
            _row.Item("Comment") = value
            OnPropertyChanged(CommentEventArgs)
        End Set
    End Property
    Private CommentValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Comment"}

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' Derived from the row state, so any pending change, including a brand-new row, counts
            ' as modified.
            Return If(_row.RowState = DataRowState.Unchanged, False, True)
        End Get
    End Property

#End Region
#Region " Methods "

#Region " Protected Methods"

    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        ' The base PreSave runs before the row goes to the DAL; nothing is committed here.
        MyBase.PreSave()
        DAL.TransactionResponse.Add(_row)
        DAL.TransactionResponse.Save(_row, transaction)
    End Sub

    Public Overloads Sub AcceptChanges()
        DAL.TransactionResponse.AcceptChanges(_row)
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()
    End Sub

    Public Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' The database's highest row version for the parent is read before the reload and compared
        ' afterwards with this row's original version.
        _maxRowVersion = DAL.TransactionResponse.GetMaxRowVersion(Parent.ID)
        DAL.TransactionResponse.Populate(Parent.ID, keepChanges, Nothing)
        CheckForChanges(_maxRowVersion)
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean

        Return MyBase.Validate(validationErrors)

    End Function

#End Region
#Region " Shared Methods "

    Public Shared Function ClearAllAlarms(ByVal siteID As Guid) As Boolean
        ' Proceeds only when the principal holds Master or Administrator and also
        ' Edit-TransactionResponse; any other combination throws SecurityException.
        If Not (TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") _
            OrElse TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator")) _
            OrElse Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            Throw New SecurityException
        Else
            Return DAL.TransactionResponse.ClearAllAlarms(siteID)
        End If
    End Function

    ''' <summary>
    ''' Passes every filter straight to the DAL; unset filters keep their defaults, such as
    ''' deviceType ACU and alarmType -1.
    ''' </summary>
    Public Shared Function GetTransactions(ByVal alarmStatus As Integer,
                                           Optional ByVal startTime As Date = Nothing,
                                           Optional endTime As Date = Nothing,
                                           Optional siteID As Guid = Nothing,
                                           Optional panelID As Guid = Nothing,
                                           Optional deviceType As Enums.DeviceType = Enums.DeviceType.ACU,
                                           Optional deviceName As String = Nothing,
                                           Optional transactionType As Enums.TransactionType = Nothing,
                                           Optional alarmType As Integer = -1) As List(Of Transaction)
        Return DAL.TransactionResponse.GetTransactions(alarmStatus, startTime, endTime, siteID, panelID, deviceType, deviceName, transactionType, alarmType)
    End Function

#End Region
#Region " Private Methods "

    ''' <summary>
    ''' Reloads while keeping local edits, then reapplies the configured interval so a changed
    ''' setting takes effect from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime

    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Try
            ' New rows are skipped, and a VersionNotFoundException, raised when the row has no
            ' original version, is ignored.
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
        Catch ex As VersionNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Adds Comment to the base class's property notifications.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(CommentEventArgs)
    End Sub

    Protected Friend Overrides Sub Delete()
    End Sub

#End Region
#End Region

End Class
