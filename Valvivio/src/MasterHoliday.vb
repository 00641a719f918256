' Represents a holiday defined once and applied across sites. Saving records a system transaction
' marking the holiday as created, updated or deleted. Deleting removes the matching site holiday
' from each of the current principal's sites and keeps those site holidays. The kept site holidays
' and any pending system transactions are then finalized by AcceptChanges or undone by
' RejectChanges, and both methods clear this state afterwards.
Imports System.Threading

Public Class MasterHoliday
    Inherits Holiday

    Private _deletedSiteHolidays As New List(Of SiteHoliday)
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public Sub New()
        MyBase.New(True)
        ' The number is one more than the current count; with two master holidays listed, the new
        ' name ends in "# 3".
        Name = String.Format("{0} # {1}", Utils.GetResource("MasterHoliday"), ApplicationSettings.MasterHolidays.Count + 1)
    End Sub

    Friend Overrides Sub Save(transaction As DbTransaction)
        Dim stt As Enums.SystemTransactionType = Nothing
        ' The transaction type is taken from the row state before the base save runs.
        If _row.RowState = DataRowState.Detached Then
            stt = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            stt = Enums.SystemTransactionType.Deleted
        Else
            stt = Enums.SystemTransactionType.Updated
        End If
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        MyBase.Save(transaction)
        ' A transaction left by an earlier save that was never accepted is rejected before a new
        ' one is built.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        ' A pending deletion takes precedence; otherwise an update transaction is saved only when
        ' property history has entries.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(stt, New List(Of Object)({Me}), _propertyHistory, Parent, String.Empty, String.Empty)
            _savedSystemTransaction.Save(transaction)
            Return
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Created only once, so repeated Delete calls don't queue extra deletion transactions.
        If (_deletedSystemTransaction Is Nothing) Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Parent, String.Empty, String.Empty)
        End If
        For Each s As Site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            Dim siteHoliday As SiteHoliday = s.DeleteMasterHoliday(Me)
            ' Sites returning Nothing are skipped, and duplicates are not added twice.
            If siteHoliday IsNot Nothing AndAlso (Not _deletedSiteHolidays.Contains(siteHoliday)) Then
                _deletedSiteHolidays.Add(siteHoliday)
            End If
        Next
        DAL.Holiday.Delete(_row)
    End Sub

    ''' <summary>
    ''' Finalizes the kept site holidays and any pending transactions, then empties history and
    ''' lists so the next save starts fresh.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        For Each s As SiteHoliday In _deletedSiteHolidays
            s.AcceptChanges()
        Next
        _deletedSiteHolidays.Clear()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Mirrors AcceptChanges but undoes the site holidays and transactions instead.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        For Each s As SiteHoliday In _deletedSiteHolidays
            s.RejectChanges()
        Next
        _deletedSiteHolidays.Clear()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    Public Function IsAssigned() As Boolean
        Return DAL.JoinSiteHolidays.IsAssigned(ID)
    End Function

End Class
