Imports System.Globalization

Partial Public Module CommonNumbers

    ''' <summary>The kind of number an input box must hold (ValueOK).</summary>
    Public Enum ValidationDataType
        Float
        [Integer]
    End Enum

    ''' <summary>
    ''' A value as a Single: text is read in the user's culture and must be a number (an empty or
    ''' non-numeric text throws); a number is converted, one beyond the Single range giving the
    ''' Single limit. No caller sets the two flags, which change nothing.
    ''' </summary>
    Public Function CSingle(Value As Object, Optional Check As Boolean = False, Optional Report As Boolean = False) As Single
        If TypeOf Value Is String Then Return Single.Parse(CStr(Value).Trim, NumberStyles.Float, CultureInfo.CurrentCulture)
        Return CSng(Math.Max(-Single.MaxValue, Math.Min(Single.MaxValue, Convert.ToDouble(Value, CultureInfo.CurrentCulture))))
    End Function

    ''' <summary>A number written in the invariant culture ("28.97"), as the user's culture writes it.</summary>
    Public Function CDecimalRead(InvariantText As String) As String
        Return Double.Parse(InvariantText, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Whether Text is a number of the kind DataType (a whole number for Integer) between Low and
    ''' High, each bound included or not as told; an empty or non-numeric text is not.
    ''' </summary>
    Public Function ValueOK(Text As String, Low As Double, LowIncluded As Boolean, High As Double, HighIncluded As Boolean, DataType As ValidationDataType) As Boolean
        Dim Value As Double
        If Not Double.TryParse(If(Text, "").Trim, NumberStyles.Float, CultureInfo.CurrentCulture, Value) Then Return False
        If DataType = ValidationDataType.Integer AndAlso Value <> Math.Floor(Value) Then Return False
        If Value < Low Or (Value = Low And Not LowIncluded) Then Return False
        If Value > High Or (Value = High And Not HighIncluded) Then Return False
        Return True
    End Function

End Module
