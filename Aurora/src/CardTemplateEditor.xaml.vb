''' <summary>
''' The global card templates (ApplicationSettings.GlobalCardTemplates): added, renamed, sized,
''' deleted and saved through CardTemplate.
''' </summary>
Public Class CardTemplateEditor

    ' New templates stay here until saved; the shared list takes them in when DAL reports them.
    Private ReadOnly _editedTemplates As New ObjectModel.ObservableCollection(Of CardTemplate)

    Private Sub CardTemplateEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The tool buttons reach the designer through this shared view model.
        CType(FindResource("editorVM"), TemplateEditorViewModel).Template = Designer
        Refresh()
    End Sub

    ' The designer shows the selected template; Load asks about the previous one's unsaved changes.
    Private Sub Templates_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Templates.SelectionChanged
        Designer.Load(TryCast(Templates.SelectedItem, CardTemplate))
    End Sub

    ' The designer's own Delete unloads the template it deleted (CardTemplate Nothing while a row is
    ' still selected); the list drops that row, as DeleteButton_Click does.
    Private Sub Designer_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles Designer.PropertyChanged
        If e.PropertyName = "CardTemplateVisibility" AndAlso Designer.CardTemplate Is Nothing AndAlso Templates.SelectedItem IsNot Nothing Then _editedTemplates.Remove(CType(Templates.SelectedItem, CardTemplate))
    End Sub

    Public Sub Refresh()
        ApplicationSettings.GlobalCardTemplates.Refresh(True)
        Dim unsaved As List(Of CardTemplate) = _editedTemplates.Where(Function(t) t.IsNew).ToList()
        _editedTemplates.Clear()
        For Each item In ApplicationSettings.GlobalCardTemplates.Concat(unsaved)
            _editedTemplates.Add(item)
        Next
        Templates.ItemsSource = _editedTemplates
    End Sub

    Public Function Save() As Boolean
        If Designer.ChangesWereMade AndAlso Not Designer.Save() Then Return False
        Try
            For Each item In _editedTemplates.Where(Function(t) t.WasModified).ToList()
                item.Save()
            Next
            Return True
        Catch ex As ValvivioValidationException
            MessageBox.Show(String.Join(Environment.NewLine, ex.InvalidPropertyErrors.Select(Function(v) v.ErrorMessage)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
        Catch ex As Security.SecurityException
            MessageBox.Show(ResourceTools.GetResource("NoPermission"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return False
    End Function

    Public Function ConfirmExit() As Boolean
        Dim modified As List(Of CardTemplate) = _editedTemplates.Where(Function(t) t.WasModified).ToList()
        If modified.Count = 0 AndAlso Not Designer.ChangesWereMade Then Return True
        Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Case MessageBoxResult.Yes
                Return Save()
            Case MessageBoxResult.No
                If Designer.ChangesWereMade Then Designer.RejectChanges()
                For Each item In modified
                    item.RejectChanges()
                Next
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item As New CardTemplate
        _editedTemplates.Add(item)
        Templates.SelectedItem = item
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item As CardTemplate = TryCast(Templates.SelectedItem, CardTemplate)
        If item Is Nothing Then Return
        If MessageBox.Show(ResourceTools.GetResource("DeleteCardTemplates"), ResourceTools.GetResource("GlobalCardTemplateSetup"), MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        Try
            If ApplicationSettings.GlobalCardTemplates.Delete(item) Then _editedTemplates.Remove(item)
        Catch ex As Security.SecurityException
            MessageBox.Show(ResourceTools.GetResource("NoPermission"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
