Imports System.Reflection
Imports System.Runtime.Serialization
Imports Valvivio.Enums

''' <summary>
''' The event line the output module writes, and a stop that comes while start-up still waits for
''' the database.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub OutputFileQuotesANameHoldingAComma()
        ' GetSettings (a database read) is skipped: the columns and the file are set directly.
        Dim file = IO.Path.GetTempFileName()
        Dim output = CType(FormatterServices.GetUninitializedObject(GetType(JallaTra.OutputModule)), JallaTra.OutputModule)
        Dim columns As New List(Of JallaTra.OutputModuleColumn) From {
            New JallaTra.OutputModuleColumn With {.OutputModuleType = OutputModuleTypes.DeviceName, .Position = 1, .Used = True},
            New JallaTra.OutputModuleColumn With {.OutputModuleType = OutputModuleTypes.CredentialNumber, .Position = 2, .Used = True}}
        GetType(JallaTra.OutputModule).GetField("_columns", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(output, columns)
        GetType(JallaTra.OutputModule).GetField("_outputFilePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(output, file)
        output.Send(5, Date.Now, 1, "Lift 1, North", Guid.Empty, Guid.Empty, "Panel", Guid.Empty, "", "Site", Guid.Empty, "1234", Guid.Empty, "", "Ann", "Lee", "")
        Assert.Equal({"""Lift 1, North"",1234"}, IO.File.ReadAllLines(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub StopEndsStartUpThatWaitsForTheDatabase()
        ' There is no SQL Server here, so start-up retries every 60 s until it is stopped.
        JallaTra.MainLoop.StopComms()
        Dim start As New Threading.Thread(Sub() JallaTra.MainLoop.StartComms(175)) With {.IsBackground = True}
        start.Start()
        Assert.True(start.Join(10000))
    End Sub

End Class
