Partial Public Module Common_Mod

    ''' <summary>
    ''' The number of this application among the maker's products, which decides the words the
    ''' pulsation screens use: 9, the liquid (pump) application. AppNumberName gets its name.
    ''' </summary>
    Public Function GetAppNumber(ByRef AppNumberName As String) As Integer
        AppNumberName = AppName
        Return 9
    End Function

    ''' <summary>Value rounded to Digits decimal places (Mode 1, the only one used).</summary>
    Public Function RoundNumber(Value As Double, Mode As Integer, Digits As Integer) As Double
        Return Math.Round(Value, Digits)
    End Function

End Module
