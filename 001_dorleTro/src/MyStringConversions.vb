''' <summary>
''' Converts between hex text and byte arrays. StringToByteArray strips spaces and parses pairs of
''' base-16 digits. ToHexRaw clamps the requested range with GetCount, then writes each byte as its
''' high nibble followed by its low nibble.
''' </summary>
Class MyStringConversions

    Public Shared Function StringToByteArray(s As String) As Byte()
        s = s.Replace(" ", "")
        ' The length is checked after spaces are removed, so "A B C" becomes "ABC" and throws.
        If (s.Length And 1) = 1 Then Throw New FormatException("Odd string length when even string length is required.")
        Dim bufSize = s.Length \ 2
        Dim b(0 To bufSize - 1) As Byte
        For i = 0 To bufSize - 1
            ' Convert.ToByte with base 16 throws on a pair that is not hex, such as "G1".
            b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

    Private Shared Function ByteToHexChar(b As Integer, forceUpperCase As Boolean) As Char
        If (b >= 10) Then
            If (forceUpperCase = False) Then
                Return Chr(b + Asc("a") - 10)
            Else
                Return Chr(b + Asc("A") - 10)
            End If
        Else
            Return Chr(b + Asc("0"))
        End If
    End Function

    Private Shared Sub ByteToHexOctet(sb As Text.StringBuilder, b As Byte, forceUpperCase As Boolean)
        sb.Append(ByteToHexChar(b >> 4 And &HF, forceUpperCase))
        sb.Append(ByteToHexChar(b And &HF, forceUpperCase))
    End Sub

    Private Shared Function GetCount(size As Integer, start As Integer, count As Integer) As Integer
        ' Start must index an existing byte, so an empty array always throws.
        If (start < 0 Or start >= size) Then
            Throw New OverflowException()
        End If
        ' A zero count, or one that runs past the end, means everything from start onward. For
        ' example, size 10, start 4 and count 8 yields 6.
        If (count <> 0 And (start + count) <= size) Then
            Return count
        Else
            Return size - start
        End If
    End Function

    Public Shared Function ToHexRaw(rawData() As Byte, start As Integer, count As Integer, forceUpperCase As Boolean) As String
        count = GetCount(rawData.Length, start, count)
        Dim b As New System.Text.StringBuilder
        Dim i As Integer = start
        While (i < start + count)
            ByteToHexOctet(b, rawData(i), forceUpperCase)
            i += 1
        End While
        Return b.ToString
    End Function

End Class
