''' <summary>
''' Tracks the filters of one transaction report for one filter kind, starting from the rows the DAL
''' loads and taking in rows the DAL later raises for the same report. Add, Remove and Create record
''' user edits in addedItems and removedItems, and for person filters keep the report's ReportPeople
''' in step. Save writes those edits inside the caller's transaction, and AcceptChanges then clears
''' the tracking. RejectChanges instead undoes the edits in the list, in ReportPeople and in the
''' DAL. Rows raised by the DAL go through the base methods, so they are never tracked as edits.
''' </summary>
Public Class TransactionReportFilterList
    Inherits HelperClasses.MTObservableCollection(Of TransactionReportFilter)

#Region "Fields and Properties"

    Private parent As TransactionReport
    ''' <summary>
    ''' The kind given at construction; an incoming DAL row joins the list only if its kind matches
    ''' this one, or if both are device kinds.
    ''' </summary>
    Private listFilterType As Enums.ReportFilterType
    ''' <summary>
    ''' Filters taken out of the list since the last AcceptChanges; Save deletes the ones that are
    ''' already stored.
    ''' </summary>
    Private removedItems As New List(Of TransactionReportFilter)

    ''' <summary>
    ''' Filters added since the last AcceptChanges and not removed again; Save calls PreSave on each
    ''' of them before anything is saved.
    ''' </summary>
    Public addedItems As New List(Of TransactionReportFilter)

#End Region

#Region "Constructors"

    Protected Friend Sub New(report As TransactionReport, filterType As Enums.ReportFilterType)
        MyBase.New(DAL.TransactionReportFilter.GetReportFilters(report.ID, filterType))
        parent = report
        listFilterType = filterType
        AddHandler DAL.TransactionReportFilter.ReportFilterAdded, AddressOf ReportFilterAdded
        AddHandler DAL.TransactionReportFilter.ReportFilterRemoved, AddressOf ReportFilterRemoved
    End Sub

#End Region

#Region "DB Methods"

    Friend Sub Save(transaction As DbTransaction)
        ' Deletions run first; a removed filter that was never stored has nothing to delete and is
        ' skipped.
        For Each item In removedItems

            'If the object is not new then delete it
            If Not item.IsNew Then
                item.Delete()
                item.Save(transaction)
            End If

        Next

        For Each item In addedItems
            item.PreSave()
        Next

        ' Every filter still in the list is saved, including ones loaded from the database.
        For Each item In Items
            item.Save(transaction)
        Next

    End Sub

    ''' <summary>
    ''' Call this only after Save succeeds: clearing removedItems drops the pending deletes, so
    ''' calling it first would leave removed filters in the database.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each oldItem In removedItems
            oldItem.AcceptChanges()
        Next

        For Each item In Items
            item.AcceptChanges()
        Next

        removedItems.Clear()
        addedItems.Clear()

    End Sub

    ''' <summary>
    ''' Items is not changed here directly; any rows the DAL raises as added or removed reach this
    ''' list through the handlers below.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        DAL.TransactionReportFilter.Populate(parent.ID, keepChanges)
    End Sub

    Public Sub RejectChanges()

        ' The base Remove and Add are used below because the overloads would change addedItems and
        ' removedItems while they are being enumerated, which throws.
        For Each t In addedItems
            If t.FilterType = Enums.ReportFilterType.Person Then
                Dim filterPersonID = t.Filter_ID.Value
                Dim p = parent.ReportPeople.ToList.Find(Function(x) Equals(x.ID, filterPersonID))
                If p IsNot Nothing Then
                    parent.ReportPeople.Remove(p)
                End If
            End If
            DAL.TransactionReportFilter.RejectChanges(t.ID)
            MyBase.Remove(t)
        Next

        For Each oldItem In removedItems
            If oldItem.FilterType = Enums.ReportFilterType.Person Then
                Dim filterPersonID = oldItem.Filter_ID.Value
                Dim p = PersonPool.GetPerson(filterPersonID)
                If p IsNot Nothing Then
                    parent.ReportPeople.Add(p)
                End If
            End If
            DAL.TransactionReportFilter.RejectChanges(oldItem.ID)
            MyBase.Add(oldItem)
        Next

        addedItems.Clear()
        removedItems.Clear()

    End Sub

#End Region

