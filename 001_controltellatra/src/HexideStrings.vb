''' <summary>
''' Converts between strings and byte arrays at one byte per character, where each index in one maps
''' to the same index in the other, using the Chr and Asc functions, which follow the system's ANSI
''' code page. Nothing or empty input gives Nothing.
''' </summary>
Public Module HexideStrings
    Public Function getRealStringFromBytes(ByRef Bytes() As Byte) As String
        Dim TemporaryCharArray() As Char
        Dim nloop As Integer
        ' A null or empty array gives Nothing rather than an empty string.
        If Bytes Is Nothing Then Return Nothing
        If Bytes.Length = 0 Then Return Nothing
        ReDim TemporaryCharArray(Bytes.Length - 1)
        For nloop = 0 To Bytes.Length - 1
            ' For example, byte 65 becomes "A".
            TemporaryCharArray(nloop) = Chr(Bytes(nloop))
        Next
        Return New String(TemporaryCharArray)
    End Function

    Public Function getBytesFromRealString(ByRef Input As String) As Byte()
        Dim intloop As Integer
        Dim cTempArray() As Char
        Dim bTempArray() As Byte
        ' Both Nothing and an empty string give Nothing, not an empty array.
        If Input Is Nothing Then Return Nothing
        If Input.Length = 0 Then Return Nothing
        ReDim bTempArray(Input.Length - 1)
        cTempArray = Input.ToCharArray
        For intloop = 0 To cTempArray.Length - 1
            ' CByte throws an OverflowException if Asc returns a code outside 0 to 255.
            bTempArray(intloop) = CByte(Asc(cTempArray(intloop)))
        Next
        Return bTempArray
    End Function

End Module
