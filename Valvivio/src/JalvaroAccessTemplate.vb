''' <summary>
''' An elevator destination dispatch access template of a site; groups are given one.
''' </summary>
Public Class JalvaroAccessTemplate
    Inherits UniqueBase

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Dim v = _row("Name", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
            Return If(IsDBNull(v), String.Empty, CStr(v))
        End Get
    End Property

    Protected Friend Overrides Sub Delete()
        DAL.JalvaroAccessTemplate.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
