' Stand-in for the outside fluid property libraries (Chempak, RefProp and the steam tables): it
' knows liquid water only, from simple correlations, in psia, deg. R, lbm/ft3, lbm/sec-ft.
Public NotInheritable Class LiquidCorrelations

    Public Enum PropertyKind
        Density
        Viscosity
        VaporPressure
        BulkModulus
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>True for the fluids this stand-in knows (water, under any of its usual names).</summary>
    Public Shared Function Knows(FluidName As String) As Boolean
        Select Case If(FluidName, "").Trim.ToUpperInvariant
            Case "WATER", "H2O", "STEAM" : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>A property of liquid water at temperature T (deg. R); the pressure is not used.</summary>
    Public Shared Function GetValue(Kind As PropertyKind, T_R As Double) As Double
        Dim TC = T_R / 1.8 - 273.15
        Select Case Kind
            Case PropertyKind.Density
                ' Kell's fit, kg/m3 to lbm/ft3.
                Return (999.84 + 16.945 * TC - 0.0079871 * TC ^ 2 - 0.000046170 * TC ^ 3) / (1 + 0.01688 * TC) * 0.062427961
            Case PropertyKind.Viscosity
                ' Vogel's equation, Pa-s to lbm/sec-ft.
                Return 0.00002414 * 10 ^ (247.8 / (TC + 273.15 - 140)) * 0.67196897
            Case PropertyKind.VaporPressure
                ' Antoine's equation, mm Hg to psia.
                Return 10 ^ (8.07131 - 1730.63 / (233.426 + TC)) * 0.019336778
            Case Else
                ' Bulk modulus, GPa to psia, peaking near 50 deg. C.
                Return (2.02 + 0.0116 * TC - 0.000117 * TC ^ 2) * 145037.74
        End Select
    End Function

End Class
