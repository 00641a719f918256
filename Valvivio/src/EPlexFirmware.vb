''' <summary>
''' A firmware file for the wireless locks or gateways: its name, file type, family, version and
''' contents, as stored by the EPlexFirmware procedures.
''' </summary>
Public Class EPlexFirmware

    Public ReadOnly Property Name As String
    Public ReadOnly Property FirmwareType As Enums.EPlexFirmwareFileTypes
    Public ReadOnly Property Family As Enums.EPlexFirmwareFamilyTypes
    Public ReadOnly Property Version As Double
    Public ReadOnly Property Data As Byte()
    Public ReadOnly Property IsLegacy As Boolean

    ''' <summary>A firmware file read from the database.</summary>
    Protected Friend Sub New(ByVal row As DataRow)
        Me.New(Field(Of String)(row, "FirmwareName"),
               CType(Field(Of Integer)(row, "FirmwareTypeID"), Enums.EPlexFirmwareFileTypes),
               CType(Field(Of Integer)(row, "FirmwareFamilyID"), Enums.EPlexFirmwareFamilyTypes),
               Field(Of Double)(row, "FirmwareVersion"),
               Field(Of Byte())(row, "FirmwareFile"),
               Field(Of Boolean)(row, "IsLegacy"))
    End Sub

    ''' <summary>A firmware file to be stored.</summary>
    Public Sub New(ByVal name As String, ByVal type As Enums.EPlexFirmwareFileTypes, ByVal family As Enums.EPlexFirmwareFamilyTypes, ByVal version As Double, ByVal data As Byte(), ByVal legacy As Boolean)
        Me.Name = name
        FirmwareType = type
        Me.Family = family
        Me.Version = version
        Me.Data = data
        IsLegacy = legacy
    End Sub

    Private Shared Function Field(Of T)(row As DataRow, column As String) As T
        If Not row.Table.Columns.Contains(column) OrElse IsDBNull(row(column)) Then Return Nothing
        Return CType(row(column), T)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1}", Name, Version)
    End Function

End Class
