''' <summary>
''' Wraps one visit DataRow, held by UniqueBase, exposing arrival, departure, status, comment and a
''' lazily created attendee list. Dates are stored in the row as UTC and returned as local time.
''' Setters record the previous value in _propertyHistory before writing and then raise
''' PropertyChanged. The public Save checks roles, opens a connection and transaction, and calls the
''' Friend Save, which writes an audit SystemTransaction, then the row, then the attendees. After
''' the commit it accepts changes, repopulates and refreshes. Constructors subscribe to shared
''' DAL.Visit events, so instances must be released through Dispose or Release to unhook them.
''' </summary>
Public Class Visit
    Inherits UniqueBase

#Region "Variables"

    ''' <summary>
    ''' These args are shared across all instances and reused for every notification, including the
    ''' batch raised in RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared ReadOnly ArrivalEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Arrival")
    Protected Shared ReadOnly DepartureEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Departure")
    Protected Shared ReadOnly StatusEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Status")
    Protected Shared ReadOnly CommentEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Comment")
    ''' <summary>
    ''' Nothing means the list was never accessed. Save, AcceptChanges, RejectChanges, Refresh and
    ''' Release all skip it in that case.
    ''' </summary>
    Private _attendees As PersonList
    ''' <summary>
    ''' Holds the audit record made by the latest Save until AcceptChanges or RejectChanges clears
    ''' it. A repeated Save can then roll it back before creating a new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Sticky flag: once set, it stays true until AcceptChanges resets it.
    ''' </summary>
    Private _rowWasDeletedInDatabase As Boolean
#End Region

#Region "Child Collection Changed"

    Friend Event ChildCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)

#End Region

