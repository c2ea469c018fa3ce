''' <summary>
''' Converts between strings and byte arrays one character per byte using Chr and Asc. Empty input
''' returns Nothing.
''' </summary>
Module ValratraStrings
Public Function getRealStringFromBytes(ByRef Bytes() As Byte) As String
    If IsNothing(Bytes) Then
        Return Nothing
    ElseIf Bytes.Length() = 0 Then
        Return Nothing
    Else
        Dim Str(Bytes.Length() - 1) As Char
        For i As Integer = 0 To Bytes.Length() - 1 Step 1
            ' Each byte value becomes the character Chr gives for it; for example, 65 becomes "A".
            Str(i) = Chr(Bytes(i))
        Next i
        Return New String(Str)
    End If
End Function

Public Function getBytesFromRealString(ByRef Input As String) As Byte()
    If Input.Length = 0 Then
        Return Nothing
    Else
        Dim bAry(0 To Input.Length() - 1) As Byte
        Dim cAry() As Char = Input.ToCharArray()
        For i As Integer = 0 To cAry.Length() - 1 Step 1
            bAry(i) = Asc(cAry(i))
        Next i
        Return bAry
    End If
End Function
End Module
