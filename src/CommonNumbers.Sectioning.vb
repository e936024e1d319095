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
