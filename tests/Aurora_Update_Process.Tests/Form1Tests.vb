Imports System.IO
Imports Xunit

Public Class Form1Tests

    <Fact>
    Public Sub WritesTheEmbeddedProgramFilesIntoTheFolder()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Try
            Dim written = Aurora_Update_Process.Form1.WriteProgramFiles(folder)
            Dim serialization = Path.Combine(folder, "Symelor.Serialization.dll")
            Assert.Contains(serialization, written)
            Dim name = Reflection.AssemblyName.GetAssemblyName(serialization)
            Assert.Equal("Symelor.Serialization", name.Name)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
