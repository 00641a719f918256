Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The reader diagnostic rows the comms services write for a panel (ReaderDiag: ID, Panel_ID,
''' ReaderDiagInfo, RawHex, Date).
''' </summary>
Friend Class ReaderDiag

    ''' <summary>The panel's diagnostic rows, newest first; an empty table when the server cannot be read.</summary>
    Public Shared Function GetReaderDiagAlarms(ByVal panel As Global.Valvivio.Panel) As DataView
        Dim rows As New DataTable("ReaderDiag")
        If DatabaseState.CanConnect Then
            Using conn As DbConnection = GetNewConnection()
                Using adapter As DbDataAdapter = GetNewDataAdapter("SELECT * FROM ReaderDiag WHERE Panel_ID = @Panel_ID ORDER BY [Date] DESC", conn)
                    adapter.SelectCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panel.ID))
                    If OpenConnection(conn) Then adapter.Fill(rows)
                End Using
            End Using
        End If
        Return rows.DefaultView
    End Function

    ''' <summary>Deletes the panel's diagnostic rows.</summary>
    Public Shared Sub Delete(ByVal panelID As Guid)
        If Not DatabaseState.CanConnect Then Exit Sub
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("DELETE FROM ReaderDiag WHERE Panel_ID = @Panel_ID", conn)
                comm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, panelID))
                If OpenConnection(conn) Then comm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
End Namespace
