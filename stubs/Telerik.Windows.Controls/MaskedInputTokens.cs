// Stand-in for Telerik UI for WPF: the custom mask token contract of the masked inputs
// (ITokenValidationRule and TokenTypes), with the members Aurora's HexToken implements.
namespace Telerik.Windows.Controls.MaskedInput.Tokens
{
    public enum TokenTypes
    {
        Optional
    }

    /// <summary>One mask character (Token) and the characters it accepts.</summary>
    public interface ITokenValidationRule
    {
        bool IsRequired { get; }

        bool IsValid(char character);

        char Token { get; }

        TokenTypes Type { get; }

        string ValidChars { get; }
    }
}
