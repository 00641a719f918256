''' <summary>
''' Which card formats the card format selection dialog offers: every format, or the Wiegand
''' formats only (no magnetic stripe).
''' </summary>
Public Enum CardFormatTypeOptionsFilter
    All
    Wiegand
End Enum

''' <summary>
''' The card format selection dialog (PersonPage's new BEST or SmartId credential, and the
''' resource CreateBESTCardUC reads): the card formats the filter lets through and the one chosen.
''' Close confirms the choice (WasCancelled False), Cancel drops it.
''' </summary>
Friend Class SelectCardFormatViewModel
    Inherits DialogViewModel

    Private ReadOnly _filter As CardFormatTypeOptionsFilter

    ''' <summary>Every card format, as when the dialog is declared as a XAML resource.</summary>
    Public Sub New()
        Me.New(CardFormatTypeOptionsFilter.All)
    End Sub

    Public Sub New(filter As CardFormatTypeOptionsFilter)
        _filter = filter
    End Sub

    ''' <summary>The card formats the dialog lists, read from the application's card formats.</summary>
    Public ReadOnly Property CardFormats As List(Of CardFormat)
        Get
            If ApplicationSettings.CardFormats Is Nothing Then Return New List(Of CardFormat)
            Return ApplicationSettings.CardFormats.Where(Function(f) _filter = CardFormatTypeOptionsFilter.All OrElse f.FormatType = Enums.CardFormatTypes.Wiegand).ToList
        End Get
    End Property

    ''' <summary>The card format chosen; Nothing until one is picked.</summary>
    Public Property SelectedCardFormat As CardFormat
End Class
