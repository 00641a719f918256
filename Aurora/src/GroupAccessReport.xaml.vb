' A group access report page. The user picks a site, one or more of its groups, some include
' options and optionally one field, then either views the report in a maximized dialog or exports
' it to CSV. Choosing a site sets a SiteViewModel as the DataContext and rebuilds the optional
' field list from the common fields followed by that site's fields, and CollectionChanged handlers
' keep that list in step. Both buttons call ParametersCorrect first, because it sets ReportSite
' and ReportOptionalField, which the run and export code then reads. Export builds a DataSet
' through CreateReport.GroupAccess, picks its columns and header labels by the include options,
' writes it under the user's documents folder and opens it.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.CoreBusinessLayer
Imports Valvivio.Data
Imports Valvivio.DAL.DbExtensions

Public Class GroupAccessReport

#Region "Private Class Variables"

    ''' <summary>
    ''' The site the report runs for. It is set from the combo box selection in the selection
    ''' handler, in the population routine and in validation, and both report buttons read it after
    ''' validation.
    ''' </summary>
    Private ReportSite As Site
    ''' <summary>
    ''' Validation clears this each time and sets it only when the include box is checked. Whether
    ''' it is Nothing decides the optional-field values passed to the report and the export column
    ''' layout.
    ''' </summary>
    Private ReportOptionalField As OptionalField
    ''' <summary>
    ''' The site whose OptionalFields collection has the change handler attached, so the handler can
    ''' be detached when another site is chosen.
    ''' </summary>
    Private _optionalFieldsSite As Site

#Region " Optional fields "

    ''' <summary>
    ''' The backing list bound to the optional fields grid. After population it holds the common
    ''' fields followed by the selected site's fields, and it is refilled in place rather than
    ''' replaced.
    ''' </summary>
    Private _optionalFieldOptions As New ObservableCollection(Of OptionalField)

#End Region

#End Region

#Region "Public Properties"

#Region "Optional Fields"

    Public ReadOnly Property OptionalFieldOptions() As ObservableCollection(Of OptionalField)
        Get
            ' When the list is empty, it is replaced by a copy of the common fields and the change
            ' handler is attached to the common collection. When the list has items, it is
            ' returned unchanged.
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property

#End Region

#End Region

#Region "Constructor"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Page Event Procedures"

    ''' <summary>
    ''' Resets the page to its defaults each time it loads. Setting the index to 0 can raise
    ''' SelectionChanged, which builds a view model and the field list. If the combo box has no
    ''' items, population and focus are skipped.
    ''' </summary>
    Private Sub GroupAccessReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set initial control properties/values
        SiteComboBox.SelectedIndex = 0
        ' With the selection cleared, validation rejects a run until the user picks at least one
        ' group.
        GroupGridView.SelectedItems.Clear()

        IncludeReaders.IsChecked = False
        IncludeSchedules.IsChecked = False
        IncludePersonType.IsChecked = False
        IncludeOptionalField.IsChecked = False

        SortBySurname.IsChecked = True

        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        ' Populate optional fields grid view
        PopulateOptionalFieldsGridView()

        ' Set the focus
        SiteComboBox.Focus()
    End Sub

#End Region

