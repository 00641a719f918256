' Stand-alone helpers that share no state, for three jobs. They move text in and out of
' SecureString through unmanaged BSTR buffers. They find the largest 8-byte row version among
' values or data rows by comparing bytes from the first. They turn text into file names by
' dropping or blanking characters the file system rejects.
#Region " Imports "

Imports System.IO
Imports System.Security
Imports System.Text
Imports System.Runtime.InteropServices

#End Region

Public Module ExtensionMethods

#Region " SecureString "

    ''' <summary>
    ''' Copies the secret into a BSTR, reads it back as a managed string and zeroes the buffer in
    ''' Finally; Nothing yields Nothing.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function ToUnsecureString(ByVal sender As SecureString) As String
        If sender Is Nothing Then Return Nothing
        Dim valuePtr As IntPtr = IntPtr.Zero
        Try
            valuePtr = Marshal.SecureStringToBSTR(sender)
            Return Marshal.PtrToStringBSTR(valuePtr)
        Finally
            Marshal.ZeroFreeBSTR(valuePtr)
        End Try
    End Function

    ''' <summary>
    ''' Appends one character at a time and leaves the result writable; an empty string gives an
    ''' empty SecureString.
    ''' </summary>
    <Runtime.CompilerServices.Extension()> Public Function ToSecureString(ByVal sender As String) As SecureString
        If sender Is Nothing Then Return Nothing
        Dim secure As New SecureString()
        For Each character As Char In sender
            secure.AppendChar(character)
        Next
        Return secure
    End Function

    <Runtime.CompilerServices.Extension()> Public Function SecureStringEquals(ByVal sender As SecureString, ByVal other As SecureString) As Boolean
        ' Nothing on either side gives False, even when both are Nothing.
        If sender Is Nothing OrElse other Is Nothing Then Return False

        Dim isEqual As Boolean = False
        Dim senderPtr As IntPtr = IntPtr.Zero
        Dim otherPtr As IntPtr = IntPtr.Zero
        Try
            senderPtr = Marshal.SecureStringToBSTR(sender)
            otherPtr = Marshal.SecureStringToBSTR(other)
            ' A BSTR keeps its byte length in the four bytes before the pointer, so "ab" gives 4;
            ' the lengths are compared before any content.
            Dim senderLength As Integer = Marshal.ReadInt32(senderPtr, -4)
            Dim otherLength As Integer = Marshal.ReadInt32(otherPtr, -4)
            If senderLength = otherLength Then
                isEqual = True
                ' Walks both buffers byte by byte and stops at the first difference; both buffers
                ' are zeroed and freed in Finally whatever the result.
                For index As Integer = 0 To senderLength - 1
                    Dim senderByte As Byte = Marshal.ReadByte(senderPtr, index)
                    Dim otherByte As Byte = Marshal.ReadByte(otherPtr, index)
                    If senderByte <> otherByte Then
                        isEqual = False
                        Exit For
                    End If
                Next
            End If
        Finally
            Marshal.ZeroFreeBSTR(senderPtr)
            Marshal.ZeroFreeBSTR(otherPtr)
        End Try
        Return isEqual
    End Function

#End Region

#Region " RowVersion "

    Public Function Max(ByVal source As EnumerableRowCollection(Of Object)) As Object
        Dim maxValue As Byte(), current As Byte()
        If Object.Equals(GetType(Byte()), GetType(Byte())) Then
            ' Starts from eight zero bytes, so an empty source returns all zeros, and each value
            ' must have at least eight bytes.
            maxValue = New Byte(7) {}
            For Each current In source
                ' Index 0 is most significant and the first unequal byte decides: current 00 00 00
                ' 00 00 00 05 01 beats 00 00 00 00 00 00 04 09 at index 6. The current array
                ' itself, not a copy, then becomes the maximum.
                For index As Integer = 0 To 7
                    If current(index) > maxValue(index) Then
                        maxValue = current
                        Exit For
                    End If
                    If current(index) < maxValue(index) Then Exit For
                Next
            Next
            Return maxValue
        Else
            Return source.Cast(Of Long)().Max()
        End If
    End Function

    Public Function Max(ByVal source As IEnumerable(Of DataRow)) As Object
        Dim maxValue As Byte(), current As Byte()
        If Object.Equals(GetType(Byte()), GetType(Byte())) Then
            maxValue = New Byte(7) {}
            ' Reads each row's original RowVersion and skips rows with no original version, such
            ' as newly added ones, as well as rows holding DBNull there.
            For Each current In source.Where(Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original))).Select(Function(row) row("RowVersion", DataRowVersion.Original))
                For index As Integer = 0 To 7
                    If current(index) > maxValue(index) Then
                        maxValue = current
                        Exit For
                    End If
                    If current(index) < maxValue(index) Then Exit For
                Next
            Next
            Return maxValue
        Else
            Dim values As IEnumerable(Of Long) = source.Where(Function(row) row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original))).Select(Function(row) DirectCast(row("RowVersion", DataRowVersion.Original), Long))
            Return If(values.Count() > 0, values.Max(), -1L)
        End If
    End Function

#End Region

#Region " File Names "

    Public Function FilenameFriendly(ByVal sender As String) As String
        Dim builder As New StringBuilder()
        For Each character As Char In sender
            ' Drops each invalid character, so "a:b" becomes "ab"; sender must not be Nothing.
            If Not Path.GetInvalidFileNameChars().Contains(character) Then
                builder.Append(character)
            End If
        Next
        Return builder.ToString()
    End Function

    Public Function FriendlyFileName(ByVal fileName As String) As String
        For Each invalidChar As Char In Path.GetInvalidFileNameChars()
            ' Replaces each invalid character with a space instead, so "a:b" becomes "a b" and the
            ' length is kept.
            fileName = fileName.Replace(CStr(invalidChar), " ")
        Next
        Return fileName
    End Function

    <Runtime.CompilerServices.Extension()> Public Function FriendlyFileNameWithoutSpaces(ByVal fileName As String, Optional ByVal fileLength As Integer = -1) As String
        For Each invalidChar As Char In Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(CStr(invalidChar), "")
        Next
        ' Spaces are removed after the invalid characters; e.g. "My File?.txt" with fileLength 6
        ' becomes "MyFile.txt" and then "MyFile", while the default -1 skips the cut.
        fileName = fileName.Trim().Replace(" ", "")
        If fileLength > -1 Then
            fileName = fileName.Substring(0, Math.Min(fileName.Length, fileLength))
        End If
        Return fileName
    End Function

#End Region

End Module
