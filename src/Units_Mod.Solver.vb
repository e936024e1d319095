''' <summary>
''' The unit conversions the transient solver calls. Convert_To_X(units) is the factor that turns
''' a value in those units into X (the solver's units); Convert_From_X(units) the factor back.
''' </summary>
Partial Public Module Units_Mod

    ''' <summary>Kv (m³/hr at 1 bar) of a Cv (gpm at 1 psi).</summary>
    Public Function Cv_To_Kv(Cv As Double) As Double
        Return Cv / 1.1560992
    End Function

    Public Function Kv_To_Cv(Kv As Double) As Double
        Return Kv * 1.1560992
    End Function

    Public Function Convert_To_Feet(Units As String) As Double
        Return Factor(LengthFactors, If(Units, ""))
    End Function

    Public Function Convert_From_Feet(Units As String) As Double
        Return 1 / Factor(LengthFactors, If(Units, ""))
    End Function

    Public Function Convert_To_Feet_Squared(Units As String) As Double
        Dim U = If(Units, "").Trim
        If U.EndsWith("2") Then U = U.Substring(0, U.Length - 1)
        Return Factor(LengthFactors, U) ^ 2
    End Function

    Public Function Convert_To_FPS(Units As String) As Double
        Dim Parts = If(Units, "").Split("/"c)
        If Parts.Length <> 2 Then Return 1
        Return Factor(LengthFactors, Parts(0)) / Factor(TimeFactors, Parts(1))
    End Function

    Public Function Convert_From_FPS(Units As String) As Double
        Return 1 / Convert_To_FPS(Units)
    End Function

    Public Function Convert_To_ft_p_sec2(Units As String) As Double
        Dim U = If(Units, "").Trim
        If U.EndsWith("2") Then U = U.Substring(0, U.Length - 1)
        Return Convert_To_FPS(U)
    End Function

    Public Function Convert_From_ft_p_sec2(Units As String) As Double
        Return 1 / Convert_To_ft_p_sec2(Units)
    End Function

    ''' <summary>Volumetric flow to ft³/sec.</summary>
    Public Function Convert_To_CFS(Units As String) As Double
        Return Factor(VolumeRateFactors, If(Units, ""))
    End Function

    ''' <summary>A mass flow's units to lbm/sec; a volumetric flow's with the density (lbm/ft³).</summary>
    Public Function Convert_To_lbm_s(Units As String, Optional Density As Double = -1, Optional Reserved As Double = -1) As Double
        Dim Value As Double
        If MassRateFactors.TryGetValue(If(Units, "").Trim, Value) Then Return Value
        Return Factor(VolumeRateFactors, If(Units, "")) * If(Density > 0, Density, 62.4)
    End Function

    ''' <summary>A pressure difference's units to psi (no gauge offset).</summary>
    Public Function Convert_To_psid(Units As String) As Double
        Return ConvertPressure(1, Units, "psia") - ConvertPressure(0, Units, "psia")
    End Function

    Public Function Convert_From_psid(Units As String) As Double
        Return 1 / Convert_To_psid(Units)
    End Function

    Public Function Convert_From_DegreesAngle(Units As String) As Double
        Return If(If(Units, "").StartsWith("rad", StringComparison.OrdinalIgnoreCase), Math.PI / 180, 1)
    End Function

    ''' <summary>The factor from Units to the base units of a unit class (0 length, 4 volumetric flow, 6 pressure difference).</summary>
    Public Function GetConversionFactor(UnitClass As Integer, ToUnits As String, FromUnits As String) As Double
        Select Case UnitClass
            Case 0 : Return Convert_To_Feet(FromUnits) / Convert_To_Feet(ToUnits)
            Case 4 : Return Convert_To_CFS(FromUnits) / Convert_To_CFS(ToUnits)
            Case Else : Return Convert_To_psid(FromUnits) / Convert_To_psid(ToUnits)
        End Select
    End Function

End Module
