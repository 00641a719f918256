' Writes a DataTable to a TextWriter as comma-separated text, one line per row, with each cell
' quoted. The short overload picks headers by table name, and the long overload takes them
' ready-made.
Imports System.Data
Imports System.IO
Imports Valvivio.ResourceTools

Public Class DataTableWriter
    Private Shared Function GetHeaders(sourceTable As DataTable) As IEnumerable(Of String) 
        Dim tableName As String = sourceTable.TableName
        ' Only these two table names get headers from resource lookups, and those strings are
        ' joined as returned, without ReplaceQuotes.
        Select Case tableName
            Case ("CumulativeHours")
                Return New String() {Utils.GetResource("PersonName"), CStr(LocalizationExtension.GetResource("DirectionIn", Nothing)), CStr(LocalizationExtension.GetResource("DirectionOut", Nothing)), CStr(LocalizationExtension.GetResource("Timehhmm", Nothing))}
            Case ("PeopleInformation")
                Return New String() {Utils.GetResource("PersonName"), CStr(LocalizationExtension.GetResource("PersonType", Nothing)), Utils.GetResource("Site"), Utils.GetResource("Credential"), CStr(LocalizationExtension.GetResource("CredentialType", Nothing))}
            Case Else
                Return sourceTable.Columns.OfType(Of DataColumn)().Select(Function(column) ReplaceQuotes(column.Caption))
        End Select
    End Function

    Public Shared Sub WriteDataTable(sourceTable As DataTable, writer As TextWriter, includeHeaders As Boolean)
        Dim headerValues As IEnumerable(Of String) = Nothing
        If includeHeaders Then
            headerValues = GetHeaders(sourceTable)
        End If
        ' headerValues stays Nothing when includeHeaders is False, and the overload never reads it
        ' then.
        WriteDataTable(sourceTable, writer, includeHeaders, headerValues)
    End Sub

    Public Shared Sub WriteDataTable(sourceTable As DataTable, writer As TextWriter, includeHeaders As Boolean, headerValues As IEnumerable(Of String))
        If includeHeaders Then
            writer.WriteLine(String.Join(",", headerValues))
        End If
        Dim items As IEnumerable(Of String) = Nothing
        For Each row As DataRow In sourceTable.Rows
            ' A DBNull cell's ToString gives an empty string, so it is written as "".
            items = row.ItemArray.Select(Function(obj) ReplaceQuotes(obj.ToString()))
            writer.WriteLine(String.Join(",", items))
        Next
        ' Flush pushes buffered text out, but the writer is left open for the caller.
        writer.Flush()
    End Sub

    Public Shared Function ReplaceQuotes(value As String) As String
        ' ab"c becomes "ab""c".
        Return """" & value.Replace("""", """""") & """"
    End Function
End Class
