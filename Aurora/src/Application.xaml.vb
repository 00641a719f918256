''' <summary>
''' The client's start: opens MainWindow, whose constructor makes the start-up checks.
''' </summary>
Class Application

End Class