#Region "Do Not Use These Methods"

    ''' <summary>
    ''' For a person filter, the matching person leaves ReportPeople. A filter added since the last
    ''' AcceptChanges is simply forgotten, and any other filter is queued in removedItems so that
    ''' Save deletes it. Returns False when the filter is not in the list.
    ''' </summary>
    Public Overloads Function Remove(item As TransactionReportFilter) As Boolean
        Select Case item.FilterType
            Case Enums.ReportFilterType.Person

                Dim p = parent.ReportPeople.ToList.Find(Function(x) Equals(x.ID, item.Filter_ID))
                If p IsNot Nothing Then
                    parent.ReportPeople.Remove(p)
                End If

        End Select

        Dim index = MyBase.IndexOf(item)
        If index >= 0 Then

            Dim i = addedItems.IndexOf(item)
            If i >= 0 Then
                addedItems.RemoveAt(i)
            Else
                removedItems.Add(item)
            End If

            MyBase.RemoveAt(index)
            Return True
        End If
        Return False
    End Function

    Public Overloads Sub Add(item As TransactionReportFilter)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a filter")
        End If

        If MyBase.Contains(item) Then
            Throw New ArgumentException("This filter already exists")
        End If

        ' Adding back a filter that was removed earlier cancels its pending delete instead of
        ' counting it as new.
        Dim index = removedItems.IndexOf(item)
        If index >= 0 Then
            removedItems.RemoveAt(index)
        Else
            addedItems.Add(item)
        End If

        Select Case item.FilterType
            Case Enums.ReportFilterType.Person

                Dim filterPersonID = item.Filter_ID.Value
                Dim p = PersonPool.GetPerson(filterPersonID)
                If p IsNot Nothing Then
                    parent.ReportPeople.Add(p)
                End If

        End Select

        MyBase.Add(item)
    End Sub

#End Region

#Region "Public Interface"

    ''' <summary>
    ''' Deletes and saves every current filter at once, without using or clearing the tracking
    ''' lists.
    ''' </summary>
    Friend Sub Delete(transaction As DbTransaction)
        For Each item In Items
            item.Delete()
            item.Save(transaction)
        Next
    End Sub


    Public Function Create(objectID As Guid, type As Enums.ReportFilterType) As TransactionReportFilter

        ' At most two common optional fields are allowed: with two already included, a third
        ' Create throws before any filter is built.
        If type = Enums.ReportFilterType.CommonOptionalField Then
            If parent.IncludedCommonOptionalFields.Count >= 2 Then
                Throw New ArgumentOutOfRangeException(Nothing, Utils.GetResource("MaximumOptionalFields"))

            End If
        End If

        Dim filter = New TransactionReportFilter(parent, objectID, type)
        ' The overloaded Add records the new filter in addedItems.
        Add(filter)
        Return filter
    End Function

    Public Function Create(transactionType As Enums.TransactionType) As TransactionReportFilter
        Dim filter = New TransactionReportFilter(parent, transactionType)
        Add(filter)
        Return filter
    End Function

#End Region

#Region "Event handlers"

    ''' <summary>
    ''' Rows for other reports are ignored. A matching row is added with the base Add, so it is not
    ''' queued for saving.
    ''' </summary>
    Private Sub ReportFilterAdded(ByVal row As DataRow)
        If DirectCast(row("TransactionReport_ID"), Guid) = parent.ID Then
            Dim filter = New TransactionReportFilter(row)
            ' The device list holds every device kind, as GetReportFilters loads it.
            If filter.FilterType = listFilterType OrElse (IsDeviceFilterType(listFilterType) AndAlso IsDeviceFilterType(filter.FilterType)) Then
                MyBase.Add(filter)
            End If
        End If
    End Sub

    ''' <summary>
    ''' FilterType 3 through 11, 15, 17 and 18: the kinds that GetReportFilters loads together.
    ''' </summary>
    Private Shared Function IsDeviceFilterType(ByVal type As Enums.ReportFilterType) As Boolean
        Return type > Enums.ReportFilterType.Person AndAlso (type < Enums.ReportFilterType.Group OrElse type = Enums.ReportFilterType.Area OrElse type = Enums.ReportFilterType.EPlexDoor OrElse type = Enums.ReportFilterType.BestDoor)
    End Function

    ''' <summary>
    ''' Filters are matched by ID alone; an ID that is not in the list is ignored.
    ''' </summary>
    Private Sub ReportFilterRemoved(ID As Guid, parent_ID As Guid)
        Dim index = MyBase.Items.ToList.FindIndex(Function(x) Equals(x.ID, ID))
        If index >= 0 Then
            MyBase.RemoveAt(index)
        End If
    End Sub

#End Region

End Class
