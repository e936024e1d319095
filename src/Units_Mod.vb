''' <summary>
''' Units and conversions. The base units (named "") are psia for pressure and deg. R for
''' temperature.
''' </summary>
Partial Public Module Units_Mod

    ''' <summary>
    ''' Converts values between named units by way of fixed base units. Lookup tables give each
    ''' unit's factor to its base, and a conversion multiplies by the source factor and divides by
    ''' the target's. Factor is the lookup every table goes through: it trims the name, ignores case
    ''' and throws on any name it lacks. Pressure also adds the atmosphere for gauge units, and
    ''' temperature runs through Rankine because its scales have offsets. SetUpUnitArray resets the
    ''' preferred units held in ComponentData.
    ''' </summary>
    Public Const AtmosphericPressure_psia As Double = 14.696

    Public Enum stmcalcPropEnum
        stmcalcTemperature = 1
        stmcalcPressure = 2
        stmcalcDensity = 3
        stmcalcViscosity = 4
        stmcalcBulkModulus = 5
        stmcalcSaturatedLiquid = 6
    End Enum

    ' Factors to psia, and to lbm/ft3 and lbm/sec-ft, of the units the program offers.
    Private ReadOnly PressureFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"", 1}, {"psia", 1}, {"psig", 1}, {"psid", 1}, {"lbf/ft2", 1 / 144}, {"lbf/ft2 a", 1 / 144}, {"lbf/ft2 g", 1 / 144},
        {"atm", 14.695949}, {"bar", 14.503774}, {"barG", 14.503774}, {"kPa", 0.14503774}, {"kPa g", 0.14503774},
        {"MPa", 145.03774}, {"MPa g", 145.03774}, {"Pa", 0.00014503774}, {"kg/cm2", 14.223343}, {"mm Hg", 0.019336778}}
    Private ReadOnly DensityFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"lbm/ft3", 1}, {"kg/m3", 0.062427961}, {"g/cm3", 62.427961}, {"lbm/gal", 7.4805195}, {"lbm/in3", 1728}}
    Private ReadOnly ViscosityFactors As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
        {"lbm/sec-ft", 1}, {"lbm/hr-ft", 1 / 3600}, {"cP", 0.00067196897}, {"Pa-sec", 0.67196897}, {"kg/sec-m", 0.67196897}}

    ''' <summary>
    ''' Looks up a unit's factor to its table's base units; where a table has a "" key, an empty
    ''' name means the base unit itself.
    ''' </summary>
    Private Function Factor(Table As Dictionary(Of String, Double), Units As String) As Double
        Dim Value As Double
        ' Nothing fails the first test and so throws, like any name not in the table, rather than
        ' falling back to a factor of 1.
        If Units IsNot Nothing AndAlso Table.TryGetValue(Units.Trim, Value) Then Return Value
        Throw New ArgumentException($"Unknown units '{Units}'.")
    End Function

    Private Function IsGauge(Units As String) As Boolean
        Units = If(Units, "").Trim
        ' Gauge names are those ending in g of either case, such as psig, barG and kPa g; mm Hg
        ' also ends that way but is absolute, so it is excluded by name.
        Return Units.EndsWith("g", StringComparison.OrdinalIgnoreCase) AndAlso Units <> "mm Hg"
    End Function

    ''' <summary>
    ''' Converts a pressure between units; gauge units are taken against the atmosphere. Ambient
    ''' is that atmosphere in psia, -1 for the standard one.
    ''' </summary>
    Public Function ConvertPressure(Value As Double, FromUnits As String, ToUnits As String, Optional Ambient As Double = -1) As Double
        ' Any negative Ambient, not just -1, picks the standard atmosphere.
        Dim Atm = If(Ambient < 0, AtmosphericPressure_psia, Ambient)
        ' Going to absolute psia first lets every pair of units meet: 10 psig becomes 10 + 14.696
        ' = 24.696 psia, which the next line divides by 0.14503774 to give about 170.27 kPa.
        Dim Psia = Value * Factor(PressureFactors, FromUnits) + If(IsGauge(FromUnits), Atm, 0)
        Return (Psia - If(IsGauge(ToUnits), Atm, 0)) / Factor(PressureFactors, ToUnits)
    End Function

    ''' <summary>Converts a temperature between deg. F, deg. C, deg. R (and "") and K.</summary>
    Public Function ConvertTemperature(Value As Double, FromUnits As String, ToUnits As String) As Double
        Dim Rankine As Double
        ' Names are matched after trimming and upper-casing, so "deg. c" works, and Nothing or ""
        ' means Rankine. For example, 100 deg. C gives (100 + 273.15) * 1.8 = 671.67 R, and 671.67
        ' - 459.67 = 212 deg. F.
        Select Case If(FromUnits, "").Trim.ToUpperInvariant
            Case "DEG. F" : Rankine = Value + 459.67
            Case "DEG. C" : Rankine = (Value + 273.15) * 1.8
            Case "K", "DEG. K" : Rankine = Value * 1.8
            Case "", "DEG. R" : Rankine = Value
            Case Else : Throw New ArgumentException($"Unknown units '{FromUnits}'.")
        End Select
        Select Case If(ToUnits, "").Trim.ToUpperInvariant
            Case "DEG. F" : Return Rankine - 459.67
            Case "DEG. C" : Return Rankine / 1.8 - 273.15
            Case "K", "DEG. K" : Return Rankine / 1.8
            Case "", "DEG. R" : Return Rankine
            Case Else : Throw New ArgumentException($"Unknown units '{ToUnits}'.")
        End Select
    End Function

    Public Function Convert_To_lbm_ft3(Units As String) As Double
        Return Factor(DensityFactors, Units)
    End Function

    ''' <summary>
    ''' The reciprocal of the To factor, so multiplying by one and then the other gives back the
    ''' value.
    ''' </summary>
    Public Function Convert_From_lbm_ft3(Units As String) As Double
        Return 1 / Factor(DensityFactors, Units)
    End Function

    Public Function Convert_To_lbm_p_sec_ft(Units As String) As Double
        Return Factor(ViscosityFactors, Units)
    End Function

    Public Function Convert_From_lbm_p_sec_ft(Units As String) As Double
        Return 1 / Factor(ViscosityFactors, Units)
    End Function

    ''' <summary>The units the steam tables work in for a property.</summary>
    Public Function GetAppUnitsForStmCalc(Prop As stmcalcPropEnum) As String
        Select Case Prop
            Case stmcalcPropEnum.stmcalcTemperature : Return "deg. F"
            Case stmcalcPropEnum.stmcalcDensity : Return "lbm/ft3"
            Case stmcalcPropEnum.stmcalcViscosity : Return "lbm/sec-ft"
            ' Any other property, pressure included, is in psia.
            Case Else : Return "psia"
        End Select
    End Function

    ''' <summary>Sets the preferred units of each unit class to the program's defaults.</summary>
    Public Sub SetUpUnitArray()
        With ComponentData.ParameterData
            For I = 0 To UBound(.PreferredUnits)
                ' Every slot is blanked first, so those not set below are left at "", the base
                ' units.
                .PreferredUnits(I) = ""
            Next
            .PreferredUnits(0) = "feet"
            .PreferredUnits(3) = "feet/sec"
            .PreferredUnits(4) = "gal/min"
            .PreferredUnits(6) = "psia"
            .PreferredUnits(7) = "deg. F"
            .PreferredUnits(8) = "lbm/ft3"
            .PreferredUnits(11) = "psia"
            .PreferredUnits(12) = "psia"
            .PreferredUnits(19) = "lbm/sec-ft"
        End With
    End Sub

End Module
