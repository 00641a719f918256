Imports System.ComponentModel

''' <summary>
''' How a logging filter logs while its time zone is on, or off: the filter type, and the reason
''' and event setting it uses.
''' </summary>
Public Class LoggingSettings
    Inherits UniqueBase

    Public Event ItemChanged(ByVal sender As Object)

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As LoggingFilter)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>New, unsaved settings of the standard type.</summary>
    Protected Friend Sub New(ByVal parent As LoggingFilter)
        MyBase.New(DAL.LoggingSettings.Create, parent)
        _row("Type") = CInt(Enums.LoggingFilterType.Standard)
    End Sub

    Public Property Type As Enums.LoggingFilterType
        Get
            Dim v = _row("Type", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
            Return If(IsDBNull(v), Enums.LoggingFilterType.Standard, CType(CInt(v), Enums.LoggingFilterType))
        End Get
        Set(value As Enums.LoggingFilterType)
            _propertyHistory.Add("Type", Type, Me)
            _row("Type") = CInt(value)
            OnPropertyChanged(New PropertyChangedEventArgs("Type"))
            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        If _row.RowState = DataRowState.Detached Then DAL.LoggingSettings.Add(_row)
        DAL.LoggingSettings.Save(_row, transaction)
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.LoggingSettings.AcceptChanges(_row)
        _propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Takes over the row reloaded from the server after this settings' row was deleted there
    ''' while it had unsaved changes.
    ''' </summary>
    Friend Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow)
        If row Is Nothing OrElse Not Object.Equals(row("ID"), ID) Then Return
        If _row.Table IsNot Nothing AndAlso _row.Table.Rows.Contains(ID) AndAlso _row IsNot row Then _row.Table.Rows.Remove(_row)
        _row = row
        RaisePropertyChangedEvents()
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.LoggingSettings.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(New PropertyChangedEventArgs("Type"))
    End Sub

End Class