#Region "Site"

    ''' <summary>
    ''' Each chosen site gets a fresh SiteViewModel. Its ActiveGroups count is later compared with
    ''' the grid selection to detect an all-groups report.
    ''' </summary>
    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        ReportSite = CType(SiteComboBox.SelectedItem, Site)

        If ReportSite IsNot Nothing Then
            DataContext = New SiteViewModel(ReportSite)

            ' Populate optional fields grid view
            PopulateOptionalFieldsGridView()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the optional field list for the selected site and moves the change subscription to
    ''' that site. It returns early when there is no site, or when the grid has not been created
    ''' yet.
    ''' </summary>
    Private Sub PopulateOptionalFieldsGridView()
        ReportSite = CType(SiteComboBox.SelectedItem, Site)
        If ReportSite Is Nothing Then Return
        If OptionalFieldsGridView Is Nothing Then Return

        Using New WaitCursor
            ' Clearing and refilling the same instance keeps the existing binding and the
            ' common-collection subscription pointing at the list shown.
            _optionalFieldOptions.Clear()
            _optionalFieldOptions.AddRange(ApplicationSettings.CommonOptionalFields)
            _optionalFieldOptions.AddRange(ReportSite.OptionalFields)
        End Using

        ' Setting the source to Nothing first makes the grid rebind, even though the same
        ' collection instance is assigned again.
        OptionalFieldsGridView.ItemsSource = Nothing
        OptionalFieldsGridView.ItemsSource = OptionalFieldOptions

        ' Only the displayed site's collection stays subscribed. Without this, changes to a
        ' previously chosen site's fields would be added to the current list.
        If _optionalFieldsSite IsNot Nothing Then
            RemoveHandler _optionalFieldsSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        End If
        _optionalFieldsSite = ReportSite
        AddHandler ReportSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
    End Sub

    ''' <summary>
    ''' Mirrors adds and removes from either the common collection or the current site's collection
    ''' into the displayed list. The Contains checks stop an item from being added twice or removed
    ''' when absent. Other actions, such as Reset, Replace or Move, are not mirrored, so the list
    ''' only catches up on the next population.
    ''' </summary>
    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each item As Object In e.NewItems
                        If Not _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Add(item)
                        End If
                    Next
                End If
            Case NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each item As Object In e.OldItems
                        If _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Remove(item)
                        End If
                    Next
                End If
        End Select
    End Sub

#End Region

#Region "Running the report"

    ''' <summary>
    ''' Validates, gathers the group and optional field arguments, and shows the report viewer in a
    ''' maximized modal window centred on its owner.
    ''' </summary>
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Validate the parameters given by the user. If not, we can't proceed.
        If Not ParametersCorrect() Then Return

        ' Parameters OK

        ' Get a list of the items for which a report is required.
        Dim groupList As New List(Of Guid)
        Dim allGroups As Boolean = False
        ' When the selection covers every active group, only the flag is passed and the ID list
        ' stays empty. For example, 5 of 5 selected gives True with no IDs, while 3 of 5 gives
        ' False with three IDs. This cast relies on the DataContext already being a SiteViewModel.
        If GroupGridView.SelectedItems.Count = CType(DataContext, SiteViewModel).ActiveGroups.Count Then
            allGroups = True
        Else
            For Each selectedItem As Group In GroupGridView.SelectedItems
                groupList.Add(selectedItem.ID)
            Next
        End If

        ' Get optional field GUID
        Dim optionalFieldGuid As Guid = Guid.Empty
        Dim optionalFieldName As String = String.Empty

        ' With no field chosen, Guid.Empty and an empty name are passed. The IsChecked values are
        ' passed as nullable Booleans.
        If ReportOptionalField IsNot Nothing Then
            optionalFieldGuid = ReportOptionalField.ID
            optionalFieldName = ReportOptionalField.Name
        End If

        ' Select the report to view based on report type
        Try
            Dim reportWindow As New ValvivioDialogWindow With {
                    .Title = CType(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing), String),
                    .Content = New ReportViewerPage(ReportSite,
                                                    groupList,
                                                    allGroups,
                                                    IncludeReaders.IsChecked,
                                                    IncludeSchedules.IsChecked,
                                                    IncludePersonType.IsChecked,
                                                    IncludeOptionalField.IsChecked,
                                                    optionalFieldGuid,
                                                    optionalFieldName,
                                                    SortBySurname.IsChecked),
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .WindowState = WindowState.Maximized
            }
            ' Blocks until the viewer window is closed.
            reportWindow.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            ' Only a lost database connection is handled here. Any other exception from building
            ' or showing the viewer goes to the caller.
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub IncludeOptionalField_Unchecked(sender As Object, e As RoutedEventArgs) Handles IncludeOptionalField.Unchecked
        ' Clearing the selection means that re-checking the box starts with no field chosen, and
        ' validation then asks for one.
        OptionalFieldsGridView.SelectedItems.Clear()
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Runs the checks in order and shows the message for the first one that fails. As side effects
    ''' it sets ReportSite and ReportOptionalField for the calling handler.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean
        ' Can the application connect to the database
        If Not DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        ' Check that the current user has permissions to run the report.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then
            ' Reached only when the principal has neither role, since either role alone passes.
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return False
        End If

        ' Ensure that the combo box and list box have valid selections...
        ' Site
        ReportSite = CType(SiteComboBox.SelectedItem, Site)
        If ReportSite Is Nothing Then
            ' Reading the site again here means the report uses the current selection, not a value
            ' left over from an earlier event.
            DisplayErrorMessage(GetResource("PleaseSelectSite"), Title)
            Return False
        End If

        ' Groups
        If GroupGridView.SelectedItems.Count = 0 Then
            ' At least one group must be selected. Selecting all active groups is turned into the
            ' all-groups flag later.
            DisplayErrorMessage(GetResource("PleaseSelectGroup"), Title)
            Return False
        End If

        ' Optional Field
        ReportOptionalField = Nothing
        ' ReportOptionalField was just cleared, so a field chosen for an earlier run does not
        ' carry over when the box is now unchecked. GetValueOrDefault treats an indeterminate box
        ' as unchecked.
        If IncludeOptionalField.IsChecked.GetValueOrDefault Then
            If OptionalFieldsGridView.SelectedItem Is Nothing Then
                DisplayErrorMessage(GetResource("PleaseSelectOptionalField"), Title)
                Return False
            End If
            ' TryCast gives Nothing if the selected row is not an OptionalField, and the export
            ' then uses the layout without an optional field.
            ReportOptionalField = TryCast(OptionalFieldsGridView.SelectedItem, OptionalField)
        End If

        Return True
    End Function

