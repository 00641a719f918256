' Wraps the selected credential rows in a CredentialSearchResults pager and shows one page at a
' time as a print batch. Changing Page or BatchSize updates the pager, raises a change event and
' then calls RefreshInfo, which rebuilds the batch summary and the list of card numbers. Changing
' BatchSize also deletes the rows of every page before the current one from the table and goes
' back to page 1, so only cards not yet reached stay in the pages.
Imports System.ComponentModel
Imports System.Text
Imports Valvivio.ResourceTools

Class ConfirmBatchPrint
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    Private _printBatchInfo As String
    Public Property PrintBatchInfo As String
        Get
            Return _printBatchInfo
        End Get
        Set(value As String)
            _printBatchInfo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PrintBatchInfo"))
        End Set
    End Property

    Private _cardsAboutToPrint As String
    Public Property CardsAboutToPrint As String
        Get
            Return _cardsAboutToPrint
        End Get
        Set(value As String)
            _cardsAboutToPrint = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardsAboutToPrint"))
        End Set
    End Property

    Public ReadOnly Property ConfirmText As String
        Get
            Return GetResource("DoYouWishToContinue")
        End Get
    End Property

    Private _batchSize As Integer

    Private _pager As CredentialSearchResults
    Private _batchSizeOptions As List(Of Integer)
    Public ReadOnly Property BatchSizeOptions As List(Of Integer)
        Get
            ' Built once on first read and cached: 1, 5, then 10 to 50 in steps of 10, giving 1,
            ' 5, 10, 20, 30, 40, 50.
            If _batchSizeOptions Is Nothing Then
                _batchSizeOptions = New List(Of Integer)
                _batchSizeOptions.Add(1)
                _batchSizeOptions.Add(5)
                For x = 10 To 50 Step 10
                    _batchSizeOptions.Add(x)
                Next
            End If
            Return _batchSizeOptions
        End Get
    End Property

    Public Property BatchSize As Integer
        Get
            Return _pager.PageSize
        End Get
        Set(value As Integer)
            ' Setting the same size does nothing, so no rows are removed by a repeated set.
            If value = _pager.PageSize Then Exit Property
            ' The purpose of this is to ensure the cards already printed don't show again. SO we remove the cards
            'PRIOR. NOT AFTER INCASE PRINTING CANCELLED
            Dim lastPage As Integer = _pager.Page - 1
            Dim pageSize As Integer = _pager.PageSize
            ' Example: on page 3 with size 5, lastPage is 2 and y is 10, so the first 10 rows by
            ' OrderNumber are dropped; on page 1, y is 0 and nothing is removed.
            Dim y As Integer = lastPage * pageSize
            ' The rows are copied into their own list first, so removing them from the table does
            ' not change the sequence being looped over.
            Dim lst As New List(Of DataRow)(_pager.Data.Select().OrderBy(Function(r) r("OrderNumber")).ToList.Take(y))
            For Each row As DataRow In lst
                Me._pager.Data.Rows.Remove(row)
            Next
            ' The new size is applied only after the removal, because y had to be counted with the
            ' old size.
            _pager.PageSize = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchSize"))
            ' If the page is already 1, the Page setter exits early and does not refresh, so
            ' RefreshInfo is called here as well.
            Page = 1
            RefreshInfo()
        End Set
    End Property
    Public Property Page As Integer
        Get
            Return _pager.Page
        End Get
        Set(value As Integer)
            If value = _pager.Page Then Exit Property
            _pager.Page = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Page"))
            RefreshInfo()
        End Set
    End Property

    Public ReadOnly Property Pager As CredentialSearchResults
        Get
            Return _pager
        End Get
    End Property

    Public Sub New(selectedCredentialRows As DataTable)
        _pager = New CredentialSearchResults
        _pager.Data = selectedCredentialRows
        ' A new dialog starts with a batch of one card.
        _pager.PageSize = 1 'default
        RefreshInfo()
    End Sub


    Private Sub RefreshInfo()
        ' The number of page options serves as the total page count in the summary, e.g. page 2 of
        ' 4.
        Dim info As String = String.Format(GetResource("PrintBatchInfo"), Me._pager.Page, Me._pager.PageNumberOptions.Count)
        Dim listed As New StringBuilder()
        ' Lists the card number of each credential on the current page, one per line.
        For Each cred As Credential In Me._pager.Credentials
            listed.AppendLine(cred.CardNumber)
        Next
        PrintBatchInfo = info
        CardsAboutToPrint = listed.ToString
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
