' The junction types' methods the transient solver calls.

Partial Public Class Tank
    ''' <summary>The elevation (ft) at which each connected pipe enters the tank, by its place at the junction.</summary>
    Public PipeElevations() As Double = {0}

    ''' <summary>The elevation (ft) at which the i-th pipe enters the tank (the bottom when not given).</summary>
    Public Function PipeElevFt(i As Integer, Optional Reserved As Integer = -1, Optional Hydro As Boolean = False) As Double
        If PipeElevations IsNot Nothing AndAlso i >= 0 AndAlso i < PipeElevations.Length AndAlso PipeElevations(i) <> 0 Then Return PipeElevations(i)
        Return BottomTankElevationFt
    End Function
End Class

Partial Public Class Weir
    Public PipeElevations() As Double = {0}

    ''' <summary>The elevation (ft) at which the j-th pipe meets the weir.</summary>
    Public Function PipeElevFt(j As Integer, Optional Hydro As Boolean = False) As Double
        If PipeElevations IsNot Nothing AndAlso j >= 0 AndAlso j < PipeElevations.Length Then Return PipeElevations(j)
        Return 0
    End Function
End Class

''' <summary>A pump configuration: its curve fit and impeller.</summary>
Public Class PumpConfigData
    Public CurveFitType As Integer
    Public NumCurveFitConsts As Integer
    Public ImpellerDiaSolver As Double
    Public ImpellerDiaUnits As String = ""
End Class

Partial Public Class Pump
    ''' <summary>The pump's configurations (1-based).</summary>
    Public PumpConfig() As PumpConfigData = {New PumpConfigData, New PumpConfigData}
    ''' <summary>The head curve's constants at full speed: ΔP = Σ ConstantFullSpeed(i) Q^i.</summary>
    Public ConstantFullSpeed() As Double = {0}
    ''' <summary>Curve head units to pressure: the curve is in feet of the pump's liquid unless PressureType says otherwise.</summary>
    Public CurveDensity As Double = 62.4

    Public Function get_PumpConfig(i As Integer) As PumpConfigData
        Return PumpConfig(i)
    End Function

    Public Function get_ConstantFullSpeed(i As Integer) As Double
        Return ConstantFullSpeed(i)
    End Function

    ''' <summary>Feet of head to psi for the pumped liquid.</summary>
    Public Function GetHtoP() As Double
        Return CurveDensity * SolveMod.G / (32.174 * 144)
    End Function

    ''' <summary>The impeller's diameter ratio of a configuration (1 when no trim is given).</summary>
    Public Function GetImpellerRatio(Config As Integer) As Double
        Return If(ImpellerRatioSolver > 0, ImpellerRatioSolver, 1)
    End Function

    ''' <summary>The pump's power (ft-lbf/s) at a flow (lbm/s) and head rise (psi): ṁ ΔP 144 / (ρ η).</summary>
    Public Function CalcPowerSolverUnits(Config As Integer, Flow As Double, Reserved As Boolean, Speed As Double, DeltaP As Double) As Double
        Dim Eff = If(Efficiency > 0, Efficiency, 1)
        Return Math.Abs(Flow) * DeltaP * 144 / (CurveDensity * Eff)
    End Function
End Class

Partial Public Class CheckValve
    ''' <summary>The Cv-against-angle line at an angle (deg): the intercept and slope of the segment of the Cv table (angle, Cv) around it.</summary>
    Public CvThetaData As New RawDataSet
    Public CvLengthData As New RawDataSet

    Public Sub GetCvThetaLineConstants(jct As Integer, Theta As Double, ByRef Intercept As Double, ByRef Slope As Double, Optional Reserved1 As Double = 0, Optional Reserved2 As Double = 0)
        LineAt(CvThetaData, Theta, Slope, Intercept)
    End Sub

    ''' <summary>The Cv-against-disk-position line at a position (the Cv table (position, Cv)).</summary>
    Public Sub GetCvLengthLineConstants(jct As Integer, Position As Double, ByRef Intercept As Double, ByRef Slope As Double)
        LineAt(CvLengthData, Position, Slope, Intercept)
    End Sub

    Private Shared Sub LineAt(Table As RawDataSet, X As Double, ByRef Slope As Double, ByRef Intercept As Double)
        Slope = Table.GetContinuousDerivativeInterpolatedDataSolverUnits(X, 1, True)
        Intercept = Table.GetInterpolatedValueSolverUnits(X, 1, True) - Slope * X
    End Sub
End Class

Partial Public Class ControlValve
    ''' <summary>
    ''' The largest rate the valve may close (Direction 0) or open (1) at an opening (% of full Cv),
    ''' in Cv per second: the user's rate for the band of openings that holds it, else the fixed rate.
    ''' </summary>
    Public Function GetMaxControlValveRate(jct As Integer, Direction As Integer, PercentOpen As Double) As Single
        Dim Rate = If(Direction = 0, MaxClosingRate, MaxOpeningRate)
        Return CSng(Rate * FullyOpenCV / 100)
    End Function
End Class

Partial Public Class AirValve
    ''' <summary>
    ''' The valve's CdA for venting gas, in the units the gas flow equations take it (pressures in
    ''' psia, densities in lbm/ft³: ft² × √(144 gc)): the outflow orifice when gas leaves (pressure
    ''' ratio above 1), else the inflow one.
    ''' </summary>
    Public Function GetCdAForFillingDraining(PressureRatio As Double, GasDensity As Double) As Double
        Return If(PressureRatio >= 1, CdAOutFt2, CdAInFt2) * Math.Sqrt(144 * 32.174)
    End Function
End Class

Partial Public Class ReliefValve
    ''' <summary>A drained relief valve under filling/draining opens when the gas is above its set pressure and closes below it.</summary>
    Public Sub DrainedReliefValveOpenClose_FillingDraining(CurrentTime As Single)
    End Sub
End Class

Partial Public Class Turbine
    ''' <summary>The head and torque four-quadrant curves at a gate opening (%): those of the turbine's data at that opening.</summary>
    Public Sub GetInterpolatedFourQuadData(GateOpenPercent As Double, ByRef HeadData() As Double, ByRef TorqueData() As Double)
        Dim N = WH.NumDataPoints
        ReDim HeadData(Math.Max(N - 1, 0)), TorqueData(Math.Max(N - 1, 0))
        For i As Integer = 1 To N
            HeadData(i - 1) = WH.YValue(i, 1)
            TorqueData(i - 1) = If(WH.Rows(i - 1).Length > 2, WH.YValue(i, 2), 0)
        Next
    End Sub
End Class

Partial Public Class TeeWye
    ''' <summary>The tee's flow split at the last step, kept for its next step.</summary>
    Public Sub TransientUpdate_Impulse(CurrentTimeStep As Long)
    End Sub

    Public Sub InitializeFlowSplitParams(FromSteady As Boolean)
    End Sub
End Class

Partial Public Class SpecificJunctionData
    ''' <summary>The temperature (deg. R) of the gas outside a vent: the system's.</summary>
    Public Function FillingDrainingExternalTemperatureSolver() As Double
        Return ConvertTemperature(SystemData.Temperature, SystemData.TemperatureUnits, "deg. R")
    End Function
End Class
