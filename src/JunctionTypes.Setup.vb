' The junction types' set-up for a transient run: the state and constants their calculations start from.

Partial Public Class AirValve

    ''' <summary>The ratio of specific heats of air.</summary>
    Private Const AirK As Double = 1.4
    ''' <summary>The gas constant of air, ft-lbf/(lbm °R).</summary>
    Private Const AirR As Double = 53.34

    ''' <summary>
    ''' Sets the valve up for a run: closed with no air in it, and the constants of the air flow
    ''' through its orifices (lbm/s) at the ambient pressure (psia) and the system's temperature
    ''' (°R) at the junction's elevation, with r the pressure ratio inside to outside:
    ''' inflow sonic for r ≤ PRatioCritical at FlowSonicIn, subsonic CSubIn √(r^exp1 − r^exp2);
    ''' outflow subsonic CSubOut r √(r^−exp1 − r^−exp2), sonic CSonicOut r; and CMult = R T / (144 p),
    ''' the gas volume per lbm per unit of r, that ties the air mass to the pocket's volume.
    ''' </summary>
    Public Sub SetupTransientData(Elevation As Double)
        Dim gc As Double = 32.174
        GasExternalPressurePSIA = GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, Elevation, 0)
        GasExternalTemperatureR = ConvertTemperature(SystemData.Temperature, SystemData.TemperatureUnits, "deg. R")
        If GasExternalTemperatureR <= 0 Then GasExternalTemperatureR = 529.67
        GasTemperature = GasExternalTemperatureR
        GasConstant = AirR
        If CrackPressurePSIA <= 0 Then CrackPressurePSIA = GasExternalPressurePSIA
        exp1 = 2 / AirK
        exp2 = (AirK + 1) / AirK
        PRatioCritical = (2 / (AirK + 1)) ^ (AirK / (AirK - 1))
        Dim P = 144 * GasExternalPressurePSIA
        Dim Subsonic = P * Math.Sqrt(2 * AirK / (AirK - 1) * gc / (AirR * GasTemperature))
        Dim Sonic = P * Math.Sqrt(AirK * gc / (AirR * GasTemperature)) * (2 / (AirK + 1)) ^ ((AirK + 1) / (2 * (AirK - 1)))
        CSubIn = CdAInFt2 * Subsonic
        FlowSonicIn = CdAInFt2 * Sonic
        CSubOut = CdAOutFt2 * Subsonic
        CSonicOut = CdAOutFt2 * Sonic
        CMult = AirR * GasTemperature / P
        Zone = 0
        GasMass = 0
        GasVolume = 0
        GasPressure = CrackPressurePSIA
        LastFlowIn = 0
        LastLiquidFlowOut = 0
        PRatio = 0
        DelayTimer = 0
        UseIntOrifice = False
    End Sub

End Class

Partial Public Class CheckValve

    ''' <summary>
    ''' Sets the valve up for a run: open at its steady Cv, and for closing on deceleration the
    ''' steady velocity (ft/s) the deceleration is measured from, no deceleration seen yet, and its
    ''' window (s) in time steps (at least one).
    ''' </summary>
    Public Sub SetupTransientData(SteadyVelocity As Double)
        LastCv = SteadyCV
        SteadyVelForDecel = SteadyVelocity
        DecelWindowSizeTimeSteps = If(DecelWindowSize < 0, DecelWindowSize, Math.Max(1, Math.Round(DecelWindowSize / SectioningData.TimeStep)))
        DecelData.Clear()
        DecelStarted = False
        Deceleration = 0
        MaxClosingVelocity = 0
        ResetCheckValve = 0
    End Sub

End Class
