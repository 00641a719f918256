' Wraps one row of the site-to-holiday join table together with the Holiday that row links to, so
' a Site can edit, validate, save, delete and roll back the link as one unit. For non-master
' holidays the constructors give the holiday four callbacks that check dates, patterns, date
' blocks and block switching against the parent site's other holidays and against the rows
' JoinSiteHolidays returns. Master holidays are not validated, saved or deleted through this
' class. Setters write straight into the row and add entries to _propertyHistory, and Save merges
' the holiday's history into that list and turns it into a system transaction. After a save,
' AcceptChanges or RejectChanges clears the histories, the pending transactions and the modified
' flags, and detaches the shared JoinSiteHolidays handlers once the row is gone.
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class SiteHoliday
    Inherits UniqueBase
    Implements IEquatable(Of SiteHoliday)

#Region " Events "
    ''' <summary>
    ''' Raised when the linked holiday reports HolidayRejected, or when RejectChanges leaves the row
    ''' detached. Shadows hides any base member with the same name, so handlers must be attached
    ''' through a SiteHoliday reference.
    ''' </summary>
    Friend Shadows Event SiteHolidayRejected(ByVal item As SiteHoliday)
    ''' <summary>
    ''' Raised from AcceptChanges when the row ends up detached, when the holiday raises
    ''' HolidayDeleted, and when JoinSiteHolidays reports a deleted holiday whose ID matches this
    ''' one.
    ''' </summary>
    Friend Shadows Event SiteHolidayDeleted(ByVal item As SiteHoliday)
#End Region

#Region " Delegates "
    Public Delegate Function SiteHolidayValidationDelegate(ByVal sHoliday As SiteHoliday) As Boolean
#End Region

