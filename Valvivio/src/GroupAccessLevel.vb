' Base class for access levels that tie a Group to a TimeZone within a parent Site. Both are
' stored as foreign-key IDs in a DataRow, and the resolved objects are cached. The getters resolve
' lazily, from the site's Groups and from ApplicationSettings.TimeZones. The TimeZone setter
' validates the value, records the old value in the property history, then writes the row and
' notifies listeners. RejectChanges and CheckForChanges both lead into RaisePropertyChangedEvents,
' which drops the time zone cache so readers get the ID now in the row.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization

<DataContract> Public MustInherit Class GroupAccessLevel
    Inherits UniqueBase

#Region "Fields"

    Private _group As Group
    Private _timeZone As TimeZone

#End Region 'Fields

#Region "Properties"

    Protected Shared ReadOnly TimeZoneEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZone")
    ''' <summary>
    ''' Built once per instance and reused by the TimeZone setter, while Item builds its own context
    ''' on each call.
    ''' </summary>
    Dim TimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZone"}

    ''' <summary>
    ''' Returns if this object was modified
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Any state other than Unchanged counts, so Added, Modified, Deleted and Detached rows
            ' all report as modified.
            Return Not _row.RowState = DataRowState.Unchanged
        End Get
    End Property

    ''' <summary>
    ''' Returns the group for this access level
    ''' </summary>
    <DataMember(Name:="Group")>
    Public Property [Group] As Group
        Get
            ' Resolved from the parent Site on first read, and Parent must be a Site or the cast
            ' throws. FirstOrDefault leaves Nothing when no group matches Group_ID, so the lookup
            ' repeats on every later read.
            If _group Is Nothing Then
                _group = CType(Parent, Site).Groups.FirstOrDefault(
                    Function(x) Object.Equals(x.ID, _row("Group_ID"))
                )
            End If
            Return _group
        End Get
        Protected Set(ByVal value As Group)
            _group = value
            _row("Group_ID") = value.ID
        End Set
    End Property

    ''' <summary>
    ''' Returns/Sets the time zone that dictates the schedule for this relationship
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredTimeZone", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)), DataMember(Name:="Schedule")>
    Public Property TimeZone As TimeZone
        Get
            ' RaisePropertyChangedEvents clears this cache, so after a reject or a detected change
            ' the ID is looked up again in the application-wide list.
            If _timeZone Is Nothing Then
                _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(
                    Function(x) Object.Equals(x.ID, _row("TimeZone_ID"))
                )
            End If
            Return _timeZone
        End Get
        Set(ByVal value As TimeZone)
            ' Runs first, so a value failing the Required rule, such as Nothing, throws
            ' ValidationException before the history, cache or row are touched.
            Validator.ValidateProperty(value, TimeZoneValidationContext)
            ' Me.TimeZone reads the old value, resolving it if it is not yet cached, so the
            ' history entry holds what is being replaced.
            _propertyHistory.Add("TimeZone", Me.TimeZone, Me, False, "", True, Nothing)
            _timeZone = value
            _row("TimeZone_ID") = value.ID
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property

#End Region 'Properties

#Region "Methods"

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' A row version above the highest version the caller knows means the stored row changed
        ' since it was last seen, so every property is re-announced.
        If OriginalRowVersion > maxRowVersion Then
            ' Detected change
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errorStr As String = String.Empty
            Select Case propertyName
                Case "TimeZone"
                    Dim errors As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
                    Dim context = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                    Try
                        ' The value is read by name through TypeDescriptor and checked against
                        ' that property's attributes. An empty result list leaves errorStr empty.
                        Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), context, errors)
                        If errors.Count > 0 Then
                            Dim sb = New Text.StringBuilder
                            For Each notValid As System.ComponentModel.DataAnnotations.ValidationResult In errors
                                sb.AppendLine(notValid.ErrorMessage)
                            Next
                            errorStr = sb.ToString()
                        End If
                    Catch ex As ArgumentException
                        'just means you didn't pass in a property name in the previous call
                        'purely defensive coding ... this should never NOT have a property name
                    End Try
                ' Every other property falls back to the base class rules.
                Case Else : errorStr = MyBase.Item(propertyName)
            End Select
            Return errorStr
        End Get
    End Property

    ''' <summary>
    ''' Instantiates an object based on an existing DB entry
    ''' </summary>
    ''' <param name="row">The row of the DB table to connect to</param>
    ''' <param name="parentSite">The parent site</param>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
        MyBase.New(row, parentSite)
    End Sub

    Public Overrides Sub RejectChanges()
        ' Rolls back and notifies only when there is something to undo.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            RaisePropertyChangedEvents()
        End If
        ' Checked even when nothing was rolled back. A row left Detached is removed from the Site
        ' collection that matches its concrete subtype; any other subtype is left in place.
        If _row.RowState = DataRowState.Detached Then
            If TypeOf Me Is DoorGroupAccessLevel Then
                TryCast(Parent, Site).DoorGroupAccessLevels.Remove(Me)
            ElseIf TypeOf Me Is ElevatorGroupAccessLevel Then
                TryCast(Parent, Site).ElevatorGroupAccessLevels.Remove(Me)
            ElseIf TypeOf Me Is EPlexGroupAccessLevel Then
                TryCast(Parent, Site).EPlexGroupAccessLevels.Remove(Me)
            End If
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Cleared before notifying so that handlers reading TimeZone pick up the ID now in the
        ' row.
        _timeZone = Nothing
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub

#End Region 'Methods

End Class
