' Drives a live visit status view. A one-second DispatcherTimer reloads the current principal's
' visits and then refreshes the view model's view, skipping ticks while a reload is still running.
' The timer is started by the constructor and by Loaded, and stopped by Unloaded. Split buttons
' offer quick status changes, and the options listed depend on the visit's current status. Every
' quick change, from the button or its drop-down, goes through DoQuickStatusChange. A print
' command validates its attendee and visit, then opens a modal card print preview.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class VisitStatusContent
    Public Shared PrintVisitorCardCommand As New RoutedCommand
    Public Shared QuickStatusChangeCommand As New RoutedCommand
    ''' <summary>
    ''' Set while RefreshStatus runs, so a tick that arrives during a slow reload is skipped rather
    ''' than nested.
    ''' </summary>
    Dim _stillRefreshing As Boolean = False
    Dim stylesDictionary As New ResourceDictionary

    Dim _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Created lazily on first use, so the constructor, Loaded and Unloaded all share one timer
    ''' with a single Tick handler.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf Me.RefreshStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub QuickStatusChangeCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim sourceSplitButton = TryCast(e.OriginalSource, RadSplitButton)
        If sourceSplitButton IsNot Nothing Then
            ' The button's DataContext is passed as the Visit, and its Content is converted to the
            ' VisitStatus to apply.
            DoQuickStatusChange(sourceSplitButton.DataContext, sourceSplitButton.Content)
        End If
    End Sub

    Private Sub QuickStatusChangeCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub RadSplitButton_DropDownOpening(ByVal sender As Object, e As RoutedEventArgs)
        Dim visitStatusSplit = CType(e.OriginalSource, RadSplitButton)
        Dim splitOptionsList = TryCast(visitStatusSplit.DropDownContent, ListBox)
        Dim currentVisit = TryCast(visitStatusSplit.DataContext, Visit)
        ' The options are rebuilt on every opening. Expected offers Cancelled and Confirmed,
        ' Confirmed offers only Cancelled, and any other status leaves the list empty.
        If currentVisit IsNot Nothing And splitOptionsList IsNot Nothing Then
            splitOptionsList.Items.Clear()
            Select Case currentVisit.Status
                Case VisitStatus.Expected
                    splitOptionsList.Items.Add(VisitStatus.Cancelled)
                    splitOptionsList.Items.Add(VisitStatus.Confirmed)
                Case VisitStatus.Confirmed
                    splitOptionsList.Items.Add(VisitStatus.Cancelled)
            End Select
        End If
    End Sub

    Private Sub VisitStatusOptions_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Selection changes that only remove an item are ignored, so deselection does not trigger
        ' a status change.
        If e.AddedItems.Count > 0 Then
            Dim sourceListBox = TryCast(e.OriginalSource, ListBox)
            If sourceListBox IsNot Nothing Then
                ' The drop-down popup is closed before the change is saved, so it does not stay
                ' open over the grid.
                Dim containingPopup = sourceListBox.ParentOfType(Of Popup)
                If containingPopup IsNot Nothing Then
                    containingPopup.IsOpen = False
                End If
                DoQuickStatusChange(sourceListBox.DataContext, sourceListBox.SelectedItem)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The order is: set the status, send the email, stamp the time, then save. Arrived sets
    ''' Arrival to now, Departed sets Departure to now, and other statuses leave both times
    ''' unchanged. The save runs under the current thread principal.
    ''' </summary>
    Private Sub DoQuickStatusChange(ByVal visit As Visit, ByVal action As VisitStatus)
        If visit IsNot Nothing Then
            visit.Status = action
            visit.SendNotificationEmail()

            Select Case action
                Case VisitStatus.Arrived
                    visit.Arrival = DateTime.Now
                Case VisitStatus.Departed
                    visit.Departure = DateTime.Now
            End Select
            visit.Save(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal))
        End If
    End Sub

    ''' <summary>
    ''' The timer starts here and on Loaded, and stops on Unloaded.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Any exception, including a DataContext that is not yet set, is swallowed. The Finally block
    ''' clears the flag, so the next tick tries again.
    ''' </summary>
    Private Sub RefreshStatus(ByVal sender As Object, ByVal e As EventArgs)
        If _stillRefreshing = False Then
            _stillRefreshing = True
            Try
                DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Visits.Refresh(True)

                Dim vm As VisitStatusViewModel = DataContext
                ' The view model's view is refreshed after the reload so the displayed list
                ' reflects the newly loaded visits.
                vm.VisitsCVS.Refresh()
            Catch ex As Exception
                ' The reload is tried again on the next tick.
            Finally
                _stillRefreshing = False
            End Try
        End If


    End Sub

    Private Sub VisitStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
    End Sub

    Private Sub VisitStatusContent_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RefreshTimer.Start()
    End Sub

    Private Sub PrintVisitorBadge_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' Retrieve the selected parameter information
        Dim visit As Visit = Nothing
        Dim attendee As Person = Nothing

        ' A parameter of any other type leaves both values Nothing and falls into the
        ' missing-attendee message.
        Dim selectedattendee As AttendeeVisitPrintInfo = TryCast(e.Parameter, AttendeeVisitPrintInfo)
        If selectedattendee IsNot Nothing Then

            attendee = selectedattendee.Attendee
            visit = selectedattendee.Visit

        End If

        ' If no person is selected, prompt the user to do so.
        If attendee Is Nothing Then
            ' The attendee is checked first, so when both the attendee and the visit are missing,
            ' only the attendee message is shown.
            HelperFunctions.DisplayErrorMessage(CType(GetResource("PleaseSelectPerson", Nothing), String), CType(GetResource("Credential", Nothing), String))
            Exit Sub
        ElseIf visit Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CType(GetResource("MustSelectAVisit", Nothing), String), CType(GetResource("PrintVisitor", Nothing), String))
            Exit Sub
        End If

        ' If gets to here, then we should be good to open and show the print preview window.
        Dim previewwindow As New ValvivioDialogWindow

        ' The style dictionary is loaded on the first print and reused by later prints from this
        ' control.
        If stylesDictionary.Source Is Nothing Then stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")

        Dim content As New CardPrintPreviewViewModel(attendee, visit)

        previewwindow.DataContext = content
        previewwindow.Title = CType(GetResource("PrintCredential", Nothing), String)
        previewwindow.Style = CType(stylesDictionary("CardPrintPreview"), Style)
        ' SizeToContent.Manual keeps the fixed 500 by 768 size instead of sizing the window to its
        ' content.
        previewwindow.Height = 768
        previewwindow.Width = 500
        previewwindow.SizeToContent = SizeToContent.Manual
        ' ShowDialog blocks until the preview window is closed.
        previewwindow.ShowDialog()


    End Sub
    Private Sub PrintVisitorBadge_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Printing is enabled only when the current thread principal is in the "CanPrint" role.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanPrint") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub
End Class
