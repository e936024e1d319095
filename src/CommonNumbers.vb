Imports System.Globalization

''' <summary>Number helpers.</summary>
Partial Public Module CommonNumbers

    ''' <summary>
    ''' Reads an integer from text, rounding a decimal; text that is not a number gives 0, and a
    ''' message when ReportError is set.
    ''' </summary>
    Public Function CInteger(Text As String, Optional ReportError As Boolean = False) As Integer
        Dim Value As Double
        If Not Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, Value) Then
            If ReportError Then ShowMessage($"'{Text}' is not a whole number.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return 0
        End If
        Return CInt(Math.Round(Value))
    End Function

End Module
