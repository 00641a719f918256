Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Data.Common

''' <summary>
''' Base for card and map templates whose properties read and write the backing row. Name,
''' BackgroundImage and Contents changes are recorded in _propertyHistory, which becomes the audit
''' record written by Save(transaction).
''' </summary>
Public MustInherit Class Template
    Inherits UniqueBase

#Region "Events"
    'Property changed event definitions common to both the Map and CardTemplate classes
    Protected Shared ReadOnly BackgroundEventArgs As New PropertyChangedEventArgs("BackgroundImage")
    Protected Shared ReadOnly ContentsEventArgs As New PropertyChangedEventArgs("Contents")
    Protected Shared ReadOnly HeightEventArgs As New PropertyChangedEventArgs("Height")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly WidthEventArgs As New PropertyChangedEventArgs("Width")
#End Region

#Region "Member Variables"
    Private _images As ValvivioImageList
    Private _contents As Byte()
    Private _backgroundImage As ValvivioImage
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
#End Region

#Region "Properties"
    Protected Shared ReadOnly ImagesEventArgs As New PropertyChangedEventArgs("Images")

    <Required(ErrorMessageResourceName:="RequiredHeight", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Height() As Double
        Get
            ' A DBNull height reads as 0, so a new row reports 0 instead of failing the cast.
            Return CDbl(If(IsDBNull(_row("Height")), 0, _row("Height")))
        End Get
        Set(ByVal value As Double)
            ' Validation runs before the row is written, so a rejected value leaves the row
            ' unchanged and raises no change event.
            Validator.ValidateProperty(value, DirectCast(HeightValidationContext, ValidationContext))
            _row("Height") = value
            OnPropertyChanged(HeightEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredWidth", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Width() As Double
        Get
            Return CDbl(If(IsDBNull(_row("Width")), 0, _row("Width")))
        End Get
        Set(ByVal value As Double)
            Validator.ValidateProperty(value, DirectCast(WidthValidationContext, ValidationContext))
            _row("Width") = value
            OnPropertyChanged(WidthEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name() As String
        Get
            If Not IsDBNull(_row("Name")) Then
                Return _row("Name").ToString
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, DirectCast(NameValidationContext, ValidationContext))
            ' The getter is read before the row is assigned, so the history holds the previous
            ' name. This line must stay ahead of the assignment.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Public Property BackgroundImage() As ValvivioImage
        Get
            ' The image is looked up by ID in Images and cached. If no image has that ID, Nothing
            ' is returned and the lookup repeats on the next read.
            If _backgroundImage Is Nothing And Not IsDBNull(_row("BackgroundImage")) Then
                _backgroundImage = Images.FirstOrDefault(Function(img As ValvivioImage) Object.Equals(img.ID, _row("BackgroundImage")))
            End If
            Return _backgroundImage
        End Get
        Set(ByVal value As ValvivioImage)
            Validator.ValidateProperty(value, DirectCast(BackgroundValidationContext, ValidationContext))

            'Remove the previous background image
            If Not BackgroundImage Is Nothing Then
                ' The old background is taken out of Images before the new one is added, so the
                ' list does not keep a replaced background.
                Images.Remove(_backgroundImage)
            End If

            ' Records the value as it was before this change, for the audit record.
            _propertyHistory.Add("BackgroundImage", BackgroundImage, Me, False, "", False, Nothing)

            If value Is Nothing Then
                ' Clearing the background stores DBNull rather than an ID.
                _row("BackgroundImage") = DBNull.Value
            Else
                _row("BackgroundImage") = value.ID
                Images.Add(value)
            End If

            _backgroundImage = value
            OnPropertyChanged(BackgroundEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Created on first use. Delete(Boolean), CheckForChanges and RefreshImages test _images
    ''' directly, so they never create the list.
    ''' </summary>
    Public ReadOnly Property Images() As ValvivioImageList
        Get
            If _images Is Nothing Then
                _images = New ValvivioImageList(Me)
            End If
            Return _images
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredMap", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Contents() As Byte()
        Get
            ' Cached after the first read. The setter writes both the cache and the row so the two
            ' stay equal.
            If _contents Is Nothing AndAlso Not IsDBNull(_row("Contents")) Then
                _contents = CType(_row("Contents"), Byte())
            End If
            Return _contents
        End Get
        Set(ByVal value As Byte())
            Validator.ValidateProperty(value, DirectCast(ContentsValidationContext, ValidationContext))
            _propertyHistory.Add("Contents", Contents, Me, False, "", False, Nothing)
            _contents = value
            _row("Contents") = value
            OnPropertyChanged(ContentsEventArgs)
        End Set
    End Property
#End Region

#Region "Validation Contexts"
    'Performance improvement.  Dont create new attribute each time we need to validate
    Private BackgroundValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "BackgroundImage"}
    ''' <summary>
    ''' Each context is bound to this instance and reused by the matching setter on every
    ''' validation.
    ''' </summary>
    Private ContentsValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Contents"}
    Private HeightValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Height"}
    Private NameValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    Private WidthValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Width"}
#End Region

#Region "Constructors"
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>
    ''' Only this overload fills defaults, so after it ResizeDynamicContentToFit and
    ''' CardTemplateType are never DBNull.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)

        If IsDBNull(_row("ResizeDynamicContentToFit")) Then
            _row("ResizeDynamicContentToFit") = False
        End If
        If IsDBNull(_row("CardTemplateType")) Then
            _row("CardTemplateType") = 0
        End If
    End Sub
#End Region

#Region "Database Methods"
    ''' <summary>
    ''' Saves inside a transaction it opens and commits itself. A concurrency conflict rolls back
    ''' and surfaces as ValvivioConcurrencyException. Any other failure is logged, rolled back and
    ''' rethrown with the original as inner exception.
    ''' </summary>
    Public Sub Save()

        'This value will only be set to true in two situations
        '1 - No Concurrency Exception is thrown
        '2 - A Concurrency Exception is caught but the data retrieved from the database does
        '    not match the data that the user was trying to save.  Thus the user needs to
        '    saved their data again a second time
        Dim saved As Boolean = False

        'Make sure that the database can be connected to
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection
                    connection.Open()
                    'Using a transaction will insure that all the database inserts /update / deletes will have
                    'succeeded before the transaction is committed.  They also allow for the rollback of the
                    'database changes if an error occured computing a single insert / update / delete.  This 
                    'will leave the database in a state as if nothing had ever been changed
                    Using transaction As DbTransaction = connection.BeginTransaction
                        Try
                            'Save needs to know about the transaction in case we are doing an undelete.
                            Me.Save(transaction)

                            transaction.Commit()
                            saved = True
                        Catch concurrencyException As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch sqlEx As SqlClient.SqlException
                ' Only errors from getting, opening or starting the connection reach this handler,
                ' because errors inside the transaction are rewrapped above. CanConnect is
                ' cleared, so later saves are skipped silently until it is set again.
                ErrorManagement.LogError(sqlEx.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' Changes are accepted only after a commit, so a rolled-back save keeps its pending
            ' changes for another attempt.
            If saved Then
                Me.AcceptChanges()
                Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The caller owns the transaction and must commit or roll it back; nothing is accepted here.
    ''' </summary>
    Public Sub Save(ByVal transaction As DbTransaction)
        'NOTE: This function should only be called directly if a multi-table operation needs to take place
        '      within the bounds of a single transaction.  Otherwise the Save() method without parameters
        '      should be used
        Dim TransactionType As Enums.SystemTransactionType = CType(0, Enums.SystemTransactionType)

        ' The row state is captured before PreSave and the DAL calls below, so it reflects the
        ' state on entry. A detached row is logged as created.
        If _row.RowState = DataRowState.Detached Then
            'This is a new item thus a created transaction needs to be logged
            TransactionType = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            'If the message has been deleted we must log the delete transaction in the system logging
            'database.
            TransactionType = Enums.SystemTransactionType.Deleted
        Else
            'Update
            TransactionType = Enums.SystemTransactionType.Updated
        End If

        'Update all values that are automatically calculated
        MyBase.PreSave()

        'Add row back to the data table
        DAL.Template.Add(_row)

        'Add the row to the data table.  This will tag the row as modified
        DAL.Template.Save(_row, transaction)

        If Not _savedSystemTransaction Is Nothing Then
            'Client has decided to re-save the changes without performing
            'an undelete.  Clear out any previously cached system transaction
            'save event.  Otherwise two save events will be generated.
            _savedSystemTransaction.RejectChanges()
        End If

        ' While a delete is pending, only the delete record is written. An update record is
        ' created only when the property history has entries.
        If _deletedSystemTransaction Is Nothing Then
            If _propertyHistory.Count > 0 Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(TransactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, DirectCast(Parent, Site), "", "")
                _savedSystemTransaction.Save(transaction)
            End If
        Else
            'This item is being deleted.  Add the deleted system transaction
            'to the transaction being passed in.
            _deletedSystemTransaction.Save(transaction)
        End If

        'Save all images
        Images.Save(transaction)
    End Sub

    ''' <summary>
    ''' With a parent, reloads that site's maps; without one, reloads all card templates. The
    ''' maximum row version is read before repopulating so CheckForChanges can spot rows that
    ''' arrived with the reload.
    ''' </summary>
    Public Overridable Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Dim maxRowVersion As Int64

            'Get the maximum row version number so after it has been updated
            'we can tell if any items have changed.
            If Not Parent Is Nothing Then
                'The parent of the card template is a site
                maxRowVersion = DAL.Template.GetMaxRowVersion(Parent.id)

                'Refresh Card Templates
                DAL.Template.Populate(Parent.id, GetType(Map), keepChanges)
            Else
                maxRowVersion = DAL.Template.GetMaxRowVersion()

                'Refresh Card Templates
                DAL.Template.Populate(Guid.Empty, GetType(CardTemplate), keepChanges)
            End If

            'Refresh the images 
            Me.Images.Refresh(keepChanges)

            'Now detect if any items have been updates so we can tell the user
            Me.CheckForChanges(maxRowVersion)
        End If
    End Sub
#End Region

#Region "Referential Integrity Checks"
    ''' <summary>
    ''' True runs the full transactional delete. False only marks already-loaded images and does not
    ''' touch the template row.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal useTransaction As Boolean)
        If useTransaction Then
            Me.Delete()

            DAL.Template.Delete(_row)
        Else
            If Not _images Is Nothing Then
                _images.Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Images are marked deleted before the connectivity check, so this happens even when nothing
    ''' is written to the database.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        'Value to tell if updating the database worked or threw an exception
        Dim updated As Boolean = False

        Me.Images.Delete()

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection
                    connection.Open()
                    'Using a transaction will insure that all the database inserts /update / deletes will have
                    'succeeded before the transaction is committed.  They also allow for the rollback of the
                    'database changes if an error occured computing a single insert / update / delete.  This 
                    'will leave the database in a state as if nothing had ever been changed
                    Using transaction As DbTransaction = connection.BeginTransaction

                        Try
                            'First save the images.  This will insure that the images are saved to the database
                            'and will take an Undelete into account as well
                            Me.Images.Save(transaction)

                            ' An existing delete record is reused, so repeating the delete does
                            ' not create a second audit entry.
                            If _deletedSystemTransaction Is Nothing Then
                                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)(New Object() {Me}), Nothing, DirectCast(Parent, Site), String.Empty, String.Empty)
                            End If

                            'Now perform the delete.  Do not call Me.Delete(Transaction) because
                            'We want to prevent the CardTemplate / Map from being added twice.
                            'The first time will come from the Save() call
                            'The second time from the 'Me.Delete(Transaction)' call
                            DAL.Template.Delete(_row)
                            DAL.Template.Save(_row, transaction)

                            'Log the transaction
                            If Not _deletedSystemTransaction Is Nothing Then
                                _deletedSystemTransaction.Save(transaction)
                            End If


                            transaction.Commit()
                            updated = True
                        Catch concurrencyException As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            transaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                End Using
            Catch sqlEx As SqlClient.SqlException
                ErrorManagement.LogError(sqlEx.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' History and cached audit records are cleared only after a successful commit.
            If updated Then
                'Insure that all new versions of the database values are up to date
                Me.AcceptChanges()

                'Refresh the card templates and their related data
                Me.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A row whose version exceeds the snapshot was changed after it. For example, with a snapshot
    ''' of 120 and a reloaded version of 125, the caches are cleared and events raised. A version of
    ''' 0 never triggers this.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        'If the original row version is greater than zero then this row 
        'has been modified.  Thus, it was added in a refresh call
        If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
            _contents = Nothing
            _backgroundImage = Nothing

            'It is possible that for some reason the CardTemplate/Map was added to the
            'database by another client without this client being notified.  Thus, we
            'need to refresh the CardTemplate/Map details.  We never should but it is 
            'always better safe than sorry
            If Not _images Is Nothing Then
                _images.Refresh()
            End If

            Me.RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Clearing the caches makes the Contents and BackgroundImage getters re-read the row when
    ''' listeners respond to the events below.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        'Refresh Contents and Background Image
        Me._contents = Nothing
        Me._backgroundImage = Nothing

        'Send the notifications of the current value is different
        Call OnPropertyChanged(ImagesEventArgs)
        Call OnPropertyChanged(BackgroundEventArgs)
        Call OnPropertyChanged(HeightEventArgs)
        Call OnPropertyChanged(WidthEventArgs)
        Call OnPropertyChanged(NameEventArgs)
        Call OnPropertyChanged(ContentsEventArgs)
    End Sub
#End Region

#Region "Images"
    Public Sub RefreshImages()
        If Not _images Is Nothing Then
            _images.Refresh()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Clears the history and both cached audit records, so the next Save starts a fresh audit
    ''' record instead of resending an old one.
    ''' </summary>
    Friend Overridable Sub AcceptChanges()
        DAL.Template.AcceptChanges(_row)

        'Accept all image changes
        Me.Images.AcceptChanges()

        'Clear the property history
        _propertyHistory.Clear()

        'Clear the cached system transactions (if any were created).
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The base restores the row first. The events then clear the caches so the getters show the
    ''' restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        'This should also reject my changes to my properties
        MyBase.RejectChanges()

        'Reject all image changes
        Me.Images.RejectChanges()

        Me.RaisePropertyChangedEvents()
    End Sub

#Region "System.Object Overrides"
    ''' <summary>
    ''' Returns an empty string when Name is DBNull.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
#End Region
End Class
