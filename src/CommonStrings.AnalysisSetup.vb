Partial Public Module CommonStrings

    ''' <summary>One line of a list of changed inputs: the input's label, its value as it is and as it will be.</summary>
    Public Function GetDifferenceStringForInput(Label As String, AsIs As Object, ToBe As Object) As String
        Return $"{Label}: {AsIs} -> {ToBe}"
    End Function

End Module
