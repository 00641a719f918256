' Loads the four kinds of event action that belong to one transaction settings record and returns
' them as one observable collection. GetTransactionSettingsEventActions first calls Populate to
' fill the join tables, then joins each action table in the shared data set ds to its join table.
' Only rows of that record that are not deleted are kept.
Imports Valvivio.DAL
Imports System.Linq

Namespace DAL
Friend Class TransactionSettingsEventActions

#Region "Populate"

    ''' <summary>
    ''' Each join table is filled for the given ID before anything reads it. The two False arguments
    ''' go unchanged to all four calls.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid)

        JoinTransactionSettingsCommandActions.Populate(transactionSettingsID, False, False)
        JoinTransactionSettingsMapActions.Populate(transactionSettingsID, False, False)
        JoinTransactionSettingsEmailActions.Populate(transactionSettingsID, False, False)
        JoinTransactionSettingsVideoActions.Populate(transactionSettingsID, False, False)

    End Sub

#End Region

#Region "Get EventActions"

    ''' <summary>
    ''' Populate runs first on every call, so the joins below see current join rows for this record.
    ''' If no rows match, the result is an empty collection, not Nothing.
    ''' </summary>
    Public Shared Function GetTransactionSettingsEventActions(ByVal transactionSettings As Global.Valvivio.TransactionSettings) As ObjectModel.ObservableCollection(Of EventAction)

        'Populate the child data
        TransactionSettingsEventActions.Populate(transactionSettings.ID)


        ' Actions are added by kind: command, then map, then email, then video. The order within
        ' each kind follows the action table's row order.
        Dim eventActions As New ObjectModel.ObservableCollection(Of EventAction)

        'CommandActions
        If ds.Tables("CommandAction").Columns.Count <> 0 AndAlso ds.Tables("TransactionSettingsCommandActions").Columns.Count <> 0 Then

            ' The column-count guard skips a table pair that has no schema yet, because indexing a
            ' missing column by name would throw. The join matches each action's ID to the join
            ' row's foreign key, read in the row version that Common.LoadedVersion chooses. It
            ' then keeps join rows for this record only.
            Dim commandActions = From commandRow In ds.Tables("CommandAction")
                                 Where commandRow.RowState <> DataRowState.Deleted
                                 Join tsCommandRow In ds.Tables("TransactionSettingsCommandActions")
                                 On commandRow("ID") Equals tsCommandRow("CommandAction_ID", Common.LoadedVersion(tsCommandRow))
                                 Where tsCommandRow.RowState <> DataRowState.Deleted AndAlso Equals(tsCommandRow("TransactionSettings_ID"), transactionSettings.ID)
                                 Select New Global.Valvivio.CommandAction(commandRow, transactionSettings)

            ' The query is deferred, so the join runs here while each CommandAction is added.
            For Each action In commandActions
                eventActions.Add(action)
            Next

        End If


        'MapActions
        If ds.Tables("MapAction").Columns.Count <> 0 AndAlso ds.Tables("TransactionSettingsMapActions").Columns.Count <> 0 Then

            ' The query works the same way as the command query, using MapAction_ID as the key.
            Dim mapActions = From mapRow In ds.Tables("MapAction")
                             Where mapRow.RowState <> DataRowState.Deleted
                             Join tsMapRow In ds.Tables("TransactionSettingsMapActions")
                             On mapRow("ID") Equals tsMapRow("MapAction_ID", Common.LoadedVersion(tsMapRow))
                             Where tsMapRow.RowState <> DataRowState.Deleted AndAlso Equals(tsMapRow("TransactionSettings_ID"), transactionSettings.ID)
                             Select New Global.Valvivio.MapAction(mapRow, transactionSettings)

            For Each action In mapActions
                eventActions.Add(action)
            Next

        End If


        'EmailActions
        If ds.Tables("EmailAction").Columns.Count <> 0 AndAlso ds.Tables("TransactionSettingsEmailActions").Columns.Count <> 0 Then

            ' The query works the same way as the command query, using EmailAction_ID as the key.
            Dim emailActions = From emailRow In ds.Tables("EmailAction")
                               Where emailRow.RowState <> DataRowState.Deleted
                               Join tsEmailRow In ds.Tables("TransactionSettingsEmailActions")
                               On emailRow("ID") Equals tsEmailRow("EmailAction_ID", Common.LoadedVersion(tsEmailRow))
                               Where tsEmailRow.RowState <> DataRowState.Deleted AndAlso Equals(tsEmailRow("TransactionSettings_ID"), transactionSettings.ID)
                               Select New Global.Valvivio.EmailAction(emailRow, transactionSettings)

            For Each action In emailActions
                eventActions.Add(action)
            Next

        End If

        'VideoActions
        If ds.Tables("VideoAction").Columns.Count <> 0 AndAlso ds.Tables("TransactionSettingsVideoActions").Columns.Count <> 0 Then

            ' The query works the same way as the command query, using VideoAction_ID as the key.
            Dim videoActions = From videoRow In ds.Tables("VideoAction")
                               Where videoRow.RowState <> DataRowState.Deleted
                               Join tsVideoRow In ds.Tables("TransactionSettingsVideoActions")
                               On videoRow("ID") Equals tsVideoRow("VideoAction_ID", Common.LoadedVersion(tsVideoRow))
                               Where tsVideoRow.RowState <> DataRowState.Deleted AndAlso Equals(tsVideoRow("TransactionSettings_ID"), transactionSettings.ID)
                               Select New Global.Valvivio.VideoAction(videoRow, transactionSettings)

            For Each action In videoActions
                eventActions.Add(action)
            Next

        End If


        ' Each wrapper gets the same transactionSettings instance that was passed in.
        Return eventActions
    End Function

#End Region

End Class
End Namespace
