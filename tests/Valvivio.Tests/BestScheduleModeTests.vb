Imports Valvivio.Enums

''' <summary>
''' A door group's reader modes for one schedule. The row stores NoMode as DBNull, so a refresh
''' that brings back an entry saved without modes reads them as NoMode.
''' </summary>
Public Class BestScheduleModeTests

    Private Shared Function Stored(onMode As Object, offMode As Object) As DataRow
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("TimeZone_ID", GetType(Guid))
        table.Columns.Add("TimeZoneOnMode", GetType(Integer))
        table.Columns.Add("TimeZoneOffMode", GetType(Integer))
        Return table.Rows.Add(Guid.Empty, Guid.Empty, onMode, offMode)
    End Function

    <Fact>
    Public Sub ARefreshedEntryWithoutModesReadsAsNoMode()
        Dim entry As New BestDoorGroupScheduleMode(Stored(DBNull.Value, DBNull.Value), Nothing)

        entry.ReplaceRow(Stored(DBNull.Value, DBNull.Value), True)

        Assert.Equal(BestReaderScheduleModes.NoMode, entry.TimeZoneOnMode)
        Assert.Equal(BestReaderScheduleModes.NoMode, entry.TimeZoneOffMode)
    End Sub

End Class
