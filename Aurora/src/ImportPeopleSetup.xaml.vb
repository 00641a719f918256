Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Imports people from a comma-separated file whose first line names its columns: each person
''' field (ImportColumn) is matched to a file column, and the people are saved with the chosen
''' sites and person type through ImportPeople.
''' </summary>
Public Class ImportPeopleSetup

    Private _fileColumns As New List(Of String)
    Private _fileRows As New List(Of String())
    Private ReadOnly _importColumns As New List(Of ImportColumn) From {
        New ImportColumn(0, ResourceTools.GetResource("GivenName"), New List(Of String) From {"GivenName", "Given Name", "First Name", "FirstName"}, Guid.Empty),
        New ImportColumn(1, ResourceTools.GetResource("Surname"), New List(Of String) From {"Surname", "Last Name", "LastName"}, Guid.Empty),
        New ImportColumn(2, ResourceTools.GetResource("MiddleName"), New List(Of String) From {"MiddleName", "Middle Name"}, Guid.Empty),
        New ImportColumn(3, ResourceTools.GetResource("Email"), New List(Of String) From {"Email", "E-mail"}, Guid.Empty),
        New ImportColumn(4, ResourceTools.GetResource("CustomPersonID"), New List(Of String) From {"CustomPersonID", "Person ID"}, Guid.Empty),
        New ImportColumn(5, ResourceTools.GetResource("Comment"), New List(Of String) From {"Comment", "Comments"}, Guid.Empty)}

    Private Sub ImportPeopleSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then ImportSites.ItemsSource = principal.Sites
        PersonTypes.ItemsSource = ApplicationSettings.PersonTypes
        If PersonTypes.SelectedIndex < 0 AndAlso PersonTypes.Items.Count > 0 Then PersonTypes.SelectedIndex = 0
    End Sub

    Private Sub OpenFileButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {.Filter = "CSV (*.csv)|*.csv|*.*|*.*"}
        If dialog.ShowDialog() <> True Then Return
        _fileRows.Clear()
        Using parser As New TextFieldParser(dialog.FileName)
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            _fileColumns = If(parser.EndOfData, New List(Of String), parser.ReadFields().ToList())
            While Not parser.EndOfData
                _fileRows.Add(parser.ReadFields())
            End While
        End Using
        ImportFileName.Text = Path.GetFileName(dialog.FileName)
        For Each column In _importColumns
            column.Update(_fileColumns)
        Next
        Columns.ItemsSource = Nothing
        Columns.ItemsSource = _importColumns
    End Sub

    ''' <summary>The value of a person field in a file row, or Nothing when no column is chosen.</summary>
    Private Function FieldValue(ByVal row As String(), ByVal id As Integer) As String
        Dim index As Integer = _fileColumns.IndexOf(_importColumns(id).Type)
        If index < 0 OrElse index >= row.Length OrElse String.IsNullOrWhiteSpace(row(index)) Then Return Nothing
        Return row(index).Trim()
    End Function

    Private Sub ImportButton_Click(sender As Object, e As RoutedEventArgs)
        Dim sites As List(Of Site) = ImportSites.SelectedItems.Cast(Of Site)().ToList()
        Dim importPersonType As PersonType = TryCast(PersonTypes.SelectedItem, PersonType)
        Dim people As New List(Of ImportPerson)
        For Each row In _fileRows
            Dim givenName As String = FieldValue(row, 0)
            Dim surname As String = FieldValue(row, 1)
            If givenName Is Nothing AndAlso surname Is Nothing Then Continue For
            people.Add(New ImportPerson(givenName, surname, False, importPersonType, sites, True, FieldValue(row, 2), FieldValue(row, 3), Nothing, Enums.ImageExtension.jpg, FieldValue(row, 5), FieldValue(row, 4)))
        Next
        If people.Count = 0 Then Return
        Using New WaitCursor()
            If ImportPeople.Save(people, sites) Then
                MessageBox.Show(ResourceTools.GetResource("ImportComplete"), ResourceTools.GetResource("ImportPeople"), MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                MessageBox.Show(ResourceTools.GetResource("ImportError"), ResourceTools.GetResource("ImportPeople"), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Using
    End Sub

End Class
