Partial Public Module Units_Mod

    ' Factors to feet, to feet/sec and to seconds of the units the program offers.
    Private ReadOnly LengthFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"feet", 1}, {"ft", 1}, {"inches", 1 / 12}, {"in", 1 / 12}, {"miles", 5280}, {"meters", 1 / 0.3048}, {"m", 1 / 0.3048},
        {"cm", 1 / 30.48}, {"mm", 1 / 304.8}, {"km", 1000 / 0.3048}}
    Private ReadOnly VelocityFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"feet/sec", 1}, {"ft/sec", 1}, {"ft/s", 1}, {"feet/min", 1 / 60}, {"meters/sec", 1 / 0.3048}, {"m/sec", 1 / 0.3048}, {"m/s", 1 / 0.3048},
        {"meters/min", 1 / 0.3048 / 60}, {"km/hr", 1000 / 0.3048 / 3600}, {"miles/hr", 5280 / 3600}, {"inches/sec", 1 / 12}}
    Private ReadOnly TimeFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"seconds", 1}, {"sec", 1}, {"s", 1}, {"milliseconds", 0.001}, {"ms", 0.001}, {"minutes", 60}, {"min", 60},
        {"hours", 3600}, {"hr", 3600}, {"days", 86400}}

    ''' <summary>The factor from Units to seconds ("" and Nothing are seconds): 1 minute is 60 s.</summary>
    Public Function Convert_To_seconds(Units As String) As Double
        Return Factor(TimeFactors, If(Units, ""))
    End Function

    ''' <summary>The factor from seconds to Units: 1 s is 1/60 minute.</summary>
    Public Function Convert_From_seconds(Units As String) As Double
        Return 1 / Convert_To_seconds(Units)
    End Function

    ''' <summary>The factor that turns a value in FromUnits into ToUnits; an empty ToUnits keeps FromUnits.</summary>
    Public Function GetConversionFactor(UnitType As YUnitTypeEnum, FromUnits As String, ToUnits As String) As Double
        If String.IsNullOrEmpty(ToUnits) Then Return 1
        Dim Table = If(UnitType = YUnitTypeEnum.yLength, LengthFactors, VelocityFactors)
        Return Factor(Table, FromUnits) / Factor(Table, ToUnits)
    End Function

End Module
