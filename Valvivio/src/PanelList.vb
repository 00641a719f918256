Imports System.ComponentModel
Imports System.Threading
Imports System.Timers

Public Class PanelList
    Inherits HelperClasses.MTObservableCollection(Of Panel)


    Private parent As Site
    Private _refreshTimer As System.Timers.Timer
    Private _deletedItems As List(Of Panel) = New List(Of Panel)

    Private ReadOnly Property RefreshTimer As System.Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                ' Created on first use with RefreshTime as the interval. The timer repeats
                ' until stopped.
                _refreshTimer = New System.Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property


    ''' <summary>
    ''' Blocks creating a list without a site.
    ''' </summary>
    Private Sub New()
    End Sub

    Protected Friend Sub New(site As Site)
        ' The list is filled from the database before parent is set and before the timer
        ' starts.
        MyBase.New(DAL.Panel.GetPanels(site))
        parent = site
        RefreshTimer.Start()
        ' These are shared events, so the handlers receive changes for every site.
        AddHandler DAL.Panel.PanelDeletedFromDatabase, AddressOf PanelRemoved
        AddHandler DAL.Panel.PanelAddedFromDatabase, AddressOf PanelAdded
    End Sub

    ''' <summary><para>
    ''' This method is not allowed, you may use the <see cref="Create">Create</see> method to create a new panel of the given type. This will add the returned panel to the list. In this case you will have to cast the return value to the appropriate type.</para></summary>
    Public Overloads Sub Add(item As Panel)
        Throw New NotImplementedException("Please use Create to create and add a new panel to the site")
    End Sub

    ''' <summary><para>
    ''' This method is not allowed, you may use the <see cref="Delete">Delete</see> method to delete the item. This will delete the item from the database. And remove the item from the list.</para></summary>
    Public Shadows Function Remove(item As Panel)
        Throw New NotImplementedException("Please use Delete to delete the panel from the site")
    End Function

    ''' <summary>
    ''' Allows you to create a new panel for this Site. (EC1000, EC2000, ACU1000, ACU100)
    ''' </summary>
    ''' <param name="type">The type of Panel.</param>
    ''' <param name="bank">For Empty Core panels this paramater is required. For ACU panels this parameter is ignored.</param>
    ''' <returns>The panel that was just created, you may need to cast if you only want to define a specific type.</returns>
    ''' <remarks>The created panel is added to the collection and will be displayed on the GUI</remarks>
    ''' <exception cref="Security.SecurityException">If the current user cannot add items.</exception>
    ''' <exception cref="InvalidEnumArgumentException">If an invalid value type is set.</exception>
    Public Function Create(type As Enums.PanelType, bank As Bank) As Panel
        ' CType throws InvalidCastException if the current principal is not a
        ' ValvivioPrincipal.
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Hardware") Then Throw New Security.SecurityException
        ' Undefined enum values are rejected before the Select Case.
        If Not [Enum].IsDefined(GetType(Enums.PanelType), type) Then Throw New InvalidEnumArgumentException
        Dim panel As Panel = Nothing

        Select Case type
            Case Enums.PanelType.CA8000, Enums.PanelType.CA4000, Enums.PanelType.CA200, Enums.PanelType.CA100, Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN, Enums.PanelType.KC2A, Enums.PanelType.KC4A, Enums.PanelType.KC8A
                If SoftwareRegistration.HardwareLicenseAvailable Then
                    panel = New ACU(parent, type)
                Else
                    Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoAvailableEliteEditionLockoutLicenses"))
                End If
            Case Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DSCMaxsys, Enums.PanelType.DMPXR550
                If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.Intrusion) Then
                    panel = New ICU(parent, type)
                Else
                    Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoIntrusionLicenseAvailable"))
                End If
            Case Enums.PanelType.EC1000, Enums.PanelType.EC2000, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX, Enums.PanelType.Jalvaro
                ' The bank is checked before the licence, so a missing bank fails without a
                ' licence check.
                If bank Is Nothing Then Throw New ArgumentException(Nothing, Utils.GetResource("SelectECUsBank"))
                If SoftwareRegistration.HardwareLicenseAvailable Then
                    panel = New ECU(parent, bank, type)
                    ' The ECU is also added to its bank's ECUs list.
                    bank.ECUs.Add(DirectCast(panel, ECU))
                Else
                    Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoAvailableEliteEditionLockoutLicenses"))
                End If

        End Select


        ' When a new panel rejects its changes, PanelRejected takes it out of this list.
        AddHandler panel.RejectPanelChanges, AddressOf PanelRejected
        ' MyBase.Add is used because this class's own Add always throws.
        MyBase.Add(panel)

        Return panel

    End Function

    ''' <summary>
    ''' Allows you to create a new panel for this Site. (EC1000, EC2000, ACU1000, ACU100)
    ''' </summary>
    ''' <param name="type">The type of Panel.</param>
    ''' <returns>The panel that was just created, you may need to cast if you only want to define a specific type.</returns>
    ''' <remarks>The created panel is added to the collection and will be displayed on the GUI</remarks>
    ''' <exception cref="Security.SecurityException">If the current user cannot add items.</exception>
    ''' <exception cref="InvalidEnumArgumentException">If an invalid value type is set.</exception>
    Public Function Create(type As Enums.PanelType) As Panel
        Return Create(type, Nothing)
    End Function


    ''' <summary>This permanently deletes (not Soft delete) the item from the database.</summary>
    ''' <param name="item">The item to be deleted.</param>
    ''' <exception cref="Security.SecurityException">When the current user cannot delete items.</exception>
    ''' <remarks>Careful this cannot be undone.</remarks>
    Public Shadows Sub Delete(item As Panel)
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Hardware") Then Throw New Security.SecurityException
        ' A new, unsaved panel is only removed from the list. For a saved ECU, it is removed
        ' from its bank and the bank is saved instead of calling item.Delete.
        If Not item.IsNew Then
            ' Exact type match; a class derived from ECU takes the Else branch.
            If item.GetType Is GetType(ECU) Then
                Dim bank = CType(item, ECU).Bank
                bank.ECUs.Remove(CType(item, ECU))
                bank.Save(Nothing)
                If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.KONEVisible Then
                    ApplicationSettings.AppSettings.CheckKONEVisibility()
                End If
            Else
                item.Delete()
            End If

        End If
        MyBase.Remove(item)

    End Sub

    Protected Friend Shadows Sub Delete()
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then Throw New Security.SecurityException
        ' Delete all panels; needs the Master role. Each panel is kept in _deletedItems so
        ' RejectChanges can put it back and AcceptChanges can commit it.
        Dim temp() As Panel = Me.Items.ToArray()  'need to make copy because collection changes.

        For Each item As Panel In temp
            _deletedItems.Add(item)
            ' Exact type match; any other panel type is only removed from the list.
            Select Case item.GetType
                Case GetType(ACU) : CType(item, ACU).Delete(False)
                Case GetType(ECU) : CType(item, ECU).Delete()
                Case GetType(ICU) : CType(item, ICU).Delete(False)
            End Select

            MyBase.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Deleted panels are accepted too, so their deletion is committed.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item In _deletedItems
            item.AcceptChanges()
        Next
        _deletedItems.Clear()
        For Each item As Panel In Me.Items
            item.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()

        For Each item As Panel In Me.Items.ToArray()
            item.RejectChanges()
        Next

        ' Deleted panels are put back at the end of the list, not at their old positions.
        For Each item As Panel In _deletedItems
            item.RejectChanges()
            MyBase.InsertItem(Items.Count, item)
        Next
        ' Cleared so a second RejectChanges call does not insert the same panels again.
        _deletedItems.Clear()
    End Sub

    Private Sub PanelRemoved(sender As Guid)
        ' An ID that is not in this list gives -1, and the event is ignored.
        Dim itemIndex As Integer = Items.ToList().FindIndex(Function(x) x.ID = sender)
        If itemIndex < 0 Then Return
        If TypeOf Items(itemIndex) Is ECU Then
            Dim ecu = CType(Items(itemIndex), ECU)

            MyBase.RemoveAt(itemIndex)

            If ecu.Bank IsNot Nothing Then
                ecu.Bank.BeginRefresh()
                ecu.Bank.ECUs.EcuRemoved(ecu)
                ecu.Bank.EndRefresh()
            End If

            If ecu.PanelType = Enums.PanelType.CA150EVKX AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.KONEVisible Then
                ApplicationSettings.AppSettings.CheckKONEVisibility()
            End If
        Else
            MyBase.RemoveAt(itemIndex)
        End If
    End Sub

    Private Sub PanelAdded(ByVal row As DataRow)
        ' Every PanelList handles this shared event, so rows for other sites are ignored.
        ' Panels already in the list, such as ones made with Create, are also skipped.
        If CType(row("Site_ID"), Guid) <> parent.ID OrElse Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid)) IsNot Nothing Then Return

        Select Case row("Type")
            Case Enums.PanelType.CA100, Enums.PanelType.CA200, Enums.PanelType.CA4000, Enums.PanelType.CA8000, Enums.PanelType.CA8WLS, Enums.PanelType.CA150WLN, Enums.PanelType.KC2A, Enums.PanelType.KC4A, Enums.PanelType.KC8A
                DAL.ACU.Populate(CType(row("Site_ID"), Guid), False, Nothing)
                MyBase.Add(New ACU(row, parent))


            Case Enums.PanelType.EC1000, Enums.PanelType.EC2000, Enums.PanelType.CA150EVKX, Enums.PanelType.CA150EVTX, Enums.PanelType.Jalvaro
                DAL.ECU.Populate(CType(row("Site_ID"), Guid), False, Nothing)
                Dim ecu = New ECU(row, parent)
                MyBase.Add(ecu)
                ' The bank may already hold this ECU. Adding it only when missing avoids a
                ' duplicate entry.
                If Not ecu.Bank.ECUs.Contains(ecu) Then
                    ecu.Bank.BeginRefresh()
                    ecu.Bank.ECUs.EcuAdded(ecu)
                    ecu.Bank.EndRefresh()
                End If
                ' Visibility is rechecked here only while KONE is hidden. In PanelRemoved it
                ' is rechecked only while KONE is visible.
                If ecu.PanelType = Enums.PanelType.CA150EVKX AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso Not ApplicationSettings.AppSettings.KONEVisible Then
                    ApplicationSettings.AppSettings.CheckKONEVisibility()
                End If
            Case Enums.PanelType.DSCMaxsys, Enums.PanelType.DSCPC1616, Enums.PanelType.DSCPC1832, Enums.PanelType.DSCPC1864, Enums.PanelType.DMPXR550
                MyBase.Add(New ICU(row, parent))
        End Select

    End Sub

    Private Sub PanelRejected(ByVal sender As Panel)
        MyBase.Remove(sender)
    End Sub

    ''' <summary>
    ''' Keeps local edits. The interval is read again on each tick, so a changed RefreshTime
    ''' applies from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional ByVal RefreshChildren As Boolean = True)
        ' If the database cannot be reached, the whole refresh is skipped and nothing changes.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return


        ' Snapshot taken because the Populate calls below may add or remove items.
        Dim oldPanels() As Panel = Me.Items.ToArray

        Dim acuIdsToRejectChanges As New List(Of Guid)
        Dim ecuIdsToRejectChanges As New List(Of Guid)
        Dim panelIdsToRejectChanges As New List(Of Guid)


        ' Paired with EndRefreshElevatorPanels at the end of this method.
        parent.BeginRefreshElevatorPanels()

        ' IDs of modified ACU and ECU panels go into both their type list and the general
        ' panel list. These lists are passed to the matching Populate call.
        If keepChanges Then
            For Each pnl In Me.Items
                If TypeOf pnl Is ACU AndAlso CType(pnl, ACU).WasModified Then
                    acuIdsToRejectChanges.Add(pnl.ID)
                    panelIdsToRejectChanges.Add(pnl.ID)
                ElseIf TypeOf pnl Is ECU AndAlso CType(pnl, ECU).WasModified Then
                    ecuIdsToRejectChanges.Add(pnl.ID)
                    panelIdsToRejectChanges.Add(pnl.ID)
                End If
            Next
        End If

        ' Flag is set on every old panel before the Populate calls and cleared in the loop
        ' below.
        For Each itm In oldPanels
            itm.IsRefreshing = True
        Next

        DAL.Panel.Populate(parent.ID, keepChanges, panelIdsToRejectChanges)
        DAL.ACU.Populate(parent.ID, keepChanges, acuIdsToRejectChanges)
        DAL.ECU.Populate(parent.ID, keepChanges, ecuIdsToRejectChanges)

        For Each itm In oldPanels
            itm.RefreshStatus()
            itm.CheckForChanges()
            ' Panels no longer in the list still get status and change checks, but their
            ' children are not refreshed.
            If RefreshChildren AndAlso Items.Contains(itm) Then itm.RefreshChildren(keepChanges)
            itm.IsRefreshing = False
        Next

        If RefreshChildren Then
            parent.RefreshElevatorGroupAccessLevels()
            parent.RefreshDoorGroupAccessLevels()
        End If

        parent.EndRefreshElevatorPanels()
    End Sub
End Class
