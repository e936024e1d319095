''' <summary>Conversions of time, length and flow rates, by unit class.</summary>
Partial Public Module Units_Mod

    ''' <summary>The classes of units GetConversionFactor converts within.</summary>
    Public Enum UnitClassEnum
        TimeClass
        VolumeRateClass
        MassRateClass
    End Enum

    ' Factors to ft3/sec and lbm/sec of the units the program offers.
    Private ReadOnly VolumeRateFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"ft3/sec", 1}, {"ft3/min", 1 / 60}, {"ft3/hr", 1 / 3600},
        {"gal/sec", 0.133680556}, {"gal/min", 0.133680556 / 60}, {"gpm", 0.133680556 / 60}, {"gal/hr", 0.133680556 / 3600},
        {"m3/sec", 35.3146667}, {"m3/min", 35.3146667 / 60}, {"m3/hr", 35.3146667 / 3600},
        {"L/sec", 0.0353146667}, {"L/min", 0.0353146667 / 60}, {"L/hr", 0.0353146667 / 3600},
        {"barrels/day", 5.61458333 / 86400}}
    Private ReadOnly MassRateFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"lbm/sec", 1}, {"lbm/min", 1 / 60}, {"lbm/hr", 1 / 3600},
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

    ''' <summary>The lists of units LoadUnitsInCombo fills a combo with.</summary>
    Public Enum LoadComboOptions
        Pressures
    End Enum

    ''' <summary>Fills a unit combo with the units of one class, the first one chosen.</summary>
    Public Sub LoadUnitsInCombo(Combo As AFTComboBox, Options As LoadComboOptions)
        Select Case Options
            Case LoadComboOptions.Pressures : Load_Pressure_Units(Combo)
        End Select
    End Sub

    ''' <summary>Fills a unit combo with the length units, the first one (inches) chosen.</summary>
    Public Sub Load_Length_Units(Combo As AFTComboBox)
        LoadUnitList(Combo, {"inches", "feet", "mm", "cm", "meters"})
    End Sub

    ''' <summary>Fills a unit combo with the time units, the first one (seconds) chosen.</summary>
    Public Sub Load_Time_Units(Combo As AFTComboBox)
        LoadUnitList(Combo, {"seconds", "milliseconds", "minutes", "hours"})
    End Sub

End Module
