Imports System.IO
Imports VistaDB.Provider

''' <summary>
''' A site takes in an offline BEST file only when it is the site's own export, of this version,
''' opened with the password given at export (Site.CheckBestImport over DAL.BestExport.CheckImport).
''' </summary>
Public Class BestImportTests
    Implements IDisposable

    Private Const Prefix As String = "MainOffice"
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
    Private ReadOnly _site As New Site(SiteRow(Guid.NewGuid))

    Private Shared Function SiteRow(id As Guid) As DataRow
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Guid))
        Return table.Rows.Add(id)
    End Function

    ''' <summary>An export file as the export writes it: the shipped schema and, unless siteID is Nothing, its Aurora_Data row.</summary>
    Private Function ExportFile(siteID As Guid?, version As Integer, password As String) As String
        Dim file = Path.Combine(_folder, Prefix & "BESTOfflineSeries.vdb5")
        Dim filePassword = Crypto.HashPassword(DAL.Common.BestPassword, Prefix)
        Using connection As New VistaDBConnection($"Data Source={file};Password={filePassword};")
            Using create As New VistaDBCommand($"CREATE DATABASE '{file}', PASSWORD '{filePassword}';", connection)
                create.ExecuteNonQuery()
            End Using
            connection.Open()
            Using script As New StreamReader(GetType(Site).Assembly.GetManifestResourceStream("Valvivio.BestScriptFile.vsql5")),
                  command As New VistaDBCommand(script.ReadToEnd, connection)
                command.ExecuteNonQuery()
            End Using
            If siteID.HasValue Then
                Using command As New VistaDBCommand("INSERT INTO Aurora_Data (Site_ID, Database_Version, Password, Salt) VALUES (@site, @version, @password, 'salt')", connection)
                    command.Parameters.AddWithValue("@site", siteID.Value)
                    command.Parameters.AddWithValue("@version", version)
                    command.Parameters.AddWithValue("@password", Crypto.HashPassword(password, "salt"))
                    command.ExecuteNonQuery()
                End Using
            End If
        End Using
        Return file
    End Function

    Private Function ImportErrors(file As String, password As String) As String
        Dim errors As New List(Of ValvivioValidationError)
        Assert.Throws(Of ValvivioValidationException)(Function() _site.CheckBestImport(file, Prefix, password, errors))
        Assert.All(errors, Sub(e) Assert.False(String.IsNullOrEmpty(e.ErrorMessage)))
        Return String.Join(" ", errors.SelectMany(Function(e) e.PropertyNames))
    End Function

    <Fact>
    Public Sub TheSitesOwnExportIsAcceptedWithItsPassword()
        Dim errors As New List(Of ValvivioValidationError)
        Assert.True(_site.CheckBestImport(ExportFile(_site.ID, 1, "secret"), Prefix, "secret", errors))
        Assert.Empty(errors)
    End Sub

    <Fact>
    Public Sub AnotherSitesFileOfAnotherVersionOrAWrongPasswordIsRefused()
        Assert.Equal("Site_ID Database_Version Password", ImportErrors(ExportFile(Guid.NewGuid, 2, "secret"), "Secret"))
    End Sub

    <Fact>
    Public Sub AFileWithoutItsExportRecordIsRefused()
        Assert.Equal("Aurora_Data", ImportErrors(ExportFile(Nothing, 1, "secret"), "secret"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

End Class
