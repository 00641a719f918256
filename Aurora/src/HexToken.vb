' Mask token rule for Telerik masked input: each x in a mask accepts one hexadecimal digit in
' either case, with the token typed Optional while IsRequired reports true.
Imports Telerik.Windows.Controls.MaskedInput.Tokens

Public Class HexToken
    Implements ITokenValidationRule

    Private _validHexChars = "abcdefABCDEF0123456789"

    Public ReadOnly Property IsRequired As Boolean Implements ITokenValidationRule.IsRequired
        Get
            Return True
        End Get
    End Property

    Public Function IsValid(character As Char) As Boolean Implements ITokenValidationRule.IsValid
        ' Checks membership in the character list, so 'F' and '7' pass and 'g' fails.
        Return (ValidChars.Contains(character))
    End Function

    Public ReadOnly Property Token As Char Implements ITokenValidationRule.Token
        Get
            Return "x"
        End Get
    End Property

    Public ReadOnly Property Type As TokenTypes Implements ITokenValidationRule.Type
        Get
            Return TokenTypes.[Optional]
        End Get
    End Property

    Public ReadOnly Property ValidChars As String Implements ITokenValidationRule.ValidChars
        Get
            Return _validHexChars
        End Get
    End Property

End Class
