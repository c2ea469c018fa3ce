''' <summary>
''' Converts between byte arrays and strings one character per byte, mapping each byte through Chr
''' and each character back through Asc, so both directions depend on the system ANSI code page.
''' Nothing or empty input gives Nothing, not an empty result.
''' </summary>
Public Module HexideStrings
    Public Function getRealStringFromBytes(ByRef Bytes As Byte()) As String
        ' Check for nothingness or "" in array
        If (Bytes Is Nothing) Then
            Return Nothing
        End If
        If (Bytes.Length = 0) Then
            Return Nothing
        End If

        Dim result(Bytes.Length - 1) As Char

        For index = 0 To Bytes.Length - 1
            result(index) = Chr(Bytes(index))
        Next

        Return New String(result)
    End Function

    Public Function getBytesFromRealString(ByRef Input As String) As Byte()
        If Input Is Nothing OrElse Input.Length = 0 Then
            Return Nothing
        End If

        Dim result(Input.Length - 1) As Byte
        Dim chars() As Char = Input.ToCharArray

        For index As Integer = 0 To chars.Length - 1

            ' A character whose Asc code exceeds 255 makes CByte throw an OverflowException.
            result(index) = CByte(Asc(chars(index)))

        Next index

        Return result
    End Function

End Module
