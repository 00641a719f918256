namespace Symelor.Lodging.Mifare.Common
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using System.Text.RegularExpressions;

    /// <summary>
    /// Helper class responsible for converting bits to strings and vice-versa.
    /// </summary>
    public static class PosHelper
    {
        /// <summary>
        /// Used for mapping character to bit representation.
        /// </summary>
        private static readonly Dictionary<char, string> CharToBitMap = new Dictionary<char, string>
            {
                { Char0, "00001" },
                { Char1, "10000" },
                { Char2, "01000" },
                { Char3, "11001" },
                { Char4, "00100" },
                { Char5, "10101" },
                { Char6, "01101" },
                { Char7, "11100" },
                { Char8, "00010" },
                { Char9, "10011" },
                { CharColon, StringOfBitsColon },
                { CharSemicolon, StringOfBitsSemicolon },
                { CharLessThan, StringOfBitsLessThan },
                { CharEqual, StringOfBitsEqual },
                { CharGreaterThan, StringOfBitsGreaterThan },
                { CharQuestionMark, StringOfBitsQuestionMark }
            };

        /// <summary>
        /// Used for mapping bit representation to character.
        /// </summary>
        private static readonly Dictionary<string, char> BitsToCharMap = new Dictionary<string, char>
            {
                { StringOfBits0, Char0 },
                { StringOfBits1, Char1 },
                { StringOfBits2, Char2 },
                { StringOfBits3, Char3 },
                { StringOfBits4, Char4 },
                { StringOfBits5, Char5 },
                { StringOfBits6, Char6 },
                { StringOfBits7, Char7 },
                { StringOfBits8, Char8 },
                { StringOfBits9, Char9 },
                { StringOfBitsColon, CharColon },
                { StringOfBitsSemicolon, CharSemicolon },
                { StringOfBitsLessThan, CharLessThan },
                { StringOfBitsEqual, CharEqual },
                { StringOfBitsGreaterThan, CharGreaterThan },
                { StringOfBitsQuestionMark, CharQuestionMark }
            };

        /// <summary>
        /// Character codes
        /// </summary>
        private const char Char0 = '0';

        private const char Char1 = '1';

        private const char Char2 = '2';

        private const char Char3 = '3';

        private const char Char4 = '4';

        private const char Char5 = '5';

        private const char Char6 = '6';

        private const char Char7 = '7';

        private const char Char8 = '8';

        private const char Char9 = '9';

        private const char CharColon = ':';

        private const char CharSemicolon = ';';

        private const char CharLessThan = '<';

        private const char CharEqual = '=';

        private const char CharGreaterThan = '>';

        private const char CharQuestionMark = '?';

        /// <summary>
        /// Binary representation of predefined characters
        /// </summary>
        private const string StringOfBits0 = "00001";

        private const string StringOfBits1 = "10000";

        private const string StringOfBits2 = "01000";

        private const string StringOfBits3 = "11001";

        private const string StringOfBits4 = "00100";

        private const string StringOfBits5 = "10101";

        private const string StringOfBits6 = "01101";

        private const string StringOfBits7 = "11100";

        private const string StringOfBits8 = "00010";

        private const string StringOfBits9 = "10011";

        private const string StringOfBitsColon = "01011";

        private const string StringOfBitsSemicolon = "11010";

        private const string StringOfBitsLessThan = "00111";

        private const string StringOfBitsEqual = "10110";

        private const string StringOfBitsGreaterThan = "01110";

        private const string StringOfBitsQuestionMark = "11111";

        private const char StartSentinel = CharSemicolon;

        private const char EndSentinel = CharQuestionMark;

        private const char FieldSeparator = CharEqual;

        /// <summary>
        /// Undefined data is plain ASCII digits, from 1 to 40 of them.
        /// </summary>
        private const String ValidateUndefinedRegex = @"^\d{1,40}$";

        /// <summary>
        /// Gets the bytes for Undefined format type.
        /// </summary>
        /// <param name="source">
        /// The source string.
        /// </param>
        /// <returns>
        /// Corresponding bytes.
        /// </returns>
        public static Byte[] GetBytesUndefined(String source)
        {
            if (String.IsNullOrEmpty(source))
            {
                return null;
            }
            
            Regex regex = new Regex(ValidateUndefinedRegex);
            if (!regex.IsMatch(source))
            {
                return null;
            }

            return StringToBytes(source, PosDataFormat.Undefined);
        }

        /// <summary>
        /// Gets the bytes for Format 1 type.
        /// </summary>
        /// <param name="roomNumber">
        /// The room number.
        /// </param>
        /// <param name="date1">
        /// The date 1. Start date.
        /// </param>
        /// <param name="date2">
        /// The date 2. End date.
        /// </param>
        /// <param name="propertyId">
        /// The property id.
        /// </param>
        /// <returns>
        /// Corresponding bytes.
        /// </returns>
        public static Byte[] GetBytesFormat1(String roomNumber, DateTime? date1, DateTime? date2, Int32 propertyId)
        {
            // Both dates are required. Without either, no bytes are produced.
            if (!date1.HasValue || !date2.HasValue)
            {
                return null;
            }

            // An unparsable room number gives an empty room field, not an error.
            String encryptedRoom = EncryptRoom(roomNumber);

            // Layout is ';', format marker '1', then '='-separated fields: obscured room, start
            // and end as yyMMddHHmm, and the property id.
            StringBuilder builder = new StringBuilder(String.Format("{0}1{1}{2}{3}{4:yyMMddHHmm}{5}{6:yyMMddHHmm}{7}{8}", StartSentinel, FieldSeparator, encryptedRoom, FieldSeparator, date1.Value, FieldSeparator, date2.Value, FieldSeparator, propertyId));

            // We need to ensure the data format is 38 +
            if (builder.Length < 38)
            {
                builder.Append(FieldSeparator);

                // We need to compensate for the ';' character.
                builder.Append(String.Empty.PadRight(38 - builder.Length, '0'));
            }

            builder.Append(EndSentinel);
            // The LRC is the XOR of the ASCII codes of every character so far, sentinels included.
            // It is appended as one extra character.
            builder.Append((Char)CalculateLrc(builder.ToString()));

            // Sentinels are already in the string, so the quintet packing must not add them a
            // second time.
            return StringToBytes(builder.ToString(), PosDataFormat.Format1);
        }

        /// <summary>
        /// Reads the bytes
        /// </summary>
        /// <param name="input">
        /// The input.
        /// </param>
        /// <param name="result">
        /// The result
        /// </param>
        /// <returns>
        /// The <see cref="PosReadBackResult"/> as the read back mode used.
        /// </returns>
        public static PosReadBackResult BytesToSource(Byte[] input, out String[] result)
        {
            result = null;

            if (input == null || input.Length == 0)
            {
                // Null or empty input is reported as None, not Failure, so callers can tell a
                // blank card from unreadable data.
                return PosReadBackResult.None;
            }

            try
            {
                // Format 1 data starts with the quintet of the start sentinel.
                if ((input[0] & 0xD0) == 0xD0)
                {
                    String sourceString = QuintetsToString(input);

                    // Fields after the start sentinel are split on '='. Index 0 is the format
                    // marker, 1 the room, and 2 and 3 the dates.
                    String[] splitParts = sourceString.Substring(sourceString.IndexOf(StartSentinel) + 1, sourceString.IndexOf(EndSentinel) - 1).Split(FieldSeparator);

                    if (splitParts.Length < 5)
                    {
                        return PosReadBackResult.Failure;
                    }

                    // Quintet data with any other format marker falls through to the plain-digit
                    // check below.
                    if (splitParts[0] == "1")
                    {
                        String roomNumber = DecryptRoom(splitParts[1]);

                        DateTime? date1 = StringToDate(splitParts[2]);
                        if (!date1.HasValue)
                        {
                            return PosReadBackResult.Failure;
                        }

                        DateTime? date2 = StringToDate(splitParts[3]);
                        if (!date2.HasValue)
                        {
                            return PosReadBackResult.Failure;
                        }

                        // Returns the room and both dates with seconds always 00. The property id
                        // is not returned.
                        result = new[] {
                            roomNumber,
                            date1.Value.ToString("yyyy-MM-dd HH:mm:ss"),
                            date2.Value.ToString("yyyy-MM-dd HH:mm:ss")
                        };

                        return PosReadBackResult.Format1;
                    }
                }

                // Undefined data is accepted only if every byte is an ASCII digit, codes 48 to 57.
                if (input.All(d => d >= 48 && d <= 57))
                {
                    result = new[] { BytesToString(input, PosDataFormat.Undefined) };
                    return PosReadBackResult.Undefined;
                }
               
                return PosReadBackResult.Failure;
            }
            catch
            {
                return PosReadBackResult.Failure;
            }  
        }

        /// <summary>
        /// Converts the input string to quintets.
        /// </summary>
        /// <param name="input">
        /// The input string.
        /// </param>
        /// <param name="addSentinels">
        /// If true (default) start and end sentinels will also be added.
        /// </param>
        /// <returns>
        /// The array of quintets corresponding to the input string.
        /// </returns>
        private static Byte[] StringToQuintets(String input, Boolean addSentinels = true)
        {
            var parts =
                SplitInParts(
                    (addSentinels
                         ? (StringOfBitsSemicolon + String.Join(String.Empty, input.Select(d => CharToBitMap[d])) + StringOfBitsQuestionMark)
                         : String.Join(String.Empty, input.Select(d => CharToBitMap[d]))), 
                    8)
                .ToList();

            // Pad the last octet with zeroes if needed.
            String last = parts[parts.Count - 1];

            if (last.Length < 8)
            {
                parts[parts.Count - 1] = last.PadRight(8, '0');
            }

            return parts.Select(d => Convert.ToByte(d, 2)).ToArray();
        }

        /// <summary>
        /// Inverse of the packing: bytes become 8 bits each, and the bits are regrouped into 5-bit
        /// characters. A trailing group shorter than 5 bits is padding and is dropped.
        /// </summary>
        private static String QuintetsToString(Byte[] input)
        {
            var parts = SplitInParts(String.Join(String.Empty, input.Select(d => Convert.ToString(d, 2).PadLeft(8, '0'))), 5).ToList();
            if (parts[parts.Count - 1].Length < 5)
            {
                parts.RemoveAt(parts.Count - 1);
            }

            // Any 5-bit group that is not in BitsToCharMap throws. BytesToSource catches this as a
            // failure.
            return String.Join(String.Empty, parts.Select(d => BitsToCharMap[d]));
        }

        /// <summary>
        /// Splits the string in parts of required length
        /// </summary>
        /// <param name="s">
        /// String to be splitted
        /// </param>
        /// <param name="partLength">
        /// The part length.
        /// </param>
        /// <returns>
        /// The <see cref="IEnumerable{T}"/>.
        /// </returns>
        private static IEnumerable<String> SplitInParts(String s, Int32 partLength)
        {
            if (s == null)
            {
                throw new ArgumentNullException("s");
            }

            if (partLength <= 0)
            {
                throw new ArgumentException("Part length has to be positive.", "partLength");
            }

            for (var i = 0; i < s.Length; i += partLength)
            {
                yield return s.Substring(i, Math.Min(partLength, s.Length - i));
            }
        }

        /// <summary>
        /// The calculates the LRC of the input string.
        /// </summary>
        /// <param name="source">
        /// The source string to be checked.
        /// </param>
        /// <returns>
        /// The LRC corresponding to the input string.
        /// </returns>
        private static Byte CalculateLrc(String source)
        {
            return Encoding.ASCII.GetBytes(source).Aggregate<Byte, Byte>(0, (current, bt) => (Byte)(current ^ bt));
        }

        /// <summary>
        /// Converts the input string to bytes for the data format.
        /// </summary>
        /// <param name="input">
        /// The input.
        /// </param>
        /// <param name="dataFormat">
        /// The data format.
        /// </param>
        /// <returns>
        /// The corresponding bytes.
        /// </returns>
        private static Byte[] StringToBytes(String input, PosDataFormat dataFormat)
        {
            if (String.IsNullOrEmpty(input))
            {
                return null;
            }

            switch (dataFormat)
            {
                case PosDataFormat.Undefined:
                    return Encoding.ASCII.GetBytes(input);

                case PosDataFormat.Format1:
                    return StringToQuintets(input, false);
            }

            // Reached for PosDataFormat.None or any other value.
            return null;
        }

        private static String BytesToString(Byte[] input, PosDataFormat dataFormat)
        {
            if (input == null || input.Length == 0)
            {
                return null;
            }

            switch (dataFormat)
            {
                case PosDataFormat.Undefined:
                    return Encoding.ASCII.GetString(input);

                case PosDataFormat.Format1:
                    return QuintetsToString(input);
            }

            return null;
        }

        /// <summary>
        /// Implementation of the room encryption if room number is valid. If not returns empty string.
        /// </summary>
        /// <param name="roomNumber">
        /// The room number to be encrypted.
        /// </param>
        /// <returns>
        /// The encrypted string. Empty string if not valid room number.
        /// </returns>
        private static String EncryptRoom(String roomNumber)
        {
            Int32 reversedRoom;
            String encryptedRoom = String.Empty;
            String reverseRoomString = roomNumber.Reverse();

            if (int.TryParse(reverseRoomString, out reversedRoom))
            {
                // The digit count comes from the reversed string, so zeros count toward the width
                // of the 9s.
                reverseRoomString = String.Empty.PadLeft(reverseRoomString.Length, '9');
                encryptedRoom = (int.Parse(reverseRoomString) - reversedRoom).ToString().PadLeft(reverseRoomString.Length, '0');
            }

            return encryptedRoom;
        }

        /// <summary>
        /// The decrypt room implementation. Returns the original room number corresponding to an encrypted room number.
        /// </summary>
        /// <param name="roomNumberEncrypted">
        /// The room number to be decrypted.
        /// </param>
        /// <returns>
        /// The original room number based on the encrypted text.
        /// </returns>
        private static String DecryptRoom(String roomNumberEncrypted)
        {
            if (String.IsNullOrEmpty(roomNumberEncrypted))
            {
                return String.Empty;
            }

            Int32 encryptedValue;

            if (!Int32.TryParse(roomNumberEncrypted, out encryptedValue))
            {
                return String.Empty;
            }

            // Need to take the maximal data length.
            Int32 allNines = Int32.Parse(String.Empty.PadLeft(roomNumberEncrypted.Length, '9'));

            // Left padding restores zeros lost in the subtraction, so the reversed result keeps
            // trailing zeros of the room.
            return (allNines - encryptedValue).ToString().PadLeft(allNines.ToString().Length, '0').Reverse();
        }

        /// <summary>
        /// The string to date method.
        /// </summary>
        /// <param name="date">
        /// The date.
        /// </param>
        /// <returns>
        /// The <see cref="DateTime?"/>.
        /// </returns>
        private static DateTime? StringToDate(String date)
        {
            if (date.Length != 10)
            {
                return null;
            }

            var dateParts = SplitInParts(date, 2).ToArray();

            int year;
            if (!int.TryParse(dateParts[0], out year))
            {
                return null;
            }

            // A two-digit year from 00 to 79 maps to 2000 to 2079, and 80 to 99 maps to 1980 to
            // 1999.
            if (year >= 0 && year <= 79)
            {
                year += 2000;
            }
            else if (year >= 80 && year <= 99)
            {
                year += 1900;
            }
            else
            {
                return null;
            }

            int month;
            if (!int.TryParse(dateParts[1], out month))
            {
                return null;
            }

            // A month or day of 0 passes these checks. It is rejected by the DateTime constructor
            // below, as are invalid dates like 31 April.
            if (month < 0 || month > 12)
            {
                return null;
            }

            int day;
            if (!int.TryParse(dateParts[2], out day))
            {
                return null;
            }

            if (day < 0 || day > 31)
            {
                return null;
            }

            int hour;
            if (!int.TryParse(dateParts[3], out hour))
            {
                return null;
            }

            if (hour < 0 || hour > 23)
            {
                return null;
            }

            int minute;
            if (!int.TryParse(dateParts[4], out minute))
            {
                return null;
            }

            if (minute < 0 || minute > 59)
            {
                return null;
            }

            try
            {
                return new DateTime(year, month, day, hour, minute, 0);
            }
            catch
            {
                return null;
            }
        }
    }
}
