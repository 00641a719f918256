' Number and text conversions for panel data, beside AscB, ZPad, PadN and calcbin2den. Used by
' Comms and Holiday here and by the comms services (Comms, GalriVex, JallaTra).
Partial Public Class Comms

    ' A hex string as its value: "1A" gives 26. Decimal digits are read as hex, so "12" gives 18.
    Public Shared Function HexToDecimal(hexValue As String) As Long
        Return Convert.ToInt64(hexValue, 16)
    End Function

    Public Shared Function HexToDec(hexValue As String) As Long
        Return HexToDecimal(hexValue)
    End Function

    ' The low eight bits, most significant first: 5 gives "00000101".
    Public Shared Function calcdec2bin(value As Long) As String
        Return Right(calcdec2binFull(value And &HFF), 8)
    End Function

    ' Every bit of the value, most significant first, at least eight digits.
    Public Shared Function calcdec2binFull(value As Long) As String
        Return Convert.ToString(value, 2).PadLeft(8, "0"c)
    End Function

    ' One byte as two hex digits: 10 gives "0A".
    Public Shared Function calcden2hex(value As Long) As String
        Return Right("0" & Hex(value), 2)
    End Function

    ' The hex digits of a value with no leading zeros; 0 gives "". A BCD byte &H24 gives "24".
    Public Shared Function DecimalDoubleToHex(value As Double) As String
        Dim result As String = ""
        Dim rest As Long = CLng(Int(value))
        While rest > 0
            result = Hex(rest Mod 16) & result
            rest \= 16
        End While
        Return result
    End Function

    ' The bits of a 32-bit value, most significant first. Without leading zeros 5 gives "101";
    ' with them, 32 digits. byteSpaces puts a space between each eight digits from the right.
    Public Shared Function LongToBinary(value As Long, Optional leadingZeros As Boolean = False, Optional byteSpaces As Boolean = False) As String
        Dim bits As String = Convert.ToString(value And &HFFFFFFFFL, 2)
        If leadingZeros Then bits = bits.PadLeft(32, "0"c)
        If byteSpaces Then
            For i As Integer = bits.Length - 8 To 1 Step -8
                bits = bits.Insert(i, " ")
            Next
        End If
        Return bits
    End Function

    ' Text padded with spaces, or cut, to exactly width characters.
    Public Shared Function Pad(text As String, width As Integer) As String
        Return Left(text & Space(width), width)
    End Function

    ' Panel bytes as comma-separated two-digit hex values: Chr(10) & Chr(255) gives "0A,FF".
    Public Shared Sub ConvertPanelDataToHexValue(ByRef data As String)
        data = String.Join(",", (From c In If(data, "") Select calcden2hex(AscB(c))).ToArray())
    End Sub

    ' Panel bytes as comma-separated decimal values: Chr(130) & Chr(0) gives "130,0".
    Public Shared Sub ConvertPanelDataToAscValue(ByRef data As String)
        data = String.Join(",", (From c In If(data, "") Select CStr(AscB(c))).ToArray())
    End Sub

End Class
