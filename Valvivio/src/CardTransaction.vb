''' <summary>
''' The CardTransaction class transaction
''' This is the actual card swipe or keypad depression that Valvivio has decided should
''' be a transaction (instead of filling huge list with keypresses as well as card swipes)
''' </summary>
Public Class CardTransaction
    Inherits Transaction

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property Person() As Person
        Get
            Return _person
        End Get
    End Property
    Private _person As Person

    Public ReadOnly Property Card() As Credential
        Get
            Return _card
        End Get
    End Property
    Private _card As Credential

    Public ReadOnly Property PartialCredential() As Boolean
        Get
            Return _partialCredential
        End Get
    End Property
    Private _partialCredential As Boolean

End Class
