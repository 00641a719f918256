Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Valvivio.HelperClasses

''' <summary>
''' Lists every reader of every ACU in a site and whether it belongs to the site's alarm watch.
''' </summary>
Class AlarmWatchReadersViewModel
    Inherits ViewModelBase

#Region "Properties"
#Region "Simple Properties"

    ''' <summary>
    ''' Rebuilt by ConfigureForSite and patched by PanelsCollectionChanged; one entry per reader.
    ''' </summary>
    Public Property ReaderAssignments As ObservableCollection(Of AlarmWatchAssignmentViewModel)


    Private _site As Site
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            ' Unhook the old site first, otherwise its panel changes would keep editing this list.
            If (_site IsNot Nothing) Then  ' unhook the new item event of the collection...
                RemoveHandler CType(_site.Panels, MTObservableCollection(Of Panel)).CollectionChanged,
                           New NotifyCollectionChangedEventHandler(AddressOf PanelsCollectionChanged)
            End If

            ' Value must not be Nothing, and its Panels must be an MTObservableCollection(Of
            ' Panel); both are used immediately below.
            _site = value  ' set the property value

            ' hook the new item event of the collection...
            AddHandler CType(_site.Panels, MTObservableCollection(Of Panel)).CollectionChanged,
                          New NotifyCollectionChangedEventHandler(AddressOf PanelsCollectionChanged)

            ' set the command objects for the new property value
            ConfigureForSite(_site)

            ' let the world know we changed
            RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Cached and reused for every Site notification.
    ''' </summary>
    Private SitePropertyChangedEventArgs As New PropertyChangedEventArgs("Site")
#End Region


    Private _selectAll As Boolean
    Public Property SelectAll As Boolean
        Get
            Return _selectAll
        End Get
        Set(value As Boolean)
            ' Writing either value touches every reader: True adds all of them to the alarm watch,
            ' False removes all of them.
            _selectAll = value

            For Each assignment In ReaderAssignments
                assignment.IsInAlarmWatch = value
            Next
        End Set
    End Property
    Private SelectAllPropertyChangedEventArgs As New PropertyChangedEventArgs("SelectAll")
#End Region

    Public Sub New()
        ReaderAssignments = New ObservableCollection(Of AlarmWatchAssignmentViewModel)
        ' sort by ACU names -- it's the first level group
        Dim dv = CollectionViewSource.GetDefaultView(ReaderAssignments)
        ' The default view is shared, so every binding to ReaderAssignments sees this order.
        dv.SortDescriptions.Add(New SortDescription("Reader.Parent.Name", ListSortDirection.Ascending))
    End Sub

    Public Sub New(site As Site)
        Me.New()
        ' Sets the field directly and attaches the Panels handler here, as the Site setter does.
        _site = site
        AddHandler CType(_site.Panels, MTObservableCollection(Of Panel)).CollectionChanged,
                      New NotifyCollectionChangedEventHandler(AddressOf PanelsCollectionChanged)
        ConfigureForSite(site)
    End Sub

#Region "Command Configuration and Support"
    Private Sub ConfigureForSite(Site As Site)
        ' set the boolean
        _selectAll = False  ' set to false for now, but we'll see if the list is empty next

        ' so we can get a different set of readers...
        ReaderAssignments.Clear()

        ' get the readers and their assignment states...
        For Each reader In (From acu In Site.Panels.Where(Function(p) p.[GetType]() = GetType(ACU)).Cast(Of ACU)()
                            From r In acu.Readers
                            Select r)
            ReaderAssignments.Add(New AlarmWatchAssignmentViewModel(Site, reader))
        Next

        If (Site.AlarmWatch IsNot Nothing AndAlso
            Site.AlarmWatch.Readers IsNot Nothing) Then
            ' Compares counts, not members. With 3 watched readers and 3 assignments this gives
            ' True; an empty list always gives False.
            If Site.AlarmWatch.Readers.Count = ReaderAssignments.Count And ReaderAssignments.Count > 0 Then
                _selectAll = True
            End If
        End If

        ' let's let the world know
        RaisePropertyChangedEvent(Me, SitePropertyChangedEventArgs)
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)
    End Sub

    ' this routine gets executed when anything changes in the collection of Panels in the site....
    Private Sub PanelsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                ' we added something to the Panels collection...
                For i As Integer = 0 To e.NewItems.Count - 1
                    Dim obj = CType(e.NewItems(i), Panel)
                    If (TypeOf (obj) Is ACU) Then ' if the object added is an ACU, then add its readers
                        Dim acu = CType(obj, ACU)

                        ' add the readers that this ACU holds...
                        For Each reader In acu.Readers
                            ReaderAssignments.Add(New AlarmWatchAssignmentViewModel(Site, reader))
                        Next

                    End If
                Next

            Case NotifyCollectionChangedAction.Remove
                ' we removed something from the Panels collection...
                For i As Integer = 0 To e.OldItems.Count - 1
                    ' Reset, Replace and Move actions are not handled and leave the list as it is.
                    Dim obj = CType(e.OldItems(i), Panel)
                    If (TypeOf (obj) Is ACU) Then  ' if the object removed is an ACU clear out its readers
                        ' get the list of readers and the assignments in this concrete collection
                        For Each r In ReaderAssignments.ToList.FindAll(Function(x) x.Reader.Parent Is obj)
                            ' this should delete the reader assignment that we've added before!
                            ReaderAssignments.Remove(r)
                        Next

                    End If
                Next
        End Select

        ' Unlike ConfigureForSite, this can clear the flag. If the alarm watch or its reader list
        ' is Nothing, the previous value stays.
        If (Site.AlarmWatch IsNot Nothing AndAlso
            Site.AlarmWatch.Readers IsNot Nothing) Then
            If Site.AlarmWatch.Readers.Count = ReaderAssignments.Count And ReaderAssignments.Count > 0 Then
                _selectAll = True
            Else
                _selectAll = False
            End If
        End If

        ' let's let the world know
        RaisePropertyChangedEvent(Me, SelectAllPropertyChangedEventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' Always passes.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

End Class

''' <summary>
''' One row per reader. Its checked state is read from and written to the site's alarm watch, not
''' stored here.
''' </summary>
Class AlarmWatchAssignmentViewModel
    Inherits ViewModelBase
    ' The view model needs to hold on to the site and the reader so when a change is made,
    ' it can be reflected into the checked state of the reader...

#Region "Properties"
    Private _reader As Reader
    Public Property Reader As Reader
        Get
            Return _reader
        End Get
        Set(value As Reader)
            _reader = value
        End Set
    End Property

    Private _site As Site
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property

    Private _email As String

    Public Property IsInAlarmWatch As Boolean
        ' The assignment of this reader to the site's alarm watch...
        ' It really should be a ICommand call to change the assignment - for the MVVM pattern
        Get
            If Site IsNot Nothing AndAlso Reader IsNot Nothing Then
                ' Requires Site.AlarmWatch to be set whenever both Site and Reader are set.
                Return Site.AlarmWatch.Readers.Contains(Reader)
            End If
            Return False
        End Get
        Set(value As Boolean)
            If (Site IsNot Nothing AndAlso Reader IsNot Nothing) Then
                If (value) Then
                    ' The Contains check keeps a reader from being added to the watch twice.
                    If (Not Site.AlarmWatch.Readers.Contains(Reader)) Then
                        Site.AlarmWatch.Readers.Add(Reader)
                    End If
                Else
                    Site.AlarmWatch.Readers.Remove(Reader)
                End If
                RaisePropertyChangedEvent(Me, IsInAlarmWatchPropertyChangedEventArgs)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances, because the args carry only the property name.
    ''' </summary>
    Private Shared IsInAlarmWatchPropertyChangedEventArgs As New PropertyChangedEventArgs("IsInAlarmWatch")


#End Region

    Public Sub New(site As Site, reader As Reader)
        Me.Site = site
        Me.Reader = reader
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
