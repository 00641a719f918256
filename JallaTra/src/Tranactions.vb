''' <summary>
''' Collects the transactions of a pass of the communication loop. The virtual elevator's events
''' come in on the KONE link: KONE.Receive stores them as transactions.
''' </summary>
Friend Class Tranactions

    Friend Shared Sub GetTrans(ByVal Panels As List(Of Panel))
        For Each parent In Panels.Where(Function(p) p.Type = Enums.Types.KF AndAlso p.Parent IsNot Nothing AndAlso p.Parent.KONEConnection IsNot Nothing).Select(Function(p) p.Parent).Distinct()
            If Not String.IsNullOrEmpty(parent.KONEConnection.Host) Then KONE.Receive(parent.KONEConnection)
        Next
    End Sub

End Class
