' Represents an elevator control unit as a Panel that keeps a second data row, _rowECU, for its
' ECU-only columns such as bank, floor selection time, kiosk, floor, sides, group number and
' subtype. Property setters check the panel type and value ranges, record the old value in the
' property history, write the row and raise PropertyChanged. The PropertyChanged handlers then set
' _wasModified and re-raise ItemChanged. The reader, mask and time-zone status lists are created
' lazily and follow the ECU through Save, AcceptChanges, RejectChanges, Delete and Refresh. Save()
' validates, opens a connection and runs Save(transaction) inside one database transaction.
' Save(transaction) queues command packages, writes the base panel row, the ECU row, the child
' lists, licences and a system transaction record, and AcceptChanges runs only after the commit.
' The remaining public methods check the caller's roles and the panel type, then create command
' packages through Comms.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Security
Imports System.Threading

''' <summary>
''' Each ECU has two rows: the base panel row (_row), which Panel handles, and _rowECU. Every
''' ECU-specific property reads and writes _rowECU directly, so both rows must be saved, accepted or
''' rejected together.
''' </summary>
<DataContract(Name:="ECU")>
Public Class ECU
    Inherits Panel

#Region "Events"
    ''' <summary>
    ''' Raised with this ECU, with a changed child, or with the parent of a PanelCommunication
    ''' object. It tells listeners that something on the ECU now needs saving.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)
    ''' <summary>
    ''' Raised by ModMaskDeleted only when the deleted mask row originally belonged to this ECU.
    ''' </summary>
    Public Event ModifiedMaskDeleted()
#End Region

#Region " Fields "
    ''' <summary>
    ''' Comes from DAL.ECU.GetECURow when an ECU is loaded, or from DAL.ECU.Create when one is made.
    ''' A new row stays Detached until Save(transaction) adds it, and code below uses that state to
    ''' tell a never-saved ECU apart.
    ''' </summary>
    Private _rowECU As DataRow

    ''' <summary>
    ''' Cache for the Bank property. The constructor and ChangeBank set it directly, and the getter
    ''' fills it lazily from the site's banks.
    ''' </summary>
    Private _bank As Bank
    ''' <summary>
    ''' Nothing until first read through Readers, or until created for a new non-Jalvaro ECU. Save,
    ''' AcceptChanges, RejectChanges and Delete skip a list that was never created.
    ''' </summary>
    Private _readers As ReaderList 'ReaderSetECUList
    Private _masks As KONEMaskList
    Private _timeZonesStatus As TimeZoneStatusList
    ''' <summary>
    ''' Server-package rows queued by Save(transaction). They are accepted or rejected together with
    ''' the ECU and then cleared, so each save starts with a fresh queue.
    ''' </summary>
    Private _CommsECURows As New List(Of DataRow)
    ''' <summary>
    ''' Set by property and child changes made outside a refresh, by Delete, ChangeBank and the
    ''' creating constructor. Cleared by AcceptChanges and RejectChanges. The refresh methods save
    ''' and restore it so that reloading data does not count as a user edit.
    ''' </summary>
    Friend _wasModified As Boolean
    ''' <summary>
    ''' Built once by Delete and written in place of a history-based record when the ECU is saved.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built from the property history on each Save(transaction). A leftover one from an earlier
    ''' attempt is rejected before a new one is made.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Reader IDs gathered by RefreshChildren when changes are kept on an ECU that was deleted in
    ''' the database. They are collected only while the list is empty.
    ''' </summary>
    Private _changedGuids As List(Of Guid)
    ''' <summary>
    ''' Highest reader and mask row versions in the database, read just before the child lists
    ''' refresh. Both stay -1 until the first RefreshChildren.
    ''' </summary>
    Private ReaderMaxRowVersion As Long = -1
    Private MaskMaxRowVersion As Long = -1
    ''' <summary>
    ''' Reused by the two setters so that Validator.ValidateProperty checks the attributes on the
    ''' named property of this instance.
    ''' </summary>
    Private FloorSelectionTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FloorSelectionTime"}
    Private TelephoneSelectionTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TelephoneSelectionTime"}
#End Region

