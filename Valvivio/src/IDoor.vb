''' <summary>
''' Door commands that each return a Guid; TimedUnlock also takes a duration in minutes.
''' </summary>
Public Interface IDoor
    Function Lock() As Guid
    Function Unlock() As Guid
    Function Pulse() As Guid
    Function TimedUnlock(ByVal minutes As Integer) As Guid
End Interface
