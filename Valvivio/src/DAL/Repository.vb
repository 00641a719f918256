Namespace DAL
''' <summary>
''' A cached entry of the data layer (items of type T): when its data was last read from the
''' server. Lists name LastRefreshed to skip the change notices that a refresh alone raises.
''' </summary>
Friend Class Repository(Of T)

    Friend Class Item
        Public Property LastRefreshed As Date
    End Class

End Class
End Namespace