#End Region

#Region "Export the report as csv"

    ''' <summary>
    ''' Uses the same validation and argument gathering as the run button, but builds the DataSet
    ''' directly, writes it as CSV and opens the file.
    ''' </summary>
    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click
        ' Validate the parameters given by the user. If not, we can't proceed.
        If Not ParametersCorrect() Then Return

        ' Parameters OK

        ' Get a list of the items for which a report is required.
        Dim groupList As New List(Of Guid)
        Dim allGroups As Boolean = False
        If GroupGridView.SelectedItems.Count = CType(DataContext, SiteViewModel).ActiveGroups.Count Then
            allGroups = True
        Else
            For Each selectedItem As Group In GroupGridView.SelectedItems
                groupList.Add(selectedItem.ID)
            Next
        End If

        ' Get optional field GUID
        Dim optionalFieldGuid As Guid = Guid.Empty
        Dim optionalFieldName As String = String.Empty

        If ReportOptionalField IsNot Nothing Then
            optionalFieldGuid = ReportOptionalField.ID
            ' The name becomes a CSV header cell, so it is passed through ReplaceQuotes. The
            ' viewer path passes the raw name.
            optionalFieldName = DataTableWriter.ReplaceQuotes(ReportOptionalField.Name)
        End If

        ' Generate and export the report
        Try
            Dim data As DataSet = CreateReport.GroupAccess(ReportSite.ID,
                                                           groupList,
                                                           allGroups,
                                                           IncludeReaders.IsChecked,
                                                           IncludeSchedules.IsChecked,
                                                           IncludePersonType.IsChecked,
                                                           IncludeOptionalField.IsChecked,
                                                           optionalFieldGuid,
                                                           SortBySurname.IsChecked,
                                                           True)

            ' A missing DataSet ends the export without a message or a file.
            If data Is Nothing Then
                Return
            End If

            ' Write the file
            Try
                ' Get user documents path
                Dim personalDirectory As String = $"{Environment.GetFolderPath(Environment.SpecialFolder.Personal)}\{Title}\"

                ' Create a sub-folder for the report type, if necessary
                If Not Directory.Exists(personalDirectory) Then
                    ' The folder is named after the page Title inside the Personal folder. The
                    ' file name built next adds the date and an hour-minute stamp, so two exports
                    ' in the same minute use the same path, and StreamWriter overwrites that file.
                    Directory.CreateDirectory(personalDirectory)
                End If

                ' Full path to the report file
                Dim reportPath As String = $"{personalDirectory} {Title} {GetResource("RunOn")} {Now.ToString("yyyy-MM-dd")} {GetResource("at")} {Now.ToString("HH mm")}.csv"

                ' Create a stream for the output file
                Using sw As New StreamWriter(reportPath)
                    ' With readers included, the GroupAccessWithReaders table is written as it is,
                    ' with labels only. The optional field label is always present and is an empty
                    ' string when no field was chosen.
                    If IncludeReaders.IsChecked.GetValueOrDefault() Then
                        Dim customFieldHeader As IEnumerable(Of String)

                        ' Person type adds one trailing label after the optional field label.
                        If IncludePersonType.IsChecked.GetValueOrDefault() Then
                            customFieldHeader = {GetResource("Surname"),
                                                 GetResource("GivenName"),
                                                 GetResource("Credential"),
                                                 GetResource("Group") & " #",
                                                 GetResource("Group"),
                                                 GetResource("Reader") & " #",
                                                 GetResource("Reader"),
                                                 GetResource("Schedule"),
                                                 optionalFieldName,
                                                 GetResource("PersonType")}
                        Else
                            customFieldHeader = {GetResource("Surname"),
                                                     GetResource("GivenName"),
                                                     GetResource("Credential"),
                                                     GetResource("Group") & " #",
                                                     GetResource("Group"),
                                                     GetResource("Reader") & " #",
                                                     GetResource("Reader"),
                                                     GetResource("Schedule"),
                                                     optionalFieldName}
                        End If

                        DataTableWriter.WriteDataTable(data.Tables("GroupAccessWithReaders"), sw, True, customFieldHeader)
                    Else
                        Dim customFieldHeader As IEnumerable(Of String)
                        Dim customFieldNames As String()

                        ' Without readers, columns are picked by name from the GroupAccess table.
                        ' Each header array must match its names array in length and order, and
                        ' there are four layouts from field present or absent times person type on
                        ' or off. For example, a chosen field with person type gives seven
                        ' columns.
                        If ReportOptionalField Is Nothing Then
                            If IncludePersonType.IsChecked.GetValueOrDefault() Then
                                customFieldHeader = {GetResource("Surname"),
                                                         GetResource("GivenName"),
                                                         GetResource("Credential"),
                                                         GetResource("Group") & " #",
                                                         GetResource("Group"),
                                                         GetResource("PersonType")}
                                ' Here the Number column is labelled Credential and the Name
                                ' column is labelled Group.
                                customFieldNames = {"Surname",
                                                        "GivenName",
                                                        "Number",
                                                        "GroupNumber",
                                                        "Name",
                                                        "PersonType"}
                            Else
                                customFieldHeader = {GetResource("Surname"),
                                                         GetResource("GivenName"),
                                                         GetResource("Credential"),
                                                         GetResource("Group") & " #",
                                                         GetResource("Group")}
                                customFieldNames = {"Surname",
                                                        "GivenName",
                                                        "Number",
                                                        "GroupNumber",
                                                        "Name"}
                            End If
                        Else
                            If IncludePersonType.IsChecked.GetValueOrDefault() Then
                                customFieldHeader = {GetResource("Surname"),
                                                         GetResource("GivenName"),
                                                         GetResource("Credential"),
                                                         GetResource("Group") & " #",
                                                         GetResource("Group"),
                                                         optionalFieldName,
                                                         GetResource("PersonType")}
                                customFieldNames = {"Surname",
                                                        "GivenName",
                                                        "Number",
                                                        "GroupNumber",
                                                        "Name",
                                                        "OptionalField",
                                                        "PersonType"}
                            Else
                                customFieldHeader = {GetResource("Surname"),
                                                         GetResource("GivenName"),
                                                         GetResource("Credential"),
                                                         GetResource("Group") & " #",
                                                         GetResource("Group"),
                                                         optionalFieldName}
                                customFieldNames = {"Surname",
                                                        "GivenName",
                                                        "Number",
                                                        "GroupNumber",
                                                        "Name",
                                                        "OptionalField"}
                            End If
                        End If

                        Dim myview As DataView
                        myview = New DataView(data.Tables("GroupAccess"))
                        ' ToTable copies only the listed columns, in the listed order, and keeps
                        ' duplicate rows because distinct is False. A listed column that the table
                        ' lacks raises an exception, which the handler below reports.
                        Dim newTable As DataTable = myview.ToTable(False, customFieldNames)
                        DataTableWriter.WriteDataTable(newTable, sw, True, customFieldHeader)
                    End If
                End Using

                ' Open the file
                Process.Start(reportPath)
            Catch ex As Exception
                ' Any failure in creating the folder, writing the file or opening it through its
                ' shell association shows the export error together with the exception.
                DisplayExceptionMessage(CType(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing), String), Title, ex)
            End Try
        Catch ex As ValvivioDatabaseConnectionLostException
            ' A connection lost while the DataSet is being built is reported with the same message
            ' used for a failed run.
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

#End Region


End Class
