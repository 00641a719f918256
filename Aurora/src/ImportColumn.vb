''' <summary>
''' Holds one import column's label, content values and linked field ID, and Update sets Type to the
''' import file column name matching its content, ignoring case.
''' </summary>
Public Class ImportColumn

    Public Property ID As Integer
    Public Property OptionalField_ID As Guid
    Public Property LabelContent As String
    Public Property ImportContent As List(Of String)
    Public Property Type As String
    Private _types As List(Of String)
    Public ReadOnly Property Types As List(Of String)
        Get
            Return _types
        End Get
    End Property


    Public Sub New(newID As Integer, label As String, content As List(Of String), fieldID As Guid)
        ID = newID
        OptionalField_ID = fieldID
        LabelContent = label
        ImportContent = content

    End Sub

    Public Sub Update(importFileColumns As List(Of String))
        ' Rebuilt on each call, with a blank first entry ahead of the file's column names.
        _types = New List(Of String)
        _types.Add("")
        For i = 0 To importFileColumns.Count - 1
            _types.Add(importFileColumns(i).ToString())
        Next
        For Each item In _types
            For Each y In ImportContent
                If y.ToUpper() = item.ToUpper() Then
                    Type = item
                    ' Leaves only the inner loop, so the last matching name wins and Type stays
                    ' unchanged without a match; with columns Name, Email and content email, Type
                    ' becomes Email.
                    Exit For
                End If
            Next
        Next
    End Sub

End Class
