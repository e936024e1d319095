Partial Public Module Units_Mod

    ' Factors to feet and to seconds of the units the program offers; a velocity's are their ratio (Convert_To_FPS).
    Private ReadOnly LengthFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"feet", 1}, {"ft", 1}, {"inches", 1 / 12}, {"in", 1 / 12}, {"miles", 5280}, {"meters", 1 / 0.3048}, {"m", 1 / 0.3048},
        {"cm", 1 / 30.48}, {"mm", 1 / 304.8}, {"km", 1000 / 0.3048}}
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
        If UnitType = YUnitTypeEnum.yLength Then Return Convert_To_Feet(FromUnits) / Convert_To_Feet(ToUnits)
        Return Convert_To_FPS(FromUnits) / Convert_To_FPS(ToUnits)
    End Function

End Module
