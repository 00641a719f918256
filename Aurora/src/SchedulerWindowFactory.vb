' Supplies the schedule view with dialog hosts that show a SchedulerDialog in a plain WPF Window.
' Content, DataContext and Style set before Show are kept in fields and copied onto the window
' when it is created. When the window closes, the host raises Closed and drops its window
' reference.
Imports System.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView

Friend Class SchedulerWindowFactory
    Implements IScheduleViewDialogHostFactory
    ''' <summary>
    ''' Whatever dialogType is requested, the factory returns a new host whose content is a new
    ''' SchedulerDialog.
    ''' </summary>
    Public Overridable Function CreateNew(scheduleView As ScheduleViewBase, dialogType As DialogType) As IScheduleViewDialogHost Implements IScheduleViewDialogHostFactory.CreateNew
        Dim window As New SchedulerWindow()
        window.ScheduleView = scheduleView
        window.Content = New SchedulerDialog()
        Return window
    End Function

    Friend Class SchedulerWindow
        Implements IScheduleViewDialogHost
        Private _scheduleView As ScheduleViewBase
        Private _window As Window

        Public Sub Close() Implements IScheduleViewDialogHost.Close

            ' Does nothing if Show has not been called or the window has already closed.
            If _window IsNot Nothing Then

                _window.Close()
            End If
        End Sub

        Public Event Closed As EventHandler(Of Telerik.Windows.Controls.WindowClosedEventArgs) Implements IScheduleViewDialogHost.Closed
        Private _content, _dataContext As Object
        Private _style As Style

        Public Property Content As Object Implements IScheduleViewDialogHost.Content
            Get
                Return Me._content
            End Get
            Set
                ' The value is pushed onto the live window if there is one, and is always cached
                ' so that the next Show uses it.
                If Me._window IsNot Nothing Then
                    Me._window.Content = Value
                End If
                Me._content = Value
            End Set
        End Property

        Public Property DataContext As Object Implements IScheduleViewDialogHost.DataContext
            Get
                Return Me._dataContext
            End Get
            Set
                If Me._window IsNot Nothing Then
                    Me._window.DataContext = Value
                End If
                Me._dataContext = Value
            End Set
        End Property

        Public Property ScheduleView As ScheduleViewBase Implements IScheduleViewDialogHost.ScheduleView
            Get
                Return _scheduleView
            End Get
            Set
                _scheduleView = Value
            End Set
        End Property

        Public Sub Show(isModal As Boolean) Implements IScheduleViewDialogHost.Show
            ' Each Show creates a new Window and copies the cached DataContext and Style onto it.
            _window = New Window()
            _window.SizeToContent = SizeToContent.WidthAndHeight
            _window.DataContext = Me._dataContext
            _window.Style = Me._style
            _window.WindowStartupLocation = WindowStartupLocation.CenterScreen
            If _window.Content Is Nothing Then
                _window.Content = Me._content
            Else
                _content = New SchedulerDialog()
            End If
            AddHandler _window.Closed, AddressOf window_Closed
            If isModal Then
                ' A modal show blocks until the window closes, and window_Closed has run by the
                ' time this returns.
                _window.ShowDialog()
            Else
                _window.Show()
            End If
        End Sub

        Private Sub window_Closed(sender As Object, e As EventArgs)
            ' Subscribers receive this host as the sender, not the WPF window.
            Dim args As New Telerik.Windows.Controls.WindowClosedEventArgs()
            RaiseEvent Closed(Me, args)
            If _window IsNot Nothing Then
                ' The handler is detached and the reference cleared, so later Close calls and
                ' property setters no longer touch the closed window.
                RemoveHandler _window.Closed, AddressOf window_Closed
                _window = Nothing
            End If
        End Sub

        Public Property Style As Style Implements IScheduleViewDialogHost.Style
            Get
                Return _style
            End Get
            Set
                If _window IsNot Nothing Then
                    _window.Style = Value
                End If
                _style = Value
            End Set
        End Property
    End Class
End Class
