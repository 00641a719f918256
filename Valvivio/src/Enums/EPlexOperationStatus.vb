' Status values for an operation, running from Unknown through pending, finished and cancelled
' states, each paired with a display text from the enum resource. No member has an explicit value,
' so each takes its position counted from 0: Unknown is 0, Success 1, Queued 20 and CancelRejected
' 24. Inserting or reordering a member shifts the number of every member after it, so any number
' saved or compared elsewhere would change, and new members belong at the end.
Namespace Enums
    Public Enum EPlexOperationStatus
        ''' <summary>
        ''' As value 0, Unknown is what a newly declared status variable holds before anything is
        ''' assigned.
        ''' </summary>
        <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))>
        Unknown
        ''' <summary>
        ''' The resource key Successful differs from the member name, so a search of the resources
        ''' for Success misses it.
        ''' </summary>
        <LocalizedDescription("Successful", GetType(My.Resources.EnumResource))>
        Success
        <LocalizedDescription("Failed", GetType(My.Resources.EnumResource))>
        Failed
        ''' <summary>
        ''' Created shows the NewPackage text rather than one named after the member.
        ''' </summary>
        <LocalizedDescription("NewPackage", GetType(My.Resources.EnumResource))>
        Created
        <LocalizedDescription("Pending", GetType(My.Resources.EnumResource))>
        Pending
        <LocalizedDescription("PendingToClient", GetType(My.Resources.EnumResource))>
        PendingToClient
        <LocalizedDescription("PendingToHub", GetType(My.Resources.EnumResource))>
        PendingToHub
        <LocalizedDescription("PendingToLock", GetType(My.Resources.EnumResource))>
        PendingToLock
        <LocalizedDescription("PendingToSubPub", GetType(My.Resources.EnumResource))>
        PendingToSubPub
        <LocalizedDescription("Cancelled", GetType(My.Resources.EnumResource))>
        Cancelled
        <LocalizedDescription("AccessDenied", GetType(My.Resources.EnumResource))>
        AccessDenied
        <LocalizedDescription("UnableToDeliver", GetType(My.Resources.EnumResource))>
        UnableToDeliver
        <LocalizedDescription("NotRespond", GetType(My.Resources.EnumResource))>
        NotRespond
        <LocalizedDescription("TimeOut", GetType(My.Resources.EnumResource))>
        TimeOut
        <LocalizedDescription("DelayedSuccess", GetType(My.Resources.EnumResource))>
        DelayedSuccess
        <LocalizedDescription("DelayedError", GetType(My.Resources.EnumResource))>
        DelayedError
        <LocalizedDescription("Completed", GetType(My.Resources.EnumResource))>
        Completed
        <LocalizedDescription("PendingForGracePeriod", GetType(My.Resources.EnumResource))>
        PendingForGracePeriod
        <LocalizedDescription("NeedConfirmation", GetType(My.Resources.EnumResource))>
        NeedConfirmation
        <LocalizedDescription("NotSupported", GetType(My.Resources.EnumResource))>
        NotSupported
        <LocalizedDescription("Queued", GetType(My.Resources.EnumResource))>
        Queued
        ''' <summary>
        ''' The Cancel members run from 21 to 24, apart from Cancelled, which is 9.
        ''' </summary>
        <LocalizedDescription("CancelWrongLockModel", GetType(My.Resources.EnumResource))>
        CancelWrongLockModel
        <LocalizedDescription("CancelTxFailure", GetType(My.Resources.EnumResource))>
        CancelTxFailure
        <LocalizedDescription("CancelLowBattery", GetType(My.Resources.EnumResource))>
        CancelLowBattery
        <LocalizedDescription("CancelRejected", GetType(My.Resources.EnumResource))>
        CancelRejected
    End Enum
End Namespace
