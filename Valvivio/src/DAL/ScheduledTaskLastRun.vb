' Builds a localized "last backup" label from the newest ScheduledTaskLastRun row, treating
' LastRun as UTC and converting it for display. A failed connection is logged, marks the database
' as unreachable and returns an empty string, as does an empty table.
Imports Valvivio.Core

Namespace DAL
Friend Class ScheduledTaskLastRun
    Public Shared Function GetLastRunTime() As String

        Dim lastRun = String.Empty
        Using cn = Common.GetNewConnection
            Using cm = Common.GetNewCommand
                cm.CommandText = "SELECT * FROM ScheduledTaskLastRun ORDER BY LastRun DESC"
                cm.Connection = cn
                ' Opening is wrapped on its own so a connection failure returns early instead of
                ' reaching ExecuteReader.
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Return String.Empty
                End Try

                Using dr = cm.ExecuteReader()
                    If Not dr.HasRows Then Return lastRun
                    ' Every path inside the loop returns, so only the first row, the latest by the
                    ' DESC order, is ever used.
                    While dr.Read
                        If IsDBNull(dr("LastRun")) Then
                            Return String.Format("{0}: {1}", Utils.GetResource("LastBackup"), Utils.GetResource("NoRecordsFound"))
                        End If
                        ' This formatted text is parsed back with CDate below before the UTC
                        ' conversion.
                        lastRun = FormatDateTime(CDate(dr("LastRun")), DateFormat.GeneralDate)
                        If Object.Equals(dr("ScheduledTask_ID"), DatabaseMaintenance.ManualBackupID) Then
                            Return String.Format("{0}: {1} ({2})", Utils.GetResource("LastBackup"), Utils.ConvertDateFromUTCDate(CDate(lastRun)), Utils.GetResource("ManualDatabaseBackup"))
                        End If
                        Return String.Format("{0}: {1}", Utils.GetResource("LastBackup"), Utils.ConvertDateFromUTCDate(CDate(lastRun)))
                    End While
                End Using
            End Using
        End Using

        Return lastRun
    End Function
End Class
End Namespace
