Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valvivio.Classes
Imports Valvivio.Enums
Imports Valvivio.Classes.EventArgs
Imports Valvivio.Classes.Collections
Imports System.Runtime.CompilerServices

Namespace DAL

Public Module DbExtensions

    ''' <summary>
    ''' Binds each write command that exists to the transaction's connection and transaction, so an
    ''' adapter update runs inside it. Commands that are not set are skipped.
    ''' </summary>
    Public Sub SetupCommands(adapter As DbDataAdapter, transaction As DbTransaction)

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
            ' The delete timeout is only raised, never lowered, so a longer timeout already set on
            ' a delete command is kept. Insert and update timeouts are always overwritten.
            If adapter.DeleteCommand.CommandTimeout < Common.DefaultCommandTimeout Then
                adapter.DeleteCommand.CommandTimeout = Common.DefaultCommandTimeout
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same as the transaction overload, but any transaction already on the commands is left in
    ''' place, not cleared.
    ''' </summary>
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
    ''' Detaches the write commands from their connection and transaction so the shared adapter
    ''' keeps no reference to a finished transaction. The select command is not touched.
    ''' </summary>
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
    ''' One shared tracker for the whole layer. Contact.Populate reads it and sets it to False when
    ''' a connection fails to open.
    ''' </summary>
    Public WithEvents DatabaseState As New DatabaseStateTracker

End Module

End Namespace
