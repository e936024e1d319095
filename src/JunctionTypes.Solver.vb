' The junction types' data, as the transient solver reads and keeps it (JunctionCommon's JValve, JTank, JPump, ...).

''' <summary>A valve junction: its input and the solver's state.</summary>
Partial Public Class Valve
    Public BackPressureSolver As Double
    Public BackPressureType As Integer
    Public CrackPressureDPSolver As Double
    Public ExitType As Integer
    Public FillingDrainingCdASolver As Double
    Public FlowType As Integer
    Public GroveFlexflowUsed As Boolean
    Public LastCv As Double
    Public LastKv As Double
    Public LastOpenPct As Double
    Public LossType As Integer
    Public PctDependentValues As Double
    ''' <summary>
    ''' GetOpenPctFromCV divides by this in its proportional fallback when IsKv is False, and by
    ''' SteadyKv when IsKv is True; a value of zero or below is never divided by.
    ''' </summary>
    Public SteadyCv As Double
    Public SteadyK As Double
    Public SteadyKv As Double
    ''' <summary>The valve's open percentage at Cv (or Kv when the loss is in Kv): from the open-percent table, else proportional to the steady value.</summary>
    Public Function GetOpenPctFromCV(Cv As Double, Optional IsKv As Boolean = False) As Double
        ' Steady is chosen first, but only the proportional fallback reads it. The table path
        ' ignores IsKv and looks up the value given in column 1 as it stands.
        Dim Steady = If(IsKv, SteadyKv, SteadyCv)
        ' With two or more points, the percentage comes from inverting the Cv-against-open-percent
        ' table: the X whose interpolated column-1 value equals Cv. A table with one point or none
        ' cannot define a line, so it falls through to the proportional rule.
        If OpenPctInfo.NumDataPoints > 1 Then Return OpenPctInfo.GetInterpolatedXValueFromY(Cv, 1, True)
        ' A steady value of zero or below would divide by zero or flip the sign. In that case the
        ' valve is reported fully open, whatever Cv is.
        If Steady <= 0 Then Return 100
        ' The result is linear in the steady value: with SteadyCv 200 and Cv 50 it is 25. A Cv
        ' above the steady value gives more than 100, because nothing here clamps the result.
        Return 100 * Cv / Steady
    End Function
    ''' <summary>Cv against open percentage.</summary>
    Public OpenPctInfo As New RawDataSet
End Class

''' <summary>A reservoir (tank) junction: its input and the solver's state.</summary>
Partial Public Class Tank
    ''' <summary>
    ''' Tank.PipeElevFt falls back to this value when a pipe's index lies outside PipeElevations or
    ''' its entry is exactly 0. With PipeElevations {0, 3.5} and a bottom at 10, pipe 0 gives 10 and
    ''' pipe 1 gives 3.5, so an entry meant as 0 ft also reads as the bottom.
    ''' </summary>
    Public BottomTankElevationFt As Double
    Public FlowRateOut As Double
    Public LastElevation As Double
    Public LastLiquidVolumeFt3 As Double
    Public LastPressure As Double
    Public LiquidElevationFt() As Double = {0, 0}
    Public LiquidHeightFt() As Double = {0, 0}
    Public PipeDepthFt() As Double
    Public Resistance(,) As Double
    Public ResistanceDataExists As Boolean
    Public SurfacePressureSolver As Double
    Public TankAreaFt2 As Double
    Public TankDensity As Double
    Public TankDrainedFlag As Boolean
    Public TankDrainedTime As Double
    Public TankHeightFt As Double
    Public TankOverflowFlag As Boolean
    Public TankOverflowTime As Double
    Public TankType As Integer
    Public UseTankVolumeData As Boolean
    Public TankVolumeData As New RawDataSet
End Class

''' <summary>A pump junction: its input and the solver's state.</summary>
Partial Public Class Pump
    Inherits BasePump
    Public alpha As Double
    Public AlphaOld As Double
    Public AngleIncr As Double
    Public BackwardsRotationAllowed As Boolean
    Public BETA As Double
    Public CloseFlowRateSolver As Double
    Public ControlIfExceeded As Double
    Public ControlPressureStagnation As Double
    Public ControlType As Integer
    Public ControlValueSolver As Double
    Public CTorque As Double
    Public CurrentConfig As Integer
    Public DeltaPressureSolver As Double
    ''' <summary>
    ''' JunctionCommon.Defined reports a pump junction as complete only when
    ''' CommonStrings.UnitsExist accepts this string. The field has no initializer, so a pump whose
    ''' units were never set starts out holding Nothing.
    ''' </summary>
    Public DesignFlowHeadUnits As String
    Public DischargeValve_ClosingAngle As Double
    Public DischargeValve_OpeningAngle As Double
    Public FB() As Double
    Public FH() As Double
    Public FlowType As Integer
    Public FlowUnits As String
    Public FourQuadDataAngleType As Integer
    Public H As Double
    Public HR As Double
    Public InertiaSolver As Double
    Public IntegralCheckValve As Boolean
    Public IntegralCheckValveClosed As Boolean
    Public IsControlDischargePressurePump As Boolean
    Public IsControlFlowPump As Boolean
    Public IsControlSuctionPressurePump As Boolean
    Public IsFixedFlowPump As Boolean
    Public IsPumpControlling As Boolean
    Public LastDischargePressure As Double
    Public LastDP As Double
    Public LastOmega As Double
    Public LastPower As Double
    Public LastPumpFlow As Double
    Public LastSpeed As Double
    Public LastSuctionPressure As Double
    Public LastTorqueMotor As Double
    Public LastTurbineFlow As Double
    Public LastTurbinePower As Double
    Public LastTurbineSpeed As Double
    Public MaxPumpFlow As Double
    Public MR As Double
    Public nr As Double
    Public NumAngleIncr As Double
    Public NumberParallelPumps As Double
    Public NumberSeriesPumps As Double
    Public PAT_CoupledToGenerator As Boolean
    Public PctDependentValues As Double
    Public PD_BoreFeet As Double
    Public PD_CylinderArrangement As Integer
    Public PD_CylindersAreDoubleActing As Double
    Public PD_FlowrateType As Integer
    Public PD_NumHeads As Double
    Public PD_RodDiameterFeet As Double
    Public PD_RodLengthFeet As Double
    Public PD_SpeedRPM As Double
    Public PD_StrokeFeet As Double
    Public PR As Double
    Public PressureType As Integer
    Public PressureUnits As String
    Public PumpCategory As Integer
    Public PumpCurveSetIndex As Integer
    Public PumpIsControllingTransient As Boolean
    Public PumpOperation As Integer
    Public PumpType As Integer
    Public QR As Double
    Public rho As Double
    Public SlurryFlowMultiplier As Double = 1
    Public SpeedSolver As Double
    Public StartIndex As Integer
    Public StartupSpeedType As Integer
    Public StaticMultiplier As Double
    Public SteadyFlowCombinedPump As Double
    Public SteadyFlowOnePump As Double
    Public SteadySpeed As Double
    Public SubmergedPressureSolver As Boolean
    Public SubmergedPump As Boolean
    Public SubmergedPumpSurfaceType As Boolean
    Public SuctionValve_ClosingAngle As Double
    Public SuctionValve_OpeningAngle As Double
    Public SynchronousMotorSpeedRPM As Double
    Public ThetaDegrees As Double
    Public ThetaRad As Double
    Public TR As Double
    Public TransientCylinderCrankAngle As Double
    Public TransientExists As Boolean
    Public TransientModel As Integer
    Public TransientPumpCH As Double
    Public TransientPumpCQ As Double
    Public TransientSpecialCondition As Integer
    Public TransWarnFlag_EffOver100Percent As Boolean
    Public TransWarnFlag_FourQuadForcedToBEP As Boolean
    Public TransWarnFlag_NegativePower As Boolean
    Public TransWarnFlag_PDPumpAddedNegativeDP As Boolean
    Public TransWarnFlag_SPCEndOfCurveExceeded As Boolean
    Public TransWarnFlag_SPCEndofCurveExceededSpeed As Double
    Public TransWarnFlag_SPCEndofCurveExceededTime As Double
    Public TransWarnFlag_SPCEndofCurveExceededValue As Double
    Public TransWarnFlag_SPCNegativeHeadRegion As Boolean
    Public TransWarnFlag_StandPumpCurveReverseFlow As Boolean
    Public V As Double
    Public VOld As Double
    Public WR As Double
    Public ImpellerData As Double
    ''' <summary>
    ''' GetImpellerRatio returns this value when it is above zero and 1 otherwise: 0.9 gives 0.9,
    ''' while 0 or a negative value gives 1. The Config argument plays no part, so every
    ''' configuration gets the same ratio.
    ''' </summary>
    Public ImpellerRatioSolver As Double
    Public ImpellerSizeSolver As Double
    Public PumpCH As Double
    Public PumpCQ As Double
    Public SlurryDerateImpellerLink As Double
    Public SlurryDerateImpellerSizeSolver As Double
    Public SlurryDerateMethod As Integer
    Public SlurryDeratePercentFines As Double
    Public UserPumpCH As Double
    Public UserPumpCQ As Double
    Public ViscosityCorrection As Double
End Class

''' <summary>A check valve junction: its input and the solver's state.</summary>
Partial Public Class CheckValve

    ''' <summary>
    ''' The enum is nested in CheckValve, so code outside the class names it
    ''' CheckValve.checkvalveInertiaType; its three values run from 0 to 2.
    ''' </summary>
    Public Enum checkvalveInertiaType
            CloseOnDeceleration = 0
            SwingCheck = 1
            TranslatingDisk = 2
    End Enum
    Public AllowOpenInTransient As Boolean
    Public CalcFluidMass As Double
    Public CloseFlowrateSolver As Double
    Public DecelCurveFitConstant() As Double
    Public DecelCurveFitType As Integer
    ''' <summary>
    ''' SetupTransientData zeroes this together with MaxClosingVelocity and ResetCheckValve, so none
    ''' of these values carries from one run into the next.
    ''' </summary>
    Public Deceleration As Double
    Public DecelNumCurveFitConsts As Double
    ''' <summary>
    ''' Set-up clears this flag, so a run begins with no deceleration detected. SetupTransientData
    ''' leaves DecelStartTime and DecelStopTime as they were.
    ''' </summary>
    Public DecelStarted As Boolean
    Public DecelStartTime As Double
    Public DecelStopTime As Double
    ''' <summary>
    ''' This is in seconds. SetupTransientData converts it to DecelWindowSizeTimeSteps by dividing
    ''' by SectioningData.TimeStep.
    ''' </summary>
    Public DecelWindowSize As Double
    ''' <summary>
    ''' This is a count of time steps held in a Double. A negative window is copied through
    ''' unchanged; otherwise the quotient is rounded and raised to at least 1. For example, 0.05 s
    ''' at a 0.01 s step gives 5, and 0.004 s gives Round(0.4) = 0, which is lifted to 1.
    ''' Math.Round's default rounds halves to the even neighbour.
    ''' </summary>
    Public DecelWindowSizeTimeSteps As Double
    Public DeltaPressureSolver As Double
    Public DiaForDecel As Double
    Public DiskAreaFt2 As Double
    Public DiskInertia As Double
    Public DiskMass As Double
    Public DiskWeightLbf As Double
    Public DynamicPerformanceDataSource As Integer
    Public FinalVelForDecel As Double
    Public FluidMass As Double
    Public FullCloseLengthFt As Double
    ''' <summary>
    ''' Set-up sets this to SteadyCV, so the transient starts from the valve's steady opening.
    ''' </summary>
    Public LastCv As Double
    Public LastKv As Double
    Public LengthToCGFt As Double
    Public LeverAngle As Double
    Public LeverCGLocationFt As Double
    Public LeverTotalInertia As Double
    Public LeverTotalWeightlbf As Double
    Public LossType As Integer
    Public MaxClosingVelocity As Double
    Public MaxTravelLengthFt As Double
    Public MinFullOpenVelocity As Double
    Public OldTheta As Double
    Public OldXPos As Double
    Public PerformanceDataType As Integer
    Public PrevTheta As Double
    Public PrevXPos As Double
    Public ResetCheckValve As Double
    Public SpringConstant As Double
    Public SteadyCV As Double
    Public SteadyK As Double
    Public SteadyKv As Double
    ''' <summary>
    ''' This is copied from SetupTransientData's SteadyVelocity argument (ft/s) and is the reference
    ''' the deceleration is measured from.
    ''' </summary>
    Public SteadyVelForDecel As Double
    Public ThetaMax As Double
    Public ThetaMin As Double
    Public ThetaS As Double
    Public TransientExistsClosing As Double
    Public TransientExistsOpening As Double
    Public TransientStartTime As Double
    Public TransientState As Integer
    Public ValveInertiaModel As Integer
    Public ValveOrientationAngle As Double
    Public ZeroForceLengthFt As Double
    ''' <summary>
    ''' SetupTransientData empties this list rather than replacing it, so any holder of a reference
    ''' to it sees the cleared list.
    ''' </summary>
    Public DecelData As New List(Of Double)
    Public DecelUserRawData As New RawDataSet
End Class

''' <summary>A relief valve junction: its input and the solver's state.</summary>
Partial Public Class ReliefValve

    ''' <summary>
    ''' This enum has a single value. Exit is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum reliefValveType
            [Exit] = 0
    End Enum
    Public ApplyClosingRate As Boolean
    Public ApplyOpeningRate As Boolean
    Public BackPressure As Double
    Public BackPressureSolver As Double
    Public BackPressureUnits As String
    Public Balanced As Boolean
    Public BlowdownPressure As Double
    Public BlowdownPressureSolver As Double
    Public BlowdownPressureUnits As String
    Public ClosingType As Integer
    Public CrackPressure As Double
    Public CrackPressureLowSolver As Double
    Public CrackPressureSolver As Double
    Public CrackPressureType As Integer
    Public CrackPressureUnits As String
    Public FlowAreaSolver As Double
    Public FlowAreaUnits As String
    Public FromRatePercent() As Double
    Public LastCv As Double
    Public LastKv As Double
    Public LastValveFlow As Double
    Public LossType As Integer
    Public MaxCv As Double
    Public MaxUserClosingRate() As Double
    Public MaxUserOpeningRate() As Double
    Public NumberofRateDataPoints As Double
    Public OpenedOnHighPressure As Boolean
    Public OpenedOnLowPressure As Boolean
    Public OpeningType As Integer
    Public OverPressure As Double
    Public OverpressureSolver As Double
    Public OverPressureUnits As String
    Public RDSetIndexCV As Double
    Public RemoteLocationType As Integer
    Public RemotePipeNumber As Integer
    Public RemoteSetpointHigh As Double
    Public RemoteSetpointHighUnits As String
    Public RemoteSetpointLow As Double
    Public RemoteSetpointLowUnits As String
    Public SteadyCv As Double
    Public SteadyK As Double
    Public SteadyKV As Double
    Public SwitchRVToPressureControl As Boolean
    Public ToRatePercent() As Double
    Public TransientExistsClosing As Double
    Public TransientExistsOpening As Double
    Public TransientState As Integer
    Public UseRemoteSensing As Boolean
    Public UseSurgeAnticipation As Boolean
    Public ValveType As Integer
    Public VariableDataType As Integer
End Class

''' <summary>A surge tank junction: its input and the solver's state.</summary>
Partial Public Class SurgeTank
    Public AreaTankFt2 As Double
    Public Cd_In As Double
    Public Cd_Out As Double
    Public CheckValveCv As Double
    Public CheckValveState As Integer
    Public DeltaPressureSolver As Double
    Public DippingTubeBottomFt As Double
    Public DippingTubeUsed As Boolean
    Public ElevChangeFt As Double
    Public FlowRateOut As Double
    Public FrictionFactor As Double
    Public HeightTankFt As Double
    Public InitialLiquidHeight As Double
    Public InitialOutFlow As Double
    Public InitialPressure As Double
    Public LastPressure As Double
    Public LiquidHeightFt As Double
    Public OneWaySurgeTank As Double
    Public OrificeAreaFt2 As Double
    Public PipeAreaFt2 As Double
    Public PipeDiameterFt As Double
    Public PipeElevDeltaFt() As Double
    Public PipeLengthFt As Double
    Public Polytropic As Double
    Public PressureGas As Double
    Public Resistance(,) As Double
    Public ResistanceDataExists As Boolean
    Public SurfacePressureSolver As Double
    Public SurgeTankDrainedFlag As Boolean
    Public SurgeTankDrainedTime As Double
    Public SurgeTankOverflowFlag As Boolean
    Public SurgeTankOverflowTime As Double
    Public TankHeight As Double
    Public TankHeightUnits As String
    Public UseTankAccumulatedVolData As Boolean
    Public TankAccVolData As New RawDataSet
End Class

''' <summary>An assigned flow junction: its input and the solver's state.</summary>
Partial Public Class AssignedFlow
    Public AmplitudeSolver As Double
    Public ChoppedSine As Boolean
    Public FlowInfTMinus1 As Double
    Public FlowNSec1TMinus2 As Double
    Public FlowNSec2TMinus2 As Double
    Public FlowNSec2TMinus3 As Double
    Public FlowSolver As Double
    ''' <summary>
    ''' FlowTableInSolverUnits branches on this value. FlowMassRate converts the table's Y units
    ''' straight to lbm/sec. Any other value is treated as a volume rate: it is converted to ft3/sec
    ''' and multiplied by the density, so 2 ft3/sec at 62.4 lbm/ft3 becomes 124.8 lbm/sec.
    ''' </summary>
    Public FlowType As ComponentData.AssignedFlowTypeEnum
    Public Frequency As Double
    Public LossValue As Double
    Public NumJctTypePipes As Double
    Public Periodic As Double
    Public PInfTMinus1 As Double
    Public PNSec1TMinus2 As Double
    Public PNSec2TMinus2 As Double
    Public PNSec2TMinus3 As Double
    Public Position As Double
    Public Resistance As Double
    Public SlurryFlowMultiplier As Double = 1
    Public SteadyFlow As Double
    Public TransientSpecialCondition As Integer
    Public VVInfTMinus1 As Double
    Public VVNSec1TMinus2 As Double
    Public VVNSec2TMinus2 As Double
    Public VVNSec2TMinus3 As Double
End Class

''' <summary>An assigned pressure junction: its input and the solver's state.</summary>
Partial Public Class AssignedPressure
    Public AmplitudeSolver As Double
    Public ChoppedSine As Boolean
    Public FlowInfTMinus1 As Double
    Public FlowNSec1TMinus2 As Double
    Public FlowNSec2TMinus2 As Double
    Public FlowNSec2TMinus3 As Double
    Public Frequency As Double
    Public LastPressure As Double
    Public NumJctTypePipes As Double
    Public Periodic As Boolean
    Public PInfTMinus1 As Double
    Public PipeElevDeltaFt() As Double
    Public PNSec1TMinus2 As Double
    Public PNSec2TMinus2 As Double
    Public PNSec2TMinus3 As Double
    Public PressureSolver As Double
    Public Resistance(,) As Double
    Public ResistanceDataExists As Boolean
    Public Stagnation As Double
    Public StaticMultiplier As Double
    Public TransientSpecialCondition As Integer
    Public VVInfTMinus1 As Double
    Public VVNSec1TMinus2 As Double
    Public VVNSec2TMinus2 As Double
    Public VVNSec2TMinus3 As Double
End Class

''' <summary>A control valve junction (PRV, PSV, FCV): its input and the solver's state.</summary>
Partial Public Class ControlValve
    Public AlwaysControl As Boolean
    Public ApplyClosingRate As Boolean
    Public ApplyOpeningRate As Boolean
    Public ControlType As Integer
    Public FailureActionInlet As Double
    Public FailureActionOutlet As Double
    Public FCV_ControlledClosed As Boolean
    Public FlowControlSolver As Double
    ''' <summary>
    ''' GetMaxControlValveRate multiplies MaxClosingRate (Direction 0) or MaxOpeningRate (any other
    ''' Direction) by this value over 100, so those rates read as percent of full Cv per second: a
    ''' rate of 10 with FullyOpenCV 400 gives 40 Cv/s. The result depends only on Direction and this
    ''' value, not on PercentOpen.
    ''' </summary>
    Public FullyOpenCV As Single
    Public LastCv As Single
    Public LastFlow As Double
    Public LastPressure As Double
    Public LossType As Integer
    Public OverrideControlSolver As Double
    Public OverrideFunction As Integer
    Public OverrideStagnation As Double
    Public OverrideState As Integer
    Public OverrideType As Integer
    Public PctDependentValuesFailure As Double
    Public PressureControlSolver As Double
    Public Stagnation As Double
    Public StartIndexClosing As Double
    Public StartIndexOpening As Double
    Public StaticMultiplier As Double
    Public TransientExists As Boolean
    Public TransientExistsClosing As Boolean
    Public TransientExistsOpening As Boolean
    Public TransientStartTime As Double
    Public TransientState As Integer
    Public ValveState As Integer
    Public ValveType As Integer
    ''' <summary>
    ''' This is a Single, like FullyOpenCV and LastCv here, whereas the steady Cv of the other valve
    ''' classes is a Double.
    ''' </summary>
    Public SteadyCv As Single
End Class

''' <summary>An air (vacuum breaker) valve junction: its input and the solver's state.</summary>
Partial Public Class AirValve
    ''' <summary>
    ''' This is the inflow orifice CdA in ft². SetupTransientData multiplies it into CSubIn and
    ''' FlowSonicIn, and GetCdAForFillingDraining uses it when the pressure ratio is below 1.
    ''' </summary>
    Public CdAInFt2 As Double
    ''' <summary>
    ''' This is the outflow orifice CdA in ft², which scales CSubOut and CSonicOut.
    ''' GetCdAForFillingDraining picks it at a ratio of 1 or more, so a ratio of exactly 1 counts as
    ''' outflow.
    ''' </summary>
    Public CdAOutFt2 As Double
    ''' <summary>
    ''' This is R T / p with p in lbf/ft². At 14.696 psia and 529.67 °R it is 53.34 × 529.67 /
    ''' 2116.2 ≈ 13.35 ft³ per lbm. It is computed once at set-up from the external pressure and the
    ''' gas temperature of that moment.
    ''' </summary>
    Public CMult As Double
    Public CrackPressure As Double
    ''' <summary>
    ''' This is an absolute pressure. Set-up replaces a value of zero or below with the ambient
    ''' pressure, and GasPressure starts from it.
    ''' </summary>
    Public CrackPressurePSIA As Double
    Public CrackPressureUnits As String
    Public CSonicOut As Double
    Public CSonicOutIntermediate As Double
    Public CSubIn As Double
    Public CSubOut As Double
    Public CSubOutIntermediate As Double
    Public DelaySetpoint As Double
    Public DelayTimer As Double
    ''' <summary>
    ''' This is 2/k, about 1.4286 for air, while exp2 is (k+1)/k, about 1.7143. Set-up recomputes
    ''' both from AirK each time.
    ''' </summary>
    Public exp1 As Double
    Public exp2 As Double
    ''' <summary>
    ''' This is the inflow rate in lbm/s while the ratio is at or below PRatioCritical. The rate
    ''' does not depend on r in that range, so it is stored as a rate rather than a coefficient.
    ''' </summary>
    Public FlowSonicIn As Double
    ''' <summary>
    ''' Set-up overwrites this with AirR, 53.34, whatever it held before.
    ''' </summary>
    Public GasConstant As Double
    ''' <summary>
    ''' This is the ambient pressure from GetPAmbientAt at the elevation passed to
    ''' SetupTransientData. Every orifice constant and CMult is scaled by it, so it must be set
    ''' before they are computed, as the set-up does.
    ''' </summary>
    Public GasExternalPressurePSIA As Double
    ''' <summary>
    ''' This is the system temperature converted to °R. A converted value of zero or below is
    ''' replaced by 529.67 °R (70 °F).
    ''' </summary>
    Public GasExternalTemperatureR As Double
    ''' <summary>
    ''' Set-up leaves the valve closed and empty: no gas mass or volume, Zone 0, and the delay
    ''' timer, last flows and PRatio at zero.
    ''' </summary>
    Public GasMass As Double
    ''' <summary>
    ''' This starts equal to CrackPressurePSIA, which is the ambient pressure only when the crack
    ''' pressure was unset.
    ''' </summary>
    Public GasPressure As Double
    ''' <summary>
    ''' This starts at the external temperature, and CSubIn, CSubOut, both sonic constants and CMult
    ''' are all computed with that value.
    ''' </summary>
    Public GasTemperature As Double
    Public GasVolume As Double
    Public IntermediateOrificeTriggerCFS As Double
    Public IntermediateOrificeTriggerType As Integer
    Public LastFlowIn As Double
    Public LastLiquidFlowOut As Double
    Public PRatio As Double
    ''' <summary>
    ''' This is (2/(k+1))^(k/(k−1)), about 0.5283 for k = 1.4, the ratio at or below which the
    ''' inflow uses the sonic rate.
    ''' </summary>
    Public PRatioCritical As Double
    Public PRatioIntOrifice As Double
    Public UseIntOrifice As Boolean
    Public ValveType As Integer
    Public Zone As Integer
End Class

''' <summary>A gas accumulator junction: its input and the solver's state.</summary>
Partial Public Class GasAccumulator

    Public Enum tankGeometryType
            unspecified = 0
            scalarGeometry_horizontalCircle = 1
            scalarGeometry_verticalCircle = 2
            variableGeometry = 3
    End Enum
    Public Acc_ReliefExists As Boolean
    Public Cd_In As Double
    Public Cd_Out As Double
    Public ElevChangeFt As Double
    Public FlowRateOut As Double
    Public FrictionFactor As Double
    Public GACompletelyVented As Boolean
    Public GAIsVenting As Boolean
    Public GasVolumeFt3 As Double
    Public LiquidHeightFt As Double
    Public Max_Pressure_Acc_Solver As Double
    Public MaxMinGasVolumeUnits As String
    Public MaxVolume As Double
    Public MaxVolumeFt3 As Double
    Public MinVolume As Double
    Public MinVolumeFt3 As Double
    Public OrificeAreaFt2 As Double
    Public PipeAreaFt2 As Double
    Public PipeDiameterFt As Double
    Public PipeLengthFt As Double
    Public Polytropic As Double
    Public PressureGas As Double
    Public PV_N As Double
    Public TankGeometry As Integer
    Public tankTotalLengthFt As Double
    Public TankTotalVolumeFt3 As Double
    Public liquidHeightVsSubmergedVolume As New RawDataSet
    Public TankVariableGeometryData As New RawDataSet
End Class

''' <summary>A turbine junction: its input and the solver's state.</summary>
Partial Public Class Turbine
    Public Alpha As Double
    Public AlphaOld As Double
    Public BETA As Double
    Public CTorque As Double
    Public GateOpenPercent As Double
    Public H As Double
    Public InitialGateOpenPercent As Double
    Public LastTurbineFlow As Double
    Public LastTurbineSpeed As Double
    Public MR As Double
    Public PR As Double
    Public ThetaDegrees As Double
    Public ThetaRad As Double
    Public V As Double
    Public VOld As Double
    ''' <summary>
    ''' GetInterpolatedFourQuadData reads column 1 as head and column 2 as torque, row by row,
    ''' taking 0 torque for a row with only two values; GateOpenPercent plays no part. With no rows,
    ''' both arrays still get one element, left at 0.
    ''' </summary>
    Public WH As New RawDataSet
End Class

''' <summary>A weir junction: its input and the solver's state.</summary>
Partial Public Class Weir

    Public Enum WeirStatus
            WeirOverflowRoute = 0
    End Enum
    Public DischargeCoeff As Double
    Public DistToNotchUpstreamFt As Double
    Public DownAreaBottomElevationFt As Double
    Public DownstreamAreaFt2 As Double
    Public DownstreamTankMassAccRate As Double
    Public LiquidDownElevationFt As Double
    Public LiquidDownHeightFt As Double
    Public LiquidUpElevationFt As Double
    Public LiquidUpHeightFt As Double
    Public NotchWidthFt As Double
    Public NumContractions As Double
    Public OverflowFlag As Boolean
    Public OverflowTime As Double
    Public SurfacePressureSolver As Double
    Public UpAreaBottomElevationFt As Double
    Public UpAreaHeightFt As Double
    Public UpstreamAreaFt2 As Double
    Public UpstreamTankMassAccRate As Double
    Public UseDownstreamAreaData As Boolean
    Public UseUpstreamAreaData As Boolean
    Public VNotchAngle As Double
    Public WeirEquation As Double
    Public WeirMassFlow As Double
    Public WeirType As Integer
    Public DownstreamAreaData As New RawDataSet
    Public UpstreamAreaData As New RawDataSet
End Class

''' <summary>A spray discharge junction: its input and the solver's state.</summary>
Partial Public Class Spray
    Public ExitFlowrate As Double
    Public ExitPressureSolver As Double
    Public ExitPressureType As Integer
    Public KFireFactor As Double
    Public LastCdA As Double
    Public LossType As Integer
    Public SpargerHoles As Double
    Public SteadyCdA As Double
    Public SteadyKFire As Double
    Public TransientExists As Boolean
End Class

''' <summary>A branch junction: its input and the solver's state.</summary>
Partial Public Class Branch
    Public BoundaryFlowSolver As Double
    Public BoundaryFlowType As Integer
    Public K_In() As Double
    Public K_Out() As Double
    Public PipeElevDeltaFt() As Double
    Public Resistance(,) As Double
    Public ResistanceDataExists As Boolean
    Public SteadyFlow As Double
    Public TransientExists As Boolean
End Class

''' <summary>A tee or wye junction: its input and the solver's state.</summary>
Partial Public Class TeeWye
    Public Resistance() As Double
    Public ResistanceDataExists As Boolean
End Class

''' <summary>An orifice junction: its input and the solver's state.</summary>
Partial Public Class Orifice
    Public BackPressureSolver As Double
    Public BackPressureType As Integer
    Public ExitType As Boolean
    Public FlowType As Integer
    Public LossType As Integer
    Public SteadyCV As Double
End Class

''' <summary>A screen junction: its input and the solver's state.</summary>
Partial Public Class Screen
    Public FlowType As Integer
    Public LossType As Integer
    Public SteadyCV As Double
End Class

''' <summary>A venturi junction: its input and the solver's state.</summary>
Partial Public Class Venturi
    Public FlowType As Integer
    Public LossType As Integer
    Public SteadyCV As Double
End Class

''' <summary>An area change junction: its input and the solver's state.</summary>
Partial Public Class AreaChange
    Public BaseAreaSqFt As Double
    ''' <summary>The loss factor K based on the input diameter and on the solver's.</summary>
    Public KInput As Double, KSolver As Double

    ''' <summary>K by diaChangeEnum.</summary>
    Default Public ReadOnly Property K(Dia As Integer) As Double
        Get
            ' Any Dia other than diaChangeEnum.diaInput yields KSolver. Because K is a Default
            ' property, an AreaChange value x can be indexed as x(d) without naming K.
            Return If(Dia = diaChangeEnum.diaInput, KInput, KSolver)
        End Get
    End Property
    Public SteadyCV As Double
End Class

''' <summary>An elbow junction: its input and the solver's state.</summary>
Partial Public Class Elbow
    Public SteadyCV As Double
End Class

''' <summary>A volume balance junction: its input and the solver's state.</summary>
Partial Public Class VolumeBalance
    Public DensityRatio As Double
    Public LastFlow As Double
End Class

''' <summary>A liquid accumulator junction: its input and the solver's state.</summary>
Partial Public Class LiquidAccumulator
    Public ElasticityPSI As Double
    Public FlowRateOut As Double
    Public VolumeFt3 As Double
End Class

''' <summary>A general component junction: its input and the solver's state.</summary>
Partial Public Class GeneralComponent
    Public DPConstant As Double
    Public FlowType As Integer
    Public IsConstantDP As Boolean
    Public LossType As Integer
End Class

''' <summary>State the solver keeps for any junction type: its input and the solver's state.</summary>
Partial Public Class SpecificJunctionData
    Public BackPressuresolver As Double
    Public FillingDrainingCdASolver As Double
    Public FillingDrainingVentable As Double
    Public InfinitePipeCavitationReached As Boolean
    Public TransientSpecialCondition As Integer
End Class

''' <summary>What every pump type shares.</summary>
Public Class BasePump

    ''' <summary>
    ''' The enum is nested in BasePump, so Pump, which inherits BasePump, can name these members
    ''' without qualifying them; the values run from 0 to 4.
    ''' </summary>
    Public Enum PumpTypeEnum
            PumpTypeCentrifugal = 0
            PumpTypePositiveDisplacement = 1
            PumpTypeRotaryDisplacement = 2
            PumpTypeReciprocating = 3
            ptSuddenStart = 4
    End Enum
End Class
