' Compares row versions stored as eight-byte arrays, read as big-endian signed 64-bit numbers,
' against a long or another array. Comparison results follow Long.CompareTo: negative, zero or
' positive.
Imports System.Linq
Imports Valvivio.Classes

Namespace DAL
Public NotInheritable Class TimestampOperators

    Public Shared Function Compare(obj1 As Byte(), obj2 As Long) As Integer

        ' The clone keeps the caller's array unchanged when reversed; only the first eight bytes
        ' are read, and shorter arrays throw.
        Dim bytes1 = CType(obj1.Clone(), Byte())

        If BitConverter.IsLittleEndian Then

            Array.Reverse(bytes1)

        End If

        Return TimestampOperators.Compare(BitConverter.ToInt64(bytes1, 0), obj2)

    End Function

    Public Shared Function Compare(obj1 As Long, obj2 As Long) As Integer

        Return obj1.CompareTo(obj2)

    End Function

    Public Shared Function Compare(obj1 As Byte(), obj2 As Byte()) As Integer

        Dim bytes1 = CType(obj1.Clone(), Byte())

        Dim bytes2 = CType(obj2.Clone(), Byte())

        If BitConverter.IsLittleEndian Then

            Array.Reverse(bytes1)
            Array.Reverse(bytes2)

        End If

        Return TimestampOperators.Compare(BitConverter.ToInt64(bytes1, 0), BitConverter.ToInt64(bytes2, 0))

    End Function

End Class
End Namespace