#Region "Properties"

    Protected ReadOnly Property RowWasDeletedInDatabase() As Boolean
        Get
            If Not Me._rowWasDeletedInDatabase Then
                ' Detached and locally deleted rows are skipped, because reading a deleted row's
                ' current values throws. The Deleted column is only read when both state checks
                ' pass.
                If Not (_row.RowState = DataRowState.Detached) And Not (_row.RowState = DataRowState.Deleted) AndAlso CBool(_row("Deleted")) Then
                    _rowWasDeletedInDatabase = True
                End If
            End If
            Return Me._rowWasDeletedInDatabase
        End Get
    End Property

    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceName:="RequiredArrival", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <ComponentModel.DataAnnotations.DataType(ComponentModel.DataAnnotations.DataType.Date, ErrorMessageResourceName:="DataTypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Arrival() As DateTime
        Get
            ' The row holds UTC. A DBNull arrival reads as DateTime.MinValue rather than Nothing.
            If Not IsDBNull(_row("Arrival")) Then
                Return Utils.ConvertDateFromUTCDate(CDate(_row("Arrival")))
            End If
            Return DateTime.MinValue
        End Get
        Set(value As DateTime)
            If Me.Arrival <> value Then
                _propertyHistory.Add("Arrival", Arrival, Me)
                ' The departure shifts by the same amount so the visit keeps its length. For
                ' example, arrival 09:00 and departure 10:00 with a new arrival of 11:30 gives a
                ' difference of 2:30, so departure becomes 12:30. A DBNull stored arrival gives a
                ' zero difference.
                Dim difference As TimeSpan = value - If(IsDBNull(_row("Arrival")), value, Utils.ConvertDateFromUTCDate(CDate(_row("Arrival"))))
                _row("Arrival") = Utils.ConvertDateToUTCDate(value)
                If Departure.HasValue Then
                    ' This goes through the Departure setter, so the departure change gets its own
                    ' history entry and event, raised before the Arrival event.
                    Departure = Departure.Value + difference
                End If
                OnPropertyChanged(ArrivalEventArgs)
            End If
        End Set
    End Property

    <ComponentModel.DataAnnotations.StringLength(255, ErrorMessageResourceName:="LengthComments", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Comment() As String
        Get
            ' A DBNull comment reads as an empty string.
            Return _row("Comment").ToString
        End Get
        Set(value As String)
            ' Throws a ValidationException for more than 255 characters, before history or the row
            ' is touched. There is no equality check, so assigning the same text still adds
            ' history and raises the event.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, DirectCast(CommentValidationContext, ComponentModel.DataAnnotations.ValidationContext))
            _propertyHistory.Add("Comment", Comment, Me)
            _row("Comment") = value
            OnPropertyChanged(CommentEventArgs)
        End Set
    End Property

    <ComponentModel.DataAnnotations.DataType(ComponentModel.DataAnnotations.DataType.Date, ErrorMessageResourceName:="DataTypeDate", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Departure() As DateTime?
        Get
            If Not IsDBNull(_row("Departure")) Then
                Return Utils.ConvertDateFromUTCDate(CDate(_row("Departure")))
            End If
            ' A DBNull departure reads as Nothing, unlike Arrival.
            Return Nothing
        End Get
        Set(value As DateTime?)
            ' Nullable.Equals treats two Nothing values as equal, so clearing an already empty
            ' departure records no history. Clearing stores DBNull in the row.
            If Not Nullable.Equals(Me.Departure, value) Then
                _propertyHistory.Add("Departure", Departure, Me)
                If Not value.HasValue Then
                    _row("Departure") = System.DBNull.Value
                Else
                    _row("Departure") = Utils.ConvertDateToUTCDate(value.Value)
                End If
                OnPropertyChanged(DepartureEventArgs)
            End If
        End Set
    End Property

    <ComponentModel.DataAnnotations.EnumDataType(GetType(Enums.VisitStatus), ErrorMessageResourceName:="EnumVisitStatus", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Status() As Enums.VisitStatus
        Get
            Return CType(_row("Status"), Enums.VisitStatus)
        End Get
        Set(value As Enums.VisitStatus)
            ' EnumDataType rejects values that are not defined in VisitStatus, throwing before
            ' history or the row changes.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, DirectCast(StatusValidationContext, ComponentModel.DataAnnotations.ValidationContext))
            _propertyHistory.Add("Status", Status, Me)
            _row("Status") = value
            OnPropertyChanged(StatusEventArgs)
        End Set
    End Property

    Public ReadOnly Property Attendees() As PersonList
        Get
            ' The handler is attached only when the list is first created, so it is never attached
            ' twice.
            If _attendees Is Nothing Then
                _attendees = New PersonList(Me)
                AddHandler _attendees.CollectionChanged, AddressOf CollectionChangedHandler
            End If
            Return _attendees
        End Get
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Field initializers run before the constructor body. MemberName tells Validator which
    ''' property's attributes to apply. The contexts are stored as Object and cast back where they
    ''' are used.
    ''' </summary>
    Private CommentValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Comment"}
    Private StatusValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Status"}

#End Region

#Region "Misc Functions"

    ''' <summary>
    ''' Sends a notification email to the attendees of this visit with the current visit status
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SendNotificationEmail()
        ' The principal must be a ValvivioPrincipal. Edit-Visits always passes, while Add-Visits
        ' passes only for a visit that has not been saved yet.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException("You are not permitted to edit visits")
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then
            If Not Threading.Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Not Me.IsNew Then
                Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End If

        ' Reading Attendees here creates the list if it has not been loaded yet.
        If Attendees Is Nothing OrElse Attendees.Count = 0 Then Exit Sub

        Dim emailSubject As String = Utils.GetResource("VisitEmailSubject")
        Dim emailBody As String = String.Empty

        ' Only Arrived, Cancelled and DelayedArrival produce a body. Every other status returns
        ' without sending anything.
        Select Case Status
            Case Enums.VisitStatus.Arrived
                emailBody = Utils.GetResource("VisitorsArrived")
            Case Enums.VisitStatus.Cancelled
                emailBody = Utils.GetResource("VisitCancelled")
            Case Enums.VisitStatus.DelayedArrival
                emailBody = Utils.GetResource("VisitDelayed")
            Case Else
                Exit Sub
        End Select

        Dim emailTo As New List(Of String)
        For Each attendee In Attendees
            ' Blank addresses are skipped, and if none remain no email is sent.
            If attendee.Email IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(attendee.Email) Then
                emailTo.Add(attendee.Email)
            End If
        Next

        If emailTo.Count > 0 Then
            ApplicationSettings.SMTP.SendEmail(emailTo.ToArray, emailSubject, emailBody)
        End If
    End Sub

#End Region

#Region "Constructors"

    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        ' These shared events keep a reference to this instance until Release removes the
        ' handlers.
        AddHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
        AddHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
    End Sub

    Protected Friend Sub New()
        MyBase.New(DAL.Visit.Create)
        ' A new visit defaults to arriving now and departing one hour later. The values are stored
        ' as UTC, as the getters expect, with status Expected and not deleted.
        Dim now As DateTime = Utils.ConvertDateToUTCDate(Microsoft.VisualBasic.DateAndTime.Now)
        _row.Item("Arrival") = now
        _row.Item("Departure") = now.AddHours(1)
        _row.Item("Status") = Enums.VisitStatus.Expected
        _row.Item("Deleted") = False
        AddHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
        AddHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
    End Sub

#End Region

#Region "Save"

    Friend Sub Save(transaction As Data.Common.DbTransaction)
        ' The row state maps to an audit type: Detached gives Created, Deleted gives Deleted, and
        ' anything else gives Updated.
        Dim transactionType As Enums.SystemTransactionType = Nothing

        If _row.RowState = DataRowState.Detached Then
            transactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = Enums.SystemTransactionType.Deleted
        Else
            transactionType = Enums.SystemTransactionType.Updated
        End If

        ' Call pre-save routine
        MyBase.PreSave()

        ' If there is already a SystemTransaction because Save was previously called, reject
        ' the current property changes so that when SaveChanges is called 2 or more times
        ' in a row, we properly save the previous transaction, and then also create a new one.
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

        ' An audit record is written for new rows, or for changed rows that have recorded history.
        ' A changed row with empty history writes no audit.
        If IsNew Or (Me._row.RowState <> DataRowState.Unchanged AndAlso Me._propertyHistory.Count > 0) Then
            If IsNew Then
                ' For new rows, each of the four columns is entered with DBNull as its prior
                ' value, so the audit shows every field set from empty.
                Me._propertyHistory.Add("Arrival", System.DBNull.Value, Me, True)
                Me._propertyHistory.Add("Departure", System.DBNull.Value, Me, True)
                Me._propertyHistory.Add("Comment", System.DBNull.Value, Me, True)
                Me._propertyHistory.Add("Status", System.DBNull.Value, Me, True)
            End If

            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory)

            ' Save the transaction to the current data scope.  This cannot be null because
            ' SaveToDatabase should throw an execption if a transaction is attempts to be
            ' started on a disconnected DataScope.
            _savedSystemTransaction.Save(transaction)
        End If

        ' The row is saved after its audit record and before the attendees. All of them use the
        ' caller's transaction, and committing it is left to the caller.
        DAL.Visit.Save(Me._row, transaction)

        If Me._attendees IsNot Nothing Then Me._attendees.Save(transaction)
    End Sub

    Public Sub Save(principal As ValvivioPrincipal)
        ' The type check uses the thread principal, but the role checks use the principal
        ' parameter.
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        If Not principal.IsInRole("Edit-Visits") Then
            If Not principal.IsInRole("Add-Visits") OrElse Not Me.IsNew Then
                Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End If

        ' When the database is marked unreachable, the method returns without saving or signalling
        ' anything.
        If DAL.DatabaseState.CanConnect Then
            Dim result As Boolean = False

            Using connection As Data.Common.DbConnection = DAL.Common.GetNewConnection()
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' Later saves then skip the connection attempt entirely.
                    DAL.DatabaseState.CanConnect = False
                    'Return the no database error
                    Exit Sub
                End Try

                ' If Save throws, Commit is skipped and disposing the transaction rolls it back.
                ' result stays False, so local changes and history are kept.
                Using transaction As Data.Common.DbTransaction = connection.BeginTransaction()
                    ' Save the row
                    Save(transaction)

                    ' commit the transaction
                    transaction.Commit()

                    result = True
                End Using
            End Using

            ' Order matters here. AcceptChanges clears history and finalises the audit record,
            ' then Populate reloads the visit tables, and Refresh reloads the attendees.
            If result Then
                ' Accept changes
                AcceptChanges()

                ' Repopulate tables after an add or modify
                DAL.Visit.Populate(principal, False)

                ' Refresh this row from the database
                Refresh(False)
            End If
        End If
    End Sub

#End Region

#Region "Accept Changes"

    Friend Sub AcceptChanges()
        Me._row.AcceptChanges()
        Me._rowWasDeletedInDatabase = False

        If Me._attendees IsNot Nothing Then Me._attendees.AcceptChanges()

        Me._propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

#End Region

#Region "Reject Changes"

    Public Overrides Sub RejectChanges()
        ' Only rows with pending edits are reverted and re-announced. History and the attendee
        ' list are cleared or reverted regardless.
        If Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Unchanged Then
            Me._row.RejectChanges()
            Me.RaisePropertyChangedEvents()
        End If


        If Me._attendees IsNot Nothing Then Me._attendees.RejectChanges()

        Me._propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

#End Region

#Region "Delete"

    Protected Friend Overrides Sub Delete()
        DAL.Visit.Delete(Me._row)
    End Sub

#End Region

#Region "Refresh"

    Public Sub Refresh(KeepChanges As Boolean)
        ' Only the attendees are refreshed; the visit row itself is not reloaded here.
        If Me._attendees IsNot Nothing Then Me._attendees.Refresh(KeepChanges)
    End Sub

#End Region

#Region "Check if the object has been changed in the database"

    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Int64)
        ' See if the current row version is greater than the previous max row version
        If OriginalRowVersion > previousMaxRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If
    End Sub

#Region "Raise Changed Events"

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Base notifications go first, then the four visit properties.
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(ArrivalEventArgs)
        OnPropertyChanged(DepartureEventArgs)
        OnPropertyChanged(StatusEventArgs)
        OnPropertyChanged(CommentEventArgs)
    End Sub

#End Region


#End Region

#Region "Validation"

    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' Results come from the default Item indexer below.
        MyBase.Validate(validationErrors)

        Dim departureValidateResult As String = Me("Departure")
        Dim arrivalValidateResult As String = Me("Arrival")
        Dim attendeeValidateResult As String = Me("Attendees")

        If Not String.IsNullOrEmpty(departureValidateResult) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Departure"}, departureValidateResult))
        End If

        If Not String.IsNullOrEmpty(arrivalValidateResult) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Arrival"}, arrivalValidateResult))
        End If

        If Not String.IsNullOrEmpty(attendeeValidateResult) Then
            validationErrors.Add(New ValvivioValidationError(Me, New String() {"Attendees"}, attendeeValidateResult))
        End If

        ' Return false if a rule is broken, otherwise return true
        If validationErrors.Count > 0 Then Return False

        Return True
    End Function

#End Region

#Region "Dispose"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Full disposal always includes the row through the base class.
        Me.Release(disposing, True)
    End Sub

    ''' <summary>
    ''' With disposeRow False, handlers, children and history are released but the base object is
    ''' left undisposed. Handlers are unhooked only when disposing is True.
    ''' </summary>
    Protected Friend Sub Release(disposing As Boolean, disposeRow As Boolean)

        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler DAL.Visit.VisitModified, AddressOf Visit_Changed
                RemoveHandler DAL.Visit.VisitChanged, AddressOf Visit_Changed
            End If

            If Me._attendees IsNot Nothing Then
                Me._attendees.Dispose()
                Me._attendees = Nothing
            End If

            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Dispose()
                _savedSystemTransaction = Nothing
            End If

            Me.ReleasePropertyHistory()
        End If

        If disposeRow Then
            MyBase.Dispose(disposing)
        End If

        ' Set flag so that multiple disposes don't happen
        Me.disposedValue = True
    End Sub

#End Region

#Region "ToString"

    ''' <summary>
    ''' For example, "&lt;arrival&gt; - Lunch meeting". With a blank comment, only the arrival is
    ''' shown.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not String.IsNullOrWhiteSpace(Me.Comment) Then
            Return String.Format("{0} - {1}", Me.Arrival.ToString, Me.Comment)
        Else
            Return Me.Arrival.ToString
        End If

    End Function

#End Region

#Region "Validation"

    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = MyBase.Item(propertyName)

            ' Base-class errors take precedence, and the visit rules run only when the base
            ' reports nothing.
            If String.IsNullOrEmpty(result) Then
                Select Case propertyName
                    Case "Departure"
                        'Return Departure validation result
                        If Me.Departure < Me.Arrival Then
                            result = GetResource("VisitDepatureTimeMustComeAfterArrival")
                        End If

                        Return result
                    Case "Arrival"
                        'Return Arrival validation result
                        If Me.Departure < Me.Arrival Then
                            result = GetResource("VisitDepatureTimeMustComeAfterArrival")
                        End If

                        Return result
                    Case "Attendees"
                        'Return Attendees validation result
                        If Not Me._attendees Is Nothing AndAlso Me._attendees.Count = 0 Then
                            result = GetDataValidationResource("VisitAttendeesMissing")
                        End If

                        Return result
                End Select
            End If

            Return result
        End Get
    End Property

#End Region

#Region "Child Row Collection Changed"

    Private Sub CollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Collection changes caused while refreshing are not forwarded to listeners.
        If Not Me.IsRefreshing Then
            RaiseEvent ChildCollectionChanged(sender, e)
        End If
    End Sub

#End Region

#Region "Visit Changed"

    Private Sub Visit_Changed(visitID As Guid)
        If visitID = Me.ID Then
            ' IsRefreshing is set around the notifications so that collection changes they trigger
            ' are suppressed by CollectionChangedHandler.
            Me.IsRefreshing = True
            Me.RaisePropertyChangedEvents()
            Me.IsRefreshing = False
        End If
    End Sub

    Private Sub Visit_Changed(e As DataRowChangeEventArgs)
        ' Only Commit and Rollback of this visit's row cause re-notification. Other row actions
        ' and other visits are ignored.
        Select Case e.Action
            Case System.Data.DataRowAction.Rollback
                If Me.ID = CType(e.Row("ID"), Guid) Then
                    Me.Visit_Changed(e.Row.Field(Of Guid)("ID"))
                End If

            Case System.Data.DataRowAction.Commit
                If Me.ID = CType(e.Row("ID"), Guid) Then
                    Me.Visit_Changed(e.Row.Field(Of Guid)("ID"))
                End If
        End Select
    End Sub

#End Region

End Class
