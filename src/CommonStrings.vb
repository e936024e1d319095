Imports System.Globalization

''' <summary>String helpers.</summary>
Partial Public Module CommonStrings

    ''' <summary>Upper-cases with the invariant culture, which keeps the string's length.</summary>
    Public Function ToUpperRENVEVIA(Text As String) As String
        Return Text.ToUpperInvariant
    End Function

    ''' <summary>A number as text, in the invariant culture.</summary>
    Public Function ToSTR(Value As Object) As String
        Return Convert.ToString(Value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>True when a units name names a unit, not "" or "None".</summary>
    Public Function UnitsExist(Units As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(Units) AndAlso Units.Trim <> "None"
    End Function

End Module
