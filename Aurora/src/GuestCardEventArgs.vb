''' <summary>
''' Event data pairing a guest with a credential; the one-argument constructor sets only Guest,
''' leaving NewCard Nothing.
''' </summary>
Class GuestCardEventArgs
    Inherits EventArgs

    Public Property Guest As Person
    Public Property NewCard As Credential

    Sub New()

    End Sub

    Sub New(guest As Person)
        Me.New()
        Me.Guest = guest
    End Sub

End Class
