' Computes transient-solver boundary conditions for three kinds of junction: a surge tank, a gas
' accumulator, and pumps or pumps-as-turbines running at a known speed. SurgeTankCalc reads the
' tank's stored state from JctObj(jct).JSurgeTank. It gets the junction coefficients A and B from
' SumJct and linearises the connecting pipe and orifice through LumpedPipeWithOrifice. It then
' solves one linear equation for the tank outflow and writes back the level, flow, check-valve
' state and junction pressure for the next step. The pump functions rely on characteristic
' coefficients cp1, CM2, BP1 and BM2 and on InteriorPipeFlow. They either find a polynomial root
' or run a fixed-point loop between the pump curve and the pipe response, restarting with
' under-relaxation when the error grows. Each step's results become the starting guesses for the
' following step, so calls must go in time order.
Option Strict Off
Option Explicit On


Imports EGIS.ShapeFileLib
Imports System.Math
Imports System.Diagnostics
Imports PARAMETRICDATADOTNET
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ImpulseGlobals
Imports COMMON_MOD.CommonConversions
Imports COMMON_MOD.DirectoriesFiles
Imports COMMON_MOD.CommonMathConstants
Imports COMMON_MOD.CommonNumbers
Imports COMMON_MOD
Imports SCADA_MOD

Partial Module SolverTransient_Mod


    ''' <summary>
    ''' Runs once per time step for a surge-tank junction. A closed check valve is tested first and
    ''' may open within this same call, because the open branch below re-checks jstate. The stored
    ''' outflow from the previous step serves as FlowRateIn. The new outflow, level and pressure are
    ''' written back at the end, so the next call sees them as old values. The ByRef arguments are
    ''' only read.
    ''' </summary>
    Private Sub SurgeTankCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        ' ---------------------------------------------------------------
        ' Surge tank boundary: solves the flow out of the tank, the junction pressure
        ' and the new liquid height for the current time step.
        ' ---------------------------------------------------------------

        Dim A As Double, B As Double
        Dim ExplicitTerm, OrificeTerm, PipeTerm As Double
        Dim SurgeTankAccumulatedVolOld, SurgeTankAccumulatedVolNew As Double
        Dim TankArea As Single
        Dim FlowRateOut, JctPressure As Double
        Dim LiquidHeightNew, LiquidHeightTemp, FlowRateIn, PressureAtNode As Double
        Dim CeqTerm, Zterm, Gterm, OldJctPressure, TankBottomPressure As Double
        Dim TempCD As Single
        Dim H As Single
        Dim CdIn, CdOut, Area_Orifice As Single
        Dim PipeDiameterFt, PipeLengthFt, ElevChangeFt, PipeAreaFt2, FricFac As Single
        Dim OneWaySurgeTankFlag As Boolean
        Dim rho As Single
        Dim CV_Out As Double
        Dim jstate As jctstatusEnum
        Dim EventPressure As Single
        Dim CheckValveStateChanged As Boolean
        Dim SolveFlow As Boolean

        ' Takes a snapshot of the tank state. LiquidHeightNew starts at the previous step's level
        ' and is overwritten only in the open-valve branch. FlowRateIn is the previous step's
        ' outflow.
        With JctObj(jct).JSurgeTank
            LiquidHeightNew = .LiquidHeightFt
            H = .HeightTankFt
            FlowRateIn = .FlowRateOut
            CdIn = .Cd_In
            CdOut = .Cd_Out
            Area_Orifice = .OrificeAreaFt2
            ' A value of 0 means the tank has a constant cross-section. Any other value means the
            ' level is mapped to an accumulated volume through TankAccVolData, which is used in
            ' both directions: height to volume here, and volume back to height later.
            If (.UseTankAccumulatedVolData = 0) Then
                TankArea = .AreaTankFt2
            Else
                'accumulated volume of the tank at the current liquid height
                SurgeTankAccumulatedVolOld = .TankAccVolData.GetInterpolatedValueSolverUnits(CSng(LiquidHeightNew), 1, SolveMod.AllowExtrapolation, 0, False, False, False)
                ' Check data 
                If SurgeTankAccumulatedVolOld <= 0.0 Then
                    ' Clamps a negative interpolated volume to zero, which can occur with
                    ' extrapolation, so the volume balance starts from a non-negative value.
                    SurgeTankAccumulatedVolOld = 0.0
                End If
            End If
            PipeDiameterFt = CSng(.PipeDiameterFt)
            PipeLengthFt = CSng(.PipeLengthFt)
            ElevChangeFt = CSng(.ElevChangeFt)
            PipeAreaFt2 = CSng(.PipeAreaFt2)
            FricFac = CSng(.FrictionFactor)
            OneWaySurgeTankFlag = .OneWaySurgeTank <> 0
            rho = JctObj(jct).rho
            ' Only a one-way tank has a check valve. For a two-way tank, Cv is set to -1 so that
            ' the Cv > 0 test in LumpedPipeWithOrifice skips the valve loss, and the valve is
            ' treated as permanently open.
            If (.OneWaySurgeTank <> 0) Then
                CV_Out = .CheckValveCv
                jstate = CType(.CheckValveState, jctstatusEnum)
            Else
                CV_Out = -1
                jstate = jctstatusEnum.jctstatusOpen
            End If
            ' Reads the gas-space pressure above the liquid at CurrentTime. It is stored in
            ' LastPressure and used below as the base of every hydrostatic tank pressure.
            PressureAtNode = SolveMod.GetControlParameterValue(jct, CurrentTime, .SurfacePressureSolver, -1, -1, False, False, False, 1, 0.0F)
            .LastPressure = PressureAtNode
        End With

        CheckValveStateChanged = False
        ' With the valve closed, no flow leaves the tank, so the junction pressure is just A / B.
        ' The valve opens when the tank-side pressure exceeds the junction pressure by more than
        ' DeltaPressureSolver. Unlike TankBottomPressure, the tank-side pressure here also
        ' includes ElevChangeFt. If the valve stays shut, the pressure is committed and the level
        ' is left unchanged.
        If jstate = jctstatusEnum.jctstatusClosed Then
            SumJct(jct, B, A)
            JctPressure = A / B
            FlowRateOut = 0

            EventPressure = PressureAtNode + rho * SolveMod.G * (LiquidHeightNew + ElevChangeFt) * 0.0002158399718807119
            If EventPressure - JctPressure > JctObj(jct).JSurgeTank.DeltaPressureSolver Then
                'Open the check valve
                jstate = jctstatusEnum.jctstatusOpen
                CheckValveStateChanged = True
            Else
                UpdateData_KnownPressure(jct, JctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
            End If
        End If

        ' Also runs in the same call when the valve was opened just above, so the flow is solved
        ' in the step where the opening occurs.
        If jstate = jctstatusEnum.jctstatusOpen Then
            SumJct(jct, B, A)
            ' Holds the junction pressure that the previous call stored at the end. It feeds the
            ' explicit term C1 of the lumped momentum equation.
            OldJctPressure = JctObj(jct).TransientJctPressure
            TankBottomPressure = PressureAtNode + rho * SolveMod.G * LiquidHeightNew * 0.0002158399718807119
            ' The order of the arguments makes C1 the old junction pressure minus the tank-bottom
            ' pressure. ExplicitTerm, OrificeTerm and PipeTerm receive C1, C2 and C2_1
            ' respectively.
            LumpedPipeWithOrifice(FlowRateIn, TankBottomPressure, OldJctPressure, CdIn, CdOut, Area_Orifice, PipeDiameterFt, PipeLengthFt, ElevChangeFt, PipeAreaFt2, FricFac, rho, CV_Out, ExplicitTerm, OrificeTerm, PipeTerm)

            ' When an empty pipe is attached, the pressure at the partial pipe's moving boundary
            ' is used. The flow is recovered by inverting JctPressure = (A + Q) / B, which gives Q
            ' = P * B - A. The orifice and level terms are not used on this path.
            If EmptyPipeConnectedToJct(jct, False, True) Then
                JctCalcEmptyPipe(jct, False, 0)

                JctPressure = PipeObj(JctObj(jct).PartialPipeIndex).PressureAtMovingBoundary
                FlowRateOut = JctPressure * B - A
                UpdateData_KnownPressure(jct, JctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
            Else

                ' Gterm is the coefficient linking outflow to the change in tank-bottom pressure
                ' caused by the level change. For a constant area it is G * DeltaTime / (2 *
                ' TankArea) times the unit factor. With a volume table, it is a secant slope: the
                ' level drop over a full step at the old flow, divided by that flow. It is set to
                ' zero when the old flow is zero, to avoid dividing by zero.
                If (JctObj(jct).JSurgeTank.UseTankAccumulatedVolData = 0) Then
                    Gterm = SolveMod.G * DeltaTime / (2 * TankArea) * 0.0002158399718807119
                Else
                    ' Uses the full DeltaTime and the old flow only. This value is a trial volume
                    ' for building the slope, not the final volume, which is recomputed after the
                    ' solve with the trapezoidal average.
                    SurgeTankAccumulatedVolNew = SurgeTankAccumulatedVolOld - DeltaTime * FlowRateIn / rho 'accumulated volume after the flow of the time step
                    'liquid level interpolated from the accumulated volume
                    LiquidHeightTemp = JctObj(jct).JSurgeTank.TankAccVolData.GetInterpolatedXValueFromY(SurgeTankAccumulatedVolNew, 1, SolveMod.AllowExtrapolation, 0, False)
                    If FlowRateIn = 0 Then
                        Gterm = 0
                    Else
                        Gterm = SolveMod.G * (LiquidHeightNew - LiquidHeightTemp) * 0.0002158399718807119 / FlowRateIn
                    End If
                End If

                ' CeqTerm collects every known quantity, and Zterm collects every coefficient of
                ' the new flow Q, so that CeqTerm = Zterm * Q. The 1 / B in Zterm and the A / B in
                ' CeqTerm come from the junction relation P = (A + Q) / B. Example: CeqTerm -6,
                ' OrificeTerm 1, Gterm 0.5 and B 2 give Zterm -2 and Q = 3.
                CeqTerm = A / B - PressureAtNode - rho * SolveMod.G * LiquidHeightNew * 0.0002158399718807119 + FlowRateIn * Gterm + ExplicitTerm
                Zterm = -(OrificeTerm + Gterm + 1 / B)
                ' With vapor at the junction, the pressure is pinned at vapor pressure. The flow
                ' then follows from the same linear equation with Q / B replaced by P - A / B.
                ' After the vapor bookkeeping, the flow is solved normally only if the vapor has
                ' disappeared.
                If VaporExistsAtJct(jct, 0, False) Then
                    '           vaporated volume calculation
                    JctPressure = JctObj(jct).VaporPressure
                    FlowRateOut = (A / B - CeqTerm - JctPressure) / (OrificeTerm + Gterm)
                    BranchVaporCalculations(jct, FlowRateOut, FlowRateIn, A, B, 0)
                    SolveFlow = Not VaporExistsAtJct(jct, 0, True)
                Else
                    SolveFlow = True
                End If

                If SolveFlow Then
                    FlowRateOut = CeqTerm / Zterm
                    ' The orifice loss is re-linearised only when the new flow keeps the sign of
                    ' last step's flow (both nonzero) and the two discharge coefficients differ by
                    ' more than 0.005. OrificeTerm is rebuilt from PipeTerm, the pipe-only part,
                    ' so the orifice loss is not counted twice.
                    If FlowRateOut * FlowRateIn > 0 And Area_Orifice > 0 Then
                        If (Abs(CdIn - CdOut) > 0.005) Then
                            ' The direction of the new flow selects the coefficient, matching
                            ' LumpedPipeWithOrifice. Positive outflow uses CdOut and negative uses
                            ' CdIn.
                            If FlowRateOut >= 0 Then
                                TempCD = CdOut
                            Else
                                TempCD = CdIn
                            End If
                            OrificeTerm = PipeTerm + Abs(FlowRateIn) / rho / (TempCD * Area_Orifice) ^ 2 * 0.0002158399718807119
                            Zterm = -(OrificeTerm + Gterm + 1 / B)
                            FlowRateOut = CeqTerm / Zterm
                        End If
                    End If
                    '          check for the check valve
                    If OneWaySurgeTankFlag And FlowRateOut < 0 Then
                        FlowRateOut = 0
                        If Not CheckValveStateChanged Then
                            jstate = jctstatusEnum.jctstatusClosed
                            CheckValveStateChanged = True
                        End If
                    End If
                    '                 pressure calculation
                    JctPressure = (A + FlowRateOut) / B
                    ' Under DGCM the computed pressure is committed as is. Otherwise, a pressure
                    ' at or below vapor pressure with cavitation modelled is pinned to vapor
                    ' pressure and the flow is re-solved as in the vapor branch above. On that
                    ' path, BranchVaporCalculations handles the update instead of
                    ' UpdateData_KnownPressure.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        UpdateData_KnownPressure(jct, JctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                    Else
                        If (JctPressure > JctObj(jct).VaporPressure) Or Not (ModelCavitation) Then
                            UpdateData_KnownPressure(jct, JctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                        Else
                            JctPressure = JctObj(jct).VaporPressure 'set pressure to vap pressure
                            FlowRateOut = (A / B - CeqTerm - JctPressure) / (OrificeTerm + Gterm)
                            BranchVaporCalculations(jct, FlowRateOut, FlowRateIn, A, B, 0)
                        End If
                    End If
                End If
            End If

            '        tank level depth calculation
            If (JctObj(jct).JSurgeTank.UseTankAccumulatedVolData = 0) Then
                ' Trapezoidal rule, where positive outflow lowers the level. Example: DeltaTime
                ' 0.01, flows summing to 20, TankArea 10, rho 62.4 gives a drop of 0.005 * 20 / 624 =
                ' 0.00016.
                LiquidHeightNew = LiquidHeightNew - DeltaTime / 2 * (FlowRateOut + FlowRateIn) / (TankArea * rho)
            Else
                ' Uses the trapezoidal average of the old and new flows over the step, then
                ' inverts the table to turn the new accumulated volume back into a level.
                SurgeTankAccumulatedVolNew = SurgeTankAccumulatedVolOld - DeltaTime / 2 * (FlowRateOut + FlowRateIn) / rho 'accumulated volume after the time step
                'Interpolating the liquid level from the accumulated volume
                LiquidHeightNew = JctObj(jct).JSurgeTank.TankAccVolData.GetInterpolatedXValueFromY(SurgeTankAccumulatedVolNew, 1, SolveMod.AllowExtrapolation, 0, False)
            End If

            ' A level below zero means the tank has drained. The level is held at zero, and only
            ' the first drain time is recorded because the flag is never cleared here.
            If LiquidHeightNew < 0 Then
                LiquidHeightNew = 0
                With JctObj(jct).JSurgeTank
                    If Not .SurgeTankDrainedFlag Then 'first time draining
                        .SurgeTankDrainedFlag = True
                        .SurgeTankDrainedTime = CurrentTime
                    End If
                End With
            End If

            ' A non-positive HeightTankFt means the tank has no height limit. Otherwise, the level
            ' is capped at the tank height.
            If H > 0 And LiquidHeightNew > H Then LiquidHeightNew = H
        End If

        ' The stored FlowRateOut becomes the next call's FlowRateIn. The check-valve state is
        ' stored only for one-way tanks, since two-way tanks always use the open state.
        With JctObj(jct).JSurgeTank
            .LiquidHeightFt = LiquidHeightNew 'transient tank depth at time k+1
            .FlowRateOut = FlowRateOut
            If .OneWaySurgeTank <> 0 Then
                .CheckValveState = jstate
            End If
        End With

        ' Logs at most one open or close event per step, because CheckValveStateChanged is set at
        ' most once on each path.
        If CheckValveStateChanged Then
            If jstate = jctstatusEnum.jctstatusOpen Then
                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve opened"), CurrentTime)
            Else
                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
            End If
        End If

        ' Stored so that the next call reads it as OldJctPressure. On the closed-valve path this
        ' is A / B.
        JctObj(jct).TransientJctPressure = JctPressure
    End Sub

    ''' <summary>
    ''' Builds a linear momentum relation for the pipe and orifice between the tank bottom and the
    ''' junction, with losses linearised around the old flow. C1 receives the explicit part: the
    ''' pressure difference, pipe inertia times the old flow, and the elevation term. C2 receives
    ''' the full coefficient of the new flow, and C2_1 the pipe-only part of it. Only C1, C2 and
    ''' C2_1 are assigned.
    ''' </summary>
    Private Sub LumpedPipeWithOrifice(ByRef MassFlowOut As Double, ByRef Pressure1 As Double, ByRef Pressure3 As Double, ByRef CD_In_Orifice As Single, ByRef CD_Out_Orifice As Single, ByRef Area_Orifice As Single,
ByRef Diam_Pipe As Single, ByRef Length_Pipe As Single, ByRef Elev_Pipe As Single, ByRef Area_Pipe As Single, ByRef FricFac_Pipe As Single, ByRef rho As Single, ByRef Cv As Double, ByRef C1 As Double, ByRef C2 As Double, ByRef C2_1 As Double)

        ' Lumped momentum equation of the pipe and orifice connecting the tank.
        C1 = Pressure3 - Pressure1
        C2 = 0
        C2_1 = 0
        ' With no pipe area, the pipe adds no inertia, friction or elevation terms. C1 stays as
        ' the pressure difference and C2_1 stays zero.
        If Area_Pipe > 0 Then 'tank has a pipe attached
            ' The 2 / DeltaTime * L / A inertia factor appears in both C1 (times the old flow) and
            ' C2_1, which is a time-centred form. The elevation term is likewise doubled.
            C1 = C1 - 2 / DeltaTime * Length_Pipe / Area_Pipe * MassFlowOut * 0.0002158399718807119 - 2 * rho * SolveMod.G * Elev_Pipe * 0.0002158399718807119

            ' Friction is linearised as f * L / D * |Q_old| / (rho * A^2), so the loss grows with
            ' the old flow magnitude while staying linear in the new flow.
            C2_1 = (2 / DeltaTime * Length_Pipe / Area_Pipe + FricFac_Pipe * Length_Pipe / Diam_Pipe * Abs(MassFlowOut) /
                   (rho * Area_Pipe ^ 2)) * 0.0002158399718807119
        End If
        If Area_Orifice > 0.0 Then 'orifice, in or out
            Dim TempCD As Double
            ' The old flow direction picks the coefficient. Negative flow, into the tank, uses the
            ' inflow coefficient; zero or positive flow uses the outflow one.
            If MassFlowOut < 0 Then
                TempCD = CD_In_Orifice
            Else
                TempCD = CD_Out_Orifice
            End If
            C2 = C2_1 + Abs(MassFlowOut) / (rho) / (TempCD * Area_Orifice) ^ 2 * 0.0002158399718807119 'add orifice term
        Else
            C2 = C2_1
        End If
        ' Adds a check-valve loss linear in the new flow, but only for a positive Cv. The
        ' surge-tank caller passes -1 for a two-way tank, so no valve loss is added there.
        If Cv > 0.0# Then C2 = C2 + Abs(MassFlowOut) * 0.000004964028560100001 / (Cv ^ 2 * 62.375 * rho)
    End Sub

    ''' <summary>
    ''' Runs Newton's method on f(m) = (C3 + C4 m) * X^n - PV_N, where X = C5 + C6 m and n is
    ''' polytropicConstant, starting from the caller's NewMassFlowOut. It returns True when
    ''' converged. NewMassFlowOut keeps the last iterate either way.
    ''' </summary>
    Private Function GasAccumulatorIteration(ByVal C3 As Double, ByVal C4 As Double,
                                         ByVal C5 As Double, ByVal C6 As Double, ByVal PV_N As Single, ByVal polytropicConstant As Single,
                                         ByRef NewMassFlowOut As Double) As Boolean
        Dim Gas_Pressure_Deviation As Double, PressureRatio_Pl_Mcr As Double, deriv As Double

        Dim NewtonIterationCount As Long = 1
        'variable for storage of maximum number of Newton iterations allowed
        Dim maxNewtonIterations As Long
        'Variable set once relative or absolute convergence has been realised
        Dim Converged As Boolean

        REM Iteration Limits
        Dim maxDeviation As Single
        Dim maxCorrection As Single

        ' Convergence means a relative step below 1e-4 when the iterate is nonzero, or an absolute
        ' step below 1e-6. The absolute test covers iterates near zero.
        maxDeviation = 0.0001
        maxCorrection = 0.000001

        ' After 10000 iterations without convergence, the loop ends and the function returns
        ' False.
        maxNewtonIterations = 10000

        Converged = False

        ' Newton solve of (C3 + C4 m)(C5 + C6 m)^n = PV_N for the flow m, starting from the
        ' caller's NewMassFlowOut. Converged is set True on convergence and ends the loop.
        Do Until NewtonIterationCount > maxNewtonIterations Or Converged = True


            REM Calculate the Pressure Ratio pressure pl/pcr
            PressureRatio_Pl_Mcr = C5 + C6 * NewMassFlowOut

            REM (a) differences equation
            Gas_Pressure_Deviation = (C3 + C4 * NewMassFlowOut) * PressureRatio_Pl_Mcr ^ polytropicConstant - PV_N

            REM (b) derivative of (a) wrt Mout_n(k+1)
            deriv = polytropicConstant * C6 * (Gas_Pressure_Deviation + PV_N) / PressureRatio_Pl_Mcr + C4 * PressureRatio_Pl_Mcr ^ polytropicConstant


            REM (c) Newton correction of the mass flow
            Dim dMout As Double = -Gas_Pressure_Deviation / deriv

            NewMassFlowOut = NewMassFlowOut + dMout

            NewtonIterationCount = NewtonIterationCount + 1

            REM Test for convergence
            If NewMassFlowOut <> 0.0# Then
                If Abs(dMout / NewMassFlowOut) < maxDeviation Then
                    Converged = True
                End If
            End If
            If Abs(dMout) < maxCorrection Then
                Converged = True
            End If
        Loop

        Return Converged

    End Function

    ''' <summary>
    ''' Finds the turbine flow for a known speed by fixed-point iteration. It evaluates the pressure
    ''' change from the pump curve at the current flow guess, then asks InteriorPipeFlow for the
    ''' flow that the pipes deliver under that pressure change. Unlike the pump routine, the
    ''' hydrostatic term is added and DPC is passed without negation. Failure sets
    ''' TransientSolverError and returns 0.
    ''' </summary>
    Private Function PumpAsTurbineFlowCalcKnownSpeed(ByRef jct As Integer, ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double,
                                                     ByRef BM2 As Double, ByRef speedTurbine As Single, ByRef CurrentTime As Single) As Double

        Dim jp As Pump
        Dim savedFlowRateTurbine As Single, FlowRateTurbine As Single
        ' The under-relaxation factor is applied only after divergence is detected. Each new guess
        ' then moves 10% of the way from the previous guess toward the computed flow.
        Dim relax As Double = 0.1
        Dim flg As Boolean = False
        Dim delta As Single
        Dim count As Long

        Dim rhos As Single
        Dim FTR_avg As Single
        Dim DPC As Double
        Dim err_old As Double
        Dim err As Single

        Dim i As Integer, N As Integer
        Dim PipeIndex As Integer
        Dim HeadToPressure As Single
        rhos = JctObj(jct).rho
        jp = JctObj(jct).JPump
        ' Head-type curves need a head-to-pressure factor, which is taken from the first connected
        ' pipe. For other curve types, HeadToPressure stays at zero and is not used.
        If jp.PressureType = PressureTypeEnum.pressureHead Then
            PipeIndex = JctObj(jct).PipeIndex(1)
            HeadToPressure = PipeObj(PipeIndex).HToP
        End If
        FlowRateTurbine = CSng(jp.LastTurbineFlow)
        ' delta is both the convergence tolerance and the flow magnitude below which the error
        ' becomes absolute rather than relative.
        delta = 0.0001F
        count = 0
        Dim CountMax As Long = 1000
        'counts of maximum iterations in power calculation
        Dim error_limit As Double = 0.001
        'tolerance of power solution requested in the iteration.
        Do
            count = count + 1

            If flg Then FlowRateTurbine = CSng(savedFlowRateTurbine + (FlowRateTurbine - savedFlowRateTurbine) * relax)

            savedFlowRateTurbine = FlowRateTurbine

            ' Applies the affinity scaling: the flow is divided by speed and by the number of
            ' parallel pumps. Example: flow 10, speed 2 and one parallel pump give 5.
            FTR_avg = FlowRateTurbine / speedTurbine / jp.NumberParallelPumps

            ' The old curve type uses the polynomial sum of ConstantFullSpeed(i) * FTR_avg^i times
            ' speed squared. The new curve type looks up the curve table after normalising the
            ' flow by density, then converts the table value to a pressure and scales it by speed
            ' squared.
            Select Case jp.PumpConfig(jp.CurrentConfig).CurveFitType
                Case CurveFitTypeEnum.OLDcurveFitType

                    DPC = 0
                    N = jp.PumpConfig(jp.CurrentConfig).NumCurveFitConsts - 1

                    For i = 0 To N
                        DPC = DPC + System.Math.Pow(speedTurbine, 2) * jp.ConstantFullSpeed(i) * FTR_avg ^ i
                    Next

                    DPC = JctObj(jct).DesignFactor * DPC

                Case CurveFitTypeEnum.newCurveFitType
                    Select Case jp.FlowType
                        Case PumpFlowTypeEnum.flowActual
                            FTR_avg = FTR_avg / rhos
                        Case PumpFlowTypeEnum.flowStandard
                            FTR_avg = FTR_avg / JctObj(jct).RefDensityRatio(rhos)
                    End Select
                    DPC = JctObj(jct).DesignFactor * ComponentData.RawDataManager(jp.PumpCurveSetIndex).GetInterpolatedValueSolverUnits(FTR_avg, 1, True, 0, False, False, False)
                    Select Case jp.PressureType
                        Case PressureTypeEnum.pressureDifferential
                            DPC = DPC * JctObj(jct).RefDensityRatio(rhos)
                        Case PressureTypeEnum.pressureHead
                            DPC = DPC * HeadToPressure
                    End Select
                    DPC = DPC * speedTurbine ^ 2

            End Select
            ' Pumps in series add their pressure changes, so DPC is multiplied by the series count
            ' before the hydrostatic term is added.
            DPC = DPC * jp.NumberSeriesPumps
            DPC = DPC + DP_JctHydro(jct)
            FlowRateTurbine = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, DPC))

            If FlowRateTurbine <> 0 Then
                If System.Math.Abs(FlowRateTurbine) > delta Then
                    err = System.Math.Abs((FlowRateTurbine - savedFlowRateTurbine) / FlowRateTurbine)
                Else
                    err = System.Math.Abs(FlowRateTurbine - savedFlowRateTurbine)
                End If
            Else
                err = System.Math.Abs(FlowRateTurbine - savedFlowRateTurbine)
            End If

            ' The first time the error grows, the iteration restarts from the stored
            ' LastTurbineFlow with relaxation on. The limit rises to 5000 iterations and the
            ' tolerance is tightened tenfold. This restart happens only once, because flg is never
            ' cleared.
            If err_old <> 0 And err > err_old And Not flg Then
                flg = True
                FlowRateTurbine = CSng(jp.LastTurbineFlow)

                savedFlowRateTurbine = FlowRateTurbine
                count = 0
                CountMax = 5000
                delta = CSng(delta * 0.1)
            End If
            err_old = err
        Loop While Not (err < delta Or count > CountMax)

        ' Exceeding the iteration limit is an error only if the error is still above 0.001.
        ' Otherwise, the last flow is accepted.
        If count > CountMax Then
            If err > error_limit Then
                Debug.Assert(False)
                TransientSolverError = SolverErrorEnum.PAT_SPEED_ITERATION_ERROR
                Return 0
            End If
        End If

        jp = Nothing

        Return FlowRateTurbine

    End Function

    ''' <summary>
    ''' Returns the pump flow for speed ratio alf, the ratio squared multiplying every head term.
    ''' Positive speed solves the pump curve against the pipe characteristics, by polynomial root, a
    ''' DGCM routine, or fixed-point iteration for table curves. Zero speed leaves only the pipes
    ''' and hydrostatics. The integral check valve is applied afterwards, and the reverse-flow and
    ''' maximum-flow cases are then re-solved.
    ''' </summary>
    Private Function PumpFlowCalcKnownSpeed(ByRef jct As Integer,
                                            ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double, ByRef alf As Double, ByRef CurrentTime As Single, Optional ByRef CloseCheckValveAllowed As Boolean = False, Optional ByRef DP_Closed As Single = 0.0F) As Double

        Dim MassFlowOut As Single, DPC As Double
        Dim rhos As Single, HeadToPressure As Single

        Dim cCurve() As Single
        ' cCurve has indices 0 to 4, so the old curve type fits into it with at most five
        ' constants.
        ReDim cCurve(4)

        Dim rootResult As rootEnum
        Dim i As Integer, N As Integer, PipeIndex As Integer
        Dim Qavg As Single
        Dim C1Old As Single
        Dim flg As Boolean = False
        Dim err As Single
        Dim ImpellerRatio As Single, FT_avg As Single

        Dim a As Double, b As Double
        Dim relax As Double = 0.1
        Dim count As Long
        Dim CountMax As Long

        count = 0

        Dim error_limit As Double = 0.001
        'tolerance of power solution requested in the iteration.

        a = cp1 / BP1 + (CM2 + DP_JctHydro(jct)) / BM2
        b = 1 / BP1 + 1 / BM2

        rhos = JctObj(jct).rho

        If alf > 0 Then 'if speed > 0
            Dim P As Pump = JctObj(jct).JPump
            Select Case P.PumpConfig(P.CurrentConfig).CurveFitType
                Case CurveFitTypeEnum.OLDcurveFitType
                    Qavg = CSng(P.LastPumpFlow) 'used for starting value of mass flow
                    ' When the last flow was negative, the flow is first computed with the pump at
                    ' shutoff head, the first coefficient. If that flow comes out positive, Qavg
                    ' is reset to 0 and the root solve proceeds. Otherwise, the root solve is
                    ' skipped and the shutoff-head flow is kept.
                    If Qavg < 0 And ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
                        If (BP1 + BM2 <> 0) Then
                            DPC = P.ConstantFullSpeed(0) * JctObj(jct).DesignFactor * P.TransientPumpCH * alf ^ 2 - DP_JctHydro(jct)
                            MassFlowOut = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, DPC * -1))
                            If MassFlowOut > 0 Then Qavg = 0
                        Else
                            MassFlowOut = 0
                        End If
                    End If
                    If Qavg >= 0 Or ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        N = P.PumpConfig(P.CurrentConfig).NumCurveFitConsts - 1 'number of constants for the equation -1 due to indexing starting at 0
                        For i = 0 To N
                            ' Affinity scaling of each coefficient: alf^(2 - i) / CQ^i. Example:
                            ' with alf 0.5, the constant term is scaled by 0.25, the linear term
                            ' by 0.5 / CQ, and the quadratic term by 1 / CQ^2.
                            cCurve(i) = CSng(alf ^ (2 - i) * 1 / P.TransientPumpCQ ^ i * P.ConstantFullSpeed(i) * JctObj(jct).DesignFactor * P.TransientPumpCH)
                        Next
                        If (ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM) Then
                            MassFlowOut = CSng(PumpSolnByIteration_DGCM(jct, cp1, CM2, BP1, BM2, cCurve, CurrentTime, 1, 1))
                            rootResult = rootEnum.RootUnique
                        Else
                            ' Subtracts the pipe characteristic from the pump curve. The constant
                            ' term absorbs cp1 - CM2 - DP_JctHydro and the linear term loses BP1 +
                            ' BM2, so a root of the polynomial is a flow where pump rise equals
                            ' pipe demand.
                            cCurve(0) = CSng(cCurve(0) + cp1 - CM2 - DP_JctHydro(jct))
                            C1Old = cCurve(1)
                            If N >= 1 Then cCurve(1) = CSng(C1Old - BP1 - BM2)
                            rootResult = FindRoot(cCurve, N, MassFlowOut, Qavg, True, False, True, 0.00001F)
                        End If

                        ' Results ordered below No_solution are treated as failure and the flow is
                        ' set to -1. That value then triggers the reverse-flow re-solve further
                        ' down. The exception is an imaginary root at full speed with
                        ' ControlIfExceeded at ImaginaryRoots or above, which returns special flag
                        ' 6 instead.
                        If rootResult < rootEnum.No_solution Then
                            If (rootResult = rootEnum.RootImaginary) And NearRealNumbers(alf, 1, 0.99999) And JctObj(jct).JPump.ControlIfExceeded >= ControlIfExceededOptions.ImaginaryRoots Then
                                Return GetSpecialOutputFlags(6, False)
                            End If

                            MassFlowOut = -1
                        End If
                    End If
                Case CurveFitTypeEnum.newCurveFitType

                    ImpellerRatio = JctObj(jct).JPump.GetImpellerRatio(JctObj(jct).JPump.CurrentConfig)
                    ' A non-positive impeller ratio is replaced by 1, so the affinity scaling
                    ' neither divides by zero nor flips sign.
                    If ImpellerRatio <= 0 Then ImpellerRatio = 1.0F
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        MassFlowOut = CSng(PumpSolnByIteration_DGCM(jct, cp1, CM2, BP1, BM2, cCurve, CurrentTime, alf, ImpellerRatio))
                    Else
                        If P.PressureType = PressureTypeEnum.pressureHead Then
                            PipeIndex = JctObj(jct).PipeIndex(1)
                            HeadToPressure = PipeObj(PipeIndex).HToP
                        End If
                        MassFlowOut = CSng(P.LastPumpFlow)
                        Dim delta As Single = 0.0001F 'tolerance of the solution requested in the iteration.
                        Dim savedMassFlowOut As Single
                        count = 0
                        CountMax = 1000 'counts of maximum iterations
                        Dim err_old As Double
                        Do
                            count = count + 1

                            If flg Then MassFlowOut = CSng(savedMassFlowOut + (MassFlowOut - savedMassFlowOut) * relax)
                            savedMassFlowOut = MassFlowOut


                            ' Scales the flow to the curve's reference: divided by speed ratio,
                            ' impeller ratio, CQ and the parallel count. It is then normalised by
                            ' density.
                            FT_avg = CSng(MassFlowOut / alf / ImpellerRatio / P.TransientPumpCQ / P.NumberParallelPumps)



                            If P.FlowType = PumpFlowTypeEnum.flowActual Then
                                FT_avg = FT_avg / rhos
                            Else
                                FT_avg = FT_avg / JctObj(jct).RefDensityRatio(rhos)
                            End If
                            ' Negative flows are looked up at zero flow, so the table is never
                            ' queried below its first point here.
                            If FT_avg < 0 Then FT_avg = 0

                            DPC = alf ^ 2 * ImpellerRatio ^ 2 * JctObj(jct).DesignFactor * P.TransientPumpCH * ComponentData.RawDataManager(P.PumpCurveSetIndex).GetInterpolatedValueSolverUnits(FT_avg, 1, True, 0, False, False, False)
                            Select Case P.PressureType
                                Case PressureTypeEnum.pressureDifferential
                                    DPC = DPC * JctObj(jct).RefDensityRatio(rhos)
                                Case PressureTypeEnum.pressureHead
                                    DPC = DPC * HeadToPressure
                            End Select

                            DPC = DPC * P.NumberSeriesPumps
                            ' DPC is the pump pressure rise minus the hydrostatic term. It is
                            ' negated when passed to InteriorPipeFlow, the opposite sign
                            ' convention from the turbine routine.
                            DPC = DPC - DP_JctHydro(jct)

                            MassFlowOut = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, DPC * -1))

                            If Not (MassFlowOut = 0) Then
                                If Math.Abs(MassFlowOut) > delta Then
                                    err = System.Math.Abs((MassFlowOut - savedMassFlowOut) / MassFlowOut)
                                Else
                                    err = System.Math.Abs(MassFlowOut - savedMassFlowOut)
                                End If
                            Else
                                err = System.Math.Abs(MassFlowOut - savedMassFlowOut)
                            End If
                            ' Uses the same one-time divergence restart as the turbine routine:
                            ' relaxed updates from LastPumpFlow, 5000 iterations, and a tighter
                            ' tolerance.
                            If (Not (err_old = 0.0)) And (err > err_old) And (Not flg) Then
                                flg = True
                                MassFlowOut = CSng(P.LastPumpFlow)
                                savedMassFlowOut = MassFlowOut
                                count = 0
                                CountMax = 5000
                                delta = CSng(delta * 0.1)
                            End If
                            err_old = err
                        Loop While Not (err < delta Or count > CountMax)
                        If count > CountMax Then
                            If err > error_limit Then
                                ' Non-convergence is reported only when the curve flow is above
                                ' 0.001 or the last change exceeds 0.0001. Failure to settle near
                                ' zero flow is accepted silently.
                                If FT_avg > 0.001 OrElse Abs(MassFlowOut - savedMassFlowOut) > 0.0001 Then
                                    If Not EXE_Mode Then Debug.Assert(False)
                                    TransientSolverError = SolverErrorEnum.PUMP_SPEED_ITERATION_ERROR
                                    Return 0
                                End If
                            End If
                        End If
                    End If
            End Select
            P = Nothing
        Else
            ' At zero or negative speed, the pump adds no head. The flow comes from the pipe
            ' characteristics with only the hydrostatic difference, or is zero when BP1 + BM2 is
            ' zero. Under DGCM, vapor handling sets the flow instead.
            If (BP1 + BM2) <> 0 Then
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    If JctObj(jct).NumberOfPipes > 1 Then
                        BranchVaporCalculations(jct, 0, 0, a, b, 0)
                        MassFlowOut = CSng(PipeObj(JctObj(jct).PipeIndex(2)).FlowUpSecNew(0))
                    Else
                        ' With a single pipe, the junction pressure is fixed at
                        ' SubmergedPressureSolver and the flow is read back from that pipe's first
                        ' section.
                        UpdateData_KnownPressure(jct, JctObj(jct).JPump.SubmergedPressureSolver, False, 0, False, False, True, 0, 0, 0, 0, Nothing)
                        MassFlowOut = CSng(PipeObj(JctObj(jct).PipeIndex(1)).FlowUpSecNew(0))
                    End If
                Else
                    MassFlowOut = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))) 'difference in head of dp_jcthydro from down to up
                End If
            Else
                MassFlowOut = 0
            End If
        End If
        ' When the valve is open, flow below CloseFlowrateSolver closes it and zeroes the flow.
        ' When it is closed, the flow is zeroed. A DP_Closed above DeltaPressureSolver reopens it,
        ' but the flow stays zero for this call.
        If CloseCheckValveAllowed Then
            With JctObj(jct).JPump
                If .IntegralCheckValve Then
                    If Not .IntegralCheckValveClosed Then
                        If MassFlowOut < .CloseFlowrateSolver Then
                            MassFlowOut = 0.0F
                            .IntegralCheckValveClosed = True
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                        End If
                    Else
                        MassFlowOut = 0.0F
                        If DP_Closed > .DeltaPressureSolver Then
                            .IntegralCheckValveClosed = False
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                        End If
                    End If
                End If
            End With
        End If
        ' cavitation analysis
        If MassFlowOut <= 0 And ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
            If (BP1 + BM2) <> 0 Then
                Dim P As Pump = JctObj(jct).JPump
                Select Case P.PumpConfig(P.CurrentConfig).CurveFitType
                    Case CurveFitTypeEnum.OLDcurveFitType
                        DPC = P.ConstantFullSpeed(0)
                    Case CurveFitTypeEnum.newCurveFitType
                        DPC = ComponentData.RawDataManager(P.PumpCurveSetIndex).YValueSolverUnits(1, 1)
                        If P.PressureType = PressureTypeEnum.pressureHead Then
                            PipeIndex = JctObj(jct).PipeIndex(1)
                            DPC = DPC * PipeObj(PipeIndex).HToP
                        End If
                End Select
                DPC = DPC * JctObj(jct).DesignFactor * P.TransientPumpCH * alf ^ 2 - DP_JctHydro(jct)
                P = Nothing
                MassFlowOut = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, -DPC))
            Else
                MassFlowOut = 0
            End If
        ElseIf MassFlowOut > JctObj(jct).JPump.MaxPumpFlow * alf * JctObj(jct).JPump.TransientPumpCQ And JctObj(jct).JPump.MaxPumpFlow > 0 And Not ComponentData.TransientControl.AllowNegativeDP Then
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                If JctObj(jct).NumberOfPipes > 1 Then
                    BranchVaporCalculations(jct, 0, 0, a, b, 0)
                    MassFlowOut = CSng(PipeObj(JctObj(jct).PipeIndex(2)).FlowUpSecNew(0))
                Else
                    UpdateData_KnownPressure(jct, JctObj(jct).JPump.SubmergedPressureSolver, False, 0, False, False, True, 0, 0, 0, 0, Nothing)
                    MassFlowOut = CSng(PipeObj(JctObj(jct).PipeIndex(1)).FlowUpSecNew(0))
                End If
            Else
                MassFlowOut = CSng(InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))) 'difference in head of dp_jcthydro from down to up
            End If
        End If

        'Return the calculation of the flow in the pump
        PumpFlowCalcKnownSpeed = MassFlowOut
    End Function

End Module
