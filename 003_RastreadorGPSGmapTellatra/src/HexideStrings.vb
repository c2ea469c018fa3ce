''' <summary>
''' Converts between byte arrays and strings at one character per byte, using VB's Chr and Asc so
''' each value maps through the current ANSI code page rather than a Unicode encoding.
''' </summary>
Public Module HexideStrings

    Function getRealStringFromBytes(ByRef Bytes() As Byte) As String

        If Bytes Is Nothing Then Return Nothing
        ' An empty array yields Nothing, not an empty string, so callers must check for Nothing.
        If Bytes.Length = 0 Then Return Nothing

        Dim MyStringChars(Bytes.Length - 1) As Char

        For loopCount As Int32 = 0 To Bytes.Length - 1
            MyStringChars(loopCount) = Chr(Bytes(loopCount))
        Next

        Return New String(MyStringChars)

    End Function

    Function getBytesFromRealString(ByRef Input As String) As Byte()

        ' Empty input returns Nothing, not an empty array; otherwise the result holds exactly one
        ' byte per character.
        If Input.Length = 0 Then Return Nothing

        Dim myByte(Input.Length - 1) As Byte
        Dim myChar() As Char

        'Does the work 
        myChar = Input.ToCharArray

        'Stuffs the bytes 
        For loopCount As Int32 = 0 To myChar.Length - 1
            ' Asc returns the code-page value; a value above 255 cannot fit a Byte and raises an
            ' overflow.
            myByte(loopCount) = Asc(myChar(loopCount))
        Next

        Return myByte

    End Function

End Module
