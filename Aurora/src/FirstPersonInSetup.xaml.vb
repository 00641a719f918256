' Lets the user choose which readers of a site belong to a time zone's first-person-in list.
' Readers from every ACU panel of the Site in DataContext are cached in _siteReaders. For the
' chosen TimeZone they are split into its FirstPersonIn list, shown in CurrentFPI, and the rest,
' held in _availableReadersSource and shown in AvailableReaders. Changing TimeZone or DataContext
' rebuilds both lists, and the click handlers move readers between them.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Valvivio.HelperClasses
Imports System.Windows
Imports Valvivio.ResourceTools
Imports valvivio.data

''' <summary>
''' TimeZone may be set before the control loads; it is kept in _timeZone and applied again when
''' Loaded runs the DataContextChanged handler.
''' </summary>
Public Class FirstPersonInSetup
    Friend Property TimeZone As TimeZone
        Get
            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' The available list is emptied first. If the settings lookup fails, it stays empty
            ' and unbound.
            _availableReadersSource.Clear()
            _timeZone = value
            Dim site = TryCast(DataContext, Site)
            If site IsNot Nothing Then
                ' The settings entry is matched to the chosen time zone. A Nothing time zone gives
                ' Nothing, which unbinds both grids below.
                _timeZoneSettings = If(_timeZone Is Nothing, Nothing, site.TimeZones.FirstOrDefault(Function(tzs) tzs.TimeZone = _timeZone))

                If _timeZoneSettings IsNot Nothing Then
                    CurrentFPI.ItemsSource = _timeZoneSettings.FirstPersonIn

                    If _timeZoneSettings.FirstPersonIn IsNot Nothing Then
                        ' This relies on _siteReaders, which is filled only by DataContextChanged.
                        ' Example: the site has readers A, B and C, and FirstPersonIn holds B, so
                        ' A and C become available.
                        Dim availableDoors = (From r In _siteReaders Select r Where Not _timeZoneSettings.FirstPersonIn.Contains(r))

                        For Each dr In availableDoors
                            _availableReadersSource.Add(dr)
                        Next
                    End If
                    AvailableReaders.ItemsSource = _availableReadersSource
                Else
                    AvailableReaders.ItemsSource = Nothing
                    CurrentFPI.ItemsSource = Nothing
                End If
            End If

        End Set
    End Property

    Private _timeZone As TimeZone
    Private _timeZoneSettings As TimeZoneSettingsBySite
    Private _siteReaders As ObservableCollection(Of Reader) = New ObservableCollection(Of Reader)
    Private _availableReadersSource As ObservableCollection(Of Reader) = New ObservableCollection(Of Reader)
    Private _site As Site

    Private Sub FirstPersonInSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        FirstPersonInSetup_DataContextChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds the reader cache for a new Site. Loaded calls it with Nothing as the event args, so
    ''' nothing here reads e.
    ''' </summary>
    Private Sub FirstPersonInSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Changes before Loaded are picked up when Loaded fires.
        If Not IsLoaded Then Return
        ' The handler is detached from the previous site so its panel changes no longer reach this
        ' control. _site is cleared so an early return leaves nothing attached.
        If _site IsNot Nothing Then RemoveHandler _site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
        _site = Nothing
        ' Without a database connection, an error is shown and the grids keep whatever they were
        ' bound to.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            Dim site = TryCast(DataContext, Site)
            If site IsNot Nothing Then
                If _siteReaders Is Nothing Then _siteReaders = New ObservableCollection(Of Reader)
                _siteReaders.Clear()
                _availableReadersSource.Clear()
                ' Only ACU panels contribute readers. Other panel types are skipped.
                For Each panel As ACU In site.Panels.Where(Function(p) TypeOf p Is ACU)
                    For Each rdr In panel.Readers
                        _siteReaders.Add(rdr)
                    Next
                Next

                ' With no time zone chosen, the available list stays empty.
                If _timeZone IsNot Nothing Then
                    _timeZoneSettings = site.TimeZones.FirstOrDefault(Function(tzs) tzs.TimeZone = _timeZone)
                    If _timeZoneSettings IsNot Nothing Then
                        Dim availableDoors = (From r In _siteReaders Select r Where Not _timeZoneSettings.FirstPersonIn.Contains(r))

                        For Each dr In availableDoors
                            _availableReadersSource.Add(dr)
                        Next
                    End If
                End If
                ' The site is stored after the handler is attached, so the next context change can
                ' detach it.
                AddHandler site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
                _site = site
                AvailableReaders.ItemsSource = _availableReadersSource

                If _timeZoneSettings IsNot Nothing Then
                    CurrentFPI.ItemsSource = _timeZoneSettings.FirstPersonIn

                End If
            Else
                ' A DataContext that is not a Site empties the cache, so a later TimeZone change
                ' shows no available readers.
                _siteReaders.Clear()
            End If
        Catch ex As Exception
            ' Any failure unbinds both grids before the message is shown.
            AvailableReaders.ItemsSource = Nothing
            CurrentFPI.ItemsSource = Nothing
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps _siteReaders in step with panels added to or removed from the site. Only Add and
    ''' Remove are handled. The available list is not touched here and is rebuilt on the next
    ''' TimeZone or DataContext change.
    ''' </summary>
    Private Sub PanelsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For i = 0 To e.NewItems.Count - 1
                    Dim panel = CType(e.NewItems(i), Panel)
                    If TypeOf panel Is ACU Then
                        For Each rdr In CType(panel, ACU).Readers
                            _siteReaders.Add(rdr)
                        Next
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For i = 0 To e.OldItems.Count - 1
                    Dim panel = CType(e.OldItems(i), Panel)
                    If TypeOf panel Is ACU Then
                        For Each rdr In CType(panel, ACU).Readers
                            _siteReaders.Remove(rdr)
                        Next
                    End If
                Next
        End Select
    End Sub

    Private Sub RemoveReaderFromFPI_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked button's DataContext is the Reader of its grid row.
        Dim thisReader = CType(CType(sender, System.Windows.Controls.Button).DataContext, Reader)
        If Not thisReader Is Nothing Then
            If HelperFunctions.ConfirmDeleteType(thisReader.Name, CType(LocalizationExtension.GetResource("FirstPersonIn", Nothing), String)) Then
                ' After confirmation, the reader moves back from the time zone's list to the
                ' available list.
                _timeZoneSettings.FirstPersonIn.Remove(thisReader)
                _availableReadersSource.Add(thisReader)
            End If
        End If
    End Sub

    Private Sub AddFPIReader_Click(sender As Object, e As RoutedEventArgs)

        ' Moved readers are collected first and removed after the loop, so SelectedItems is not
        ' changed while it is being enumerated.
        Dim itemsMoved As List(Of Reader) = New List(Of Reader)()

        For Each reader In AvailableReaders.SelectedItems
            If reader IsNot Nothing Then
                ' With no settings entry, nothing is added, and the popup still closes.
                If _timeZoneSettings IsNot Nothing Then

                    _timeZoneSettings.FirstPersonIn.Add(CType(reader, Reader))
                    itemsMoved.Add(CType(reader, Reader))
                End If
            End If
        Next

        For Each item In itemsMoved
            _availableReadersSource.Remove(item)
        Next
        ' Unchecking the toggle closes the add-readers popup.
        OpenAddFPIReadersPopup.IsChecked = False
    End Sub

    Private Sub CancelFPIReader_Click(sender As Object, e As RoutedEventArgs)
        ' Cancel drops the selection and closes the popup, while Clear drops the selection but
        ' leaves the popup open.
        AvailableReaders.SelectedItems.Clear()
        OpenAddFPIReadersPopup.IsChecked = False
    End Sub

    Private Sub ClearFPIReaders_Click(sender As Object, e As RoutedEventArgs)
        AvailableReaders.SelectedItems.Clear()
    End Sub

End Class
