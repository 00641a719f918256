' Wraps one data row holding image bytes, an image type and a file extension, and adds permission
' checks, validation, change history and audit records on top of it. Setters validate and write
' straight into the row, so the row's RowState is the object's change state. Delete, Save,
' AcceptChanges and RejectChanges build, write, then finalise and clear the two cached system
' transactions, only for Device and Photo images. Shared helpers shrink encoded images toward a
' byte budget, first by lowering encoder quality and then, in one overload, by scaling pixel
' dimensions. They also check that bytes decode as an image and fit a file's bitmap inside a
' height and width.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Public Class ValvivioImage
    Inherits Base
    Implements INotifyPropertyChanged

#Region " Instance Variables "

    'System Transactions
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' _savedSystemTransaction holds the record written by Save, and the field above holds the one
    ''' built by Delete. AcceptChanges and RejectChanges finalise and clear both, and Dispose
    ''' disposes them.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region " Properties "

    ''' <summary>
    ''' A validation context per instance with MemberName "Image" lets Validator.ValidateProperty
    ''' check the Required attribute below against a candidate value before it reaches the row.
    ''' </summary>
    Private ImageValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Image"}
    ''' <summary>
    ''' Shared across all instances, so every Image change notification reuses one args object
    ''' instead of allocating.
    ''' </summary>
    Protected Shared ReadOnly ImageEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Image")
    <Required(ErrorMessageResourceName:="RequiredImage", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Image As Byte()
        Get
            ' The bytes live only in the row's "Contents" column, with no backing field, so
            ' DataRow change tracking covers them.
            Return CType(_row("Contents"), Byte())
        End Get
        Set

            ' The permission check runs first and only when the parent is a Person. A caller
            ' without the role gets a SecurityException before any validation, history entry or
            ' row write happens.
            If TypeOf (Parent) Is Person AndAlso Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") Then Throw New Security.SecurityException(String.Format(Utils.GetDataValidationResource("NoPermission"), Utils.GetResource(NameOf(My.Resources.CommonResources.EditPersonPhotos))))

            'check all Data Annotation attributes
            Validator.ValidateProperty(value, ImageValidationContext)

            'validate
            If Not IsContentValid(value) Then Throw New ValidationException(Utils.GetDataValidationResource("InvalidImage"))

            'set the backing fields
            _propertyHistory.Add(NameOf(Image), value, Me, False, "Image Contents", False, Nothing)
            ' The history entry is added before the row changes. A ValidationException from either
            ' check above therefore leaves both history and row untouched.
            _row("Contents") = value

            'raise event
            OnPropertyChanged(ImageEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The setter is private, records no history and raises no event. RaisePropertyChangedEvents
    ''' also leaves Type out.
    ''' </summary>
    Private TypeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Type"}
    <Required(ErrorMessageResourceName:="RequiredImageType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    EnumDataType(GetType(Valvivio.Enums.ImageType), ErrorMessageResourceName:="RequiredImageType", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Type As Valvivio.Enums.ImageType
        Get
            ' The stored column value is cast to the enum. Type drives which images get audit
            ' records and what GetSite and GetName return.
            Return CType(_row("Type"), Valvivio.Enums.ImageType)
        End Get
        Private Set

            'check all Data Annotation attributes
            Validator.ValidateProperty(Value, TypeValidationContext)

            'set the backing fields
            _row("Type") = Value

        End Set
    End Property

    ''' <summary>
    ''' Validation works as for Image: the Required and EnumDataType attributes below are checked
    ''' through this member-named context before the row is written.
    ''' </summary>
    Private ExtensionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Extension"}
    Protected Shared ReadOnly ExtensionEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Extension")
    <Required(ErrorMessageResourceName:="RequiredImageExtension", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    EnumDataType(GetType(Valvivio.Enums.ImageExtension), ErrorMessageResourceName:="RequiredImageExtension", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Extension As Valvivio.Enums.ImageExtension
        Get
            Return CType(_row("Extension"), Valvivio.Enums.ImageExtension)
        End Get
        Set

            'check all Data Annotation attributes
            Validator.ValidateProperty(Value, ExtensionValidationContext)

            'set the backing fields
            _propertyHistory.Add(NameOf(Extension), Value, Me, False, "", True, Nothing)
            ' The row column is written only after validation succeeds and the history entry is
            ' added. The event follows the write, so handlers read the new value.
            _row("Extension") = Value

            'raise event
            OnPropertyChanged(ExtensionEventArgs)
        End Set
    End Property

    'WasModified
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            ' True for Added, Modified, Deleted and Detached rows, so a freshly created,
            ' never-saved image counts as modified.
            Return Me._row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    'reference to the row being used in this object (for DAL usage only)
    Friend ReadOnly Property ImageRow() As DataRow
        Get
            ' Returns the live row itself, so DAL code that changes it bypasses the setters'
            ' validation and history.
            Return Me._row
        End Get
    End Property

#End Region

#Region " Constructors "

    'standard constructor takes the values from the database
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentObject As Object)
        ' Wraps an existing row; parentObject becomes Parent, which the permission check, GetSite
        ' and GetName all read.
        MyBase.New(row, parentObject)
    End Sub

    'for subclasses
    Protected Friend Sub New(ByVal row As DataRow)
        ' Supplies no parent, so any Parent-based logic depends on what the base class does with
        ' it.
        MyBase.New(row)
    End Sub

    'new constructor creates new row & sets initial values
    Public Sub New(ByVal parentObject As Object, ByVal objectImage As Byte(), ByVal imageType As Valvivio.Enums.ImageType, ByVal extension As Valvivio.Enums.ImageExtension)
        ' DAL.ValvivioImage.Create builds the row from the arguments. It is told whether a parent
        ' exists and gets Nothing in place of a table.
        MyBase.New(DAL.ValvivioImage.Create(objectImage, imageType, extension, parentObject IsNot Nothing, Nothing), parentObject)
    End Sub
    Public Sub New(ByVal parentObject As Object, ByVal objectImage As Byte(), ByVal imageType As Valvivio.Enums.ImageType, ByVal extension As Valvivio.Enums.ImageExtension, ByVal imageTable As DataTable)
        ' Same as above, but lets the caller supply the DataTable the new row is built for.
        MyBase.New(DAL.ValvivioImage.Create(objectImage, imageType, extension, parentObject IsNot Nothing, imageTable), parentObject)
    End Sub


#End Region

#Region " Base Class Overrides "

    'prepare objects for saving
    Friend Sub PreSave()
        ' Called by Save for every row not in the Deleted state, just before the DAL save.
        DAL.ValvivioImage.Add(Me._row)
    End Sub

    'delete (actually marks the object for deletion)
    Protected Friend Overrides Sub Delete()

        'do not call base delete

        'store the deleted locally
        If Me._row.RowState <> DataRowState.Deleted AndAlso (Me.Type = Enums.ImageType.Device Or Me.Type = Enums.ImageType.Photo) Then
            ' The Deleted record is built before the row goes to the DAL delete, while Type, site
            ' and name can still be read from it. The Nothing check keeps a repeated Delete from
            ' building a second record.
            If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, CType(Me.GetSite(), Site), "", CType(Me.GetName(), String))
        End If

        'delete the row
        DAL.ValvivioImage.Delete(Me._row)

    End Sub

    'save
    Friend Sub Save(ByVal transaction As DbTransaction)

        ' This starting value is always replaced by one of the three branches below.
        Dim systemTransactionType = New Enums.SystemTransactionType

        ' Detached or Added rows are saved as Created, Deleted rows as Deleted, and Modified or
        ' Unchanged rows as Updated.
        If Me._row.RowState = DataRowState.Detached Or Me._row.RowState = DataRowState.Added Then
            systemTransactionType = Enums.SystemTransactionType.Created
        ElseIf Me._row.RowState = DataRowState.Deleted Then
            systemTransactionType = Enums.SystemTransactionType.Deleted
        Else
            systemTransactionType = Enums.SystemTransactionType.Updated
        End If

        If Me._row.RowState <> DataRowState.Deleted Then Me.PreSave()

        ' The row is saved in the caller's DbTransaction, and the audit records below use the same
        ' one, so all of them commit or roll back together.
        DAL.ValvivioImage.Save(Me._row, transaction)

        ' Once Delete has built a record, no Created or Updated record is written. Only the
        ' Deleted record is saved, below.
        If _deletedSystemTransaction Is Nothing Then

            ' An Updated save with an empty history writes no record. For example, an Unchanged
            ' row saved again gives Updated, Count 0, and is skipped, while a new row always
            ' passes.
            If systemTransactionType <> Enums.SystemTransactionType.Deleted AndAlso (Me._propertyHistory.Count > 0 OrElse systemTransactionType = Enums.SystemTransactionType.Created) Then

                If Me.Type = Enums.ImageType.Device Or Me.Type = Enums.ImageType.Photo Then

                    ' The record is kept in the field so AcceptChanges or RejectChanges can
                    ' finalise it after the database transaction ends.
                    _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransactionType, New List(Of Object)({Me}), Me._propertyHistory, CType(Me.GetSite(), Site), Nothing, CType(Me.GetName(), String))
                    _savedSystemTransaction.Save(transaction)

                End If

            End If

        End If

        If Not _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction.Save(transaction)

    End Sub

    'accept changes
    Friend Sub AcceptChanges()

        ' Accepts the row, empties the history and finalises both cached records. The next Save
        ' then starts with no leftover history or transactions.
        DAL.ValvivioImage.AcceptChanges(Me._row)
        Me._propertyHistory.Clear()
        If Not Me._savedSystemTransaction Is Nothing Then Me._savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing

        If Not Me._deletedSystemTransaction Is Nothing Then Me._deletedSystemTransaction.AcceptChanges()
        _deletedSystemTransaction = Nothing

    End Sub

    'reject changes
    Public Overrides Sub RejectChanges()

        'reject changes
        If Me._row.RowState <> DataRowState.Detached AndAlso Me._row.RowState <> DataRowState.Unchanged Then
            ' Rejecting an Added row detaches it, so events are raised only if the row is still
            ' attached and its restored values can be read.
            Me._row.RejectChanges()
            If Me._row.RowState <> DataRowState.Detached Then Me.RaisePropertyChangedEvents()
        End If
        Me._propertyHistory.Clear()
        If Not Me._savedSystemTransaction Is Nothing Then Me._savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing

        If Not Me._deletedSystemTransaction Is Nothing Then Me._deletedSystemTransaction.RejectChanges()
        _deletedSystemTransaction = Nothing

    End Sub

    'raises all events for all properties (as though the object was being loaded)
    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Image and Extension are announced.
        OnPropertyChanged(ImageEventArgs)
        ' Only Image and Extension are announced; Type has no event.
        OnPropertyChanged(ExtensionEventArgs)
    End Sub

    'refreshes the object without checking for local changes
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Int64)
        'should never call this for child objects
        Throw New NotImplementedException
    End Sub

#End Region

#Region " Image Site Name "

    ''' <summary>
    ''' No return type is declared, so the result is Object and callers cast it to Site. Only a
    ''' Device image whose parent is not a DefaultDeviceImage, DeviceStatusImage, Gateway or Router
    ''' yields a value: the parent's grandparent. Every other case returns Nothing.
    ''' </summary>
    Public Function GetSite()
        Select Case Type
            Case Valvivio.Enums.ImageType.Device
                If TypeOf (Parent) Is DefaultDeviceImage OrElse TypeOf (Parent) Is DeviceStatusImage OrElse TypeOf (Parent) Is Gateway OrElse TypeOf (Parent) Is Router Then Return Nothing Else Return CType(Parent.parent.parent, Site)
            Case Valvivio.Enums.ImageType.BusinessCard
                Return Nothing
            Case Valvivio.Enums.ImageType.Photo
                Return Nothing
            Case Valvivio.Enums.ImageType.ID
                Return Nothing
            Case Valvivio.Enums.ImageType.Template
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region " Image Name "

    ''' <summary>
    ''' Builds the display name stored in audit records. For example, a Device image whose parent is
    ''' named "Pump 1" and whose grandparent is named "Hall" gives "Device Image: Hall - Pump 1". A
    ''' Router parent takes that last branch too.
    ''' </summary>
    Public Function GetName()
        Select Case Type
            Case Valvivio.Enums.ImageType.Device
                If TypeOf (Parent) Is DefaultDeviceImage Then
                    Dim ddi As DefaultDeviceImage = TryCast(Parent, DefaultDeviceImage)
                    Return "Default Device Image: " & Utils.GetEnumResource(ddi.Type.ToString)
                ElseIf TypeOf (Parent) Is DeviceStatusImage Then
                    Dim dsi As DeviceStatusImage = TryCast(Parent, DeviceStatusImage)
                    Return "Device Status Image: " & Utils.GetEnumResource(dsi.Status.ToString)
                ElseIf TypeOf (Parent) Is Gateway Then
                    Return "Device Image: " & Parent.Name
                Else
                    Return "Device Image: " & Parent.Parent.Name & " - " & Parent.Name
                End If
            Case Valvivio.Enums.ImageType.BusinessCard
                Return Nothing
            Case Valvivio.Enums.ImageType.Photo
                Return Parent.Name
            Case Valvivio.Enums.ImageType.ID
                Return Nothing
            Case Valvivio.Enums.ImageType.Template
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function

#End Region

#Region " Image Methods "

    ''' <summary>
    ''' The jpe, jpeg and jpg extensions, and also hdp, jxr and wdp, all map to Jpeg. Any unlisted
    ''' extension yields Nothing, so the resize below fails on format.Guid, logs the error and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetImageFormat(imageExtension As Enums.ImageExtension) As ImageFormat
        Select imageExtension
            Case Enums.ImageExtension.bmp
                Return ImageFormat.Bmp
            Case Enums.ImageExtension.gif
                Return ImageFormat.Gif
            Case Enums.ImageExtension.jpe, Enums.ImageExtension.jpeg, Enums.ImageExtension.jpg, Enums.ImageExtension.hdp, Enums.ImageExtension.jxr, Enums.ImageExtension.wdp
                Return ImageFormat.Jpeg
            Case Enums.ImageExtension.png
                Return ImageFormat.Png
            Case Enums.ImageExtension.tif, Enums.ImageExtension.tiff
                Return ImageFormat.Tiff
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Both limits are setting values times 256 * 1024. For example, settings of 4 and 2 give
    ''' 1,048,576 and 524,288 bytes. Resizing happens only when the image exceeds the first limit
    ''' and both limits are positive.
    ''' </summary>
    Public Shared Function ResizeImage(objectImage As Byte(), extensionType As Enums.ImageExtension) As Byte()

        Dim extension = GetImageFormat(extensionType)
        Dim photoSizeOverThreshhold = ApplicationSettings.AppSettings.ReducePhotosOverSize * 256 * 1024
        Dim targetSize = ApplicationSettings.AppSettings.ReducePhotosToSize * 256 * 1024

        If objectImage.Length > photoSizeOverThreshhold And photoSizeOverThreshhold > 0 And targetSize > 0 Then
            objectImage = ResizeImage(objectImage, targetSize, extension)
        End If

        ' Nothing here can only come from the inner resize, which logs its exception and returns
        ' Nothing. The caller gets an ArgumentException instead.
        If objectImage Is Nothing Then
            Throw New ArgumentException("Something went wrong resizing the image (see log for more details)", NameOf(objectImage))
        End If

        Return objectImage
    End Function

    ''' <summary>
    ''' Returns the first installed encoder whose FormatID matches, or Nothing when none does, which
    ''' skips the quality loop in every resize method.
    ''' </summary>
    Private Shared Function GetEncoder(formatID As Guid) As ImageCodecInfo

        Return ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(codec As ImageCodecInfo) (Object.Equals(codec.FormatID, formatID)))

    End Function

    ''' <summary>
    ''' There are two phases. First the original is re-encoded at quality 90, 85 and so on down to
    ''' 15, at most 16 passes, stopping once the output fits targetImageSize. If the output is still
    ''' too big, the pixel dimensions are scaled down and saved with the format's default encoder.
    ''' </summary>
    Public Shared Function ResizeImage(originalImage As Byte(), targetImageSize As Integer, format As ImageFormat) As Byte()
        Try
            Dim result = originalImage
            Dim encoderQuality = 90
            Dim imageCodecInfo = GetEncoder(format.Guid)

            If imageCodecInfo IsNot Nothing Then
                Do While result.Length > targetImageSize AndAlso encoderQuality > 10
                    Dim encoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, encoderQuality)
                    Dim encoderParameters = New EncoderParameters(1)
                    encoderParameters.Param(0) = encoderParameter

                    ' Each pass decodes originalImage again rather than the previous pass's
                    ' output, so quality losses do not stack.
                    Using msOrg = New MemoryStream(originalImage)
                        Using bmOrg = New Bitmap(msOrg)
                            Using msTrg = New MemoryStream()
                                bmOrg.Save(msTrg, imageCodecInfo, encoderParameters)
                                result = msTrg.ToArray()
                            End Using
                        End Using
                    End Using

                    encoderQuality -= 5
                Loop
            End If

            ' A re-encode can grow the data, for example for a PNG source, so the smaller original
            ' is kept in that case.
            If result.Length > originalImage.Length Then
                result = originalImage
            End If

            If result.Length > targetImageSize Then
                Using msOrg = New MemoryStream(originalImage)
                    ' The ratio is the original's byte length over the target, applied to each
                    ' side. For example, 2,000,000 bytes against 500,000 gives 4, so 4000x3000
                    ' becomes 1000x750, one sixteenth of the pixels.
                    Dim ratio As Single = originalImage.Length / targetImageSize

                    Using bmOrg = New Bitmap(msOrg)
                        Dim targetW = CInt(bmOrg.Width / ratio)
                        Dim targetH = CInt(bmOrg.Height / ratio)

                        Using bmTrg = New Bitmap(targetW, targetH)
                            Using g = Graphics.FromImage(bmTrg)
                                Using msTrg = New MemoryStream()
                                    g.SmoothingMode = SmoothingMode.HighQuality
                                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                                    g.DrawImage(bmOrg, New Rectangle(0, 0, targetW, targetH))
                                    bmTrg.Save(msTrg, format)
                                    result = msTrg.ToArray()
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End If

            originalImage = Nothing

            Return result
        Catch ex As Exception
            ' The full exception text and stack trace are logged, each followed by a newline. Any
            ' failure, including an undecodable image or a Nothing format, returns Nothing, so
            ' callers must check.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs only the quality phase of ResizeImage. There is no dimension scaling and no comparison
    ''' with the original, so the result can still exceed targetImageSize or even be larger than the
    ''' input.
    ''' </summary>
    Public Shared Function ResizeImageByQuality(originalImage As Byte(), targetImageSize As Integer, format As ImageFormat) As Byte()
        Try
            Dim result = originalImage
            Dim encoderQuality = 90
            Dim imageCodecInfo = GetEncoder(format.Guid)

            If imageCodecInfo IsNot Nothing Then
                Do While result.Length > targetImageSize AndAlso encoderQuality > 10
                    Dim encoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, encoderQuality)
                    Dim encoderParameters = New EncoderParameters(1)
                    encoderParameters.Param(0) = encoderParameter

                    Using msOrg = New MemoryStream(originalImage)
                        Using bmOrg = New Bitmap(msOrg)
                            Using msTrg = New MemoryStream()
                                bmOrg.Save(msTrg, imageCodecInfo, encoderParameters)
                                result = msTrg.ToArray()
                            End Using
                        End Using
                    End Using

                    encoderQuality -= 5
                Loop
            End If

            originalImage = Nothing

            Return result
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' notUsed is never read; it only gives this overload a different signature from the Byte() one
    ''' below, since Visual Basic cannot overload on return type alone. The input stream is read
    ''' from its current position and then closed.
    ''' </summary>
    Public Shared Function ResizeImageByQuality(originalStream As Stream, targetImageSize As Integer, format As ImageFormat, notUsed As Boolean) As Stream
        Try
            Dim origFile = GetStreamAsByteArray(originalStream)
            Dim result = origFile
            Dim encoderQuality = 90
            Dim imageCodecInfo = GetEncoder(format.Guid)

            If imageCodecInfo IsNot Nothing Then
                Do While result.Length > targetImageSize AndAlso encoderQuality > 10
                    Dim encoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, encoderQuality)
                    Dim encoderParameters = New EncoderParameters(1)
                    encoderParameters.Param(0) = encoderParameter

                    Using msOrg = New MemoryStream(origFile)
                        Using bmOrg = New Bitmap(msOrg)
                            Using msTrg = New MemoryStream()
                                bmOrg.Save(msTrg, imageCodecInfo, encoderParameters)
                                result = msTrg.ToArray()
                            End Using
                        End Using
                    End Using

                    encoderQuality -= 5
                Loop
            End If

            ' The returned MemoryStream wraps the final bytes and starts at position 0.
            Dim retValue As New MemoryStream(result)

            'finished use the garbage collector
            origFile = Nothing
            result = Nothing

            Return retValue
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same quality loop as above over a stream read from its current position. The source stream
    ''' is closed by GetStreamAsByteArray and the bytes are returned directly.
    ''' </summary>
    Public Shared Function ResizeImageByQuality(originalStream As Stream, targetImageSize As Integer, format As ImageFormat) As Byte()
        Try
            Dim origFile = GetStreamAsByteArray(originalStream)
            Dim result = origFile
            Dim encoderQuality = 90
            Dim imageCodecInfo = GetEncoder(format.Guid)

            If imageCodecInfo IsNot Nothing Then
                Do While result.Length > targetImageSize AndAlso encoderQuality > 10
                    Dim encoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, encoderQuality)
                    Dim encoderParameters = New EncoderParameters(1)
                    encoderParameters.Param(0) = encoderParameter

                    Using msOrg = New MemoryStream(origFile)
                        Using bmOrg = New Bitmap(msOrg)
                            Using msTrg = New MemoryStream()
                                bmOrg.Save(msTrg, imageCodecInfo, encoderParameters)
                                result = msTrg.ToArray()
                            End Using
                        End Using
                    End Using

                    encoderQuality -= 5
                Loop
            End If

            'finished use the garbage collector
            origFile = Nothing

            Return result
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the bytes from the current position to the end, so the stream must support Length. Lengths
    ''' above Int32.MaxValue throw OverflowException. The caller's stream is closed and disposed
    ''' here.
    ''' </summary>
    Private Shared Function GetStreamAsByteArray(stream As Stream) As Byte()

        ' Only the bytes from the current position onward are counted, so a stream already read to
        ' the end yields an empty array.
        Dim streamLength = Convert.ToInt32(stream.Length - stream.Position)
        Dim fileData As Byte() = New Byte(streamLength - 1) {}

        ' Read the file into a byte array
        Dim offset As Integer = 0
        While offset < streamLength
            ' Read may return fewer bytes than asked, so the loop keeps filling at the new offset.
            ' If the stream ends early, the unfilled tail of the array stays zero.
            Dim bytesRead As Integer = stream.Read(fileData, offset, streamLength - offset)
            If bytesRead <= 0 Then Exit While
            offset += bytesRead
        End While
        stream.Flush()
        stream.Close()
        stream.Dispose()

        Return fileData

    End Function

    ''' <summary>
    ''' Nothing is invalid. Otherwise the bytes must decode through Image.FromStream, and only an
    ''' ArgumentException marks them invalid; any other exception reaches the caller, including the
    ''' Image setter.
    ''' </summary>
    Public Shared Function IsContentValid(ByVal content As Byte()) As Boolean
        If content Is Nothing Then Return False
        Dim retVal = True
        Try
            Using ms As New MemoryStream(content)
                Using img = System.Drawing.Image.FromStream(ms)
                    retVal = True
                End Using
            End Using
        Catch ex As ArgumentException
            retVal = False
        End Try
        ' Assigning to the function name sets the value the function returns.
        IsContentValid = retVal
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist, and a Nothing format falls back to Bmp. The
    ''' stream returned is always rewound to the start.
    ''' </summary>
    Public Shared Function ResizeBitmapToFitDimensions(fileName As String, imageExt As ImageFormat, height As Double, ByVal width As Double) As MemoryStream
        Dim isMaintainingSettings As Boolean = False
        If imageExt Is Nothing Then imageExt = ImageFormat.Bmp
        Dim retValue As MemoryStream = Nothing

        If File.Exists(fileName) Then
            Using fil As FileStream = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using bmp As Bitmap = New Bitmap(fil)
                    Dim imageWidth As Integer = bmp.Width
                    Dim imageHeight As Integer = bmp.PhysicalDimension.Height
                    Dim bitMapRes As Integer = 96
                    Dim bmResX As Single = bmp.HorizontalResolution
                    Dim bmResY As Single = bmp.VerticalResolution
                    ' Sizes are normalised to 96 dpi only to decide whether shrinking is needed.
                    ' For example, 3000 px at 300 dpi counts as 960. At 96 dpi or less, the raw
                    ' pixel size is used instead.
                    Dim bmPixelWidth As Integer = imageWidth * (bitMapRes / bmResX)
                    Dim bmPixelHeight As Integer = imageHeight * (bitMapRes / bmResY)
                    If bmResX <= 96 And bmResY <= 96 Then
                        bmPixelWidth = imageWidth
                        bmPixelHeight = imageHeight
                    End If
                    Dim maxHeight As Double = height
                    Dim maxWidth As Double = width

                    ' isMaintainingSettings is never set to True, so the branch depends only on
                    ' both bounds being positive and the format not being GIF. Otherwise the
                    ' bitmap is re-saved unchanged in the given format.
                    If Not isMaintainingSettings AndAlso (maxHeight > 0 And maxWidth > 0) AndAlso Not imageExt Is ImageFormat.Gif Then

                        If bmPixelWidth > maxWidth Or bmPixelHeight > maxHeight Then

                            ' Each pass removes 5% from both sides, keeping the aspect ratio
                            ' roughly, until both fit. The loop tests raw pixels, while the check
                            ' above used the dpi-adjusted size.
                            While imageWidth > maxWidth Or imageHeight > maxHeight
                                imageHeight = imageHeight - (imageHeight * 0.05)
                                imageWidth = imageWidth - (imageWidth * 0.05)
                            End While

                        End If

                        ' The redraw below runs even when no shrinking was needed, so such images
                        ' are redrawn at their original size.
                        Using newBMP As Bitmap = New Bitmap(imageWidth, imageHeight)
                            ' Copies the source dpi onto the new bitmap, so the saved file keeps
                            ' the original resolution metadata.
                            newBMP.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
                            Using newGraphic As Graphics = Graphics.FromImage(newBMP)

                                retValue = New MemoryStream()
                                newGraphic.CompositingQuality = CompositingQuality.HighQuality
                                newGraphic.SmoothingMode = SmoothingMode.AntiAlias
                                newGraphic.InterpolationMode = InterpolationMode.HighQualityBicubic
                                newGraphic.PixelOffsetMode = PixelOffsetMode.HighQuality
                                newGraphic.DrawImage(bmp, New Rectangle(0, 0, imageWidth, imageHeight))
                                newBMP.Save(retValue, imageExt)

                            End Using
                        End Using
                    Else
                        retValue = New MemoryStream()
                        bmp.Save(retValue, imageExt)
                    End If
                End Using
            End Using
        End If

        ' Rewound so the caller can read the encoded image from the start.
        If Not retValue Is Nothing Then retValue.Seek(0, SeekOrigin.Begin)
        Return retValue
    End Function

#End Region

#Region "Events"

    'IPropertyChange
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The event is raised inside a delegate passed to MTDispatchHelper.BeginInvoke rather than
    ''' directly, so when handlers run depends on that helper.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub()
                                         RaiseEvent PropertyChanged(Me, e)
                                     End Sub)
    End Sub

#End Region

#Region " IDisposable Support "

    ' IDisposable
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposedValue Then
            ' If disposing equals true, dispose all managed 
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                If Not _deletedSystemTransaction Is Nothing Then
                    ' Both cached system transactions are disposed and cleared. Base disposal runs
                    ' on every call, and disposedValue is set only after it.
                    _deletedSystemTransaction.Dispose()
                    _deletedSystemTransaction = Nothing
                End If

                If Not _savedSystemTransaction Is Nothing Then
                    _savedSystemTransaction.Dispose()
                    _savedSystemTransaction = Nothing
                End If

            End If
        End If
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub


#End Region

End Class
