' Holds the auxiliary outputs of one parent, either an ACU or an Escalation, and each operation
' branches on that parent's runtime type. For an ACU, items are loaded from the DAL and new ones
' arrive only through the DAL RowChanged event; edits are saved per item together with queued
' comms package rows. For an Escalation, Add and Remove stage join rows in addedRows and
' deletedRows, and Save writes them along with history transactions. The staging collections,
' comms flags and history transactions are cleared only by AcceptChanges or RejectChanges, so one
' of these should follow each Save.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Resources
Imports System.Text
Imports Valvivio.Comms
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' Add and Remove are declared Shadows, so a caller holding this list as its base collection type
''' reaches the base methods and skips the parent checks and the staging.
''' </summary>
Public Class AuxiliaryOutputList
    Inherits MTObservableCollection(Of AuxiliaryOutput)

#Region "Members"
    ' parent object can be an ACU or an Escalation
    Private parent As Object

    Private addedRows As Dictionary(Of AuxiliaryOutput, DataRow) = New Dictionary(Of AuxiliaryOutput, DataRow) 'Collection of rows that have been added that would need to be deleted from the DB & table
    Private deletedRows As Dictionary(Of AuxiliaryOutput, DataRow) = New Dictionary(Of AuxiliaryOutput, DataRow) 'Collection of rows that have been deleted that would need to be added in the DB & table
    ''' <summary>
    ''' ACU only: outputs removed by DeleteAllItems whose deletion still has to be saved, and which
    ''' RejectChanges puts back into the list.
    ''' </summary>
    Private deletedItems As List(Of AuxiliaryOutput) = New List(Of AuxiliaryOutput)

    Private escalationDeletedRows As List(Of DataRow) = New List(Of DataRow)
    ''' <summary>
    ''' Set by Refresh for an ACU and handed to every item in CheckForChanges; it stays 0 until the
    ''' first Refresh.
    ''' </summary>
    Private maxRowVersion As Long

    Public Event ItemChanged(sender As Object)

    ''' <summary>
    ''' These two flags decide which comms packages Save builds for an ACU. ItemWasChanged sets them
    ''' on AssignedTimeZone and Name changes, a newly created list starts with both set, and
    ''' AcceptChanges or RejectChanges clears them.
    ''' </summary>
    Private _getCommsAssTZPackages As Boolean = False
    ''' <summary>
    ''' Package rows built by Save, kept so AcceptChanges or RejectChanges can settle them on the
    ''' server package table.
    ''' </summary>
    Private _commsOutputRows As List(Of DataRow) = New List(Of DataRow)
    Private _getCommsPackages As Boolean = False

    ''' <summary>
    ''' History records for escalation membership changes. Each one is created once per save cycle
    ''' and reused by a repeated Save until AcceptChanges or RejectChanges resets it.
    ''' </summary>
    Private _systemTransactions As SystemTransactionList = New SystemTransactionList()
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Loads the outputs for an existing ACU and subscribes to the shared DAL RowChanged event, so
    ''' rows later added for this panel show up here.
    ''' </summary>
    Protected Friend Sub New(acu As ACU) 'Used for ACU parent
        MyBase.New(DAL.AuxiliaryOutput.GetAuxiliaryOutputs(acu))

        Me.parent = acu

        For Each a As AuxiliaryOutput In Me.Items
            AddHandler a.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler DAL.AuxiliaryOutput.RowChanged, AddressOf RowChanged
    End Sub
    ''' <summary>
    ''' Used by Create for outputs that are not yet stored, so both comms flags start set and the
    ''' first Save queues packages for them.
    ''' </summary>
    Protected Friend Sub New(acu As ACU, newAuxiliaryOutputs As ObservableCollection(Of AuxiliaryOutput)) 'Used for ACU parent
        MyBase.New(newAuxiliaryOutputs)

        Me.parent = acu

        Me._getCommsAssTZPackages = True
        Me._getCommsPackages = True

        For Each a As AuxiliaryOutput In Me.Items
            AddHandler a.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler DAL.AuxiliaryOutput.RowChanged, AddressOf RowChanged

    End Sub
    ''' <summary>
    ''' The site is reached by casting the escalation's Parent to TransactionSettings and that
    ''' object's Parent to Site; any other chain throws InvalidCastException.
    ''' </summary>
    Protected Friend Sub New(parentEscalation As Escalation) 'Used for Escalation parent
        MyBase.New(JoinEscalationOutputs.GetEscalationOutputs(parentEscalation.ID, DirectCast(DirectCast(parentEscalation.Parent, TransactionSettings).Parent, Site)))

        Me.parent = parentEscalation

        For Each a As AuxiliaryOutput In Me.Items
            AddHandler a.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler JoinEscalationOutputs.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinEscalationOutputs.RowDeletedEvent, AddressOf RowDeletedEventHandler
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Checks run in order, so any call on an ACU list throws InvalidOperationException, even with
    ''' Nothing. If the parent is neither type, nothing happens.
    ''' </summary>
    Public Shadows Sub Add(item As AuxiliaryOutput)
        If TypeOf Me.parent Is ACU Then
            Throw New InvalidOperationException("Cannot add auxilary output to an ACU")
        ElseIf item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an auxilary output")
        ElseIf Me.Contains(item) Then
            Throw New ArgumentException("This auxilary output already exists")
        ElseIf TypeOf Me.parent Is Escalation Then
            ' Re-adding an item that is staged for deletion only cancels that deletion, because
            ' its join row still exists and a second one must not be created.
            If deletedRows.ContainsKey(item) Then
                deletedRows.Remove(item)
            Else
                ' The join row is only built here; Save is where it is passed to
                ' JoinEscalationOutputs.Add and written.
                addedRows.Add(item, JoinEscalationOutputs.Create(DirectCast(Me.parent, Escalation).ID, item.ID))
            End If
            MyBase.Add(item)
        End If
    End Sub
    ''' <summary>
    ''' For an ACU, pending edits are discarded unless keepChanges is True, and the max row version
    ''' is read before Populate so that CheckForChanges compares against the state before the
    ''' reload.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
        If TypeOf Me.parent Is ACU Then
            If Not keepChanges Then
                RejectChanges()
            End If
            maxRowVersion = DAL.AuxiliaryOutput.GetMaxRowVersion(DirectCast(Me.parent, Panel).ID)
            DAL.AuxiliaryOutput.Populate(DirectCast(Me.parent, Panel).ID, keepChanges, modifiedGuids)
        ElseIf TypeOf Me.parent Is Escalation Then
            JoinEscalationOutputs.Populate(DirectCast(Me.parent, Escalation).ID, keepChanges, False)
        End If
    End Sub
    ''' <summary>
    ''' Mirrors Add. Removing an item that is staged as added only drops that staging; otherwise its
    ''' existing join row is looked up and staged for deletion. An item not in the list is ignored.
    ''' </summary>
    Public Shadows Sub Remove(item As AuxiliaryOutput)
        If TypeOf Me.parent Is ACU Then
            Throw New InvalidOperationException("Cannot remove auxilary output from an ACU")
        ElseIf item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide an auxilary output")
        ElseIf Me.Contains(item) Then '//if panel contains item
            If addedRows.ContainsKey(item) Then '//see if the item was newly added to the panel (thus we need to delete it from the datatable -- if it exists in the database, the panel must be rejected
                addedRows.Remove(item)
            ElseIf Me.parent.GetType Is GetType(Escalation) Then
                deletedRows.Add(item, JoinEscalationOutputs.Find(DirectCast(Me.parent, Escalation).ID, item.ID))
            End If
            MyBase.Remove(item)
        End If
    End Sub
    ''' <summary>
    ''' Staged additions are dropped first because those rows were never written. For an ACU each
    ''' output is marked deleted and kept in deletedItems for Save and RejectChanges; for an
    ''' Escalation each join row is staged for deletion.
    ''' </summary>
    Public Sub DeleteAllItems()
        addedRows.Clear()
        If parent.GetType Is GetType(ACU) Then
            For Each location As AuxiliaryOutput In Me.Items
                Me.deletedItems.Add(location)
                location.Delete()
            Next
        ElseIf parent.GetType Is GetType(Escalation) Then
            For Each location As AuxiliaryOutput In Me.Items
                deletedRows.Add(location, JoinEscalationOutputs.Find(DirectCast(Me.parent, Escalation).ID, location.ID))
            Next
        End If
        ' ClearItems bypasses the shadowed Remove, which would throw for an ACU and would stage
        ' every row a second time for an Escalation.
        MyBase.ClearItems()
    End Sub

    ''' <summary>
    ''' Both branches write inside the caller's transaction and leave all staging in place;
    ''' AcceptChanges or RejectChanges must follow.
    ''' </summary>
    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        If Me.parent.GetType = GetType(ACU) Then
            For Each o As AuxiliaryOutput In Me.deletedItems
                o.Delete()
                o.Save(transaction)
            Next

            ' Disabled panels and the CA8WLS panel type get no comms packages at all.
            If Not Object.Equals(CType(Me.parent, Panel).Status, PanelStatus.Disabled) AndAlso TryCast(Me.parent, Panel).PanelType <> Valvivio.Enums.PanelType.CA8WLS Then
                ' KC2A, KC4A and KC8A panels get one output package for each modified output when
                ' either flag is set, for example two renamed outputs give two rows. Other panel
                ' types get at most one time zone assignment package and one aux output package
                ' for the whole panel.
                If (TryCast(Me.parent, Panel).PanelType = PanelType.KC2A OrElse TryCast(Me.parent, Panel).PanelType = PanelType.KC4A OrElse TryCast(Me.parent, Panel).PanelType = PanelType.KC8A) Then
                    If _getCommsAssTZPackages OrElse _getCommsPackages Then
                        For Each a As AuxiliaryOutput In Me.Items.Where(Function(o) o.WasModified)
                            _commsOutputRows.Add(Comms.CreateSolusOutputPackageRow(a))
                        Next
                    End If
                Else
                    If _getCommsAssTZPackages Then
                        _commsOutputRows.Add(Comms.CreateAssignTZToOutputsPackageRow(CType(Me.parent, ACU)))
                    End If

                    If _getCommsPackages Then
                        _commsOutputRows.Add(Comms.CreateAuxOutputPackageRow(CType(Me.parent, Panel)))
                    End If
                End If

            End If

            ' Every queued row is added to the server package table and written in the same
            ' transaction as the outputs.
            For Each d As DataRow In _commsOutputRows
                ServerPackage.Add(d)
                ServerPackage.Save(d, transaction)
            Next

            'Save the Panelware Configuration changes (auxil outputs are both server & panel, so save only panel config, as there is no automatic way to configure the server)
            For Each item As AuxiliaryOutput In Me.Items
                item.Save(transaction)
            Next
        ElseIf Me.parent.GetType = GetType(Escalation) Then
            ' Each removed output's join row is deleted and written, and its parent and name go
            ' into the history text.
            If deletedRows.Count > 0 Then
                Dim maskHistory As New StringBuilder
                maskHistory.Append("Auxiliary Outputs Removed From Escalation: " & Environment.NewLine)
                Dim tempOutputsList As List(Of AuxiliaryOutput) = New List(Of AuxiliaryOutput)

                For Each kvp As KeyValuePair(Of AuxiliaryOutput, DataRow) In deletedRows
                    tempOutputsList.Add(kvp.Key)
                    maskHistory.AppendLine(kvp.Key.Parent.ToString() & " - " & kvp.Key.ToString)
                    JoinEscalationOutputs.Delete(kvp.Value)
                    JoinEscalationOutputs.Save(kvp.Value, transaction)
                Next

                If _deletedSystemTransaction Is Nothing Then
                    Dim historyList As List(Of Object) = New List(Of Object)
                    ' The history lists the escalation's own parent first, followed by the
                    ' affected outputs.
                    historyList.Add(Me.parent.parent)
                    historyList.AddRange(tempOutputsList)

                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, historyList, Nothing, CType(Me.parent.parent.parent, Site), maskHistory.ToString, "")
                End If
            End If

            If addedRows.Count > 0 Then
                Dim maskHistory As New StringBuilder
                maskHistory.Append("Auxiliary Outputs Added To Escalation: " & Environment.NewLine)
                Dim tempOutputsList As List(Of AuxiliaryOutput) = New List(Of AuxiliaryOutput)

                For Each kvp As KeyValuePair(Of AuxiliaryOutput, DataRow) In addedRows
                    tempOutputsList.Add(kvp.Key)
                    maskHistory.AppendLine(kvp.Key.Parent.ToString() & " - " & kvp.Key.ToString)
                    JoinEscalationOutputs.Add(kvp.Value)
                    JoinEscalationOutputs.Save(kvp.Value, transaction)
                Next

                ' Only created when none exists yet, so a repeated Save before AcceptChanges
                ' reuses the record and does not build a second history entry.
                If _addedSystemTransaction Is Nothing Then
                    Dim historyList As List(Of Object) = New List(Of Object)
                    historyList.Add(Me.parent.parent)
                    historyList.AddRange(tempOutputsList)

                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, historyList, Nothing, CType(Me.parent.parent.parent, Site), maskHistory.ToString, "")
                End If

                _systemTransactions.Add(_addedSystemTransaction)
            End If

            ' The removal record is saved on its own, while the addition record is saved through
            ' _systemTransactions.
            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If

            _systemTransactions.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Called after a successful Save. It commits the row states and clears all staging, so the
    ''' next Save starts from an empty set of changes.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Me.parent.GetType = GetType(ACU) Then
            For Each output As AuxiliaryOutput In Me.deletedItems
                output.AcceptChanges()
            Next

            For Each output As AuxiliaryOutput In Me.Items
                output.AcceptChanges()
            Next

            For Each d As DataRow In _commsOutputRows
                ServerPackage.AcceptChanges(d)
            Next

            Me._getCommsPackages = False
            Me._getCommsAssTZPackages = False
            _commsOutputRows.Clear()
        ElseIf Me.parent.GetType = GetType(Escalation) Then
            For Each kvp As KeyValuePair(Of AuxiliaryOutput, DataRow) In deletedRows
                JoinEscalationOutputs.AcceptChanges(kvp.Value)
            Next

            For Each kvp As KeyValuePair(Of AuxiliaryOutput, DataRow) In addedRows
                ' Only join rows that still carry a pending state are accepted.
                If Not kvp.Value.RowState = DataRowState.Unchanged Then
                    JoinEscalationOutputs.AcceptChanges(kvp.Value)
                End If
            Next

            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.AcceptChanges()
                _deletedSystemTransaction = Nothing
            End If

            If _systemTransactions IsNot Nothing Then
                _systemTransactions.AcceptChanges()
                _addedSystemTransaction = Nothing
                _systemTransactions.Clear()
            End If
        End If

        Me.deletedItems.Clear()
        Me.addedRows.Clear()
        Me.deletedRows.Clear()
    End Sub
    Friend Sub CheckForChanges()
        For Each a As AuxiliaryOutput In Me.Items
            a.CheckForChanges(maxRowVersion)
        Next
    End Sub
    ''' <summary>
    ''' For an ACU, deleted outputs are put back before every item is rolled back, so their delete
    ''' marks are reverted too. For an Escalation, staged additions leave the list and staged
    ''' deletions come back.
    ''' </summary>
    Public Sub RejectChanges()
        If Me.parent.GetType = GetType(ACU) Then
            For Each Output As AuxiliaryOutput In Me.deletedItems
                MyBase.Add(Output)
            Next

            For Each a As AuxiliaryOutput In Me.Items
                a.RejectChanges()
            Next

            For Each d As DataRow In _commsOutputRows
                ServerPackage.RejectChanges(d)
            Next

            Me._getCommsPackages = False
            Me._getCommsAssTZPackages = False
            _commsOutputRows.Clear()
        ElseIf Me.parent.GetType = GetType(Escalation) Then
            For Each item As AuxiliaryOutput In addedRows.Keys
                item.RejectChanges()
                MyBase.Remove(item)
            Next
            addedRows.Clear()

            For Each item As AuxiliaryOutput In deletedRows.Keys
                MyBase.Add(item)
            Next
            deletedRows.Clear()

            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.RejectChanges()
                _deletedSystemTransaction = Nothing
            End If

            If _systemTransactions IsNot Nothing Then
                _systemTransactions.RejectChanges()
                _addedSystemTransaction = Nothing
                _systemTransactions.Clear()
            End If
        End If

        Me.deletedItems.Clear()
    End Sub
    ''' <summary>
    ''' Outputs are numbered from 1 upward, so 4 gives outputs 1 to 4, and 0 or a negative count
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function Create(acu As ACU, numberOfOutputs As Integer) As AuxiliaryOutputList
        Dim newOutputs As New ObservableCollection(Of AuxiliaryOutput)
        For i = 1 To numberOfOutputs
            newOutputs.Add(New AuxiliaryOutput(acu, CUInt(i)))
        Next

        Return New AuxiliaryOutputList(acu, newOutputs)
    End Function
    ''' <summary>
    ''' Stages every current item that is not already staged as a new join row, so that the next
    ''' Save writes the whole list again.
    ''' </summary>
    Friend Sub AddModifiedListToDatabase() 'in case this list was cleared from memory, and re-loaded from the server
        If TypeOf Me.parent Is Escalation Then
            For Each item As AuxiliaryOutput In Me.Items
                If Not addedRows.ContainsKey(item) Then
                    ' Any in-memory row for the same escalation and output is removed first, so
                    ' the staged row does not sit next to an old copy.
                    JoinEscalationOutputs.RemoveRowFromMemory(CType(Me.parent.ID, Guid), item.ID) 'making sure that there are no duplicate or incorrect rows in the JoinEscalationOutputs table which is stored in memory
                    addedRows.Add(item, JoinEscalationOutputs.Create(CType(Me.parent.ID, Guid), item.ID))
                End If
            Next
        End If
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Telemetry and status properties are filtered out by substring, so "NetworkStatus" already
    ''' matches "Status" and "SignalStrengthDecibels" matches "SignalStrength". Only the other
    ''' properties raise ItemChanged.
    ''' </summary>
    Private Sub ItemWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If Not e.PropertyName.Contains("Status") And Not e.PropertyName.Contains("ActiveCardCount") And Not e.PropertyName.Contains("InactiveCardCount") AndAlso Not e.PropertyName.Contains("LastRefreshed") AndAlso
                Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso Not e.PropertyName.Contains("SignalStrength") AndAlso Not e.PropertyName.Contains("LockDownStatus") AndAlso Not e.PropertyName.Contains("NetworkStatus") AndAlso
                Not e.PropertyName.Contains("Dirty") AndAlso Not e.PropertyName.Contains("BatteryStatus") AndAlso Not e.PropertyName.Contains("BatteryVoltage") Then
            RaiseEvent ItemChanged(sender)
            ' These flags are read by Save when it decides which comms packages to build.
            If e.PropertyName = "AssignedTimeZone" Then
                _getCommsAssTZPackages = True
            End If

            If e.PropertyName = "Name" Then
                _getCommsPackages = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The join-table event is shared by every escalation list, so only rows for this escalation's
    ''' ID are handled. The output is found by ID on the ACU panels of the site, and the first match
    ''' wins.
    ''' </summary>
    Private Sub RowAddedEventHandler(escalationID As Guid, auxiliaryOutputID As Guid)
        If TypeOf Me.parent Is Escalation AndAlso Equals(DirectCast(Me.parent, Escalation).ID, escalationID) Then
            Dim mostLikelyItem As AuxiliaryOutput = Nothing
            For Each sitePanel As Panel In DirectCast(DirectCast(DirectCast(Me.parent, Escalation).Parent, TransactionSettings).Parent, Site).Panels
                If sitePanel.GetType Is GetType(ACU) AndAlso DirectCast(sitePanel, ACU).AuxiliaryOutputs.FirstOrDefault(Function(x) Equals(x.ID, auxiliaryOutputID)) IsNot Nothing Then
                    mostLikelyItem = DirectCast(sitePanel, ACU).AuxiliaryOutputs.FirstOrDefault(Function(x) Equals(x.ID, auxiliaryOutputID))
                    Exit For
                End If
            Next
            If mostLikelyItem IsNot Nothing Then
                ' The row is now in the table, so any staging for this output is dropped.
                If addedRows.ContainsKey(mostLikelyItem) Then
                    addedRows.Remove(mostLikelyItem)
                ElseIf deletedRows.ContainsKey(mostLikelyItem) Then
                    deletedRows.Remove(mostLikelyItem)
                End If
                If Not Me.Contains(mostLikelyItem) Then
                    ' Removing the handler before adding it keeps a single subscription when the
                    ' output was already wired up earlier.
                    RemoveHandler mostLikelyItem.PropertyChanged, AddressOf ItemWasChanged
                    AddHandler mostLikelyItem.PropertyChanged, AddressOf ItemWasChanged
                    MyBase.Add(mostLikelyItem)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The output is looked up only among the current items, and RemoveItem bypasses the shadowed
    ''' Remove so that no deletion gets staged for a row that is already gone.
    ''' </summary>
    Private Sub RowDeletedEventHandler(escalationID As Guid, auxiliaryOutputID As Guid)
        If TypeOf Me.parent Is Escalation AndAlso Equals(Me.parent.ID, escalationID) Then
            Dim mostLikelyItem As AuxiliaryOutput = Nothing
            mostLikelyItem = MyBase.Items.FirstOrDefault(Function(x) Equals(x.ID, auxiliaryOutputID))
            If mostLikelyItem IsNot Nothing Then
                If addedRows.ContainsKey(mostLikelyItem) Then
                    addedRows.Remove(mostLikelyItem)
                ElseIf deletedRows.ContainsKey(mostLikelyItem) Then
                    deletedRows.Remove(mostLikelyItem)
                End If
                MyBase.RemoveItem(Me.IndexOf(mostLikelyItem))
            End If
        End If
    End Sub
    ''' <summary>
    ''' For an escalation list, drops the output straight from the base collection without staging
    ''' any join row change.
    ''' </summary>
    Private Sub AuxiliaryOutputRejectedEventHandler(item As AuxiliaryOutput)
        If TypeOf Me.parent Is Escalation Then
            MyBase.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' The DAL event fires for every output row, so only newly added rows are handled here, and
    ''' only when they are already in the Unchanged state and their Panel_ID equals this ACU's ID.
    ''' </summary>
    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Dim acu As ACU = TryCast(Me.parent, ACU)
        If acu IsNot Nothing AndAlso e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged AndAlso Equals(e.Row("Panel_ID"), acu.ID) Then 'make sure it is a new row (DataRowAction = "Add"), and that it belongs to me (e.Row("Panel_ID") = me.ID)
            ' Checking by ID stops a reload from adding a second object for an output that is
            ' already listed.
            If Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row("ID"))) Is Nothing Then 'make sure that the object does not yet exist in this collection
                Dim item As New AuxiliaryOutput(e.Row, acu)
                AddHandler item.PropertyChanged, AddressOf ItemWasChanged
                MyBase.Add(item)
            End If
        End If
    End Sub
#End Region
End Class