#Region " Fields "
    Private _validationDelegate As SiteHolidayValidationDelegate
    ''' <summary>
    ''' Set by every setter and by edits on a non-master holiday. Cleared only by AcceptChanges and
    ''' RejectChanges. CheckForHolidayChanges saves and restores it around a refresh.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Cached copy of the type, compared with the row in CheckForChanges to detect a value that
    ''' changed in the row underneath this object.
    ''' </summary>
    Private _holidayType As Integer
    Private _holiday As Holiday
    ''' <summary>
    ''' Together with Parent.ID, this forms the identity used by every Equals overload and by
    ''' GetHashCode.
    ''' </summary>
    Private _holidayID As Guid
    ''' <summary>
    ''' Created once by Delete. Save writes it instead of a history-based transaction, and it lives
    ''' until AcceptChanges or RejectChanges.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built by Save from the merged property history. A later Save rolls it back before building a
    ''' new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Last value read from the row, returned when the row can no longer be read.
    ''' </summary>
    Private _includeInEPlex As Boolean
    Private _includeInEPlexChanged As Boolean
    Private _includeInBEST As Boolean

    ''' <summary>
    ''' Event args are created once per instance, so setters and RaisePropertyChangedEvents reuse
    ''' them instead of allocating new ones on each change.
    ''' </summary>
    Private MasterHolidayChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("MasterHoliday")
    Private HolidayTypeChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("HolidayType")
    Private IncludeInEPlexChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("IncludeInEPlex")
    Private IncludeInBESTChangedArgs As New System.ComponentModel.PropertyChangedEventArgs("IncludeInBEST")
    ''' <summary>
    ''' The member name points the validator at the attributes on the HolidayType property.
    ''' </summary>
    Private HolidayTypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "HolidayType"}
#End Region

#Region " Properties "

#Region " Public "

    ''' <summary>
    ''' The setter checks these attributes before changing anything, so a value such as 3 throws a
    ''' ValidationException and leaves the row and the history unchanged.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredHolidayType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), Range(0, 2, ErrorMessageResourceName:="RequiredHolidayType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property HolidayType() As Integer
        Get
            ' Reads the row rather than _holidayType, so the value follows a rollback or reload of
            ' the row.
            Return CInt(_row.Item("HolidayType"))
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, HolidayTypeValidationContext)
            ' The history entry is added before the row is written, while the getter still returns
            ' the old value.
            _propertyHistory.Add("HolidayType", CInt(HolidayType) + 1, Me, , , , )
            _holidayType = value
            _row.Item("HolidayType") = value
            _wasModified = True
            OnPropertyChanged(HolidayTypeChangedArgs)
        End Set
    End Property

    Public ReadOnly Property Holiday() As Holiday
        Get
            Return _holiday
        End Get
    End Property

    Public ReadOnly Property MasterHoliday() As Holiday
        Get
            ' Gives Nothing for a non-master holiday, so only master holidays appear through this
            ' property.
            If _holiday.IsMaster Then Return _holiday
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return _holiday.Name
        End Get
    End Property

    Public Property IncludeInEPlex() As Boolean
        Get
            ' A deleted or detached row cannot be read, so the cached value from the last
            ' successful read or set is returned instead.
            If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached Then _includeInEPlex = CBool(_row.Item("IncludeInEPlex"))
            Return _includeInEPlex
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IncludeInEPlex", IncludeInEPlex, Me, , , , )
            _includeInEPlex = value
            _row.Item("IncludeInEPlex") = value
            _wasModified = True
            _includeInEPlexChanged = True
            OnPropertyChanged(IncludeInEPlexChangedArgs)
        End Set
    End Property

    Public ReadOnly Property IncludeInEPlexChanged() As Boolean
        Get
            Return _includeInEPlexChanged
        End Get
    End Property

    Public Property IncludeInBEST() As Boolean
        Get
            ' A DBNull column also keeps the cached value, which starts out False.
            If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Detached AndAlso Not IsDBNull(_row.Item("IncludeInBEST")) Then _includeInBEST = CBool(_row.Item("IncludeInBEST"))
            Return _includeInBEST
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("IncludeInBEST", IncludeInBEST, Me, , , , )
            _includeInBEST = value
            _row.Item("IncludeInBEST") = value
            _wasModified = True
            OnPropertyChanged(IncludeInBESTChangedArgs)
        End Set
    End Property

    ''' <summary>
    ''' Used by Validate to look up an IncludeInBEST error. The message comes from the base class
    ''' lookup and is returned as is.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim message As String = MyBase.Item(propertyName)
            If String.IsNullOrEmpty(message) Then
                Select Case propertyName
                    Case "IncludeInBEST"
                End Select
            End If
            Return message
        End Get
    End Property

#End Region

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing join row, taking the cached type and holiday ID from it. Handlers on the
    ''' shared JoinSiteHolidays events are removed only by DetachJoinHandlers.
    ''' </summary>
    Protected Friend Sub New(ByVal row As System.Data.DataRow, ByVal parent As Site, ByVal h As Holiday)
        MyBase.New(row, parent)
        Me.Parent = parent
        _holiday = h
        _holidayType = CInt(row.Item("HolidayType"))
        _holidayID = CType(row.Item("Holiday_ID"), Guid)
        If Not _holiday.IsMaster Then  ' holiday type is different for master holidays
            _holiday.SetDateValidationDelegate(AddressOf DateIsInvalid)
            _holiday.SetPatternValidationDelegate(AddressOf PatternIsInvalid)
            _holiday.SetBlockValidationDelegate(AddressOf BlockIsInvalid)
            _holiday.SetCanSwitchBlockDelegate(AddressOf SwitchBlockInvalid)
        End If
        AddHandler _holiday.HolidayRejected, AddressOf HolidayRejected
        AddHandler _holiday.PropertyChanged, AddressOf HolidayPropertyWasChanged
        AddHandler _holiday.HolidayDeleted, AddressOf HolidayDeleted
        ' These events are shared across all instances, so each handler filters by site and
        ' holiday ID.
        AddHandler JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
        AddHandler JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

    ''' <summary>
    ''' Creates a new join row for site s and holiday h through JoinSiteHolidays.Create. It starts
    ''' as type Holiday1 with both include flags False.
    ''' </summary>
    Protected Friend Sub New(ByVal s As Site, ByVal h As Holiday)
        MyBase.New(JoinSiteHolidays.Create(s.ID, h.ID), s)
        _holiday = h
        If Not _holiday.IsMaster Then  ' holiday type is different for master holidays
            _holiday.SetDateValidationDelegate(AddressOf DateIsInvalid)
            _holiday.SetPatternValidationDelegate(AddressOf PatternIsInvalid)
            _holiday.SetBlockValidationDelegate(AddressOf BlockIsInvalid)
            _holiday.SetCanSwitchBlockDelegate(AddressOf SwitchBlockInvalid)

        End If
        ' Defaults are written to the row directly, not through the setters, so no history is
        ' recorded and WasModified stays False.
        _row.Item("HolidayType") = DayType.Holiday1
        _row.Item("IncludeInEPlex") = False
        _row.Item("IncludeInBEST") = False
        _row.Item("Holiday_ID") = h.ID
        _holidayID = h.ID
        _holidayType = DayType.Holiday1
        AddHandler _holiday.HolidayRejected, AddressOf HolidayRejected
        AddHandler _holiday.PropertyChanged, AddressOf HolidayPropertyWasChanged
        AddHandler _holiday.HolidayDeleted, AddressOf HolidayDeleted
        AddHandler JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
        AddHandler JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

#End Region

#Region " Methods "

#Region " Friend "

    ''' <summary>
    ''' Prepares the base object, then a non-master holiday, and then passes the row to
    ''' JoinSiteHolidays.Add.
    ''' </summary>
    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        If Not _holiday.IsMaster Then
            _holiday.PreSave()
        End If
        JoinSiteHolidays.Add(_row)
    End Sub

    ''' <summary>
    ''' For a new link, a detached row gives type Created. PreSave runs, a non-master holiday is
    ''' saved, the join row is saved, and the merged history becomes a Created system transaction.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        ' The type is decided before PreSave runs, because PreSave hands the row to
        ' JoinSiteHolidays.Add and the row state could change afterwards.
        Dim type As SystemTransactionType = Nothing
        If _row.RowState = DataRowState.Detached Then
            type = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = SystemTransactionType.Deleted
        Else
            type = SystemTransactionType.Updated
        End If
        ' A deleted row skips PreSave, so it is not added back through JoinSiteHolidays.Add.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        Dim isMaster As Boolean = _holiday.IsMaster
        If Not isMaster Then _holiday.Save(transaction)
        If _row.RowState = DataRowState.Deleted Then
            ' For a deleted row, the join row is saved here only when the holiday is a master.
            If isMaster Then JoinSiteHolidays.Save(_row, transaction)
        Else
            JoinSiteHolidays.Save(_row, transaction)
        End If
        ' Rolls back the transaction from an earlier Save so that a repeated Save does not leave a
        ' stale transaction next to the new one.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        ' Moves the holiday's entries into this object's history, so one transaction covers both.
        ' Clearing the holiday's list keeps the entries from being recorded twice.
        If _holiday._propertyHistory.Count > 0 Then
            For Each history In _holiday._propertyHistory
                _propertyHistory.Add(history)
            Next
            _holiday._propertyHistory.Clear()
        End If
        ' A pending deletion takes priority over the history. With no deletion and an empty
        ' history, no transaction is written.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type,
                                                                             New List(Of Object)({Me}),
                                                                             _propertyHistory,
                                                                             CType(Parent, Site),
                                                                             "",
                                                                             "")
            _savedSystemTransaction.Save(transaction)
        Else
            If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Builds the deletion transaction only on the first call, so repeated calls do not create
    ''' duplicates. It then marks the join row deleted and deletes a non-master holiday too.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted,
                                                                               New List(Of Object)({Me}),
                                                                               Nothing,
                                                                               CType(Parent, Site),
                                                                               String.Empty,
                                                                               String.Empty)
        End If
        JoinSiteHolidays.Delete(_row)
        If Not _holiday.IsMaster Then _holiday.Delete()
    End Sub

    ''' <summary>
    ''' Called after a successful Save to make the saved state the new baseline.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _holiday IsNot Nothing AndAlso Not _holiday.IsMaster Then _holiday.AcceptChanges()
        JoinSiteHolidays.AcceptChanges(_row)
        ' If accepting leaves the row detached, the link no longer exists. Listeners are told, and
        ' the shared handlers are released so this instance stops reacting to later events.
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent SiteHolidayDeleted(Me)
            DetachJoinHandlers()
        End If
        _propertyHistory.Clear()
        _holiday._propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
        _includeInEPlexChanged = False
    End Sub

    ''' <summary>
    ''' A row that is still not Unchanged after the first rollback is rolled back again. If that
    ''' detaches it, as with a newly added link, SiteHolidayRejected is raised. Otherwise, the
    ''' property events refresh any bound views with the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If Not _holiday.IsMaster Then _holiday.RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent SiteHolidayRejected(Me)
                DetachJoinHandlers()
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _propertyHistory.Clear()
        _holiday._propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
        _includeInEPlexChanged = False
    End Sub

    ''' <summary>
    ''' Uses the holiday's name, so lists that show this object display the holiday.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

#Region " Protected "

    ''' <summary>
    ''' Runs only when the row's original version is newer than maxRowVersion. Property events are
    ''' raised only if the row's HolidayType differs from the cached one, for example when the cache
    ''' holds 1 and the row now holds 2.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            If _holidayType <> _row.Item("HolidayType") Then
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshing the holiday can raise PropertyChanged, which HolidayPropertyWasChanged would turn
    ''' into a modification. The flag is saved and restored so a refresh is not counted as an edit.
    ''' </summary>
    Friend Sub CheckForHolidayChanges(ByVal holidayMaxRowVersion As Long)
        Dim wasModified = _wasModified
        If _holiday IsNot Nothing Then _holiday.CheckForChanges(holidayMaxRowVersion)
        _wasModified = wasModified
    End Sub

    ''' <summary>
    ''' Covers the three values stored in the join row.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(HolidayTypeChangedArgs)
        OnPropertyChanged(IncludeInEPlexChangedArgs)
        OnPropertyChanged(IncludeInBESTChangedArgs)
    End Sub

#End Region

#Region " Private "

    Private Sub HolidayRejected(ByVal item As Holiday)
        RaiseEvent SiteHolidayRejected(Me)
    End Sub

    Private Sub HolidayDeleted(ByVal item As Holiday)
        RaiseEvent SiteHolidayDeleted(Me)
    End Sub

    Private Sub HolidayPropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes to master holidays and to LastRefreshed do not mark the link as modified.
        If Not _holiday.IsMaster AndAlso e.PropertyName <> "LastRefreshed" Then _wasModified = True
    End Sub

#End Region

#End Region

#Region " Shared "

#End Region

    ''' <summary>
    ''' Checks only new or modified links. The result reflects the whole list, so errors added
    ''' earlier by other objects also make this return False.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If Me.WasModified OrElse Me.IsNew Then
            MyBase.Validate(validationErrors)
            Dim error1 = Item("IncludeInBEST")
            If Not String.IsNullOrEmpty(error1) Then
                validationErrors.Add(New ValvivioValidationError(Me, New List(Of String) From {"IncludeInBEST"}, error1))
            End If
            _holiday.Validate(validationErrors)
        End If
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Returns False when d clashes with another holiday of the site, and True otherwise. Nothing
    ''' is a clash without a date.
    ''' </summary>
    Private Function DateIsInvalid(ByVal d As Date?) As Boolean
        If d.HasValue Then
            If CType(Parent, Site).Holidays.DateExistsInList(Holiday.ID, d.Value, Holiday.RecurrenceMode) Then Return False
            ' Annual holidays, and those with mode 0, are also checked against every holiday date
            ' the site has in JoinSiteHolidays. This holiday's own rows are excluded, and only
            ' rows with the same month and day are compared.
            If Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually OrElse Holiday.RecurrenceMode = 0 Then ' then it repeats annually
                Dim holidayDates = JoinSiteHolidays.GetAllHolidayDates(CType(Parent, Site).ID)
                If holidayDates IsNot Nothing Then
                    For Each h In holidayDates.AsEnumerable.Where(Function(r) r.Field(Of Date)("HolidayDate").Month = d.Value.Month AndAlso Not Equals(Holiday.ID, r.Field(Of Guid)("ID")))
                        If h.Field(Of Date)("HolidayDate").Day >= d.Value.Day AndAlso h.Field(Of Date)("HolidayDate").Day <= d.Value.Day Then ' check days without year, then also with year
                            ' If either side repeats annually, a matching day clashes in any year.
                            ' For example, 25 Dec 2024 clashes with an annual holiday stored as 25
                            ' Dec 2023. Otherwise, the years must also match.
                            If Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually OrElse h.Item("RecurrenceMode") = HolidayRecurrenceMode.Annually Then
                                Return False
                            ElseIf h.Item("RecurrenceMode") = HolidayRecurrenceMode.Once OrElse Holiday.RecurrenceMode = 0 Then
                                If h.Field(Of Date)("HolidayDate").Year = d.Value.Year Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the week, day and month pattern clashes with another holiday of the site,
    ''' and True otherwise.
    ''' </summary>
    Private Function PatternIsInvalid(ByVal week As Integer, ByVal day As Integer, ByVal month As Integer) As Boolean
        If CType(Parent, Site).Holidays.PatternExistsInList(Holiday.ID, week, day, month) Then Return False
        If Holiday.RecurrenceMode = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then ' then it repeats annually
            Dim holidayDates = JoinSiteHolidays.GetAllHolidayDates(CType(Parent, Site).ID)
            If holidayDates IsNot Nothing Then
                ' check the next 10 years for the pattern based repeat type
                For y = Now.Year To Now.Year + 10
                    Dim d As Date = Holiday.GetDateForPatternAtYear(y, month, week, day)
                    For Each h In holidayDates.AsEnumerable.Where(Function(r) r.Field(Of Date)("HolidayDate").Month = d.Month AndAlso Not Equals(Holiday.ID, r.Field(Of Guid)("ID")))
                        If h.Field(Of Date)("HolidayDate").Day >= d.Day AndAlso h.Field(Of Date)("HolidayDate").Day <= d.Day Then ' check days without year, then with years
                            If Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually OrElse h.Item("RecurrenceMode") = HolidayRecurrenceMode.Annually Then
                                Return False
                            ElseIf h.Item("RecurrenceMode") = HolidayRecurrenceMode.Once OrElse Holiday.RecurrenceMode = 0 Then
                                If h.Field(Of Date)("HolidayDate").Year = d.Year Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the block from sDate to edate clashes with another holiday, and True
    ''' otherwise. Only day numbers inside sDate's month are compared. For example, a block from 20
    ''' to 27 Dec clashes with an annual holiday on 25 Dec, but a block from 28 Dec to 3 Jan matches
    ''' no row, because no day can be both at least 28 and at most 3.
    ''' </summary>
    Private Function BlockIsInvalid(ByVal sDate As Date?, ByVal edate As Date?) As Boolean
        If sDate.HasValue AndAlso edate.HasValue Then
            If Not CType(Parent, Site).Holidays.CanBlockBeAddedToList(Holiday.ID, sDate.Value, edate.Value, Holiday.RecurrenceMode) Then Return False
            If Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually OrElse Holiday.RecurrenceMode = 0 Then ' then it repeats annually
                Dim holidayDates = JoinSiteHolidays.GetAllHolidayDates(CType(Parent, Site).ID)
                If holidayDates IsNot Nothing Then
                    For Each h In holidayDates.AsEnumerable.Where(Function(r) r.Field(Of Date)("HolidayDate").Month = sDate.Value.Month AndAlso Not Equals(Holiday.ID, r.Field(Of Guid)("ID")))
                        ' if dates for block mode - only disallow if dates are overlapping within the month of the first day.  Otherwise it is ok.
                        If h.Field(Of Date)("HolidayDate").Day >= sDate.Value.Day AndAlso h.Field(Of Date)("HolidayDate").Day <= edate.Value.Day Then
                            If Holiday.RecurrenceMode = HolidayRecurrenceMode.Annually OrElse h.Item("RecurrenceMode") = HolidayRecurrenceMode.Annually Then
                                Return False
                            ElseIf h.Item("RecurrenceMode") = HolidayRecurrenceMode.Once OrElse Holiday.RecurrenceMode = 0 Then
                                If h.Field(Of Date)("HolidayDate").Year = sDate.Value.Year Then
                                    Return False
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return True
    End Function

    Private Function SwitchBlockInvalid(ByVal value As Boolean) As Boolean
        ' TFS 19721
        If value Then
            ' Switching to a block is allowed while the site's block holidays number fewer than
            ' SiteHolidayList.MaxBlockHolidays. Switching back checks the non-block count against
            ' MaxHolidays.
            Return (From sh In CType(Parent, Site).Holidays Where sh.Holiday.IsBlock AndAlso Not Equals(Holiday.ID, sh.Holiday.IsBlock)).Count < SiteHolidayList.MaxBlockHolidays
        Else
            Return (From sh In CType(Parent, Site).Holidays Where Not sh.Holiday.IsBlock AndAlso Not Equals(Holiday.ID, sh.Holiday.IsBlock)).Count < SiteHolidayList.MaxHolidays
        End If
    End Function

    ''' <summary>
    ''' When JoinSiteHolidays reports a replacement row for this site and holiday, the old row is
    ''' removed from its table and the given row is adopted. The same SiteHoliday object stays in
    ''' the site's list.
    ''' </summary>
    Private Sub ModifiedSiteHolidayRowDeleted(ByVal r As DataRow, ByVal sid As Guid)
        If Equals(sid, Parent.id) AndAlso Equals(r.Item("Holiday_ID"), Holiday.ID) Then
            _row.Table.Rows.Remove(_row)
            _row = r
            ' No event to remove from list
        End If
    End Sub

    ''' <summary>
    ''' The shared event fires for every holiday, so only a matching ID is relayed.
    ''' </summary>
    Private Sub HolidayDeletedHandler(ByVal id As Guid)
        If Equals(_holiday.ID, id) Then
            RaiseEvent SiteHolidayDeleted(Me)
        End If
    End Sub

    ''' <summary>
    ''' Shared events hold a reference to each subscriber. Without this step, an instance whose row
    ''' is gone stays reachable and keeps handling events.
    ''' </summary>
    Private Sub DetachJoinHandlers()
        RemoveHandler JoinSiteHolidays.ModifiedSiteHolidayRemoved, AddressOf ModifiedSiteHolidayRowDeleted
        RemoveHandler JoinSiteHolidays.HolidayDeleted, AddressOf HolidayDeletedHandler
    End Sub

