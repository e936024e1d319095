''' <summary>Conversions of time, length and flow rates, by unit class.</summary>
Partial Public Module Units_Mod

    ''' <summary>The classes of units GetConversionFactor converts within.</summary>
    Public Enum UnitClassEnum
        TimeClass
        VolumeRateClass
        MassRateClass
    End Enum

    ' Factors to seconds, feet, ft3/sec and lbm/sec of the units the program offers.
    Private ReadOnly TimeFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"seconds", 1}, {"sec", 1}, {"milliseconds", 0.001}, {"minutes", 60}, {"hours", 3600}}
    Private ReadOnly LengthFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"feet", 1}, {"inches", 1 / 12}, {"meters", 1 / 0.3048}, {"cm", 1 / 30.48}, {"mm", 1 / 304.8}}
    Private ReadOnly VolumeRateFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"ft3/sec", 1}, {"ft3/min", 1 / 60}, {"ft3/hr", 1 / 3600},
        {"gal/sec", 0.133680556}, {"gal/min", 0.133680556 / 60}, {"gal/hr", 0.133680556 / 3600},
        {"m3/sec", 35.3146667}, {"m3/min", 35.3146667 / 60}, {"m3/hr", 35.3146667 / 3600},
        {"L/sec", 0.0353146667}, {"L/min", 0.0353146667 / 60}, {"L/hr", 0.0353146667 / 3600},
        {"barrels/day", 5.61458333 / 86400}}
    Private ReadOnly MassRateFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"lbm/sec", 1}, {"lbm/min", 1 / 60}, {"lbm/hr", 1 / 3600},
        {"kg/sec", 2.20462262}, {"kg/min", 2.20462262 / 60}, {"kg/hr", 2.20462262 / 3600}}

    ''' <summary>The factor that turns a value in FromUnits into ToUnits, both of UnitClass.</summary>
    Public Function GetConversionFactor(UnitClass As UnitClassEnum, FromUnits As String, ToUnits As String) As Double
        Dim Table As Dictionary(Of String, Double)
        Select Case UnitClass
            Case UnitClassEnum.TimeClass : Table = TimeFactors
            Case UnitClassEnum.VolumeRateClass : Table = VolumeRateFactors
            Case Else : Table = MassRateFactors
        End Select
        Return Factor(Table, FromUnits) / Factor(Table, ToUnits)
    End Function

    ''' <summary>The factor that turns a time in Units into seconds.</summary>
    Public Function Convert_To_seconds(Units As String) As Double
        Return Factor(TimeFactors, Units)
    End Function

    ''' <summary>The factor that turns a time in seconds into Units.</summary>
    Public Function Convert_From_seconds(Units As String) As Double
        Return 1 / Factor(TimeFactors, Units)
    End Function

    ''' <summary>The factor that turns a length in Units into feet.</summary>
    Public Function Convert_To_Feet(Units As String) As Double
        Return Factor(LengthFactors, Units)
    End Function

End Module
