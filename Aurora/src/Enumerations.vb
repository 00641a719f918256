''' <summary>
''' The lists the setup screens' pickers bind through the "Enumerations" resource
''' (ClientThemes/DefaultDictionary.xaml).
''' </summary>
Public Class Enumerations

    ''' <summary>
    ''' The types a new card format is made from (CardFormatList.GetCardFormatOptions): magnetic
    ''' stripe with an empty ID first, then the default Wiegand formats by ID and Name.
    ''' CardFormatSetup's add drop-down lists them and hands the chosen row to CardFormats.Create.
    ''' </summary>
    Public ReadOnly Property CardFormatTypeList As DataView
        Get
            Dim table As DataTable = CardFormatList.GetCardFormatOptions()
            Return If(table Is Nothing, Nothing, table.DefaultView)
        End Get
    End Property

End Class
