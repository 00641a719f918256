Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Sets of readers chosen for one owner: the first-person-in readers of a time zone
    ''' (FirstPersonIn, TimeZone_ID) and the readers of a site's alarm watch and people-by-hour
    ''' reports (AlarmWatchReaders and TotalPeopleByHourReportReaders, Site_ID). The table and key
    ''' names come from the callers below, never from user input; the IDs are parameters.
    ''' </summary>
    Friend Class JoinReaderSelections

        Friend Const FirstPersonIn As String = "FirstPersonIn"
        Friend Const AlarmWatchReaders As String = "AlarmWatchReaders"
        Friend Const TotalPeopleByHourReportReaders As String = "TotalPeopleByHourReportReaders"

        Private Shared Function KeyColumn(table As String) As String
            Return If(table = FirstPersonIn, "TimeZone_ID", "Site_ID")
        End Function

        ''' <summary>
        ''' The reader IDs stored for the owner; empty when the database cannot be reached.
        ''' </summary>
        Friend Shared Function GetReaderIDs(table As String, ownerID As Guid) As List(Of Guid)
            Dim result As New List(Of Guid)
            If Not DatabaseState.CanConnect Then Return result
            Using connection As DbConnection = GetNewConnection()
                If Not OpenConnection(connection) Then Return result
                Using command As DbCommand = GetNewCommand(String.Format("SELECT Reader_ID FROM [{0}] WHERE [{1}] = @Owner_ID", table, KeyColumn(table)), connection)
                    command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, 16, ownerID))
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            result.Add(reader.GetGuid(0))
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Replaces the owner's stored readers with readerIDs inside the transaction.
        ''' </summary>
        Friend Shared Sub Save(table As String, ownerID As Guid, readerIDs As IEnumerable(Of Guid), transaction As DbTransaction)
            Using command As DbCommand = GetNewCommand(String.Format("DELETE FROM [{0}] WHERE [{1}] = @Owner_ID", table, KeyColumn(table)), transaction.Connection)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, 16, ownerID))
                command.ExecuteNonQuery()
            End Using
            For Each readerID In readerIDs
                Using command As DbCommand = GetNewCommand(String.Format("INSERT INTO [{0}] ([{1}], Reader_ID) VALUES (@Owner_ID, @Reader_ID)", table, KeyColumn(table)), transaction.Connection)
                    command.Transaction = transaction
                    command.Parameters.Add(CreateParameterWithValue("@Owner_ID", DbDataType.UniqueIdentifier, 16, ownerID))
                    command.Parameters.Add(CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, readerID))
                    command.ExecuteNonQuery()
                End Using
            Next
        End Sub

    End Class
End Namespace
