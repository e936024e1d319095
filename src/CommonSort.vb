''' <summary>Sorting helpers.</summary>
Partial Public Module CommonSort

    ''' <summary>
    ''' Sorts Keys(1) to Keys(Count) and carries Data(1) to Data(Count) along with them, ascending
    ''' or, with Descending, descending. Equal keys keep their order. Index 0 is not touched.
    ''' </summary>
    Public Sub Sort_Integer_Array_With_IntegerData(Keys() As Integer, Data() As Integer, Count As Integer, Descending As Boolean)
        Dim Order = Enumerable.Range(1, Count).Select(Function(i) (Key:=Keys(i), Item:=Data(i)))
        Dim Sorted = If(Descending, Order.OrderByDescending(Function(p) p.Key), Order.OrderBy(Function(p) p.Key)).ToArray
        For i = 1 To Count
            Keys(i) = Sorted(i - 1).Key
            Data(i) = Sorted(i - 1).Item
        Next
    End Sub

End Module
