Imports System.Globalization

Partial Public Module CommonNumbers

    ''' <summary>
    ''' A number given as text (in the user's culture) rounded to Digits decimal places, without
    ''' trailing zeros: FormatNum("8.33333", 3, 0) is "8.333", FormatNum("120.0001", 3, 0) is "120".
    ''' Style 0, the only one asked for, is this fixed-point form.
    ''' </summary>
    Public Function FormatNum(Text As String, Digits As Integer, Style As Integer) As String
        Dim Value = Double.Parse(Text.Trim, NumberStyles.Float, CultureInfo.CurrentCulture)
        Return Math.Round(Value, Math.Max(Digits, 0), MidpointRounding.AwayFromZero).ToString("0." & New String("#"c, Math.Max(Digits, 0)), CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A value with Digits significant digits (OutputData.Digits when Digits is below 1), in
    ''' scientific form when the range Low..High it belongs to is very large or very small.
    ''' </summary>
    Public Function FormattedNumber(Value As Object, Low As Object, High As Object, Digits As Integer) As String
        If Digits < 1 Then Digits = Math.Max(ComponentData.OutputData.Digits, 1)
        Dim V = CDouble(Value, False, False)
        Dim Biggest = Math.Max(Math.Abs(CDouble(Low, False, False)), Math.Abs(CDouble(High, False, False)))
        If V = 0 Then Return "0"
        If Biggest >= 1000000.0 OrElse Biggest < 0.001 Then Return V.ToString("0." & New String("0"c, Digits - 1) & "E+00", CultureInfo.CurrentCulture)
        Dim Decimals = Math.Max(Digits - 1 - CInt(Math.Floor(Math.Log10(Math.Abs(V)))), 0)
        Return Math.Round(V, Math.Min(Decimals, 15), MidpointRounding.AwayFromZero).ToString("0." & New String("#"c, Decimals), CultureInfo.CurrentCulture)
    End Function

End Module
