' Passes Save, RejectChanges and AcceptChanges on to every SystemTransaction it holds, in list
' order; Save hands the same DbTransaction to each element, so all of them write within one
' transaction.
Imports System.Data.Common
Friend Class SystemTransactionList
    Inherits List(Of SystemTransaction)

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Public Methods"
    Public Sub Save(ByVal transaction As DbTransaction)
        For Each timeZoneStatus In Me

            timeZoneStatus.Save(transaction)
        Next
    End Sub

    Public Sub RejectChanges()
        For Each timeZoneStatus In Me
            timeZoneStatus.RejectChanges()
        Next
    End Sub
    Public Sub AcceptChanges()
        For Each timeZoneStatus In Me
            timeZoneStatus.AcceptChanges()
        Next
    End Sub

#End Region

End Class
