' Code-behind for a WPF page that sets, for each reader of the selected ACU, which intrusion
' partitions and areas it arms and which time zones it toggles. The ACU chosen in ACUPanelOptions
' becomes the DataContext of the detail area, and each reader sits in an Expander whose
' DataContext is the Reader. Check box and routed-command handlers edit that reader's Present3
' collections directly, finding the reader through the nearest Expander. Save validates, then
' WorkerSave persists the ACU. ConfirmExit guards both switching to another ACU and navigating
' away from the page, and it asks about unsaved changes on _currentAcu.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class Present3Setup
    Implements IAuroraSetupControl


#Region "Fields"

    ''' <summary>
    ''' Shared routed commands for the markup to bind to. A RoutedCommand holds no logic itself, so
    ''' what runs comes from the command bindings that attach handlers such as
    ''' RemoveTimeZone_Executed.
    ''' </summary>
    Public Shared RemoveTimeZoneCommand As New RoutedCommand
    Public Shared AddTimeZoneCommand As New RoutedCommand
    Public Shared ShowTimeZonePopUpCommand As New RoutedCommand
    Private WithEvents ModeComboBox As ComboBox
    Private _loaded As Boolean = False
    ''' <summary>
    ''' Built once in the constructor with a sort by TimeZone.Name. ItemsControl_Loaded gives it the
    ''' site's time-zone list and a filter, and AddTimeZone_Executed refreshes it so the filter runs
    ''' again.
    ''' </summary>
    Private _filteredTimeZones As System.Windows.Data.CollectionViewSource
    ''' <summary>
    ''' The ACU whose details are shown. ACUPanelOptions_SelectionChanged reselects it when a switch
    ''' is refused, and ConfirmExit checks its WasModified flag.
    ''' </summary>
    Private _currentAcu As ACU

#End Region

