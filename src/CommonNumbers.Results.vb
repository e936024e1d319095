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

End Module
