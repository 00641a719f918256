''' <summary>
''' Wraps one DataRow that describes a single filter on a TransactionReport. A reference filter
''' holds a Filter_ID and its ReportFilterType, while a transaction-type filter has FilterType
''' Transaction and a TransactionType. Unset Filter_ID and zero TransactionType are stored as
''' DBNull. For persistence, PreSave adds the row to the DAL, Save writes it within a given
''' DbTransaction, and AcceptChanges and Delete pass the row on to the DAL.
''' </summary>
Public Class TransactionReportFilter
    Inherits UniqueBase

    Private parent As TransactionReport

    Protected Shared ReadOnly FilterIDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FilterID")
    Protected Shared ReadOnly TransactionTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TransactionType")

    Public Property Filter_ID() As Nullable(Of Guid)
        Get
            ' DBNull reads as Nothing. For Site filters the lookup casts the current principal to
            ' ValvivioPrincipal, so reading needs that principal type.
            If Not IsDBNull(_row.Item("Filter_ID")) Then
                Select Case Me.FilterType
                    Case Enums.ReportFilterType.Site
                        Dim sites = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                        Dim result = (From x In sites Where Object.Equals(x.ID, _row.Item("Filter_ID"))).FirstOrDefault
                    Case Enums.ReportFilterType.CommonOptionalField
                        Dim CommonOptionalFields = ApplicationSettings.CommonOptionalFields
                        Dim result = (From x In CommonOptionalFields Where Object.Equals(x.ID, _row.Item("Filter_ID"))).FirstOrDefault
                End Select
                Return CType(_row.Item("Filter_ID"), Guid)
            End If
            Return Nothing
        End Get
        Set(ByVal Value As Guid?)
            If Not Value.HasValue Then
                _row("Filter_ID") = DBNull.Value
            Else
                _row("Filter_ID") = Value
            End If
            OnPropertyChanged(FilterIDEventArgs)
        End Set
    End Property
    Public Property FilterType() As Enums.ReportFilterType
        Get
            Return _row("FilterType")
        End Get
        Set(ByVal Value As Enums.ReportFilterType)
            _row("FilterType") = Value
        End Set
    End Property
    Public Property TransactionType() As Enums.TransactionType
        Get
            If IsDBNull(_row.Item("TransactionType")) Then
                Return 0
            Else
                Return CType(_row.Item("TransactionType"), Enums.TransactionType)
            End If
        End Get
        Set(ByVal Value As Enums.TransactionType)
            If Value = 0 Then
                _row("TransactionType") = DBNull.Value
            Else
                _row("TransactionType") = Value
            End If
            OnPropertyChanged(TransactionTypeEventArgs)
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Any added, modified, deleted or detached row state counts as modified.
            Return (_row.RowState <> DataRowState.Unchanged)
        End Get
    End Property

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub
    ''' <summary>
    ''' Builds a reference filter. TransactionType is set to DBNull, which the TransactionType
    ''' property reads back as 0.
    ''' </summary>
    Protected Friend Sub New(ByVal parentReport As TransactionReport, ByVal filterID As Guid, ByVal filterType As Enums.ReportFilterType)
        MyBase.New(DAL.TransactionReportFilter.Create)
        parent = parentReport

        _row.Item("TransactionReport_ID") = parent.ID
        _row.Item("Filter_ID") = filterID
        _row.Item("FilterType") = filterType
        _row.Item("TransactionType") = DBNull.Value

    End Sub
    ''' <summary>
    ''' Builds a transaction-type filter. Filter_ID is set to DBNull, so the Filter_ID property
    ''' reads as Nothing.
    ''' </summary>
    Protected Friend Sub New(ByVal parentReport As TransactionReport, ByVal transactionType As Enums.TransactionType)
        MyBase.New(DAL.TransactionReportFilter.Create)
        parent = parentReport

        _row.Item("TransactionReport_ID") = parent.ID
        _row.Item("Filter_ID") = DBNull.Value
        _row.Item("FilterType") = Enums.ReportFilterType.Transaction
        _row.Item("TransactionType") = transactionType

    End Sub

#End Region

    Friend Overrides Sub PreSave()
        MyBase.PreSave()

        DAL.TransactionReportFilter.Add(_row)
    End Sub
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        DAL.TransactionReportFilter.Save(_row, transaction)
    End Sub
    Friend Overloads Sub AcceptChanges()
        DAL.TransactionReportFilter.AcceptChanges(_row)
    End Sub
    Protected Friend Overrides Sub Delete()
        DAL.TransactionReportFilter.Delete(_row)
    End Sub
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Throw New NotImplementedException()
    End Sub
End Class
