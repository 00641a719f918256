' Looks up one named feature flag in the Features table and treats a missing row, a false Enabled
' value or any database error as disabled.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Features

    Public Shared Function IsFeatureEnabled(ByVal feature As String) As Boolean
        Using connection As DbConnection = GetNewConnection()
            Using sc As DbCommand = connection.CreateCommand()
                ' If several rows share a Feature name, TOP 1 without ORDER BY reads whichever
                ' comes back first.
                sc.CommandText = "SELECT TOP 1 * FROM Features WHERE Feature = @Feature"
                sc.Parameters.Add(CreateParameterWithValue("@Feature", DbDataType.NVarChar, 50, feature))

                Try
                    connection.Open()

                    Using reader As DbDataReader = sc.ExecuteReader()
                        If (reader.HasRows) Then
                            reader.Read()
                            If CType(reader("Enabled"), Boolean) Then
                                Return True
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Any failure, including an Enabled value that cannot be cast, also clears
                    ' CanConnect, which makes Populate and the card format reads return early.
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                Finally
                    connection.Close()
                End Try
            End Using

        End Using
        Return False
    End Function
End Class
End Namespace
