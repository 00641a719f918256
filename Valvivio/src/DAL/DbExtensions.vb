' Attaches a DbDataAdapter's write commands to a connection or transaction and detaches them
' again. It also builds write commands for adapters that lack them, and merges freshly fetched
' rows into a shared table by row version. Because SetupCommands skips commands that are Nothing,
' BuildWriteCommands has to run first for such adapters. The module also holds the one
' DatabaseStateTracker instance that other data-access code reads and sets.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Classes
Imports Valvivio.Enums
Imports Valvivio.Classes.EventArgs
Imports Valvivio.Classes.Collections
Imports System.Runtime.CompilerServices

Namespace DAL

Public Module DbExtensions

    <Extension()>
    Public Sub SetupCommands(adapter As DbDataAdapter, transaction As DbTransaction)

        ' The commands run on the connection the transaction belongs to, since a command with a
        ' transaction must use that transaction's connection.
        Dim conn As DbConnection = transaction.Connection()

        If adapter.InsertCommand IsNot Nothing Then
            adapter.InsertCommand.Connection = conn
            adapter.InsertCommand.Transaction = transaction
            adapter.InsertCommand.CommandTimeout = Common.DefaultCommandTimeout
        End If

        If adapter.UpdateCommand IsNot Nothing Then
            adapter.UpdateCommand.Connection = conn
            adapter.UpdateCommand.Transaction = transaction
            adapter.UpdateCommand.CommandTimeout = Common.DefaultCommandTimeout
        End If

        If adapter.DeleteCommand IsNot Nothing Then
            adapter.DeleteCommand.Connection = conn
            adapter.DeleteCommand.Transaction = transaction
            ' The delete timeout is only raised, never lowered, so a longer configured timeout is
            ' kept; insert and update timeouts are always overwritten.
            If adapter.DeleteCommand.CommandTimeout < Common.DefaultCommandTimeout Then
                adapter.DeleteCommand.CommandTimeout = Common.DefaultCommandTimeout
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same as the transaction overload, but leaves each command's Transaction unchanged.
    ''' </summary>
    <Extension()>
    Public Sub SetupCommands(adapter As DbDataAdapter, conn As DbConnection)

        If adapter.InsertCommand IsNot Nothing Then
            adapter.InsertCommand.Connection = conn
            adapter.InsertCommand.CommandTimeout = Common.DefaultCommandTimeout
        End If

        If adapter.UpdateCommand IsNot Nothing Then
            adapter.UpdateCommand.Connection = conn
            adapter.UpdateCommand.CommandTimeout = Common.DefaultCommandTimeout
        End If

        If adapter.DeleteCommand IsNot Nothing Then
            adapter.DeleteCommand.Connection = conn
            If adapter.DeleteCommand.CommandTimeout < Common.DefaultCommandTimeout Then
                adapter.DeleteCommand.CommandTimeout = Common.DefaultCommandTimeout
            End If
        End If

    End Sub

    ''' <summary>
    ''' Detaches the write commands so a finished transaction or connection isn't carried into the
    ''' next save; the select command is left as is.
    ''' </summary>
    <Extension()>
    Public Sub ClearCommands(adapter As DbDataAdapter)

        If adapter.InsertCommand IsNot Nothing Then
            adapter.InsertCommand.Connection = Nothing
            adapter.InsertCommand.Transaction = Nothing
        End If

        If adapter.UpdateCommand IsNot Nothing Then
            adapter.UpdateCommand.Connection = Nothing
            adapter.UpdateCommand.Transaction = Nothing
        End If

        If adapter.DeleteCommand IsNot Nothing Then
            adapter.DeleteCommand.Connection = Nothing
            adapter.DeleteCommand.Transaction = Nothing
        End If

    End Sub

    ''' <summary>
    ''' For tables whose write commands are not spelled out: on the first save, builds
    ''' parameterized INSERT, UPDATE and DELETE commands from the adapter's select (one table,
    ''' keyed on its primary key), inside the caller's transaction. Later saves reuse them.
    ''' </summary>
    Friend Sub BuildWriteCommands(adapter As DbDataAdapter, transaction As DbTransaction)
        ' An existing insert command means the adapter already has write commands (as Contact's
        ' does), so nothing is rebuilt.
        If adapter.InsertCommand IsNot Nothing Then Exit Sub
        Dim selectConnection As DbConnection = adapter.SelectCommand.Connection
        ' The builder reads the table schema through the select command, so it must run on the
        ' transaction's connection; Finally restores the original connection even if building
        ' fails.
        adapter.SelectCommand.Connection = transaction.Connection
        adapter.SelectCommand.Transaction = transaction
        Try
            Using builder As New SqlCommandBuilder(CType(adapter, SqlDataAdapter))
                ' The cast limits this to SqlDataAdapter. OverwriteChanges makes update and delete
                ' match on primary key columns only, not on every original value.
                builder.ConflictOption = ConflictOption.OverwriteChanges
                adapter.InsertCommand = builder.GetInsertCommand(True)
                adapter.UpdateCommand = builder.GetUpdateCommand(True)
                adapter.DeleteCommand = builder.GetDeleteCommand(True)
            End Using
        Finally
            adapter.SelectCommand.Transaction = Nothing
            adapter.SelectCommand.Connection = selectConnection
        End Try
    End Sub

    ''' <summary>
    ''' Brings freshly fetched rows of one parent into the shared table: cached rows of that parent
    ''' that the server no longer returns are handed to removed and dropped, and fetched rows newer
    ''' than the newest cached row version are merged (keepChanges keeps local edits).
    ''' </summary>
    Friend Sub MergeFetchedRows(table As DataTable, fetched As DataTable, ofParent As Func(Of DataRow, Boolean), keepChanges As Boolean, removed As Action(Of DataRow))
        ' Locks the table object itself, as Contact does when it changes its table.
        SyncLock table
            ' Added and Deleted rows are skipped, so unsaved inserts and pending deletes are never
            ' dropped here; ToArray takes a snapshot before any removal.
            Dim cached As DataRow() = (From row As DataRow In table.Rows Where row.RowState <> DataRowState.Added AndAlso row.RowState <> DataRowState.Deleted AndAlso ofParent(row)).ToArray
            For Each row As DataRow In cached
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    If removed IsNot Nothing Then removed(row)
                    table.Rows.Remove(row)
                End If
            Next
            ' Removed rows are now Detached and are left out of the maximum.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(cached.Where(Function(row) row.RowState <> DataRowState.Detached))
            ' A fetched row passes if there is no RowVersion column, its value is null, or it is
            ' newer than the cached maximum. Example: cached maximum 100, fetched versions 90 and
            ' 120: only 120 is merged, so the 90 row doesn't overwrite the cache.
            Dim newer As DataRow() = (From row As DataRow In fetched.Rows Where Not fetched.Columns.Contains("RowVersion") OrElse IsDBNull(row("RowVersion")) OrElse TimestampOperators.Compare(CType(row("RowVersion"), Byte()), maxRowVersion) > 0).ToArray
            If newer.Length > 0 Then table.Merge(newer.CopyToDataTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>
    ''' One instance for the whole module; Contact.Populate reads its CanConnect and sets it False
    ''' on a failed open.
    ''' </summary>
    Public WithEvents DatabaseState As New DatabaseStateTracker

End Module

End Namespace
