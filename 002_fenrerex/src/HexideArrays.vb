''' <summary>
''' Array helpers: one treats Nothing or empty arrays as unsafe, and the other appends by
''' reallocating one slot larger on each call.
''' </summary>
Public Module HexideArrays

    Public Function isArraySafe(ByRef Arr As Array) As Boolean
        If Arr Is Nothing Then Return False
        If Arr.Length < 1 Then Return False
        Return True
    End Function


    Public Sub addToArray(Of T)(ByRef Arr() As T, ByRef Item As T)
        If Arr Is Nothing Then
            ReDim Arr(0)
        Else
            ' The new upper bound equals the old length, so the array grows by exactly one.
            ReDim Preserve Arr(Arr.Length)
        End If
        Arr(Arr.Length - 1) = Item
    End Sub

End Module
