Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
''' <summary>
''' Wraps one stored row for a device status and keeps at most one picture for it. Every change to
''' the picture is saved to the database at once.
''' </summary>
Public Class DeviceStatusImage
    Inherits UniqueBase

    Private _photos As ValvivioImageList
    ''' <summary>
    ''' Declared without a type, so it holds the ValidationContext as Object.
    ''' </summary>
    Private PhotoValidationContext

    Protected Shared ReadOnly PhotoEventArgs As New PropertyChangedEventArgs("Photo")

    'readonly stuff - nothing to do

    Public ReadOnly Property Status As Enums.DeviceStatusImages
        Get
            Return _row("Status")
        End Get
    End Property

    'callHandler-type fields

    Property Photo As ValvivioImage
        Get
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            ' Only the first entry is the picture. Count converts to Boolean, so any non-zero
            ' count is True.
            If _photos.Count Then Return _photos.Item(0) Else Return Nothing
        End Get
        Set(value As ValvivioImage)
            If _photos Is Nothing Then _photos = New ValvivioImageList(Me)
            'first clear out any photos
            'we're only storing one photo for now as there is no Interface for viewing/browsing other photos
            If value IsNot Nothing And _photos.Count = 0 Then
                _photos.Add(value)
            Else
                If _photos.Count > 0 Then
                    _photos.Remove(_photos.Item(0))
                End If

                If value IsNot Nothing Then
                    _photos.Add(value)
                End If
            End If
            ' Saving happens on every assignment. Bound views are told of the change whether or
            ' not the save worked.
            savePhoto()
            OnPropertyChanged(PhotoEventArgs)
        End Set
    End Property

    Protected Friend Sub new(ByVal row As DataRow)
        MyBase.new(row)
        PhotoValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Photo"}
        _photos = New ValvivioImageList(Me)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(PhotoEventArgs)
    End Sub

    Friend Sub PropertyWasChanged()
        'this sub is only used to simulate the property being changed so that we can bind to it
        RaisePropertyChangedEvents()
    End Sub

    'responds to a call to check for changes immediately sent from the parent collection
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Throw New NotImplementedException

    End Sub

    Protected Friend Overrides Sub Delete()
        ' Deleting only clears the picture through the setter, which saves straight away.
        ' MyBase.Delete is not called here.
        Photo = Nothing
    End Sub

    Private Sub SavePhoto()
        Dim validData As Boolean = False
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Using cn = DAL.Common.GetNewConnection
                ' Any failure to open the connection marks the database unreachable and stops
                ' before the list edits are accepted or rejected.
                Try
                    cn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                ' The picture save and the removal of other linked pictures share one transaction,
                ' so either both apply or neither does.
                Using tn = cn.BeginTransaction
                    Try
                        _photos.Save(tn)
                        'clear out any references to stored images
                        'we only ever maintain one photo so if this save is working, any others must be unwanted
                        If Photo IsNot Nothing Then DAL.JoinImageLookup.ClearImages(ID, Photo.ID, tn)
                        tn.Commit()
                        validData = True
                    Catch ex As Exception
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        tn.Rollback()
                    End Try
                End Using
            End Using
            ' When the database is marked unreachable, none of this runs, and the list keeps its
            ' pending edits.
            If validData Then
                _photos.AcceptChanges()                 'the changes were saved successfully, no onwards management is needed for the photo collection
                _photos.Refresh(False) 'reload the photos
            Else
                _photos.RejectChanges()
            End If
        End If
    End Sub

    Friend Sub Refresh()
        If _photos IsNot Nothing Then
            _photos.Refresh(False)
            OnPropertyChanged(PhotoEventArgs)
        End If
    End Sub

End Class
