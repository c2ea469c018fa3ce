Module ValratraArrays
''' <summary>
''' Returns False both for Nothing and for an array of length zero.
''' </summary>
Public Function isArraySafe(ByRef Arr As Array) As Boolean
    If IsNothing(Arr) Then
        'The array wasn't even initalized
        Return False
    ElseIf Arr.Length() < 1 Then
        'The array was empty
        Return False
    Else
        'The array is safe to work with
        Return True
    End If
End Function

''' <summary>
''' Grows the array by exactly one slot per call, e.g. length 3 becomes 4 and Item goes to index 3.
''' </summary>
Public Sub addToArray(Of T)(ByRef Arr() As T, ByRef Item As T)
    If IsNothing(Arr) Then
        'If Arr was uninitalized, then create it.
        ReDim Arr(0)
    Else
        'Else, just alter its size
        ReDim Preserve Arr(Arr.Length())
    End If
    Arr(Arr.Length() - 1) = Item
End Sub
End Module
