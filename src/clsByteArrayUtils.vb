''' <summary>
''' Byte-array search helpers. Compare tests whether needle appears in barray at startIndex, and
''' throws if the needle runs past the array's end. Find searches count bytes from startIndex:
''' Array.IndexOf finds the needle's first byte only where a full match still fits, and the
''' remaining bytes are then checked. On a mismatch, the search resumes one byte after the candidate
''' with count reduced to match. For example, with count 10, startIndex 0 and a 3-byte needle,
''' positions 0 to 7 are searched, and a failed candidate at 2 leaves count 7 from index 3. The
''' result is the match's index or -1.
''' </summary>
Friend Class clsByteArrayUtils
    Public Shared Function Compare(ByVal barray() As Byte, ByVal needle() As Byte, ByVal startIndex As Integer) As Boolean
        Dim cntr, length As Integer
        Dim offset As Integer = startIndex

        length = needle.Length

        For cntr = 0 To length - 1
            If barray(offset) <> needle(cntr) Then
                Return False
            End If

            offset += 1
        Next

        Return True
    End Function

    Public Shared Function Find(ByVal barray() As Byte, ByVal needle() As Byte, ByVal startIndex As Integer, ByVal count As Integer) As Integer
        Dim position, i As Integer
        Dim l As Integer
        Dim ii_start As Integer

        l = needle.Length

        While (count >= l)
            ' find the first byte
            position = Array.IndexOf(barray, needle(0), startIndex, count - l + 1)

            If position = -1 Then Return -1

            ' Try to match the rest of the bytes
            ii_start = position
            For i = 0 To l - 1
                If barray(ii_start) <> needle(i) Then
                    Exit For
                End If
                ii_start += 1
            Next

            If i = l Then Return position

            count -= (position - startIndex + 1)
            startIndex = position + 1
        End While

        Return -1
    End Function
End Class
