' Keeps the images linked to one owning object as an observable collection and records pending
' links and unlinks in two dictionaries keyed by image. Save writes those changes inside a
' caller's transaction, AcceptChanges commits them in memory, and RejectChanges returns to the
' loaded state. Every link is a join-table DataRow handled by DAL.JoinImageLookup. For a detached
' Person owner these rows live in a private DataSet, which is why most DAL calls pass either
' Nothing or that DataSet's join table. Add, Create, Remove and Save check the current thread
' principal's roles against the owner's type, the default image is held as an ID, and DAL
' notifications about links changed in other instances are merged into the list until it is
' disposed.
Imports System.ComponentModel
Imports Valvivio.DAL.JoinImageLookup
Imports Valvivio.ApplicationSettings

Public Class ValvivioImageList
    Inherits HelperClasses.MTObservableCollection(Of ValvivioImage)
    Implements IDisposable

    ''' <summary>
    ''' Owner of the list; it is cast to Base for its ID, and its runtime type selects which roles
    ''' the permission checks require.
    ''' </summary>
    Private parent As Object

    ''' <summary>
    ''' Join rows created by Add for images added since the last load, accept or reject; Save links
    ''' them and uses the presence of a key to skip images already saved.
    ''' </summary>
    Private addedRows As New Dictionary(Of ValvivioImage, DataRow)
    ''' <summary>
    ''' Existing join rows of images removed since the last load, accept or reject, kept so Save can
    ''' delete them and RejectChanges can restore the images.
    ''' </summary>
    Private deletedRows As New Dictionary(Of ValvivioImage, DataRow)

    ''' <summary>
    ''' Set by Add, Remove and ClearItems, and cleared by AcceptChanges and RejectChanges.
    ''' </summary>
    Private _wasModified As Boolean = False

    ''' <summary>
    ''' Default image ID as of construction or the last accept or reject; Save compares it with the
    ''' current ID to decide whether to log a change.
    ''' </summary>
    Private _originalDefaultImageID As Guid
    Private _currentDefaultImageID As Guid
    ''' <summary>
    ''' When True, Save writes the owner's join rows even if the principal lacks Edit-People.
    ''' </summary>
    Private _defaultImageReassigned As Boolean

    Friend Event ChildPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    Friend Event DefaultImageChanged(sender As Object)

    ''' <summary>
    ''' These names serve both as table names inside the private DataSet and as the schema names
    ''' passed to FillSchema.
    ''' </summary>
    Private joinTableName As String = "ImageLookup"
    Private tableName As String = "ValvivioImage"
    ''' <summary>
    ''' Set only in the constructor, and only for a detached Person owner; while Nothing, every DAL
    ''' call gets Nothing as its table argument.
    ''' </summary>
    Private _directTables As DataSet

    ''' <summary>
    ''' Returns true if a modification was made to the collection since object was loaded
    ''' </summary>
    Public ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the default image
    ''' </summary>
    Public Property DefaultImage() As ValvivioImage
        Get
            ' Passes the stored Guid to each image's Equals, so the match depends on how
            ' ValvivioImage compares itself with a Guid; the getter returns Nothing when no image
            ' matches.
            Return Items.FirstOrDefault(Function(img As ValvivioImage)
                                            Return img.Equals(_currentDefaultImageID)
                                        End Function)
        End Get
        Set(ByVal value As ValvivioImage)
            Dim hasDefault As Boolean = Not Equals(_currentDefaultImageID, Guid.Empty)
            If value Is Nothing Then

                If hasDefault Then

                    ' The event is raised before the ID is reset, so a handler that reads
                    ' DefaultImage during the event still gets the old image.
                    ClearDefault(CType(parent, Base).ID, If(_directTables Is Nothing, Nothing, _directTables.Tables(joinTableName)))

                    RaiseEvent DefaultImageChanged(Me)
                    _defaultImageReassigned = True
                    _currentDefaultImageID = Guid.Empty
                End If
            ElseIf Not Equals(_currentDefaultImageID, value.ID) Then
                ' If SetDefault returns False and the image was added since load, its join row is
                ' still held only in addedRows, so that row is added to the table and SetDefault
                ' is called again. An image that is neither in the list nor pending leaves the
                ' state unchanged and raises no event.
                If SetDefault(CType(parent, Base).ID, value.ID, If(_directTables Is Nothing, Nothing, _directTables.Tables(joinTableName))) = False Then
                    If Contains(value) AndAlso addedRows.ContainsKey(value) Then
                        DAL.JoinImageLookup.Add(addedRows(value), If(_directTables Is Nothing, Nothing, _directTables.Tables(joinTableName)))
                        SetDefault(CType(parent, Base).ID, value.ID, If(_directTables Is Nothing, Nothing, _directTables.Tables(joinTableName)))
                        _currentDefaultImageID = value.ID
                        _defaultImageReassigned = True
                        RaiseEvent DefaultImageChanged(Me)
                    End If
                Else
                    _currentDefaultImageID = value.ID
                    _defaultImageReassigned = True
                    RaiseEvent DefaultImageChanged(Me)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of ValvivioImageList to be used by a class
    ''' </summary>
    ''' <param name="parentObject">The class that will own the instance of the ValvivioImageList</param>
    Protected Friend Sub New(parentObject As Object)
        ' The base collection is filled from GetImageLookup before parent is assigned, so the rest
        ' of the constructor already sees the loaded Items.
        MyBase.New(GetImageLookup(parentObject))

        parent = parentObject

        ' A detached Person with no images gets a fresh DataSet holding both table schemas.
        ' Otherwise the DataSet of the first image's row is reused, so new rows go into the same
        ' set as the loaded ones.
        If TypeOf parent Is Person AndAlso CType(parent, Person).IsDetached Then

            ' A reference to a parent datatable
            If Items.Count = 0 Then
                _directTables = New DataSet

                _directTables.Tables.Add(tableName)
                _directTables.Tables.Add(joinTableName)

                DAL.Common.FillSchema(_directTables.Tables(tableName), tableName)
                DAL.Common.FillSchema(_directTables.Tables(joinTableName), joinTableName)
            Else
                _directTables = Items(0).ImageRow.Table.DataSet
            End If

        End If

        ' Allow child property changes
        For Each img As ValvivioImage In Items
            ' Edits on a child image reach listeners through the ChildPropertyChanged event.
            AddHandler img.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next

        ' Use notifications from DAL to update the collection if the change is
        ' made in a different instance (across sessions)
        AddHandler DAL.JoinImageLookup.ImageRemoved, AddressOf ImageRemoved
        ' These handlers hold a reference to this list and are removed only in Dispose.
        AddHandler DAL.JoinImageLookup.ImageAdded, AddressOf ImageAdded

        ' Set default image
        If _directTables Is Nothing Then
            _currentDefaultImageID = GetDefault(CType(parent, Base).ID, Nothing)
        Else
            _currentDefaultImageID = GetDefault(CType(parent, Base).ID, _directTables.Tables(joinTableName))
        End If

        ' Baseline for the default-changed log written by Save.
        _originalDefaultImageID = _currentDefaultImageID

    End Sub

    ''' <summary>
    ''' Validates each image contained in the collection and adds any validation error found
    ''' to the list of validation errors.  Returns whether the object is in a valid state
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean

        ' Without a caller's list the errors are collected and then discarded, and only the result
        ' is returned.
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        For Each image As ValvivioImage In Items
            image.Validate(validationErrors)
        Next

        ' The count includes entries already in a passed list, so a list that is not empty makes
        ' this return False even if every image is valid.
        Return (validationErrors.Count = 0)

    End Function

    ''' <summary>
    ''' Adds an image into the collection
    ''' </summary>
    ''' <param name="item">Image to be added</param>
    Public Overloads Sub Add(item As ValvivioImage)

        ' The permission cascade: an owner whose type derives from Device needs Add-DeviceImages
        ' (IsSubclassOf is False for Device itself), and a Person needs Add-PersonPhotos. A
        ' ValvivioPrincipal owner needs Edit-Users, or Add-Users while it is new.
        Dim secPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If secPrincipal Is Nothing Then
            Throw New Security.SecurityException("You must log in to use this feature")
        End If

        If Not parent.GetType.IsSubclassOf(GetType(Device)) OrElse secPrincipal.IsInRole("Add-DeviceImages") Then

            If Not (TypeOf parent Is Person) OrElse secPrincipal.IsInRole("Add-PersonPhotos") Then

                If TypeOf parent Is ValvivioPrincipal Then

                    If Not (secPrincipal.IsInRole("Edit-Users") OrElse (secPrincipal.IsInRole("Add-Users") AndAlso DirectCast(parent, ValvivioPrincipal).IsNew)) Then
                        Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
                    End If

                ElseIf TypeOf parent Is Site AndAlso Not secPrincipal.IsInRole("Edit-SiteInformation") Then

                    ' A Site owner without Edit-SiteInformation is still allowed when the
                    ' principal is Master and the site is new.
                    If Not secPrincipal.IsInRole("Master") OrElse Not DirectCast(parent, Site).IsNew Then
                        Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
                    End If

                End If

            Else
                Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermission"), Utils.GetResource("AddPersonPhotos")))
            End If

        Else
            Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
        End If

        ' NOTE: this generates a datarow which we add to the table at that time

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Contains(item) Then Throw New ArgumentException("This image already exists")

        ' Re-adding an image removed earlier in the session drops its pending deletion and keeps
        ' its existing join row, so afterwards it is in neither dictionary.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            If _directTables Is Nothing Then
                ' The created join row waits in addedRows until Save links it or DefaultImage adds
                ' it early.
                addedRows.Add(item, DAL.JoinImageLookup.Create(CType(parent, Base).ID, item.ID, Nothing))
            Else
                addedRows.Add(item, DAL.JoinImageLookup.Create(CType(parent, Base).ID, item.ID, _directTables.Tables(joinTableName)))
            End If
        End If

        _wasModified = True

        MyBase.Add(item)

        AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler

        ' If there is no default image set, newly added image will be default
        If Equals(_currentDefaultImageID, Guid.Empty) AndAlso Items.Count > 0 Then
            DefaultImage = Items(0)
            _defaultImageReassigned = True
        End If

    End Sub

    ''' <summary>
    ''' Creates a new instance of a valvivio image and adds it to the collection
    ''' </summary>
    Public Function Create(objectImage() As Byte, imageType As Enums.ImageType, [extension] As Enums.ImageExtension) As ValvivioImage
        ' Each Create overload ends in the five-parameter version; these shorter forms use the
        ' list's own owner, and those without resizeImage pass False.
        Return Create(parent, objectImage, imageType, [extension], False)
    End Function

    ''' <summary>
    ''' Creates a new instance of a valvivio image and adds it to the collection
    ''' </summary>
    Public Function Create(objectImage() As Byte, imageType As Enums.ImageType, [extension] As Enums.ImageExtension, resizeImage As Boolean) As ValvivioImage
        Return Create(parent, objectImage, imageType, [extension], resizeImage)
    End Function

    Public Function Create(parentObject As Object, objectImage() As Byte, imageType As Enums.ImageType, [extension] As Enums.ImageExtension) As ValvivioImage
        Return Create(parentObject, objectImage, imageType, [extension], False)
    End Function

    ''' <summary>
    ''' Creates an instance of the image class by reading the provided Byte() array, and adds it to the collection
    ''' </summary>
    Public Function Create(parentObject As Object, objectImage() As Byte, imageType As Enums.ImageType, [extension] As Enums.ImageExtension, resizeImage As Boolean) As ValvivioImage

        ' Same role checks as Add, with two differences: a Site has no Master fallback here, and
        ' the checks look at the list's own owner rather than parentObject.
        Dim secPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If secPrincipal Is Nothing Then
            Throw New Security.SecurityException("You must log in to use this feature")
        End If

        If Not parent.GetType.IsSubclassOf(GetType(Device)) OrElse secPrincipal.IsInRole("Add-DeviceImages") Then

            If Not (TypeOf parent Is Person) OrElse secPrincipal.IsInRole("Add-PersonPhotos") Then

                If TypeOf parent Is ValvivioPrincipal AndAlso Not (secPrincipal.IsInRole("Edit-Users") OrElse (secPrincipal.IsInRole("Add-Users") AndAlso parent.IsNew)) Then
                    Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
                ElseIf (TypeOf parent Is Site) AndAlso Not secPrincipal.IsInRole("Edit-SiteInformation") Then
                    Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
                End If

            Else
                Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermission"), Utils.GetResource("AddPersonPhotos")))
            End If

        Else
            Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToAdd"), Utils.GetResource("Image")))
        End If

        ' The bytes are checked before the owner, so a call missing both reports the image first.
        If objectImage Is Nothing OrElse objectImage.Length = 0 Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Not ValvivioImage.IsContentValid(objectImage) Then Throw New ArgumentException(Utils.GetDataValidationResource("InvalidImage"), "objectImage")
        If parentObject Is Nothing Then Throw New ArgumentNullException("parentObject", "Please provide the owner of the image")

        Dim image As ValvivioImage

        If resizeImage Then
            Dim imageFormat As Drawing.Imaging.ImageFormat
            imageFormat = ValvivioImage.GetImageFormat([extension])

            ' Each unit of the setting is 256 * 1024 = 262,144 bytes. Example: an over-size
            ' setting of 4 gives 1,048,576 and a target setting of 2 gives 524,288, so a
            ' 2,000,000-byte image is resized toward 524,288 bytes. A setting of 0 for either
            ' value turns resizing off.
            Dim reduceMaxSize As Integer = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024
            Dim reduceSize As Integer = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024
            If objectImage.Length > reduceMaxSize And reduceMaxSize > 0 And reduceSize > 0 Then
                objectImage = ValvivioImage.ResizeImage(objectImage, reduceSize, imageFormat)
            End If

            ' A Nothing result from ResizeImage means the resize failed; the check runs only when
            ' resizing was requested.
            If objectImage Is Nothing Then
                Throw New ArgumentException("Something went wrong resizing the image (see log for more details)", "objectImage")
            End If
        End If

        ' For a detached owner the new image row goes into the private DataSet's image table.
        If _directTables Is Nothing Then
            image = New ValvivioImage(parentObject, objectImage, imageType, [extension])
        Else
            ' Create a datarow for the image
            image = New ValvivioImage(parentObject, objectImage, imageType, [extension], _directTables.Tables(tableName))
        End If

        ' Add repeats the permission checks, creates the pending join row and may make this image
        ' the default.
        Add(image)

        Return image
    End Function

    ''' <summary>
    ''' Removes an image from the collection; it will be kept in the database until the object is saved
    ''' </summary>
    ''' <param name="item">Image to be removed</param>
    Public Overloads Sub Remove(item As ValvivioImage)

        ' Check permissions
        Dim secPrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Remove applies the same cascade as Add with Delete- roles, but throws without a message
        ' when there is no principal.
        If secPrincipal Is Nothing Then
            Throw New Security.SecurityException
        End If

        If Not parent.GetType.IsSubclassOf(GetType(Device)) OrElse secPrincipal.IsInRole("Delete-DeviceImages") Then

            If Not (TypeOf parent Is Person) OrElse secPrincipal.IsInRole("Delete-PersonPhotos") Then

                If TypeOf parent Is ValvivioPrincipal Then

                    If Not (secPrincipal.IsInRole("Edit-Users") OrElse (secPrincipal.IsInRole("Add-Users") AndAlso DirectCast(parent, ValvivioPrincipal).IsNew)) Then
                        Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToDelete"), Utils.GetResource("Image")))
                    End If

                ElseIf TypeOf parent Is Site AndAlso Not secPrincipal.IsInRole("Edit-SiteInformation") Then

                    If Not secPrincipal.IsInRole("Master") OrElse Not DirectCast(parent, Site).IsNew Then
                        Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToDelete"), Utils.GetResource("Image")))
                    End If

                End If

            Else
                Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermission"), Utils.GetResource("DeletePersonPhotos")))
            End If

        Else
            Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermissionToDelete"), Utils.GetResource("Image")))
        End If

        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an image")

        ' An image that is not in the list is ignored without an error.
        If Contains(item) Then

            ' Remove create transactions if there are any
            If addedRows.ContainsKey(item) Then

                ' An image added since load is rolled back with its join row and leaves nothing
                ' for Save. Otherwise its existing join row is kept in deletedRows for Save or
                ' RejectChanges.
                addedRows(item).RejectChanges()
                addedRows.Remove(item)
                item.RejectChanges()

            Else

                If _directTables Is Nothing Then
                    deletedRows.Add(item, DAL.JoinImageLookup.Find(CType(parent, Base).ID, item.ID, Nothing))
                Else
                    deletedRows.Add(item, DAL.JoinImageLookup.Find(CType(parent, Base).ID, item.ID, _directTables.Tables(joinTableName)))
                End If

            End If

            _wasModified = True

            MyBase.Remove(item)
            RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler

            ' Resets the default image
            If Equals(_currentDefaultImageID, item.ID) Then

                If Items.Count > 0 Then
                    DefaultImage = Items(0)
                Else
                    DefaultImage = Nothing
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Clears all images from the list and unlinks them from the datastore
    ''' </summary>
    Protected Overrides Sub ClearItems()

        ' Does the same bookkeeping as Remove, but with no permission checks, no rollback of
        ' pending added rows and no reset of the default.
        For Each image As ValvivioImage In Items

            ' Remove create transactions if there are any
            If addedRows.ContainsKey(image) Then

                addedRows.Remove(image)

            Else

                If _directTables Is Nothing Then
                    deletedRows.Add(image, DAL.JoinImageLookup.Find(CType(parent, Base).ID, image.ID, Nothing))
                Else
                    deletedRows.Add(image, DAL.JoinImageLookup.Find(CType(parent, Base).ID, image.ID, _directTables.Tables(joinTableName)))
                End If

            End If

        Next

        _wasModified = True

        MyBase.ClearItems()
    End Sub

    ''' <summary>
    ''' Saves any changes made to the images in the collection
    ''' </summary>
    ''' <param name="transaction">DataTransaction that will control the saving of the image</param>
    Friend Sub Save(transaction As Data.Common.DbTransaction)

        ' Non-Person owners always go through; a Person owner needs one of the four photo or
        ' people roles, and otherwise Save writes nothing and leaves pending changes in place.
        If TypeOf parent IsNot Person OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Or System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") Or System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") Or System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People")) Then

            Dim validationErrors As New List(Of ValvivioValidationError)
            ' Validation comes first, so an invalid image stops the save before anything is
            ' written.
            If Not Validate(validationErrors) Then
                Throw New ValvivioValidationException(validationErrors)
            End If

            ' Update the deleted images so it doesn't restore them after save
            Dim addToPerson As Boolean
            Dim newDefault As ValvivioImage

            ' With delete rights the join row is deleted and the image is deleted and saved in the
            ' transaction. Without them the removed images are put back into Items with their
            ' changes rejected and their link's Default flag cleared, so a restored image does not
            ' come back as the default.
            If TypeOf parent IsNot Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") Then

                For Each deletedImage As KeyValuePair(Of ValvivioImage, DataRow) In deletedRows
                    DAL.JoinImageLookup.Delete(deletedImage.Value)
                    deletedImage.Key.Delete()
                    deletedImage.Key.Save(transaction)
                Next

            Else

                If deletedRows.Count > 0 Then
                    For Each deletedImage As KeyValuePair(Of ValvivioImage, DataRow) In deletedRows
                        Items.Add(deletedImage.Key)
                        deletedImage.Key.RejectChanges()
                        deletedImage.Value.RejectChanges()
                        deletedImage.Value("Default") = False
                    Next
                    deletedRows.Clear()
                End If

            End If

            ' With add rights each new image is saved before its join row is added. Without them
            ' the new images are taken out and rolled back, and the default is reread from the
            ' join table.
            If TypeOf parent IsNot Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Then

                ' Save and link the added images
                For Each addedImage As KeyValuePair(Of ValvivioImage, DataRow) In addedRows

                    addedImage.Key.Save(transaction)

                    If _directTables Is Nothing Then
                        DAL.JoinImageLookup.Add(addedImage.Value, Nothing)
                    Else
                        DAL.JoinImageLookup.Add(addedImage.Value, _directTables.Tables(joinTableName))
                    End If

                Next

                If addedRows.Count > 0 Then addToPerson = True

            Else

                If addedRows.Count > 0 Then
                    For Each addedImage As KeyValuePair(Of ValvivioImage, DataRow) In addedRows
                        Items.Remove(addedImage.Key)
                        addedImage.Key.RejectChanges()
                        addedImage.Value.RejectChanges()
                    Next
                    addedRows.Clear()

                    ' Reload the default image
                    If _directTables Is Nothing Then
                        _currentDefaultImageID = GetDefault(CType(parent, Base).ID, Nothing)
                    Else
                        _currentDefaultImageID = GetDefault(CType(parent, Base).ID, _directTables.Tables(joinTableName))
                    End If

                End If

                addToPerson = False
            End If

            ' Images in addedRows are skipped because they were saved just above; other images are
            ' saved or rolled back depending on Edit-PersonPhotos.
            If TypeOf parent IsNot Person OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") Then

                ' Save the modified images
                For Each image As ValvivioImage In Items
                    If Not addedRows.ContainsKey(image) Then
                        image.Save(transaction)
                    End If
                Next

            Else
                ' Reject changes of modified images
                For Each image As ValvivioImage In Items
                    If Not addedRows.ContainsKey(image) Then
                        image.RejectChanges()
                    End If
                Next
            End If

            ' Set the default image
            newDefault = DefaultImage

            ' Reassign default photo if it has been removed and photos still exist
            If newDefault Is Nothing OrElse deletedRows.ContainsKey(newDefault) Then
                If Items.Count > 0 Then
                    DefaultImage = Items(0)
                    _defaultImageReassigned = True
                End If
            End If

            ' Link last (deleted could not have been changed last)
            ' Don't need to add default image, as it already has been added above

            ' Save added images only if new ones were added or if the owning object was updated
            If addToPerson OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
                If _directTables Is Nothing Then
                    SaveAdded(CType(parent, Base).ID, transaction, Nothing)
                Else
                    SaveAdded(CType(parent, Base).ID, transaction, _directTables.Tables(joinTableName))
                End If
            End If

            ' Save default image only if it was reassigned after removing last image or
            ' if the owning object was updated
            If _defaultImageReassigned OrElse System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
                If _directTables Is Nothing Then
                    DAL.JoinImageLookup.Save(CType(parent, Base).ID, transaction, Nothing)
                Else
                    DAL.JoinImageLookup.Save(CType(parent, Base).ID, transaction, _directTables.Tables(joinTableName))
                End If
            End If

            ' If old default is not the same as the current default, then create a log
            If Not Equals(_originalDefaultImageID, Guid.Empty) AndAlso Not Equals(_currentDefaultImageID, _originalDefaultImageID) Then
                ' The log entry is saved in the same transaction and then disposed. Save does not
                ' clear the dictionaries or the modified flag; AcceptChanges does that.
                With New SystemTransaction(Enums.SystemTransactionType.Updated, "Default image changed", New List(Of Object)({parent}))
                    .Save(transaction)
                    .Dispose()
                End With
            End If

        End If

    End Sub

    ''' <summary>
    ''' Flags all images for deletion on save and unlinks them from the owning object
    ''' </summary>
    Friend Sub Delete()

        ' Flags everything for deletion when the owner is deleted, with no permission checks.
        ' Pending additions are just dropped, while existing images are marked deleted with their
        ' join rows and kept in deletedRows for Save.
        For Each image As ValvivioImage In Items

            If addedRows.ContainsKey(image) Then

                addedRows.Remove(image)

            Else

                Dim rowImage As DataRow
                If _directTables Is Nothing Then
                    rowImage = DAL.JoinImageLookup.Find(CType(parent, Base).ID, image.ID, Nothing)
                Else
                    rowImage = DAL.JoinImageLookup.Find(CType(parent, Base).ID, image.ID, _directTables.Tables(joinTableName))
                End If

                ' MyBase.ClearItems is used below instead of ClearItems because the override would
                ' call deletedRows.Add again for the same images, and Dictionary.Add throws on a
                ' duplicate key.
                image.Delete()
                DAL.JoinImageLookup.Delete(rowImage)
                deletedRows.Add(image, rowImage)

            End If

        Next

        ' Clear the collection
        MyBase.ClearItems()

    End Sub

    ''' <summary>
    ''' Accepts all changes made to the images
    ''' </summary>
    Friend Sub AcceptChanges()

        ' Removed images are accepted and disposed; the images that remain are accepted and kept.
        For Each deleted In deletedRows.Keys
            With deleted
                .AcceptChanges()
                .Dispose()
            End With
        Next

        For Each current As ValvivioImage In Items
            current.AcceptChanges()
        Next

        ' Join rows from both dictionaries and the owner's join rows are accepted before the
        ' dictionaries are cleared, so the baseline matches what was saved.
        DAL.JoinImageLookup.AcceptChanges(deletedRows.Values.ToArray)
        DAL.JoinImageLookup.AcceptChanges(addedRows.Values.ToArray)
        If _directTables Is Nothing Then
            DAL.JoinImageLookup.AcceptChanges(CType(parent, Base).ID, Nothing)
        Else
            DAL.JoinImageLookup.AcceptChanges(CType(parent, Base).ID, _directTables.Tables(joinTableName))
        End If

        _originalDefaultImageID = _currentDefaultImageID

        addedRows.Clear()
        deletedRows.Clear()
        _wasModified = False

    End Sub

    ''' <summary>
    ''' Refreshes images from the database
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)

        ' Without keepChanges, local pending changes are discarded before the DAL reloads the
        ' owner's images and join rows.
        If Not keepChanges Then
            RejectChanges()
        End If

        Dim tableDefaultImage As Guid

        Valvivio.DAL.ValvivioImage.Populate(parent.ID, keepChanges, Nothing)
        DAL.JoinImageLookup.Populate(parent.ID, keepChanges, False, Nothing)
        If _directTables Is Nothing Then
            tableDefaultImage = GetDefault(CType(parent, Base).ID, Nothing)
        Else
            tableDefaultImage = GetDefault(CType(parent, Base).ID, _directTables.Tables(joinTableName))
        End If

        ' DefaultImageChanged is raised only when the reloaded default ID differs from the current
        ' one.
        If Not Equals(_currentDefaultImageID, tableDefaultImage) Then
            _currentDefaultImageID = tableDefaultImage
            RaiseEvent DefaultImageChanged(Me)
        End If

    End Sub

    ''' <summary>
    ''' Rejects changes made to the current instance of ValvivioImageList;
    ''' it does not affect other instances of ValvivioImageList across objects
    ''' </summary>
    Public Sub RejectChanges()

        Dim tableDefaultImage As Guid

        ' Reject changes to new images (deletes them)
        For Each newRow As KeyValuePair(Of ValvivioImage, DataRow) In addedRows
            ' Rows already in the Detached state are not rolled back; each added image is taken
            ' out of the list and disposed.
            If newRow.Value.RowState <> DataRowState.Detached Then
                newRow.Value.RejectChanges()
            End If
            MyBase.Remove(newRow.Key)
            newRow.Key.Dispose()
        Next

        ' Accept changes to deleted images (restore them)
        For Each deleted As KeyValuePair(Of ValvivioImage, DataRow) In deletedRows
            If deleted.Value.RowState <> DataRowState.Detached Then
                deleted.Value.RejectChanges()
            End If
            ' Restored images skip the permission checks in Add. RemoveHandler runs before
            ' AddHandler so the handler is never attached twice; removing a handler that is not
            ' attached does nothing.
            MyBase.Add(deleted.Key)
            RemoveHandler deleted.Key.PropertyChanged, AddressOf ChildPropertyChangedHandler
            AddHandler deleted.Key.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next

        ' Reject changes to existing images
        For Each image As ValvivioImage In Items
            ' This also rolls back edits on the images restored just above.
            image.RejectChanges()
        Next

        If _directTables Is Nothing Then
            DAL.JoinImageLookup.RejectChanges(parent.ID, Nothing)
        Else
            DAL.JoinImageLookup.RejectChanges(parent.ID, _directTables.Tables(joinTableName))
        End If
        addedRows.Clear()
        deletedRows.Clear()

        ' The default is reread after the join rows were rolled back, and the baseline is set to
        ' it so Save will not log it.
        If _directTables Is Nothing Then
            tableDefaultImage = GetDefault(CType(parent, Base).ID, Nothing)
        Else
            tableDefaultImage = GetDefault(CType(parent, Base).ID, _directTables.Tables(joinTableName))
        End If

        If Not Equals(_currentDefaultImageID, tableDefaultImage) Then
            _currentDefaultImageID = tableDefaultImage
            RaiseEvent DefaultImageChanged(Me)
        End If
        _originalDefaultImageID = _currentDefaultImageID

        _wasModified = False

    End Sub

    ''' <summary>
    ''' Add an image that was added in another instance to the collection (and its datarow reference)
    ''' </summary>
    Private Sub ImageAdded(e As System.Data.DataRowChangeEventArgs)

        Dim parentBase As Base = TryCast(parent, Base)
        ' Only rows whose ObjectID matches this owner are handled.
        If parentBase IsNot Nothing AndAlso Equals(parentBase.ID, e.Row("ObjectID")) Then

            ' Prevent any changes from being altered due to refreshing of the item
            parentBase.IsRefreshing = True

            ' An image already in the list by ID is not added a second time.
            If Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row("ValvivioImage_ID"))) Is Nothing Then

                Dim image As DataRow
                If _directTables Is Nothing Then
                    image = DAL.ValvivioImage.Find(e.Row("ValvivioImage_ID"), Nothing)
                Else
                    image = DAL.ValvivioImage.Find(e.Row("ValvivioImage_ID"), _directTables.Tables(tableName))
                End If

                ' An image row the DAL cannot find is skipped. A found image is added through
                ' MyBase.Add, so it is treated as already linked, with no permission check and no
                ' addedRows entry.
                If image IsNot Nothing Then
                    Dim newImage As New ValvivioImage(image, parent)
                    MyBase.Add(newImage)
                    AddHandler newImage.PropertyChanged, AddressOf ChildPropertyChangedHandler
                End If

            End If

            parentBase.IsRefreshing = False
        End If

    End Sub

    ''' <summary>
    ''' Removes an image that was removed in another instance from the collection (and its datarow reference)
    ''' </summary>
    Private Sub ImageRemoved(row As System.Data.DataRow)

        Dim parentBase As Base = TryCast(parent, Base)
        ' The Original row version is read because the values of a deleted DataRow are no longer
        ' available in its Current version.
        If parentBase IsNot Nothing AndAlso Equals(parent.id, row("ObjectID", DataRowVersion.Original)) Then

            parentBase.IsRefreshing = True

            ' The list is copied with ToList before the search, and the default ID is not changed
            ' here.
            Dim image As ValvivioImage = Items.ToList.FirstOrDefault(Function(x) Equals(x.ID, row("ValvivioImage_ID", DataRowVersion.Original)))

            If image IsNot Nothing Then
                MyBase.Remove(image)
                image.Dispose()
            Else
                ' An image that was already pending removal here is dropped from deletedRows, so
                ' Save does not try to delete it again.
                image = deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, row("ValvivioImage_ID", DataRowVersion.Original)))
                If image IsNot Nothing Then
                    deletedRows.Remove(image)
                    image.Dispose()
                End If
            End If
            parentBase.IsRefreshing = False
        End If

    End Sub

    ''' <summary>
    ''' Raises an event when a property of a child image has been changed
    ''' </summary>
    Private Sub ChildPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)

        RaiseEvent ChildPropertyChanged(sender, e)

    End Sub

    ''' <summary>
    ''' Returns True for non-Person owners or when the principal has Edit-People. With
    ''' Add-PersonPhotos alone, it returns True only if the proposed image was added in this
    ''' session, nothing was removed, and every image in the list is a pending addition. Example:
    ''' two loaded images plus one added gives 1 &lt;&gt; 3, so the result is False.
    ''' </summary>
    Protected Friend Function CheckChangePersonDefaultPhotoWithAddPermissions(proposedID As Guid) As Boolean

        If TypeOf parent Is Person AndAlso Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then

            If System.Threading.Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") Then

                If addedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, proposedID)) Is Nothing OrElse deletedRows.Count > 0 OrElse addedRows.Count <> Items.Count Then
                    Return False
                End If

            Else
                Return False
            End If

        End If

        Return True

    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Unsubscribing stops DAL notifications from reaching a disposed list.
                If deletedRows IsNot Nothing OrElse addedRows IsNot Nothing Then
                    RemoveHandler DAL.JoinImageLookup.ImageRemoved, AddressOf ImageRemoved
                    RemoveHandler DAL.JoinImageLookup.ImageAdded, AddressOf ImageAdded
                End If

                If deletedRows IsNot Nothing Then

                    For Each deleted In deletedRows
                        deleted.Key.Dispose()
                        ' RejectChanges on a deleted row brings it back to the table, so it is
                        ' then removed outright. An added row becomes Detached after
                        ' RejectChanges, which is why the RowState check comes before Rows.Remove.
                        deleted.Value.RejectChanges()
                        If deleted.Value.RowState <> DataRowState.Detached Then
                            deleted.Value.Table.Rows.Remove(deleted.Value)
                        End If
                    Next

                    deletedRows.Clear()
                    deletedRows = Nothing

                End If
                If addedRows IsNot Nothing Then

                    For Each added In addedRows
                        added.Key.Dispose()

                        added.Value.RejectChanges()
                        If added.Value.RowState <> DataRowState.Detached Then
                            added.Value.Table.Rows.Remove(added.Value)
                        End If
                    Next

                    addedRows.Clear()
                    addedRows = Nothing
                End If
                ' The remaining images and the private DataSet are disposed before the base
                ' collection is cleared.
                For Each image As ValvivioImage In Items
                    image.Dispose()
                Next

                If _directTables IsNot Nothing Then
                    _directTables.Dispose()
                End If
                MyBase.ClearItems()
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