#Region " Properties "
    Protected Shared ReadOnly BankChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Bank")
    <DataMember(Name:="Bank")>
    Public Property Bank As Bank
        Get
            ' The bank is matched by comparing each bank ID with Bank_ID through Object.Equals. If
            ' no bank matches, _bank stays Nothing and the lookup runs again on the next read.
            ' Parent must be a Site or CType throws.
            If (_bank Is Nothing) AndAlso (CType(Parent, Site).Banks IsNot Nothing) Then _bank = CType(Parent, Site).Banks.FirstOrDefault(Function(x) Object.Equals(x.ID, _rowECU("Bank_ID")))
            Return _bank
        End Get
        Private Set(ByVal value As Bank)
        End Set
    End Property

    Protected Shared ReadOnly FloorSelectionTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FloorSelectionTime")
    <Required(ErrorMessageResourceName:="RequiredFloorSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(5, 60, ErrorMessageResourceName:="RequiredFloorSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property FloorSelectionTime As Integer
        Get
            ' The stored value is converted to Integer by late binding, so a DBNull in the column
            ' fails here.
            Return _rowECU("FloorSelectionTime")
        End Get
        Set(ByVal value As Integer)
            ' The Range attribute accepts 5 through 60: 4 or 61 throw a ValidationException, while
            ' 5 and 60 pass. The check comes before the history entry and the row write, so a
            ' rejected value leaves both untouched.
            Validator.ValidateProperty(value, FloorSelectionTimeValidationContext)
            ' The old value is read through the getter before the row is overwritten.
            ' Save(transaction) later uses these history entries to build the system transaction
            ' record.
            _propertyHistory.Add("FloorSelectionTime", FloorSelectionTime, Me)
            _rowECU("FloorSelectionTime") = value
            OnPropertyChanged(FloorSelectionTimeEventArgs)
        End Set
    End Property

    Protected Shared ReadOnly TelephoneSelectionTimeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TelephoneSelectionTime")
    <Required(ErrorMessageResourceName:="RequiredTelephoneSelectionTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TelephoneSelectionTime As Enums.PhoneSelectionValues
        Get
            Return _rowECU("TelephoneSelectionTime")
        End Get
        Set(ByVal value As Enums.PhoneSelectionValues)
            ' As with FloorSelectionTime, validation runs before anything is recorded, so a value
            ' that fails changes neither the history nor the row.
            Validator.ValidateProperty(value, TelephoneSelectionTimeValidationContext)
            _propertyHistory.Add("TelephoneSelectionTime", TelephoneSelectionTime, Me)
            _rowECU("TelephoneSelectionTime") = value
            OnPropertyChanged(TelephoneSelectionTimeEventArgs)
        End Set
    End Property

    Public ReadOnly Property TimeZonesStatus As TimeZoneStatusList
        Get
            If (_timeZonesStatus Is Nothing) Then _timeZonesStatus = New TimeZoneStatusList(Me)
            Return _timeZonesStatus
        End Get
    End Property

    Public ReadOnly Property Readers As ReaderList
        Get
            ' The list is created only while the base row is not Deleted. A deleted ECU whose
            ' readers were never loaded therefore returns Nothing here.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me._readers Is Nothing Then
                _readers = New ReaderList(Me)
                ' A change to any reader marks this ECU modified and re-raises ItemChanged through
                ' ItemWasChanged.
                AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
            End If
            Return Me._readers
        End Get
    End Property

    ''' <summary>
    ''' Gets the validation error text of the passed property
    ''' </summary>
    ''' <value>property to get error of</value>
    ''' <returns>error or an empty string if no error</returns>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            ' Error text for data binding. The two time properties are checked against their
            ' attributes, Bank always reports no error, SubType has its own rule, and every other
            ' name goes to Panel.
            Dim errorText As String = String.Empty
            Select Case propertyName
                Case "FloorSelectionTime", "TelephoneSelectionTime"
                    Try
                        Dim results As New List(Of ValidationResult)
                        Dim context As New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName
                        ' The current value is fetched through TypeDescriptor by name and
                        ' validated without throwing. Each failure adds one line of text. An
                        ' ArgumentException raised here is swallowed and leaves the text empty.
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, results)
                        If results.Count > 0 Then
                            Dim builder As New System.Text.StringBuilder
                            For Each result As ValidationResult In results
                                builder.AppendLine(result.ErrorMessage)
                            Next
                            errorText = builder.ToString()
                        End If
                    Catch ex As ArgumentException
                    End Try
                ' Matches with no body, so Bank never reaches the base class and its error text
                ' stays empty.
                Case "Bank"
                Case "SubType"
                    ' Only a CA150EVKX with subtype NotUsed gets an error, which is the same rule
                    ' the SubType setter enforces.
                    If PanelType = Enums.PanelType.CA150EVKX Then
                        If SubType = Enums.ECUSubType.NotUsed Then
                            errorText = GetResource("ProvideSubType")
                        End If
                    End If
                Case Else
                    errorText = MyBase.Item(propertyName)
            End Select

            Return errorText
        End Get
    End Property
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Reports only this ECU's flag. Reader and mask changes affect it because their
            ' handlers set _wasModified.
            Return _wasModified
        End Get
    End Property

    Protected Shared ReadOnly SubTypeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SubType")

    'TKE Properties
    Protected Shared ReadOnly KioskEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Kiosk")
    Public Property Kiosk As Nullable(Of Integer)
        Get
            ' When the column is DBNull the getter reaches End Get without a Return, so it yields
            ' Nothing.
            If Not IsDBNull(_rowECU("Kiosk")) Then
                Return _rowECU("Kiosk")
            End If
        End Get
        Set(ByVal value As Nullable(Of Integer))
            ' Kiosk may only be set on CA150EVKX or CA150EVTX, and only to 1 through 255. For
            ' example, 0, 256 or Nothing throw, while 1 and 255 are stored.
            If PanelType = Enums.PanelType.CA150EVKX OrElse PanelType = Enums.PanelType.CA150EVTX Then
                If (value Is Nothing) OrElse (value > 255) OrElse (value <= 0) Then Throw New DataAnnotations.ValidationException(GetDataValidationResource("RequiredPedestal"))
                _propertyHistory.Add("Kiosk", Kiosk, Me)
                If value Is Nothing Then
                    _rowECU("Kiosk") = DBNull.Value
                Else
                    _rowECU("Kiosk") = value
                End If
                OnPropertyChanged(KioskEventArgs)
            Else
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("MustBeVirtualElevator"))
            End If
        End Set
    End Property
    Protected Shared ReadOnly FloorEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Floor")
    Public Property Floor As Floor
        Get
            If Not IsDBNull(_rowECU("Floor_Number")) Then
                ' Finds the floor of the current bank whose Number equals Floor_Number. It returns
                ' Nothing if that bank has no such floor, and it needs Bank to resolve.
                Return Me.Bank.Floors.FirstOrDefault(Function(f) f.Number = _rowECU("Floor_Number"))
            End If
            Return Nothing
        End Get
        Set(ByVal value As Floor)
            ' A floor may be set only for a DOP subtype, a CA150EVTX or a Jalvaro unit, and
            ' it cannot be cleared.
            If SubType = Enums.ECUSubType.DOP OrElse PanelType = Enums.PanelType.CA150EVTX OrElse PanelType = Enums.PanelType.Jalvaro Then
                If value Is Nothing Then
                    Throw New DataAnnotations.ValidationException(GetDataValidationResource("RequiredFloor"))
                End If
                ' The previous Floor object, not just its number, goes into the history.
                _propertyHistory.Add("Floor", Floor, Me)
                If value Is Nothing Then
                    _rowECU("Floor_Number") = DBNull.Value
                Else
                    _rowECU("Floor_Number") = value.Number
                End If
                OnPropertyChanged(FloorEventArgs)
            Else
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("MustBeKoneDopOrThyssenkrupp"))
            End If
        End Set
    End Property

    Protected Shared ReadOnly SidesEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Sides")
    Public Property Sides As Nullable(Of Enums.TKESides)
        Get
            If Not IsDBNull(_rowECU("Sides")) Then
                ' Sides is stored as a byte and converted back to the enum. A DBNull column reads
                ' as Front, so this getter never returns Nothing.
                Return CByte(_rowECU("Sides"))
            Else
                Return Enums.TKESides.Front
            End If
        End Get
        Set(ByVal value As Nullable(Of Enums.TKESides))
            If PanelType = Enums.PanelType.CA150EVTX Then
                _propertyHistory.Add("Sides", Sides, Me)
                If value Is Nothing Then
                    _rowECU("Sides") = DBNull.Value
                Else
                    _rowECU("Sides") = value
                End If
                OnPropertyChanged(SidesEventArgs)
            Else
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("MustBeThyssenkrupp"))
            End If
        End Set
    End Property

    Protected Shared ReadOnly GroupNumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("GroupNumber")
    Public Property GroupNumber As Nullable(Of Integer)
        Get
            If Not IsDBNull(_rowECU("GroupNumber")) Then
                ' A DBNull group number reads as 0, although the setter accepts only 1 through
                ' 255.
                Return _rowECU("GroupNumber")
            Else : Return 0
            End If
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If PanelType = Enums.PanelType.CA150EVTX Then
                ' GroupNumber may only be set on a CA150EVTX and must be 1 through 255, the same
                ' range as Kiosk.
                If (value Is Nothing) OrElse (value > 255) OrElse (value <= 0) Then Throw New DataAnnotations.ValidationException(GetDataValidationResource("TKERequiredGroupNumber"))
                _propertyHistory.Add("GroupNumber", GroupNumber, Me)
                If value Is Nothing Then
                    _rowECU("GroupNumber") = DBNull.Value
                Else
                    _rowECU("GroupNumber") = value
                End If
                OnPropertyChanged(GroupNumberEventArgs)
            Else
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("MustBeThyssenkrupp"))
            End If
        End Set
    End Property

    Public Property SubType As Enums.ECUSubType
        Get
            Return _rowECU("SubType")
        End Get
        Set(ByVal value As Enums.ECUSubType)
            ' NotUsed is rejected only for CA150EVKX; every other panel type accepts any subtype.
            ' This setter writes no property history entry, unlike the other setters.
            If PanelType = Enums.PanelType.CA150EVKX AndAlso value = Enums.ECUSubType.NotUsed Then
                Throw New ArgumentException(GetResource("ProvideSubType"))
            End If
            _rowECU("SubType") = value
            OnPropertyChanged(SubTypeEventArgs)
        End Set
    End Property

    Public ReadOnly Property Masks As KONEMaskList
        Get
            ' Created only while the base row is not Deleted. The handlers keep HasMask bindings
            ' current, mark the ECU modified on mask edits, and listen for mask deletions.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me._masks Is Nothing Then
                _masks = New KONEMaskList(Me)
                AddHandler _masks.CollectionChanged, AddressOf MaskCollectionHasChanged
                AddHandler _masks.ChildPropertyChanged, AddressOf ItemWasChanged
                ' DAL.KONEMask.ModifiedMaskDeleted is a shared event that every ECU with loaded
                ' masks receives. ModMaskDeleted filters it by panel ID.
                AddHandler DAL.KONEMask.ModifiedMaskDeleted, AddressOf ModMaskDeleted
            End If
            Return Me._masks
        End Get
    End Property

    Protected Shared ReadOnly HasMaskEventArgs As New System.ComponentModel.PropertyChangedEventArgs("HasMask")
    Public ReadOnly Property HasMask As Boolean
        Get
            ' Reading Masks here can create the mask list as a side effect.
            Return Masks IsNot Nothing AndAlso Masks.Count > 0
        End Get
    End Property
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Constructor for loading ECU from database
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="parent"></param>
    Protected Friend Sub New(ByVal row As DataRow, parent As Site)
        ' Loading constructor: the base class loads the panel row, then the matching ECU row is
        ' fetched for this ECU.
        MyBase.New(row, parent)

        _rowECU = DAL.ECU.GetECURow(Me)

        ' Handlers are attached only after loading, so filling the rows does not set _wasModified
        ' or raise ItemChanged.
        AddHandler Me.PropertyChanged, AddressOf PropertyHasChanged
        ' Communication changes go to the same handler, which raises ItemChanged with the
        ' communication object's parent.
        AddHandler Me.Communication.PropertyChanged, AddressOf PropertyHasChanged
    End Sub
#End Region

    ''' <summary>
    ''' constructor for creating new ECU
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, bank As Bank, type As Enums.PanelType)
        ' Creating constructor. CanAssignToBank throws a ValidationException if the panel type
        ' clashes with the bank's existing ECUs, so no ECU row is made in that case.
        MyBase.New(parent, type)
        CanAssignToBank(bank)
        ' A new row keyed by the panel's ID. It stays Detached until Save(transaction) calls
        ' DAL.ECU.Add.
        _rowECU = DAL.ECU.Create(ID)
        _bank = bank
        _rowECU("Bank_ID") = bank.ID
        _timeZonesStatus = TimeZoneStatusList.Create(Me)

        ' The name numbers the new ECU after the panels already on the site. For example, a site
        ' with 3 panels gives the ECU resource text followed by "# 4".
        Name = $"{GetResource("ECU")} # {parent.Panels.Count + 1}"

        ' Defaults that pass validation: 5 is the lowest floor selection time the Range attribute
        ' allows.
        _rowECU("FloorSelectionTime") = 5
        _rowECU("TelephoneSelectionTime") = Enums.PhoneSelectionValues.FiveSeconds
        If PanelType <> Enums.PanelType.Jalvaro Then
            ' An EC1000 gets one reader, other types get two, and Jalvaro gets none at
            ' creation.
            _readers = ReaderList.Create(Me, If(PanelType = Enums.PanelType.EC1000, 1, 2))
            AddHandler _readers.ItemChanged, AddressOf ItemWasChanged
        End If

        ' NotUsed is the default, but a CA150EVKX is switched to DOP below so that it passes the
        ' SubType check in Validate.
        _rowECU("SubType") = Enums.ECUSubType.NotUsed

        'Automatically assign values to default KONE DOP panel configurations - we can override any of these values later
        If type = Enums.PanelType.CA150EVKX Then
            ' Floor 1 and kiosk 1 are written straight to the row, bypassing the setters' checks,
            ' because the ECU is still being built.
            _rowECU("SubType") = Enums.ECUSubType.DOP
            _rowECU("Kiosk") = 1
            _rowECU("Floor_Number") = 1
        ElseIf type = Enums.PanelType.CA150EVTX Then
            ' CA150EVTX defaults are kiosk 1, floor 1, group 1 and Front sides, which are values
            ' inside the setters' ranges.
            _rowECU("Kiosk") = 1
            _rowECU("Floor_Number") = 1
            _rowECU("GroupNumber") = 1
            _rowECU("Sides") = Enums.TKESides.Front
        End If

        ' A new ECU starts modified so that Save writes it. Handlers are attached last, so setting
        ' the defaults raises no ItemChanged.
        _wasModified = True
        AddHandler Me.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler Me.Communication.PropertyChanged, AddressOf PropertyHasChanged
    End Sub

    ''' <summary>
    ''' Save changes.
    ''' </summary>
    Public Overloads Sub Save()
        ' Does nothing for an unmodified ECU. Otherwise it validates, then writes inside one
        ' transaction and accepts the changes only after a commit.
        If Me._wasModified Then
            Dim commit As Boolean = False
            ' Captured before saving, because the save and the refresh after it can change this
            ' state. It decides whether elevator group access levels are refreshed.
            Dim deleted As Boolean = RowWasDeletedInDatabase
            If _validationErrors IsNot Nothing Then
                _validationErrors.Clear()
            Else
                _validationErrors = New List(Of ValvivioValidationError)
            End If
            If Not Me.Validate(_validationErrors) Then
                Throw New ValvivioValidationException(Me._validationErrors)
            Else
                ' Worked out before the save, since after AcceptChanges the ECU no longer counts
                ' as new.
                Dim isNew As Boolean = Me.IsNew And (Not Me.RowWasDeletedInDatabase)
                ' When the database is marked unreachable, Save returns without error and without
                ' saving, and the pending changes remain.
                If DAL.DbExtensions.DatabaseState.CanConnect Then
                    Using dbConnection As DbConnection = DAL.Common.GetNewConnection()
                        Try
                            dbConnection.Open()
                            Using _transaction As DbTransaction = dbConnection.BeginTransaction
                                Try
                                    ' The base row, the ECU row, children, packages, licences and
                                    ' the history record are all written in this one transaction.
                                    ' Any failure rolls all of them back.
                                    Me.Save(_transaction)

                                    _transaction.Commit()
                                    commit = True
                                Catch concurrencyEx As DBConcurrencyException
                                    _transaction.Rollback()
                                    Throw New ValvivioConcurrencyException()
                                Catch noLicenseEx As NoLicensesAvailableException
                                    _transaction.Rollback()
                                    Throw noLicenseEx
                                Catch ex As SqlClient.SqlException
                                    _transaction.Rollback()
                                    ' These three SQL Server error numbers are reported to the
                                    ' caller as a concurrency conflict. Other SQL errors are
                                    ' logged and wrapped in a generic save error.
                                    If (ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547) Then
                                        Throw New ValvivioConcurrencyException
                                    Else
                                        LogError(ex.ToString())
                                        Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                                    End If
                                Catch alreadyDeletedEx As ItemAlreadyDeleted
                                    _transaction.Rollback()
                                    Throw alreadyDeletedEx
                                Catch ex As Exception
                                    LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                                    _transaction.Rollback()
                                    Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                                End Try
                            End Using
                        Catch ex As SqlClient.SqlException
                            ' This outer catch handles failures outside the transaction's own
                            ' catches, such as opening the connection. It marks the database
                            ' unreachable and returns quietly, so later Save calls skip the write
                            ' while CanConnect stays False.
                            LogError(ex.ToString())
                            DAL.DbExtensions.DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                    End Using

                    ' AcceptChanges runs only after a commit. If the transaction failed, the
                    ' in-memory rows keep their pending state so the save can be retried or
                    ' rejected.
                    If commit Then
                        Me.AcceptChanges()
                        ' Adding an ECU, or saving one that was deleted in the database, changes
                        ' the site's elevator group access levels, so they are rebuilt before this
                        ' ECU is reloaded.
                        If isNew Or deleted Then CType(Parent, Site).RefreshElevatorGroupAccessLevels(True)
                        Me.Refresh()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the ECU within the caller's transaction and does nothing when unmodified. The order
    ''' is: validate (skipped for a deleted ECU), choose the transaction type, queue and save
    ''' command packages, then save the base panel, the ECU row, the children, the licences and the
    ''' history record.
    ''' </summary>
    Friend Overloads Sub Save(transaction As DbTransaction)
        If Me.WasModified Then
            If Me._validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
            If Me._row.RowState <> DataRowState.Deleted Then
                If Not Me.Validate(Me._validationErrors) Then
                    Throw New ValvivioValidationException(Me._validationErrors)
                End If
            End If

            Dim systemTransactionType As Enums.SystemTransactionType = Nothing
            ' The type comes from the base row's state. A Detached row gives Created, a Deleted
            ' row gives Deleted, and any other state gives Updated.
            If Me._row.RowState = DataRowState.Detached Then
                systemTransactionType = Enums.SystemTransactionType.Created
            ElseIf Me._row.RowState = DataRowState.Deleted Then
                systemTransactionType = Enums.SystemTransactionType.Deleted
            Else
                systemTransactionType = Enums.SystemTransactionType.Updated
            End If

            ' Read before DAL.ECU.Add runs below, because that call takes the row out of the
            ' Detached state.
            Dim newECU As Boolean = Me._rowECU.RowState = DataRowState.Detached

            ' Disabled panels get no command packages. A new ECU gets its time-zone and floor
            ' assignment packages, and any changed or new non-Jalvaro ECU gets a floor hold
            ' timer package.
            If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then
                If newECU Then
                    ' For a new ECU, this assignment replaces any rows already queued with the
                    ' time-zone and floor assignment packages.
                    _CommsECURows = Comms.CreateAssignTZFloorPackageRowsOnNewECU(Me)
                End If
                ' Only the ECU row's own state is checked, so an edit to the base panel row alone
                ' does not queue a floor hold timer package.
                If (Me._rowECU.RowState = DataRowState.Modified Or newECU) AndAlso Me.PanelType <> Enums.PanelType.Jalvaro Then
                    Me._CommsECURows.Add(Comms.CreateSetFloorHoldTimerPackageRow(Me))
                End If
            End If

            For Each row As DataRow In _CommsECURows
                DAL.ServerPackage.Add(row)
                DAL.ServerPackage.Save(row, transaction)
            Next

            ' Saves the base panel row and passes whether the ECU row has pending changes.
            Me.Save((Me._rowECU.RowState <> DataRowState.Unchanged), transaction)
            ' A Detached row is first added through DAL.ECU.Add, then written by DAL.ECU.Save.
            If newECU Then DAL.ECU.Add(Me._rowECU)
            DAL.ECU.Save(Me._rowECU, transaction)

            ' Readers are saved even for a deleted ECU, while masks and time-zone statuses are
            ' saved only while the base row is not Deleted.
            If Me._readers IsNot Nothing Then Me._readers.Save(transaction)
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me._masks IsNot Nothing Then Me._masks.Save(transaction)
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me._timeZonesStatus IsNot Nothing Then Me._timeZonesStatus.Save(transaction)

            ManageLicenses(transaction)

            ' A record built by an earlier attempt in a rolled-back transaction is discarded here,
            ' so repeated attempts do not keep stale entries.
            If Me._savedSystemTransaction IsNot Nothing Then Me._savedSystemTransaction.RejectChanges()

            ' A deletion record takes priority. Otherwise a record is written only when history
            ' exists, so an update with no history entries writes no system transaction.
            If Me._deletedSystemTransaction Is Nothing AndAlso Me._propertyHistory.Count > 0 Then
                Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransactionType, New List(Of Object) From {Me}, Me._propertyHistory, CType(Me.Parent, Site))
                Me._savedSystemTransaction.Save(transaction)
            ElseIf Me._deletedSystemTransaction IsNot Nothing Then
                Me._deletedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Marks the ECU, its ECU row, its children and finally the base panel as deleted in
        ' memory. Nothing reaches the database until Save runs. The deletion record is created
        ' only on the first call.
        Me._wasModified = True
        If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, CType(Me.Parent, Site))

        DAL.ECU.Delete(Me._rowECU)
        If Me._readers IsNot Nothing Then Me._readers.DeleteAllItems()
        If Me._masks IsNot Nothing Then Me._masks.DeleteAllItems()
        If Me._timeZonesStatus IsNot Nothing Then Me._timeZonesStatus.DeleteAllItems()
        MyBase.Delete()
    End Sub

    Friend Overrides Sub AcceptChanges()
        ' Called only after a commit. It accepts every row saved in Save(transaction), then clears
        ' the package queue, the modified flag, the history and both system transaction records.
        MyBase.AcceptChanges()
        DAL.ECU.AcceptChanges(Me._rowECU)
        If Me._readers IsNot Nothing Then Me._readers.AcceptChanges()
        If Me._masks IsNot Nothing Then Me._masks.AcceptChanges()
        If Me._timeZonesStatus IsNot Nothing Then Me._timeZonesStatus.AcceptChanges()
        For Each row As DataRow In Me._CommsECURows
            DAL.ServerPackage.AcceptChanges(row)
        Next
        Me._CommsECURows.Clear()
        Me._wasModified = False
        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.AcceptChanges()
            Me._savedSystemTransaction = Nothing
        End If
        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.AcceptChanges()
            Me._deletedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' The row version read before reloading lets CheckForChanges decide whether to raise
        ' change events for the reloaded values.
        Dim previousRowVersion As Long = Me.OriginalRowVersion

        Me.RefreshPanel(keepChanges, Me._wasModified)
        DAL.ECU.RefreshPanel(Me.ID)
        Me.RefreshChildren(keepChanges)
        Me.CheckForChanges(previousRowVersion)

        ' When the version read before the refresh was below zero, the ECU is left unmodified
        ' after reloading.
        If previousRowVersion < 0 Then Me._wasModified = False
    End Sub

    Public Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        Dim originalWasModified As Boolean = _wasModified
        ' When changes are kept and the ECU was deleted in the database, all current reader IDs
        ' are collected once and handed to the reader refresh.
        If keepChanges And Me.RowWasDeletedInDatabase Then
            If _changedGuids Is Nothing Then _changedGuids = New List(Of Guid)
            If (Me._readers IsNot Nothing) And (_changedGuids.Count = 0) Then
                For Each reader In _readers
                    _changedGuids.Add(reader.ID)
                Next
            End If
        End If

        If Me._readers IsNot Nothing Then
            ' The highest row version is read before the list refreshes, then used by
            ' CheckForChangesInChildren.
            ReaderMaxRowVersion = DAL.Reader.GetMaxRowVersion(ID)
            Me._readers.Refresh(keepChanges, _changedGuids)
        End If
        If Me._masks IsNot Nothing Then
            MaskMaxRowVersion = DAL.KONEMask.GetMaxRowVersion(Me.ID)
            Me._masks.Refresh(keepChanges)
        End If
        CheckForChangesInChildren()
        ' The child refreshes can raise change events that set _wasModified, so the flag from
        ' before the refresh is restored.
        Me._wasModified = originalWasModified
    End Sub

    'Want to check for changes after .Refresh on the child objects. This is because if the
    '_wasModified flag is set true on child rows, Panel.CheckForChanges is smart enough
    'not to reset the _wasModified flag to False
    Protected Friend Sub CheckForChangesInChildren()
        ' Only readers are checked here; masks are refreshed but get no check.
        If Me._readers IsNot Nothing Then Me._readers.CheckForChanges(ReaderMaxRowVersion)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' An unmodified ECU that was deleted in the database is removed from the site's panel
        ' list. An ECU with unsaved changes stays and is checked like any other.
        If (Not Me.WasModified) And Me.RowWasDeletedInDatabase Then
            Dim index = CType(Parent, Site).Panels.IndexOf(Me)
            If index >= 0 Then
                CType(Parent, Site).Panels.RemoveAt(index)
            End If
        Else
            Dim originalWasModified As Boolean = Me._wasModified
            Me.CheckForChanges()
            ' Bindings are notified only when the reloaded row is newer than the given version.
            ' The flag is restored because CheckForChanges may change it.
            If Me.OriginalRowVersion > maxRowVersion Then
                Me.RaisePropertyChangedEvents()
            End If
            Me._wasModified = originalWasModified
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()

        ' A Detached ECU row means the ECU was never saved, so it is removed through PanelRejected
        ' rather than reverted.
        If Me._rowECU.RowState = DataRowState.Detached Then
            Me.PanelRejected() 'If user clicks cancel then remove the new ECU from the list
        Else
            Me._rowECU.RejectChanges()
            ' Change events are raised only when the base row is still attached, so bound views
            ' re-read the restored values.
            If Me._row.RowState <> DataRowState.Detached Then Me.RaisePropertyChangedEvents()
        End If
        For Each row As DataRow In Me._CommsECURows
            DAL.ServerPackage.RejectChanges(row)
        Next
        If Me._readers IsNot Nothing Then Me._readers.RejectChanges()
        If Me._masks IsNot Nothing Then Me._masks.RejectChanges()
        If Me._timeZonesStatus IsNot Nothing Then Me._timeZonesStatus.RejectChanges()
        Me._CommsECURows.Clear()
        Me._wasModified = False
        Me._propertyHistory.Clear()

        If Me._savedSystemTransaction IsNot Nothing Then
            Me._savedSystemTransaction.RejectChanges()
            Me._savedSystemTransaction = Nothing
        End If
        If Me._deletedSystemTransaction IsNot Nothing Then
            Me._deletedSystemTransaction.RejectChanges()
            Me._deletedSystemTransaction = Nothing
        End If
    End Sub

    Protected Friend Sub ChangeBank(ByVal newBank As Bank)
        ' CanAssignToBank throws instead of returning False, so an invalid bank stops the change
        ' before any field is touched.
        If CanAssignToBank(newBank) Then
            _propertyHistory.Add("Bank", Bank, Me)
            _rowECU("Bank_ID") = newBank.ID
            _bank = newBank
            _wasModified = True

            ' On a CA150EVKX the masks are made to match the new bank's floors. For example, with
            ' floors 1 to 8 and masks for floors 1 to 10, masks 9 and 10 are removed, and any
            ' floor without a mask gets a Disconnected one. Both loops run over a ToList copy so
            ' the mask list can change while they iterate.
            If PanelType = Enums.PanelType.CA150EVKX Then
                'remove masks if bank has too few floors
                For Each m As KONEMask In (From mask As KONEMask In Me.Masks Where Me.Bank.Floors.FirstOrDefault(Function(f) f.Number = mask.FloorNumber) Is Nothing).ToList
                    Me.Masks.Remove(m)
                Next
                For Each f As Floor In (From bankFloor As Floor In Me.Bank.Floors Where Me.Masks.FirstOrDefault(Function(m) m.FloorNumber = bankFloor.Number) Is Nothing).ToList
                    Me.Masks.Add(New KONEMask(Me, f.Number, Enums.State.Disconnected))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Call each panel communication routine to add the required packages to send to the 
    ''' panel's package table.
    ''' PanelUpload - this will make a request so that all the information stored on our database 
    ''' is sent to the panel.  This action will overwrite any changes made at the panel. 
    ''' </summary>
    Public Overrides Sub PanelUpload(type As Enums.UploadType)
        ' Only Master or Administrator may upload; anyone else gets a SecurityException. A Jalvaro
        ' panel throws an ArgumentException, and an unreachable database means nothing is queued
        ' and no attempt is recorded.
        Const minimumPrincipal As String = "Master"

        'obtain current principal
        If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole(minimumPrincipal) OrElse _
            DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            If PanelType = Enums.PanelType.Jalvaro Then Throw New ArgumentException("Cannot be done with Jalvaro panel")
            If DAL.DbExtensions.DatabaseState.CanConnect Then
                ' FullUpload queues all three groups. HardwareSettingsUpload, SchedulesUpload and
                ' AllCredentialsUpload each queue only their own group. Mask packages are added
                ' only for CA150EVKX.
                If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.HardwareSettingsUpload Then
                    Comms.CreateResetAntiPassbackTimePackage(Me)
                    Comms.CreateSyncClock(Me)
                    Comms.CreateFirmwareVersionPackage(Me)
                    Comms.CreateNewPanelPasswordPackage(Me)
                    Comms.CreateCallbackTimePackage(Me)
                    Comms.CreateAssignTZFloorPackage(Me)
                    Comms.CreateSetFloorHoldTimerPackage(Me)
                    Comms.CreateGroupAccessLevelPanelPackage(Me)
                    Comms.CreateAssignTZToReadersPackage(Me)
                    Comms.CreateRNIPChangePackage(Me)
                    If PanelType = Enums.PanelType.CA150EVKX Then
                        Comms.CreateDisconnectedMaskPackage(Me)
                    End If
                End If
                If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.SchedulesUpload Then
                    Comms.CreateTimeZonePanelPackage(Me)
                    Comms.CreateHolidayPackage(Me)
                    If PanelType = Enums.PanelType.CA150EVKX Then
                        Comms.CreateConnectedMaskPackage(Me)
                    End If
                End If
                If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.AllCredentialsUpload Then
                    Comms.CreatePeopleAllPanelPackage(Me)
                End If
                ' The attempt is logged with the upload type's resource text as its description.
                Dim systemTransaction As New SystemTransaction(Enums.SystemTransactionType.Attempt, GetEnumResource(type), New List(Of Object) From {Me}, CType(Me.Parent, Site))
                systemTransaction.Save()
            End If
        Else
            Throw New SecurityException
        End If
    End Sub

    ''' <summary>
    ''' Needs the View-FloorStatus role. A CA150EVKX returns Guid.Empty. A disabled panel also ends
    ''' up with Guid.Empty, because the function reaches its end without a Return.
    ''' </summary>
    Public Function GetFloorsStatus() As Guid
        If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-FloorStatus") Then
            If PanelType = Enums.PanelType.Jalvaro Then Throw New ArgumentException("You cannot retrieve floor status from a Jalvaro panel")
            If PanelType = Enums.PanelType.CA150EVKX Then
                Return Guid.Empty
            Else
                If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then Return Comms.CreateFloorStatusPackage(Me)
            End If
        Else
            Throw New SecurityException
        End If
    End Function

    ''' <summary>
    ''' Secures or Unsecures (based on parameter) all floors on the panel
    ''' </summary>
    ''' <returns>package guid or Guid.Empty if no package was created</returns>
    ''' <remarks></remarks>
    Public Function SecureAll(Secure As Boolean) As Guid
        ' Jalvaro panels throw even before the principal is checked.
        If PanelType = Enums.PanelType.Jalvaro Then Throw New ArgumentException("You cannot secure floors on a Jalvaro panel")
        Dim result As Guid = Guid.Empty
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        ' When the principal is not a ValvivioPrincipal, or the panel is a CA150EVKX, the
        ' method returns Guid.Empty without any role check.
        If principal Is Nothing OrElse PanelType = Enums.PanelType.CA150EVKX Then
            Return result
        End If

        If principal.IsInRole("View-FloorStatus") Then
            If Secure Then
                If Not principal.IsInRole("CanArm") Then Throw New SecurityException(GetResource("CanArm"))
            Else
                If Not principal.IsInRole("CanDisarm") Then Throw New SecurityException(GetResource("CanDisarm"))
            End If
            ' A disabled panel still passes the role checks but gets no package, so Guid.Empty is
            ' returned.
            If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) Then result = Comms.CreateSecureAllFloorsPackage(Me, Secure)
            Return result
        Else
            Throw New SecurityException
        End If
    End Function

    ''' <summary>
    ''' Unlike PanelUpload, this method checks neither roles nor the database state before queuing
    ''' the package and recording the attempt.
    ''' </summary>
    Public Overrides Function SyncClock() As Guid
        If PanelType = Enums.PanelType.Jalvaro Then Throw New ArgumentException("You cannot sync clock on a Jalvaro panel")
        Dim packageID = Comms.CreateSyncClock(Me)
        Dim systemTransaction As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Sync Clock", New List(Of Object) From {Me}, CType(Me.Parent, Site))
        systemTransaction.Save()
        Return packageID
    End Function

    Public Sub RefreshTimeZoneStatusList()
        ' Refreshes only a list that has already been loaded; it never creates one.
        If Me._timeZonesStatus IsNot Nothing Then Me._timeZonesStatus.RefreshStatus()
    End Sub

    ''' <summary>
    ''' Checks only a modified ECU: the base panel rules, plus the SubType rule read through the
    ''' Item indexer. It returns True when no errors were added, which is always the case for an
    ''' unmodified ECU.
    ''' </summary>
    Public Overloads Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If
        If Me.WasModified Then
            MyBase.Validate(validationErrors)
            Dim Err As String = Item("SubType")
            If Not String.IsNullOrEmpty(Err) Then
                validationErrors.Add(New ValvivioValidationError(Me, New String() {"SubType"}, Err))
            End If
        End If
        Return (validationErrors.Count = 0)
    End Function

    Public Sub CreateDisconnectedMask()
        If Me.PanelType = Enums.PanelType.CA150EVKX AndAlso Me.Masks IsNot Nothing Then
            ' Adds one Disconnected mask for each number from 1 to the floor count, not for the
            ' floors' own Number values. For example, a bank with 12 floors gives masks 1 to 12.
            For floorNumber As Integer = 1 To Me.Bank.Floors.Count
                Me.Masks.Add(New KONEMask(Me, floorNumber, Enums.State.Disconnected))
            Next
        End If
    End Sub

    Public Sub DeleteDisconnectedMask()
        If Me.PanelType = Enums.PanelType.CA150EVKX AndAlso Me.Masks IsNot Nothing Then
            ' Removes every mask in the list, working from a ToList copy so the collection can
            ' change while the loop runs.
            For Each m As KONEMask In Me.Masks.ToList
                Me.Masks.Remove(m)
            Next
        End If
    End Sub

    Public Sub RaiseItemChangedEvent()
        RaiseEvent ItemChanged(Me)
    End Sub

    ''' <summary>
    ''' Returns True or throws; it never returns False. A CA150EVKX cannot join a bank that already
    ''' has another ECU type, and any other type cannot join a bank that already has a CA150EVKX.
    ''' Both the loaded ECUs and the database are checked.
    ''' </summary>
    Public Function CanAssignToBank(ByVal b As Bank)
        If Me.PanelType = Enums.PanelType.CA150EVKX Then
            If b.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.CA150EVKX) IsNot Nothing OrElse Valvivio.DAL.Bank.BankHasValvivioPanel(b) Then
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("ValvivioPanelOnlyBank"))
            End If
        Else
            If b.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.CA150EVKX) IsNot Nothing OrElse Valvivio.DAL.Bank.BankHasKonePanel(b) Then
                Throw New DataAnnotations.ValidationException(GetDataValidationResource("KONEPanelOnlyBank"))
            End If
        End If
        Return True
    End Function

#Region "Events"
    Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Names that contain any listed fragment are treated as status or telemetry and ignored.
        ' Because Contains is used, names such as "PanelStatus" are ignored too, while
        ' LastRefreshed must match exactly.
        If Not e.PropertyName.Contains("Status") _
        And Not e.PropertyName.Contains("ActiveCardCount") _
        And Not e.PropertyName.Contains("InactiveCardCount") _
        And Not e.PropertyName.Contains("LastPolled") _
        And Not e.PropertyName.Contains("CommsErrorCount") _
        And Not e.PropertyName.Contains("FirmwareVersion") _
        And Not e.PropertyName.Contains("J18") _
        And Not e.PropertyName.Contains("J16") _
        And Not e.PropertyName.Contains("J3") _
        And Not e.PropertyName.Contains("PanelTime") _
        And Not e.PropertyName.Contains("JumpersLastUpdated") _
        And Not e.PropertyName.Contains("PCBBoardID") _
        And Not e.PropertyName.Contains("PCBBoardRevision") _
        And Not e.PropertyName.Contains("FPGACodeRevision") _
        And Not e.PropertyName = "LastRefreshed" _
        And Not e.PropertyName.Contains("MasterName") _
        And Not e.PropertyName.Contains("DIPSwitch") _
        And Not e.PropertyName.Contains("ModelType") _
        And Not e.PropertyName.Contains("SignalStrength") _
        And Not e.PropertyName.Contains("SignalStrengthDecibels") _
        And Not e.PropertyName.Contains("LockDownStatus") _
        And Not e.PropertyName.Contains("NetworkStatus") _
        And Not e.PropertyName.Contains("Dirty") _
        And Not e.PropertyName.Contains("BatteryStatus") _
        And Not e.PropertyName.Contains("BatteryVoltage") Then
            ' During a refresh the flag is left alone, but ItemChanged is still raised.
            If Not Me.IsRefreshing Then Me._wasModified = True
            If sender.GetType() = GetType(PanelCommunication) Then
                ' A PanelCommunication sender is replaced by its parent through a late-bound
                ' member call.
                RaiseEvent ItemChanged(sender.parent)
            Else
                RaiseEvent ItemChanged(sender)
            End If
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Adds the ECU-specific property names to the base notifications, so views re-read every
        ' ECU column after a refresh or reject. HasMask is not part of this set.
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(BankChangedEventArgs)
        OnPropertyChanged(FloorSelectionTimeEventArgs)
        OnPropertyChanged(TelephoneSelectionTimeEventArgs)
        OnPropertyChanged(SubTypeEventArgs)
        OnPropertyChanged(KioskEventArgs)
        OnPropertyChanged(FloorEventArgs)
        OnPropertyChanged(SidesEventArgs)
        OnPropertyChanged(GroupNumberEventArgs)
    End Sub

    ''' <summary>
    ''' Handles changes reported by readers and masks, ignoring any raised while the ECU is
    ''' refreshing.
    ''' </summary>
    Private Sub ItemWasChanged(ByVal sender As Object)
        If Not Me.IsRefreshing Then ' Changed event can also be raised by changes to message timeouts
            Me._wasModified = True
            RaiseEvent ItemChanged(Me)
        End If
    End Sub

    Private Sub MaskCollectionHasChanged(ByVal sender As Object, ByVal e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' HasMask is announced on every mask collection change, even during a refresh.
        OnPropertyChanged(HasMaskEventArgs)
        If Not Me.IsRefreshing Then
            Me._wasModified = True
            RaiseEvent ItemChanged(Me)
        End If
    End Sub

    Private Sub ModMaskDeleted(ByVal row As DataRow)
        ' The Original version of Panel_ID is read because, in ADO.NET, a deleted row's current
        ' values cannot be read.
        If Guid.Equals(Me.ID, CType(row("Panel_ID", DataRowVersion.Original), Guid)) Then
            RaiseEvent ModifiedMaskDeleted()
        End If
    End Sub

#End Region

End Class
