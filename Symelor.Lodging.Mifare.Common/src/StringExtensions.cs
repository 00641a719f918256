namespace Symelor.Lodging.Mifare.Common
{
    using System;
    using System.Linq;

    internal static class StringExtensions
    {
        /// <summary>
        /// The reverse.
        /// </summary>
        /// <param name="input">
        /// The input string to be reversed.
        /// </param>
        /// <returns>
        /// The reversed string.
        /// </returns>
        public static String Reverse(this String input)
        {
            // Reverses UTF-16 code units, so surrogate pairs would be split. Room numbers here are
            // plain digits, so this does not arise. Throws on null input.
            return new String(input.ToCharArray().Reverse().ToArray());
        }
    }
}
