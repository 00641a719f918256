Imports System.Reflection
Imports VistaDB.Provider

''' <summary>
''' The lock export file: BestExport creates it, writes the tables and reads it back. The
''' database query (GetBestExport) and the export's audit record need SQL Server, so the test runs
''' the embedded schema script itself and hands ExportBest the data set that query would build.
''' </summary>
Public Class BestExportTests

    Private Shared ReadOnly Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    <Fact>
    Public Sub ExportFileIsWrittenAndReadBack()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".vdb5")
        Dim export = GetType(DAL.BestExport)
        export.GetField("BestDatabaseLocation", Flags).SetValue(Nothing, path)
        export.GetField("SiteName", Flags).SetValue(Nothing, "NORTH")
        export.GetMethod("CreateBestDatabase", Flags).Invoke(Nothing, Nothing)
        Dim password = Crypto.HashPassword(DAL.Common.BestPassword, "NORTH")
        Using script As New IO.StreamReader(export.Assembly.GetManifestResourceStream("Valvivio.BestScriptFile.vsql5")),
              connection As New VistaDBConnection($"Data Source={path};Password={password};")
            connection.Open()
            Using command As New VistaDBCommand(script.ReadToEnd(), connection)
                command.ExecuteNonQuery()
            End Using
        End Using

        Dim siteID = Guid.NewGuid()
        Dim ds As New DataSet()
        Dim aurora = ds.Tables.Add("Aurora_Data")
        aurora.Columns.Add("Site_ID", GetType(Guid))
        aurora.Columns.Add("Database_Version", GetType(Integer))
        aurora.Columns.Add("Password", GetType(String))
        aurora.Columns.Add("Salt", GetType(String))
        aurora.Rows.Add(siteID, 1, "hash", "salt")
        Dim zones = ds.Tables.Add("TimeZone")
        zones.Columns.Add("TimeZone_ID", GetType(Integer))
        zones.Columns.Add("Interval_ID", GetType(Integer))
        zones.Columns.Add("Start_Time", GetType(DateTime))
        zones.Columns.Add("End_Time", GetType(DateTime))
        zones.Columns.Add("Days_Of_Week", GetType(Byte))
        zones.Columns.Add("Holiday_Types", GetType(Byte))
        zones.Rows.Add(4000, 1, #00:00:00#, #23:59:00#, CByte(127), CByte(0))
        zones.Rows.Add(4000, 2, #08:00:00#, #17:00:00#, CByte(62), CByte(0))

        Assert.True(CBool(export.GetMethod("ExportBest", Flags).Invoke(Nothing, {ds})))

        Assert.False(DAL.BestExport.HasHistory(path, "NORTH"))
        Using connection As New VistaDBConnection($"Data Source={path};Password={password};")
            connection.Open()
            Using command As New VistaDBCommand("SELECT COUNT(*) FROM [TimeZone] WHERE TimeZone_ID = 4000", connection)
                Assert.Equal(2L, CLng(command.ExecuteScalar()))
            End Using
            Using command As New VistaDBCommand("SELECT Site_ID FROM Aurora_Data", connection)
                Assert.Equal(siteID, CType(command.ExecuteScalar(), Guid))
            End Using
        End Using
        ' The file's password comes from the site prefix, so another prefix cannot open it.
        Assert.ThrowsAny(Of Exception)(Function() DAL.BestExport.HasHistory(path, "SOUTH"))
        IO.File.Delete(path)
    End Sub

End Class
