Imports System.Globalization

Partial Public Module CommonNumbers

    ''' <summary>
    ''' A value as a Single: text is read in the user's culture and must be a number (an empty or
    ''' non-numeric text throws); a number is converted. No caller sets the two flags, which change
    ''' nothing.
    ''' </summary>
    Public Function CSingle(Value As Object, Flag1 As Boolean, Flag2 As Boolean) As Single
        Return CSng(CDouble(Value, Flag1, Flag2))
    End Function


End Module
