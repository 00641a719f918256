''' <summary>
''' The details of an E-Plex door group (its DataContext): its name and its doors, listed in
''' EPlexListBox, where the hardware page selects a door it shows.
''' </summary>
Public Class DoorGroupSetup

End Class
