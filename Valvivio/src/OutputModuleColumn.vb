Imports System.ComponentModel

''' <summary>
''' One column of the output module's export: whether it is written and at which position. There
''' is one for each output module type.
''' </summary>
Public Class OutputModuleColumn
    Inherits UniqueBase

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property Type As Enums.OutputModuleTypes
        Get
            Return CType(_row("Type"), Enums.OutputModuleTypes)
        End Get
    End Property

    Public Property Used As Boolean
        Get
            Return Not IsDBNull(_row("Used")) AndAlso CBool(_row("Used"))
        End Get
        Set(value As Boolean)
            _propertyHistory.Add("Used", Used, Me)
            _row("Used") = value
            OnPropertyChanged(New PropertyChangedEventArgs("Used"))
        End Set
    End Property

    Public Property Position As Integer
        Get
            Return If(IsDBNull(_row("Position")), 0, CInt(_row("Position")))
        End Get
        Set(value As Integer)
            _propertyHistory.Add("Position", Position, Me)
            _row("Position") = value
            OnPropertyChanged(New PropertyChangedEventArgs("Position"))
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        If _row.RowState <> DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
    End Sub

    ''' <summary>
    ''' The columns are fixed, one for each type; they are never deleted.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Function ToString() As String
        Return Utils.GetEnumResource(Type)
    End Function

End Class
