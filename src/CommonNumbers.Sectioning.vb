Partial Public Module CommonNumbers

    ''' <summary>The nearest whole number; ShowOverflow reports a value beyond the Long range (which then gives 0).</summary>
    Public Function NearLong(Value As Double, Optional ShowOverflow As Boolean = False) As Long
        If Double.IsNaN(Value) OrElse Math.Abs(Value) >= Long.MaxValue Then
            If ShowOverflow Then ShowMessage($"The value {Value} is too large for a whole number.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return 0
        End If
        Return CLng(Math.Round(Value, MidpointRounding.AwayFromZero))
    End Function

End Module

Partial Public Module CommonNumbers

    ''' <summary>Whether two numbers are near: equal, or of one sign with the smaller at least Ratio of the larger (0.99999 is within 0.001 %).</summary>
    Public Function NearRealNumbers(Value1 As Double, Value2 As Double, Ratio As Double) As Boolean
        If Value1 = Value2 Then Return True
        If Math.Sign(Value1) <> Math.Sign(Value2) Then Return False
        Return Math.Min(Math.Abs(Value1), Math.Abs(Value2)) / Math.Max(Math.Abs(Value1), Math.Abs(Value2)) >= Ratio
    End Function

End Module