#Region "Interface Methods"
    ''' <summary>
    ''' Two links are equal when they join the same holiday to the same site, even if they wrap
    ''' different row objects.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As SiteHoliday) As Boolean Implements IEquatable(Of SiteHoliday).Equals
        If other Is Nothing Then Return False
        Return Equals(_holidayID, other._holidayID) And Equals(Parent.ID, other.Parent.ID)
    End Function

    Public Overloads Overrides Function Equals(ByVal other As Base) As Boolean
        If TypeOf other IsNot SiteHoliday Then Return False
        Return Equals(_holidayID, DirectCast(other, SiteHoliday)._holidayID) And Equals(Parent.ID, (DirectCast(other, SiteHoliday)).Parent.ID)
    End Function

    ''' <summary>
    ''' Compares the holiday ID only, so a link to that holiday matches whatever its site is.
    ''' </summary>
    Public Overrides Overloads Function Equals(ByVal other As Guid) As Boolean
        Return Equals(_holidayID, other)
    End Function

    Public Overrides Overloads Function Equals(ByVal other As Object) As Boolean
        If TypeOf other IsNot SiteHoliday Then Return False
        Dim rhs As SiteHoliday = CType(other, SiteHoliday)
        Return Equals(_holidayID, rhs._holidayID) And Equals(Parent.ID, rhs.Parent.ID)
    End Function

    ''' <summary>
    ''' Combines the same two IDs that Equals compares, so equal links produce equal hash codes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return _holidayID.GetHashCode Xor Parent.ID.GetHashCode
    End Function

    ''' <summary>
    ''' Compares by value through Equals, so two instances for the same site and holiday are equal.
    ''' </summary>
    Public Shared Operator =(ByVal base1 As SiteHoliday, ByVal base2 As SiteHoliday) As Boolean
        Return base1.Equals(base2)
    End Operator

    Public Shared Operator <>(ByVal base1 As SiteHoliday, ByVal base2 As SiteHoliday) As Boolean
        Return Not base1.Equals(base2)
    End Operator
#End Region

End Class
