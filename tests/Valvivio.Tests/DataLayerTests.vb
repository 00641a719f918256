Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization
Imports Valvivio.DAL
Imports Valvivio.Enums

''' <summary>The data layer's helpers that build parameters and commands, and its settings file.</summary>
Public Class DataLayerTests

    <Fact>
    Public Sub ParametersTakeTheSqlTypeOfTheirDbDataType()
        Assert.Equal(SqlDbType.VarBinary, CType(Common.CreateParameter("@Image", DbDataType.Image), SqlParameter).SqlDbType)
        Assert.Equal(SqlDbType.BigInt, CType(Common.CreateParameter("@Long", DbDataType.Long), SqlParameter).SqlDbType)
        Assert.Equal(SqlDbType.Structured, CType(Common.CreateParameter("@Table", DbDataType.Table), SqlParameter).SqlDbType)
        Assert.Equal(SqlDbType.VarChar, CType(Common.CreateParameter("@Text", DbDataType.VarChar), SqlParameter).SqlDbType)
    End Sub

    <Fact>
    Public Sub ValueParametersGetTheSizeOfTheirTypeAndNothingBecomesNull()
        Dim id As Guid = Guid.NewGuid
        Dim idParameter As DbParameter = Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id)
        Assert.Equal(16, idParameter.Size)
        Assert.Equal(id, idParameter.Value)
        Assert.Equal(4, Common.CreateParameterWithValue("@Number", DbDataType.Int, 7).Size)
        Assert.Equal(DBNull.Value, Common.CreateParameterCheckValue("@Name", DbDataType.NVarChar, 50, Nothing).Value)
    End Sub

    <Fact>
    Public Sub SourceParametersReadTheirColumnInTheGivenVersion()
        Dim parameter As DbParameter = Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original)
        Assert.Equal("ID", parameter.SourceColumn)
        Assert.Equal(DataRowVersion.Original, parameter.SourceVersion)
        Assert.Equal(ParameterDirection.Input, parameter.Direction)
    End Sub

    <Fact>
    Public Sub CertificateUpdateCommandTakesThePrivateKeyAsABlob()
        Dim update = GetType(Valvivio.DAL.X509Certificate).GetMethod("GetUpdateCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim privateKey = CType(CType(update.Invoke(Nothing, Nothing), SqlCommand).Parameters("@PrivateKey"), SqlParameter)
        Assert.Equal(SqlDbType.VarBinary, privateKey.SqlDbType)
        Assert.Equal("PrivateKey", privateKey.SourceColumn)
    End Sub

    <Fact>
    Public Sub MaxRowVersionIsTheHighestLoadedVersion()
        Dim table As New DataTable
        table.Columns.Add("RowVersion", GetType(Byte()))
        table.Rows.Add(New Byte() {0, 0, 0, 0, 0, 0, 1, 0})
        table.Rows.Add(New Byte() {0, 0, 0, 0, 0, 0, 0, 255})
        table.AcceptChanges()
        table.Rows.Add(New Byte() {0, 0, 0, 0, 0, 0, 9, 0})

        Assert.Equal(256L, table.AsEnumerable.GetMaxRowVersion)
        Assert.Equal(-1L, table.AsEnumerable.Where(Function(row) False).GetMaxRowVersion)
    End Sub

    <Fact>
    Public Sub AdapterCommandsAreBoundToAConnectionAndReleased()
        Dim adapter As New SqlDataAdapter With {.InsertCommand = New SqlCommand, .DeleteCommand = New SqlCommand With {.CommandTimeout = 100000}}
        Dim connection As New SqlConnection

        adapter.SetupCommands(connection)
        Assert.Same(connection, adapter.InsertCommand.Connection)
        Assert.Equal(Common.DefaultCommandTimeout, adapter.InsertCommand.CommandTimeout)
        Assert.Equal(100000, adapter.DeleteCommand.CommandTimeout)

        adapter.ClearCommands()
        Assert.Null(adapter.InsertCommand.Connection)
        Assert.Null(adapter.DeleteCommand.Connection)
    End Sub

    <Fact>
    Public Sub ServerSettingsReadFromTheirXmlFile()
        Dim xml As String = "<?xml version=""1.0""?><SQLServer><ServerName>db01</ServerName><ServerInstance>AURORA</ServerInstance><DatabaseConnectionTimeout>15</DatabaseConnectionTimeout></SQLServer>"
        Dim settings = CType(New XmlSerializer(GetType(SQLServer)).Deserialize(New StringReader(xml)), SQLServer)

        Assert.Equal("db01", settings.ServerName)
        Assert.Equal(15, settings.DatabaseConnectionTimeout)
        Assert.Equal(90, settings.DatabaseCommandTimeout)
    End Sub

    <Fact>
    Public Sub RowVersionsCompareAsBigEndianNumbers()
        Assert.True(TimestampOperators.Compare(New Byte() {0, 0, 0, 0, 0, 0, 1, 0}, 255L) > 0)
        Assert.Equal(0, TimestampOperators.Compare(New Byte() {0, 0, 0, 0, 0, 0, 0, 255}, 255L))
    End Sub

    <Fact>
    Public Sub DatabaseStateChangesAreRaisedOncePerChange()
        Using tracker As New DatabaseStateTracker
            Dim states As New List(Of DatabaseStateChangedEventArgs.DatabaseState)
            AddHandler tracker.DatabaseStateChanged, Sub(sender, e) states.Add(e.CurrentState)

            tracker.CanConnect = False
            tracker.CanConnect = False
            tracker.CanConnect = True

            Assert.Equal("Unavailable Available", String.Join(" ", states))
        End Using
    End Sub

End Class

''' <summary>Enum members read their display text from EnumResource through their LocalizedDescription key.</summary>
Public Class EnumResourceTests

    <Fact>
    Public Sub MembersReadTheirKeyFromEnumResource()
        Dim text As String = Valvivio.Utils.GetEnumResource(AlarmStatus.[New])
        Assert.False(String.IsNullOrEmpty(text))
        Assert.Equal(Valvivio.Utils.GetEnumResource("New1"), text)
    End Sub

    <Fact>
    Public Sub MembersWithoutKeyShowTheirNameAndUnknownValuesNothing()
        Assert.Equal("DeviceToggle", Valvivio.Utils.GetEnumResource(PackageType.DeviceToggle))
        Assert.Equal(String.Empty, Valvivio.Utils.GetEnumResource(CType(999, AlarmStatus)))
    End Sub

End Class