#Region "Events"
    ''' <summary>
    ''' Subscribes to an event that lets the user know if they want to save changes or not whenever they navigate to a different page in the main window settings arrow 
    ''' </summary>
    Private Sub Present3Setup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The ACU is refreshed with True before it becomes the detail DataContext, so bindings
        ' pick up the refreshed data. True is the same value the Refresh method below passes as
        ' keepChanges by default.
        If ACUPanelOptions.SelectedItem IsNot Nothing Then
            _currentAcu = DirectCast(ACUPanelOptions.SelectedItem, ACU)
            DirectCast(ACUPanelOptions.SelectedItem, ACU).Refresh(True)
            UntilDetailsContent.DataContext = ACUPanelOptions.SelectedItem
        Else
            UntilDetailsContent.DataContext = Nothing
        End If

        ' The navigation guard is added on load and removed only in NavigationService_Navigating
        ' once leaving is confirmed, so a cancelled navigation keeps the guard active.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        ACUPanelOptions.Focus()
    End Sub
    ''' <summary>
    ''' Runs when a partition check box gets a new row item, so IsChecked is recomputed from whether
    ''' the owning reader's ArmPartitions holds that item. The reader is the DataContext of the
    ''' nearest Expander ancestor. If the reader has no Present3 or no ArmPartitions, the box is
    ''' left as it is.
    ''' </summary>
    Private Sub PartitionSelected_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim parentExpander As Expander = DirectCast(sender, CheckBox).ParentOfType(Of Expander)()
        If parentExpander IsNot Nothing Then
            Dim currentReader As Reader = TryCast(parentExpander.DataContext, Reader)
            If currentReader IsNot Nothing Then
                Dim cp As IntrusionPartition = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionPartition)
                If currentReader.Present3 IsNot Nothing AndAlso _
                   currentReader.Present3.ArmPartitions IsNot Nothing Then
                    If currentReader.Present3.ArmPartitions.Contains(cp) Then
                        ' Setting IsChecked from code also raises Checked or Unchecked, so the
                        ' handlers below check Contains before they add or remove.
                        DirectCast(sender, CheckBox).IsChecked = True
                    Else
                        DirectCast(sender, CheckBox).IsChecked = False
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the row's partition to the reader's ArmPartitions, passing the Present3 and the
    ''' partition's Parent along. Nothing happens while no ACU is selected, and the Contains check
    ''' stops a duplicate add when IsChecked was set from code.
    ''' </summary>
    Private Sub PartitionSelected_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        If ACUPanelOptions.SelectedItem IsNot Nothing Then
            Dim currentPresent3 As Reader = DirectCast(DirectCast(sender, CheckBox).ParentOfType(Of Expander).DataContext, Reader)
            Dim AreaSelected As IntrusionPartition = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionPartition)
            If currentPresent3 IsNot Nothing AndAlso _
               currentPresent3.Present3 IsNot Nothing AndAlso _
               currentPresent3.Present3.ArmPartitions IsNot Nothing Then
                If Not currentPresent3.Present3.ArmPartitions.Contains(AreaSelected) Then
                    currentPresent3.Present3.ArmPartitions.Add(AreaSelected, currentPresent3.Present3, AreaSelected.Parent)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirror of the Checked handler: removes the partition only if ArmPartitions holds it, so
    ''' unchecking an unlisted item does nothing.
    ''' </summary>
    Private Sub PartitionSelected_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs)
        If ACUPanelOptions.SelectedItem IsNot Nothing Then
            Dim currentPresent3 As Reader = DirectCast(DirectCast(sender, CheckBox).ParentOfType(Of Expander).DataContext, Reader)
            Dim AreaUnSelected As IntrusionPartition = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionPartition)
            If currentPresent3 IsNot Nothing AndAlso _
               currentPresent3.Present3 IsNot Nothing AndAlso _
               currentPresent3.Present3.ArmPartitions IsNot Nothing Then
                If currentPresent3.Present3.ArmPartitions.Contains(AreaUnSelected) Then
                    currentPresent3.Present3.ArmPartitions.Remove(AreaUnSelected, currentPresent3.Present3, AreaUnSelected.Parent)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same logic as the partition version, but it matches an IntrusionArea against the reader's
    ''' ArmAreas.
    ''' </summary>
    Private Sub AreaSelected_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim parentExpander As Expander = DirectCast(sender, CheckBox).ParentOfType(Of Expander)()
        If parentExpander IsNot Nothing Then
            Dim currentReader As Reader = TryCast(parentExpander.DataContext, Reader)
            If currentReader IsNot Nothing Then
                Dim crd As IntrusionArea = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionArea)
                If currentReader.Present3 IsNot Nothing AndAlso _
                   currentReader.Present3.ArmAreas IsNot Nothing Then
                    If currentReader.Present3.ArmAreas.Contains(crd) Then
                        DirectCast(sender, CheckBox).IsChecked = True
                    Else
                        DirectCast(sender, CheckBox).IsChecked = False
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the row's area to ArmAreas, with the same guards as PartitionSelected_Checked.
    ''' </summary>
    Private Sub AreaSelected_Checked(sender As Object, e As System.Windows.RoutedEventArgs)

        If ACUPanelOptions.SelectedItem IsNot Nothing Then
            Dim currentPresent3 As Reader = DirectCast(DirectCast(sender, CheckBox).ParentOfType(Of Expander).DataContext, Reader)
            Dim AreaSelected As IntrusionArea = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionArea)
            If currentPresent3 IsNot Nothing AndAlso _
               currentPresent3.Present3 IsNot Nothing AndAlso _
               currentPresent3.Present3.ArmAreas IsNot Nothing Then
                If Not currentPresent3.Present3.ArmAreas.Contains(AreaSelected) Then
                    currentPresent3.Present3.ArmAreas.Add(AreaSelected, currentPresent3.Present3, AreaSelected.Parent)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes the row's area from ArmAreas, only when it is present.
    ''' </summary>
    Private Sub AreaSelected_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs)

        If ACUPanelOptions.SelectedItem IsNot Nothing Then
            Dim currentPresent3 As Reader = DirectCast(DirectCast(sender, CheckBox).ParentOfType(Of Expander).DataContext, Reader)
            Dim AreaUnSelected As IntrusionArea = DirectCast(DirectCast(sender, CheckBox).DataContext, IntrusionArea)
            If currentPresent3 IsNot Nothing AndAlso _
               currentPresent3.Present3 IsNot Nothing AndAlso _
               currentPresent3.Present3.ArmAreas IsNot Nothing Then
                If currentPresent3.Present3.ArmAreas.Contains(AreaUnSelected) Then
                    currentPresent3.Present3.ArmAreas.Remove(AreaUnSelected, currentPresent3.Present3, AreaUnSelected.Parent)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The command's OriginalSource is the clicked element. Its DataContext is the TimeZone to
    ''' drop, and ReaderOf finds the reader that owns the list.
    ''' </summary>
    Private Sub RemoveTimeZone_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim pres As Reader = ReaderOf(e.OriginalSource)
        Dim tz As TimeZone = e.OriginalSource.DataContext
        If pres IsNot Nothing AndAlso _
            pres.Present3 IsNot Nothing AndAlso _
            pres.Present3.ToggleTimeZones IsNot Nothing Then
            pres.Present3.ToggleTimeZones.Remove((tz))
        End If
    End Sub
    ''' <summary>
    ''' Here the source's DataContext is a site-level TimeZoneSettingsBySite entry, and only its
    ''' TimeZone is added to the reader. An ArgumentException from Add is shown to the user instead
    ''' of being passed up.
    ''' </summary>
    Private Sub AddTimeZone_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim pres As Reader = ReaderOf(e.OriginalSource)
        Dim tz As TimeZoneSettingsBySite = TryCast(e.OriginalSource.DataContext, TimeZoneSettingsBySite)
        If tz IsNot Nothing AndAlso pres IsNot Nothing AndAlso _
            pres.Present3 IsNot Nothing AndAlso _
            pres.Present3.ToggleTimeZones IsNot Nothing Then
            Try
                pres.Present3.ToggleTimeZones.Add(tz.TimeZone)
            Catch ex As ArgumentException
                MessageBox.Show(ex.Message.ToString, CStr(GetResource("Present3", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
        ' Runs the filter from ItemsControl_Loaded again, so entries whose TimeZone now appears in
        ' tzGrid's items drop out of the list of candidates. This happens even when nothing was
        ' added.
        _filteredTimeZones.View.Refresh()
    End Sub
    ''' <summary>
    ''' Returns the Reader of the expander that contains the given element, or Nothing.
    ''' </summary>
    Private Function ReaderOf(source As Object) As Reader
        Dim element As DependencyObject = TryCast(source, DependencyObject)
        ' A source that is not a DependencyObject, or that has no Expander above it, yields
        ' Nothing instead of an exception. Callers then skip their work.
        If element Is Nothing Then Return Nothing
        Dim parentExpander As Expander = element.ParentOfType(Of Expander)()
        If parentExpander Is Nothing Then Return Nothing
        Return TryCast(parentExpander.DataContext, Reader)
    End Function
    ''' <summary>
    ''' Sets up the list of time zones that can be added. It finds the ancestor GroupBox named
    ''' TZAssignment and takes the Items of its tzGrid, then shows only the site's time zones not
    ''' already there. Source and ItemsSource are assigned only when they differ or are unset, so
    ''' loading again reuses the same view.
    ''' </summary>
    Private Sub ItemsControl_Loaded(sender As Object, e As RoutedEventArgs)

        Dim timeZoneItems As ItemsControl = TryCast(sender, ItemsControl)
        ' Relies on the page DataContext being the SiteViewModel set in Initialize.
        Dim tzList As TimeZoneSettingsBySiteList = DirectCast(Me.DataContext, SiteViewModel).Site.TimeZones
        Dim parents = DirectCast(sender, ItemsControl).GetParents
        Dim assignmentGroupBox As GroupBox = DirectCast(parents.FirstOrDefault(Function(x As FrameworkElement) x.Name = "TZAssignment"), GroupBox)
        Dim tzs = assignmentGroupBox.FindName("tzGrid").Items

        If tzList IsNot Nothing Then
            If _filteredTimeZones.Source IsNot tzList Then
                _filteredTimeZones.Source = tzList
            End If
            If timeZoneItems.ItemsSource Is Nothing Then
                timeZoneItems.ItemsSource = _filteredTimeZones.View
            End If
            ' For example, if tzGrid lists zone A and the site has A and B, only B's entry passes.
            ' The filter reads the live Items collection, so a later View.Refresh picks up changes
            ' to it.
            _filteredTimeZones.View.Filter = Function(x) Not tzs.Contains(x.TimeZone)
        End If
    End Sub
    ''' <summary>
    ''' Looks up AddTimeZonePopUp by name from the clicked element's parent and flips IsOpen, so a
    ''' second click closes it.
    ''' </summary>
    Private Sub ShowAddTimeZonePopUp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim sourceParent = e.OriginalSource.parent
        Dim tzGrid = sourceParent.FindName("AddTimeZonePopUp")
        tzGrid.IsOpen = Not tzGrid.IsOpen
    End Sub
    ''' <summary>
    ''' The combo's DataContext is a Present3 whose Parent is the owning Reader. For the modes Arm,
    ''' ReportOnly and ReportOnlyForced, every check box in that expander has its local IsChecked
    ''' value cleared, so values set from code give way to the default or binding. Any mode change
    ''' then opens the expander.
    ''' </summary>
    Private Sub ModeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Present3Setup.IsLoaded Then
            Dim combo As ComboBox
            Dim selectedPresent3 As Reader = CType(CType(CType(sender, ComboBox).DataContext, Present3).Parent, Reader)
            If selectedPresent3 IsNot Nothing Then
                combo = CType(sender, ComboBox)
                Dim parentExpander As Expander = DirectCast(sender, ComboBox).ParentOfType(Of Expander)
                Dim checks As IEnumerable(Of CheckBox) = parentExpander.ChildrenOfType(Of CheckBox)()

                If combo.SelectedItem = Enums.Present3Mode.Arm Or combo.SelectedItem = Enums.Present3Mode.ReportOnly Or combo.SelectedItem = Enums.Present3Mode.ReportOnlyForced Then
                    For Each check As CheckBox In checks
                        check.ClearValue(CheckBox.IsCheckedProperty)

                    Next
                End If
                parentExpander.IsExpanded = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selection events bubble up from nested selectors, so only those raised by ACUPanelOptions
    ''' itself are acted on. Setting e.Handled stops further bubbling in every case.
    ''' </summary>
    Private Sub ACUPanelOptions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Me.IsLoaded Then
            If Object.Equals(e.OriginalSource, ACUPanelOptions) Then
                If ACUPanelOptions.SelectedItem IsNot Nothing Then
                    ' Switching to a different ACU is refused when the database is unreachable or
                    ' ConfirmExit returns False. The old ACU is then reselected, which raises this
                    ' handler again; because it equals _currentAcu and is already the DataContext,
                    ' that second pass does nothing.
                    If _currentAcu IsNot Nothing AndAlso
                        DirectCast(ACUPanelOptions.SelectedItem, Base) <> _currentAcu AndAlso
                        (Not DbExtensions.DatabaseState.CanConnect OrElse Not ConfirmExit()) Then
                        ACUPanelOptions.SelectedItem = _currentAcu
                    Else
                        ' The comparison skips a reload when the same ACU is reselected. A new ACU
                        ' is refreshed with False before it is bound and recorded.
                        If UntilDetailsContent.DataContext <> ACUPanelOptions.SelectedItem Then
                            DirectCast(ACUPanelOptions.SelectedItem, ACU).Refresh(False)

                            UntilDetailsContent.DataContext = ACUPanelOptions.SelectedItem
                            _currentAcu = DirectCast(ACUPanelOptions.SelectedItem, ACU)
                        End If
                    End If
                Else
                    ' With no selection there is no ACU to protect, so a later selection is not
                    ' checked against old changes.
                    _currentAcu = Nothing
                End If
            End If
        End If
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Passes the site change to the page manager, then selects the first ACU, which leads into
    ''' ACUPanelOptions_SelectionChanged. When the site has no ACUs, the detail area is cleared
    ''' here.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Me.PageManager.SitesListing_SelectionChanged(sender, e)
        If ACUPanelOptions.Items.Count <> 0 Then
            ACUPanelOptions.SelectedIndex = 0
        Else
            Me.UntilDetailsContent.DataContext = Nothing
        End If
    End Sub
    ''' <summary>
    ''' The interface's Refresh runs the public Refresh with keepChanges left at True.
    ''' </summary>
    Private Sub RefreshPage() Implements IAuroraSetupControl.Refresh
        Refresh()
    End Sub

    ''' <summary>
    ''' Reloads the ACU bound to the Readers list, then goes through each reader expander and sets
    ''' each partition and area check box from ArmPartitions or ArmAreas. Controls are found by
    ''' name: P3Grid in the expander, PartitionTab and AreaTab inside it, and the grids within
    ''' those.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges = True)
        Dim readerList As ListBox = DirectCast(Me.FindName("Readers"), ListBox)
        If readerList IsNot Nothing AndAlso readerList.DataContext IsNot Nothing Then
            DirectCast(readerList.DataContext, ACU).Refresh(keepChanges)
            For Each currentExpander As Expander In readerList.ChildrenOfType(Of Expander)()
                Dim currentpresent3 As Reader = TryCast(currentExpander.DataContext, Reader)
                If currentpresent3 IsNot Nothing Then
                    Dim currentGrid = currentExpander.FindName("P3Grid")
                    Dim currentPartitionTab = currentGrid.findname("PartitionTab")
                    Dim partitionGrid = currentPartitionTab.findName("IntrusionPartitionGrid")
                    Dim partitionCheckBoxes As IEnumerable(Of CheckBox) = DirectCast(partitionGrid, RadGridView).ChildrenOfType(Of CheckBox)()
                    For Each currentBox As CheckBox In partitionCheckBoxes
                        ' When Present3 exists but ArmPartitions is Nothing, the box keeps its
                        ' current value.
                        If currentpresent3.Present3 IsNot Nothing AndAlso currentpresent3.Present3.ArmPartitions IsNot Nothing Then currentBox.IsChecked = currentpresent3.Present3.ArmPartitions.Contains(DirectCast(currentBox.DataContext, IntrusionPartition))

                    Next
                    Dim currentAreaTab = currentGrid.findname("AreaTab")
                    Dim intrusionAreaGrid = currentAreaTab.findName("IntrusionAreaGrid")
                    partitionCheckBoxes = Nothing
                    partitionCheckBoxes = DirectCast(intrusionAreaGrid, RadGridView).ChildrenOfType(Of CheckBox)()
                    For Each currentBox As CheckBox In partitionCheckBoxes
                        If currentpresent3.Present3 IsNot Nothing AndAlso currentpresent3.Present3.ArmAreas IsNot Nothing Then currentBox.IsChecked = currentpresent3.Present3.ArmAreas.Contains(DirectCast(currentBox.DataContext, IntrusionArea))

                    Next

                Else
                    Dim currentGrid = currentExpander.FindName("P3Grid")
                    Dim currentPartitionTab = currentGrid.findname("PartitionTab")
                    Dim partitionGrid = currentPartitionTab.findName("IntrusionPartitionGrid")
                    Dim partitionCheckBoxes As IEnumerable(Of CheckBox) = DirectCast(partitionGrid, RadGridView).ChildrenOfType(Of CheckBox)()
                    For Each currentBox As CheckBox In partitionCheckBoxes
                        ' Unchecked fires here, but that handler does nothing because this reader
                        ' has no Present3.
                        currentBox.IsChecked = False

                    Next
                    Dim currentAreaTab = currentGrid.findname("AreaTab")
                    Dim intrusionAreaGrid = currentAreaTab.findName("IntrusionAreaGrid")
                    partitionCheckBoxes = Nothing
                    partitionCheckBoxes = DirectCast(intrusionAreaGrid, RadGridView).ChildrenOfType(Of CheckBox)()
                    For Each currentBox As CheckBox In partitionCheckBoxes
                        currentBox.IsChecked = False

                    Next

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Saves the ACU behind the Readers list and returns True only if that call completes. Each
    ''' kind of failure is reported in its own way, and the result stays False unless noted.
    ''' </summary>
    Public Function WorkerSave() As Boolean
        Dim workerSaveResult As Boolean = False
        Try
            Dim readerList As ListBox = DirectCast(Me.FindName("Readers"), ListBox)
            If readerList IsNot Nothing AndAlso
                readerList.DataContext IsNot Nothing Then
                ACU.SaveACUDevices(New List(Of ACU) From {DirectCast(readerList.DataContext, ACU)})
            End If
            workerSaveResult = True
        Catch ex As ValvivioConcurrencyException
            Dim titleText As String = CType(GetResource("ConcurrencyExceptionTitle", Nothing), String)
            Dim message As String = CStr(GetResource("ConcurrencyExceptionMessage", Nothing))

            ' Concurrency conflict: No reloads and drops edits with Refresh(False). Yes refreshes
            ' while keeping edits and retries through Save, which validates again and can lead
            ' back here if the conflict repeats.
            If (MessageBox.Show(message, titleText, MessageBoxButton.YesNo, MessageBoxImage.Warning)) = MessageBoxResult.No Then
                Me.Refresh(False)
            Else
                Me.Refresh()
                workerSaveResult = Save()
            End If
        Catch ex As ItemAlreadyDeleted

            Dim titleText As String = CType(GetResource("ItemDeleted", Nothing), String)
            Dim message As String = CStr(GetResource("DevicesDeleted", Nothing))

            MessageBox.Show(message, titleText, MessageBoxButton.OK, MessageBoxImage.Information)

            ' After a deletion the site's panel list is reloaded, and both the ACU selection and
            ' the detail area are cleared so nothing stale stays bound.
            If SitesListing.SelectedItem IsNot Nothing Then
                DirectCast(SitesListing.SelectedItem, Site).Panels.Refresh(False, True)
            End If
            ACUPanelOptions.SelectedIndex = -1
            UntilDetailsContent.DataContext = Nothing

            workerSaveResult = False
        Catch val_ex As ValvivioValidationException
            ' Errors are also marked on the page. Each message line gets the localized name of the
            ' error's first property as a prefix, and duplicates are dropped, so two identical
            ' errors on one property show as one line.
            ValidationHelperOld.ShowValidationErrors(Me, val_ex.InvalidPropertyErrors)
            Dim strb As New Text.StringBuilder
            Dim errs As New List(Of String)
            For Each err As ValvivioValidationError In val_ex.InvalidPropertyErrors
                Dim errtext As String = String.Format("{0}: {1}", GetResource(err.PropertyNames(0), Nothing), err.ErrorMessage)
                If Not errs.Contains(errtext) Then
                    errs.Add(errtext)
                End If
            Next
            For Each errtext As String In errs
                strb.AppendLine(errtext)
            Next
            MessageBox.Show(strb.ToString, CStr(GetResource("Present3", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

        Catch con_ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = CStr(GetResource("SaveError", Nothing))
            ' The full exception goes to the log, while the user sees only a generic localized
            ' message.
            ErrorManagement.LogError("Save Error" & Environment.NewLine & ex.ToString & Environment.NewLine & ex.StackTrace)
            MessageBox.Show(message, CStr(GetResource("Present3", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return workerSaveResult
    End Function
    ''' <summary>
    ''' Validates the page bindings and the application-wide person types before saving. Because Or
    ''' does not short-circuit, both validators always run, and their errors are merged into one
    ''' message. Person-type errors are labeled with the instance's Name when it has a non-blank
    ''' Name property, and otherwise with its type name.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Dim saveResult = False
        If DbExtensions.DatabaseState.CanConnect Then
            Dim errorList As List(Of String) = New List(Of String)()
            Dim invalidObjects As List(Of ValvivioValidationError) = New List(Of ValvivioValidationError)()
            If ValidationHelper.IsValid(Me, errorList) = False Or ApplicationSettings.PersonTypes.Validate(invalidObjects) = False Then
                For Each invalidObject As ValvivioValidationError In invalidObjects
                    Dim errorMessage As String
                    If invalidObject.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(invalidObject.Instance.Name) Then
                        errorMessage = String.Format("{0}: {1}", invalidObject.Instance.Name, invalidObject.ErrorMessage)
                    Else
                        errorMessage = String.Format("{0}: {1}", invalidObject.Instance.GetType.Name, invalidObject.ErrorMessage)
                    End If
                    If Not errorList.Contains(errorMessage) Then errorList.Add(errorMessage)
                Next

                Dim strb = New System.Text.StringBuilder
                For Each err As String In errorList
                    strb.AppendLine(err)
                Next

                MessageBox.Show(strb.ToString, CStr(GetResource("ApplicationUtilities", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                saveResult = WorkerSave()
            End If
        Else
            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        Return saveResult
    End Function
    ''' <summary>
    ''' Returns True when leaving is allowed. That is the case when no data or ACU is loaded, the
    ''' ACU is unmodified, Yes leads to a successful save, or No discards changes. Cancel or closing
    ''' the dialog returns False, which callers treat as staying on the current ACU or page.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim exitResult As Boolean = True
        If Present3Setup.DataContext IsNot Nothing Then
            If _currentAcu IsNot Nothing Then
                If _currentAcu.WasModified Then
                    Select Case MessageBox.Show(CStr(GetResource("SaveChangesQuestion", Nothing)), CStr(GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                        Case MessageBoxResult.Yes
                            Using New WaitCursor
                                exitResult = Save()
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                _currentAcu.RejectChanges()
                            End Using
                        Case Else
                            exitResult = False
                    End Select
                End If
            End If
        End If

        Return exitResult
    End Function

#End Region

#Region "Properties"
    ''' <summary>
    ''' The manager is created with this page as Owner. SitesListing_SelectionChanged passes site
    ''' changes to it.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}
    Public ReadOnly Property PageManager() As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return Me._pageManager
        End Get
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' The SiteViewModel must be in place before the site is selected, because ItemsControl_Loaded
    ''' casts DataContext to SiteViewModel.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub
#End Region

#Region "EventMethods"

    ''' <summary>
    ''' Handles event that lets the user know if they want to save changes or not whenever they navigate to a different page in the main window settings arrow
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, _
                                             e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Navigation goes ahead only when the database is reachable and ConfirmExit succeeds. The
        ' handler then removes itself, so later navigations do not prompt for this page. Otherwise
        ' the navigation is cancelled and the page stays.
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

#End Region


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Only the sort is set here. Source and Filter are assigned later in ItemsControl_Loaded,
        ' once the site's list and tzGrid exist.
        _filteredTimeZones = New CollectionViewSource
        _filteredTimeZones.SortDescriptions.Add(New System.ComponentModel.SortDescription("TimeZone.Name", System.ComponentModel.ListSortDirection.Ascending))
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Accepts only partitions whose Number is 8 or lower, so Number 8 passes and 9 is rejected.
    ''' The cast assumes every item in the view is an IntrusionPartition.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        If DirectCast(e.Item, IntrusionPartition).Number <= 8 Then

            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
End Class
