Option Compare Text
Option Strict Off
Option Explicit On

Imports EGIS.ShapeFileLib
Imports System.Math
Imports Northwoods.Go

Partial Module SolverTransient_Mod

    Private Sub ReciprocatingPumpCalc(ByVal jct As Integer, ByVal CurrentTime As Single)

        Dim CP1, CM2, BP1, BM2 As Double
        Dim pipe1, pipe2 As Integer
        Dim sect1, sect2 As Long
        Dim FJPump, SuctionVolFlow As Double

        Dim PumpSpeedRPM As Single
        Dim SuctionMassFlow As Double

        ' if the JPump object is a reciprocating pump, solve with the following logic:
        Call GetConnectingPipeSectionNums(jct, pipe1, sect1, pipe2, sect2)
        Call GetCharacteristicConstants(pipe1, sect1, pipe2, sect2, CP1, CM2, BP1, BM2)


        ' A submerged pump takes its suction pressure from the fluid surface, which replaces CP1,
        ' and pipe1 is zeroed. Later steps that test pipe1 > 0 then skip the suction side.
        If JctObj(jct).JPump.SubmergedPump Then
            ' this requires the pump suction pressure, so use the last value based on elevation change
            BP1 = 0.0
            pipe1 = 0
            ' With variable gravity and a head-type surface, the surface head above the pump
            ' elevation is converted to pressure, and ambient pressure at that elevation is added.
            If ComponentData.SystemData.VariableGExists AndAlso JctObj(jct).JPump.SubmergedPumpSurfaceType = SubmergedPumpSurfaceTypeEnum.Head Then
                ' this elevation uses nodal elevation because it is taking the value out of the pipe
                ' and right from the pump fluid surface (no fitting).
                CP1 = (JctObj(jct).JPump.SubmergedPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
            Else
                CP1 = JctObj(jct).JPump.SubmergedPressureSolver
            End If
        End If


        ' A flow boundary governs the pump only when the pump has no transient of its own. With a
        ' transient, the crank model below is used.
        If JctObj(jct).SpecialCondition = SpecialCond.FlowBC And Not JctObj(jct).JPump.TransientExists Then

            If EmptyPipeConnectedToJct(jct, False, True) Then
                Call JctCalcEmptyPipe(jct, True, FJPump)
            Else
                FJPump = InteriorPipeFlow(CP1, CM2, BP1, BM2, DP_JctHydro(jct))
            End If

            Call UpdateData_KnownFlow(jct, FJPump, False, 0, 0.0F, False, True)
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ' PumpSpeedRPM is still zero here.
                Call PumpVaporCalculations(jct, PumpSpeedRPM, pipe1, pipe2, CP1, CM2, BP1, BM2, CurrentTime)
            End If

            JctObj(jct).JPump.PumpIsControllingTransient = False

            ' Zero is recorded as LastSpeed and SpeedSolver at the end of the step.
            PumpSpeedRPM = 0.0!

        ElseIf JctObj(jct).SpecialCondition = SpecialCond.FlowZero And Not JctObj(jct).JPump.TransientExists Then
            ' flow zero pump
            Call UpdateData_KnownFlow(jct, 0.0, False, 0, 0.0F, False, False)
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                If JctObj(jct).JPump.SubmergedPump Then
                    pipe1 = 0
                End If
                Call KnownFlowJctVaporCalculations(jct, 0.0, pipe1, sect1, pipe2, sect2)
            End If
            JctObj(jct).JPump.PumpIsControllingTransient = False

            PumpSpeedRPM = 0.0!

        Else
            ' not solving a flowBC or flow zero pump

            PumpSpeedRPM = GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadySpeed, -1, -1, False, False, False, 1, 0.0F)

            ' if expression or CSV, PD_SpeedRPM is too
            ' if fixed or multiplier (not pct or expression), peek back to steady state for the value
            If JctObj(jct).TransientExists And JctObj(jct).TransEventFlag <> 0 Then
                ' With PctDependentValues 0 the control value is in RPM. Dividing by PD_SpeedRPM
                ' turns it into a speed ratio, which the flow calls below multiply back by
                ' PD_SpeedRPM. For example, 300 rpm over a PD_SpeedRPM of 200 gives 1.5.
                If JctObj(jct).JPump.PctDependentValues = 0 Then
                    PumpSpeedRPM = PumpSpeedRPM / JctObj(jct).JPump.PD_SpeedRPM
                End If
            End If

            ' The crank angle advances 360/60 degrees per rpm per second, so at 120 rpm and a
            ' DeltaTime of 0.01 s it moves 7.2 degrees. Mod 360 wraps it. It is stored before the
            ' flow calls so the next step continues from it.
            Dim rodAngle As Double = JctObj(jct).JPump.TransientCylinderCrankAngle
            'UPGRADE_WARNING: The expression of type Single needs to be widened prior to the evaluation of the statement. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="2EED02CB-5C0E-4DC1-AE94-4FAA3A30F51A"'
            Dim newAngle As Double = (rodAngle + 360.0F / 60 * JctObj(jct).JPump.PD_SpeedRPM * PumpSpeedRPM * DeltaTime) Mod 360
            JctObj(jct).JPump.TransientCylinderCrankAngle = newAngle


            If Not JctObj(jct).JPump.SubmergedPump Then

                ' The suction-side flow (True flag) is applied to pipe1, and it is not evaluated
                ' for a submerged pump. The stroke is halved to the crank radius, so a 1 ft stroke
                ' gives 0.5 ft.
                SuctionVolFlow = GetMulticylinderVolumetricFlow_Liquid(
                JctObj(jct).JPump.PD_CylinderArrangement, JctObj(jct).JPump.PD_NumHeads, JctObj(jct).JPump.PD_CylindersAreDoubleActing,
                JctObj(jct).JPump.PD_SpeedRPM * PumpSpeedRPM, newAngle, JctObj(jct).JPump.PD_BoreFeet, JctObj(jct).JPump.PD_StrokeFeet / 2, JctObj(jct).JPump.PD_RodLengthFeet,
                True,
                JctObj(jct).JPump.SuctionValve_OpeningAngle, JctObj(jct).JPump.SuctionValve_ClosingAngle, JctObj(jct).JPump.DischargeValve_OpeningAngle, JctObj(jct).JPump.DischargeValve_ClosingAngle,
                JctObj(jct).JPump.SuctionValve_OpeningAngle, JctObj(jct).JPump.SuctionValve_ClosingAngle, JctObj(jct).JPump.DischargeValve_OpeningAngle, JctObj(jct).JPump.DischargeValve_ClosingAngle,
                JctObj(jct).JPump.PD_RodDiameterFeet)

                ' This is scaled by rho, the parallel pump count and the slurry multiplier, the
                ' same as the discharge flow, so both sides are in the same units.
                SuctionMassFlow = SuctionVolFlow * JctObj(jct).JPump.rho * JctObj(jct).JPump.NumberParallelPumps * JctObj(jct).JPump.SlurryFlowMultiplier
            End If


            FJPump = GetMulticylinderVolumetricFlow_Liquid(
                JctObj(jct).JPump.PD_CylinderArrangement, JctObj(jct).JPump.PD_NumHeads, JctObj(jct).JPump.PD_CylindersAreDoubleActing,
                JctObj(jct).JPump.PD_SpeedRPM * PumpSpeedRPM, newAngle, JctObj(jct).JPump.PD_BoreFeet, JctObj(jct).JPump.PD_StrokeFeet / 2, JctObj(jct).JPump.PD_RodLengthFeet,
                False,
                JctObj(jct).JPump.SuctionValve_OpeningAngle, JctObj(jct).JPump.SuctionValve_ClosingAngle, JctObj(jct).JPump.DischargeValve_OpeningAngle, JctObj(jct).JPump.DischargeValve_ClosingAngle,
                JctObj(jct).JPump.SuctionValve_OpeningAngle, JctObj(jct).JPump.SuctionValve_ClosingAngle, JctObj(jct).JPump.DischargeValve_OpeningAngle, JctObj(jct).JPump.DischargeValve_ClosingAngle,
                JctObj(jct).JPump.PD_RodDiameterFeet)

            FJPump = FJPump * JctObj(jct).JPump.rho * JctObj(jct).JPump.NumberParallelPumps * JctObj(jct).JPump.SlurryFlowMultiplier

            ' The two branches differ only in the last argument to UpdateData_KnownFlow.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

                If Not JctObj(jct).JPump.SubmergedPump Then
                    Call UpdateData_KnownFlow(jct, SuctionMassFlow, False, pipe1, 0.0F, False, True)
                End If
                Call UpdateData_KnownFlow(jct, FJPump, False, pipe2, 0.0F, False, True)

            Else
                If Not JctObj(jct).JPump.SubmergedPump Then
                    Call UpdateData_KnownFlow(jct, SuctionMassFlow, False, pipe1, 0.0F, False, False)
                End If
                Call UpdateData_KnownFlow(jct, FJPump, False, pipe2, 0.0F, False, False)
            End If

            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ' Each call passes 0 for the other side's pipe, so the suction and discharge
                ' vapour volumes are handled separately.
                If Not JctObj(jct).JPump.SubmergedPump Then
                    ' calculates vol change in its own vapor and bulk liquid
                    Call KnownFlowJctVaporCalculations(jct, SuctionMassFlow, pipe1, sect1, 0, sect2)
                End If
                Call KnownFlowJctVaporCalculations(jct, FJPump, 0, sect1, pipe2, sect2)
            End If

            JctObj(jct).JPump.PumpIsControllingTransient = False

        End If  'Where we end on dealing with a reciprocating pump not a flow bc or a flow zero


        'Fill in data for end of time step
        JctObj(jct).JPump.LastPumpFlow = FJPump
        ' LastSpeed is the speed ratio in the crank branch and zero for flow-boundary or zero-flow
        ' pumps. The warning checks treat zero as stopped.
        JctObj(jct).JPump.LastSpeed = PumpSpeedRPM
        JctObj(jct).JPump.SpeedSolver = PumpSpeedRPM

        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
            ' Where static pressure has fallen below vapour pressure, the stagnation pressure is
            ' reset to its value at vapour pressure. pipe1 is 0 for a submerged pump, so that side
            ' is skipped.
            If pipe1 > 0 Then
                With PipeObj(pipe1)
                    If GetStaticPressure(pipe1, sect1, .vp(1), False) < .vp(1) Then
                        .PStagSecNew(sect1) = GetStagnationPressure(.vp(1), pipe1, sect1)
                    End If
                End With
            End If
            If pipe2 > 0 Then
                With PipeObj(pipe2)
                    If GetStaticPressure(pipe2, sect2, .vp(1), False) < .vp(1) Then
                        .PStagSecNew(sect2) = GetStagnationPressure(.vp(1), pipe2, sect2)
                    End If
                End With
            End If
        End If

    End Sub

    Private Sub PumpAsTurbineCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        Dim CP1 As Double
        Dim CM2 As Double
        Dim BP1 As Double
        Dim BM2 As Double
        Dim PipeNum1 As Integer
        Dim PipeSec1 As Integer
        Dim PipeNum2 As Integer
        Dim PipeSec2 As Integer
        Dim FJPump As Double
        With JctObj(jct).JPump
            If .TransientSpecialCondition = 1 Then

                Select Case JctObj(jct).SpecialCondition

                    Case SpecialCond.NoBC
                        If (CurrentTime = TransientStartTimeSeconds) Or (.TransientSpecialCondition <> 0) Then
                            Call PumpAsTurbineCalcCoupled(jct, CurrentTime)
                        Else

                            If .PAT_CoupledToGenerator Then
                                Call PumpAsTurbineCalcCoupled(jct, CurrentTime)

                                ' but allow it to remain at its current speed AND flow
                                ' set the PAT_CoupledToGenerator back to False
                                ' We're NOT guaranteed that the head will match the current condition of the generator,
                                ' so we can't check to see if the flows from the two methods match.  If we were
                                ' 100% certain that the data were correct, we could check for that.  If the head matches,
                                ' we can keep the turbine (and generator) together.  If the head doesn't match,
                                ' then we uncouple the turbine and generator.
                                If Not isStillCoupled(jct, CurrentTime) Then
                                    ' now, calculate based on decoupled turbine and generator as well
                                    .PAT_CoupledToGenerator = False
                                    Call PumpAsTurbineCalcDecoupled(jct, CurrentTime)
                                End If
                            Else
                                Call PumpAsTurbineCalcDecoupled(jct, CurrentTime)
                            End If
                        End If


                    ' The flow comes from the pipe characteristics and is kept as LastTurbineFlow.
                    Case SpecialCond.FlowBC
                        Call GetConnectingPipeSectionNums(jct, PipeNum1, PipeSec1, PipeNum2, PipeSec2)
                        Call GetCharacteristicConstants(PipeNum1, PipeSec1, PipeNum2, PipeSec2, CP1, CM2, BP1, BM2)
                        FJPump = InteriorPipeFlow(CP1, CM2, BP1, BM2, DP_JctHydro(jct))

                        Call UpdateData_KnownFlow(jct, FJPump, False, 0, 0.0F, False, False)
                        .LastTurbineFlow = FJPump
                    Case SpecialCond.FlowZero

                        FJPump = 0.0
                        Call UpdateData_KnownFlow(jct, FJPump, False, 0, 0.0F, False, False)
                        .LastTurbineFlow = FJPump
                End Select
            Else
                ' Models not listed here are not solved by this routine.
                Select Case .TransientModel
                    Case PumpTransientModelEnum.PumpTransPATCharacteristics, PumpTransientModelEnum.PumpTransientHyrodToolsCharPump
                        ' The first step, or any step with a special condition, is solved with
                        ' turbine and generator coupled.
                        If (CurrentTime = TransientStartTimeSeconds) Or (.TransientSpecialCondition <> 0) Then
                            Call PumpAsTurbineCalcCoupled(jct, CurrentTime)
                        Else

                            ' The step is solved coupled first. If isStillCoupled rejects that
                            ' result, the flag is cleared and the decoupled solve redoes this
                            ' step. This routine only ever clears the flag, so later steps here go
                            ' straight to the decoupled branch.
                            If .PAT_CoupledToGenerator Then
                                Call PumpAsTurbineCalcCoupled(jct, CurrentTime)

                                ' but allow it to remain at its current speed AND flow
                                ' set the PAT_CoupledToGenerator back to False
                                ' We're NOT guaranteed that the head will match the current condition of the generator,
                                ' so we can't check to see if the flows from the two methods match.  If we were
                                ' 100% certain that the data were correct, we could check for that.  If the head matches,
                                ' we can keep the turbine (and generator) together.  If the head doesn't match,
                                ' then we uncouple the turbine and generator.
                                If Not isStillCoupled(jct, CurrentTime) Then
                                    ' now, calculate based on decoupled turbine and generator as well
                                    .PAT_CoupledToGenerator = False
                                    Call PumpAsTurbineCalcDecoupled(jct, CurrentTime)
                                End If
                            Else
                                Call PumpAsTurbineCalcDecoupled(jct, CurrentTime)
                            End If


                        End If

                    ' At fixed speed the unit is solved uncoupled on every step after the first.
                    Case PumpTransientModelEnum.PumpTransientFixedSpeed
                        If (CurrentTime = TransientStartTimeSeconds) Or (.TransientSpecialCondition <> 0) Then
                            Call PumpAsTurbineCalcCoupled(jct, CurrentTime)
                        Else
                            .PAT_CoupledToGenerator = False
                            ' check to see if the pump is decoupled from the generator.
                            ' If so, reset the speed of the pump.
                            Call PumpAsTurbineCalcDecoupled(jct, CurrentTime)
                        End If
                End Select 'end of if and select statement for pump as turbine in manual transient motor
            End If
        End With
    End Sub

    Private Sub PumpTransientWarningChecks(ByVal jct As Integer, ByVal CurrentTime As Single)

        Dim nextPipe As Integer
        Dim nextSect As Long
        Dim prevpipe As Integer
        Dim prevSect As Long
        Dim PressureRise As Double
        Dim RunoutFlow As Single

        GetConnectingPipeSectionNums(jct, prevpipe, prevSect, nextPipe, nextSect)

        With JctObj(jct).JPump
            ' PressureRise is the stagnation pressure rise across the pump. A submerged pump uses its
            ' surface pressure as the suction side.
            If .PumpType = PumpTypeEnum.PumpTypePositiveDisplacement Or .PumpType = PumpTypeEnum.PumpTypeRotaryDisplacement Then
                If .SubmergedPump Then
                    PressureRise = PipeObj(nextPipe).PStagSecNew(nextSect) - .SubmergedPressureSolver
                Else
                    PressureRise = PipeObj(nextPipe).PStagSecNew(nextSect) - PipeObj(prevpipe).PStagSecNew(prevSect)
                End If
                If PressureRise < 0 Then
                    ' During pulsation steadying a negative rise is not flagged. This depends on
                    ' the progress form caption reading "Steadying", compared without regard to
                    ' case under Option Compare Text.
                    If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse AndAlso (ComponentData.ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation AndAlso ComponentData.PFAParameters.UsePulsationSteadying) Then
                        If FORMSolutionProgress.FRM_Transient.Text = "Steadying" Then
                            .TransWarnFlag_PDPumpAddedNegativeDP = False
                        Else
                            .TransWarnFlag_PDPumpAddedNegativeDP = True
                        End If
                    Else
                        .TransWarnFlag_PDPumpAddedNegativeDP = True
                    End If

                End If
            End If

            If .PumpType = PumpTypeEnum.PumpTypeCentrifugal Then
                ' if centrifugal.
                If .SubmergedPump Then
                    PressureRise = PipeObj(nextPipe).PStagSecNew(nextSect) - .SubmergedPressureSolver
                Else
                    PressureRise = PipeObj(nextPipe).PStagSecNew(nextSect) - PipeObj(prevpipe).PStagSecNew(prevSect)
                End If

                ' Power and efficiency are not checked for a tripped pump.
                If Not (.PumpOperation = PumpOperationEnum.PumpOperationTripped) Then
                    ' Hydraulic power over LastPower above 1 sets the efficiency warning. VB And
                    ' does not short-circuit and / is floating-point, so with LastPower zero the
                    ' division gives Infinity or NaN rather than an exception. The False left side
                    ' then keeps the flag unset.
                    If Not (.LastPower = 0) And .LastPumpFlow * PressureRise * 144.0000115200007 / (.rho * .NumberParallelPumps * .NumberSeriesPumps) / .LastPower > 1.0# Then
                        .TransWarnFlag_EffOver100Percent = True
                    End If
                    If .LastPower < 0 Then .TransWarnFlag_NegativePower = True
                End If


                If .TransientModel = PumpTransientModelEnum.PumpTransAbsoluteFlow Or .TransientModel = PumpTransientModelEnum.PumpTransPercentSpeed Or .TransientModel = PumpTransientModelEnum.PumpTransPATCharacteristics Or .TransientModel = PumpTransientModelEnum.PumpTransientHyrodToolsCharPump Then
                    ' and transient model is one of the above 4 types.
                    If .LastPumpFlow < 0 Then
                        ' Reverse flow is flagged only while the speed is nonzero.
                        If Not .LastSpeed = 0 Then
                            .TransWarnFlag_StandPumpCurveReverseFlow = True
                        End If
                    End If

                    ' now, this warning cannot have been encoutered before in the transient simulation
                    If .TransWarnFlag_SPCEndOfCurveExceeded = False Then
                        ' a vsps TransWarnFlag_SPCEndOfCurveExceeded should only get set once per JPump object
                        ' If headcurve is fit, and speed has changed, use fit equation to determine new runout
                        RunoutFlow = GetRunoutFlow(jct, .LastSpeed)

                        If (.LastPumpFlow > RunoutFlow) And Not (RunoutFlow = 0) Then
                            .TransWarnFlag_SPCEndOfCurveExceeded = True
                            .TransWarnFlag_SPCEndofCurveExceededTime = CurrentTime
                            .TransWarnFlag_SPCEndofCurveExceededValue = RunoutFlow
                            .TransWarnFlag_SPCEndofCurveExceededSpeed = .LastSpeed
                        End If
                    End If

                    If .TransWarnFlag_SPCNegativeHeadRegion = False Then
                        ' If headcurve is fit, and speed has changed, use fit equation to determine new runout
                        RunoutFlow = GetRunoutFlow(jct, .LastSpeed)

                        ' This check runs only at positive speed; once set, the flag is not tested
                        ' again.
                        If (.LastSpeed > 0) Then
                            If PumpDP(jct, .LastPumpFlow, False, False, .LastSpeed, True, False) < 0.0 Then
                                .TransWarnFlag_SPCNegativeHeadRegion = True

                            End If
                        End If
                    End If
                End If
            End If


        End With


    End Sub

    ''' <summary>
    ''' LocalConstants must have at least 5 entries. The function returns the pump flow after
    ''' writing the new flows and pressures into both pipes.
    ''' </summary>
    Private Function PumpSolnByIteration_DGCM(ByVal jct As Integer, ByVal CP1 As Double, ByVal CM2 As Double, ByVal BP1 As Double, ByVal BM2 As Double, ByVal LocalConstants() As Single, ByVal CurrentTime As Single, Optional ByVal alf As Double = 1, Optional ByVal impellerRatio As Single = 1) As Double
        Dim Residual1 As Double
        Dim UpFlow As Double
        Dim Residual2 As Double
        Dim Q2 As Double

        Dim sect2 As Long
        Dim pipe2 As Integer

        Dim TestsPassed As Integer
        Dim pipe1 As Integer
        Dim sect1 As Long

        Dim DnFlow As Double

        Dim A1 As Single
        Dim A2 As Single
        Dim A3 As Single
        Dim A4 As Single
        Dim A5 As Single

        Dim Deps As Double
        Dim RootStatus As Integer
        Dim MaxIter As Integer
        Dim Tol As Double
        Dim ResidualTol As Double

        Dim DF10 As Double
        Dim DF01 As Double
        Dim DF02 As Double
        Dim Ds2 As Double
        Dim Ds3 As Double
        Dim Da3 As Double
        Dim Da4 As Double
        Dim Ds4 As Double
        Dim DF20 As Double
        Dim Residual3 As Double
        Dim Determinant As Double 'must be double
        Dim UpFlowStep As Double
        Dim DnFlowStep As Double
        Dim PumpFlowStep As Double

        Dim DelAlpha As Double
        Dim alph As Double

        Dim PumpFlow As Double
        Dim BestDnFlow As Double
        Dim BestUpFlow As Double
        Dim BestPumpFlow As Double

        Dim BestResidual As Double

        Dim ConstIndex As Integer
        Dim MaxConstIndex As Integer

        Dim i As Integer
        Dim NumStages As Single
        Dim MaxSteps As Double
        Dim InnerIter As Double

        Dim ShutoffPressure As Double
        Dim LowFlowLimit As Double
        Dim HighFlowLimit As Double

        Dim FlowUpOld1 As Double
        Dim FlowDnOld2 As Double
        Dim FlowUpOld2 As Double

        Dim StepsWithoutImprovement As Integer

        Dim RunningLocalConstants(5) As Single

        Call GetConnectingPipeSectionNums(jct, pipe1, sect1, pipe2, sect2)
        Deps = DeltaTime
        alph = 1.0

        MaxIter = 50
        With JctObj(jct).JPump
            ' For a polynomial fit the curve constants are shifted by the characteristic terms, so
            ' the root of the shifted polynomial is the pump flow that balances both pipes. If no
            ' root is found, or it is negative, the interior pipe flow is used instead.
            ' RunningLocalConstants holds at most 6 constants.
            Select Case .PumpConfig(.CurrentConfig).CurveFitType
                Case CurveFitTypeEnum.CurveFitTypePolynomial
                    MaxConstIndex = JctObj(jct).JPump.PumpConfig(.CurrentConfig).NumCurveFitConsts - 1
                    For ConstIndex = 0 To MaxConstIndex
                        RunningLocalConstants(ConstIndex) = LocalConstants(ConstIndex)
                        If ConstIndex = 0 Then RunningLocalConstants(ConstIndex) = RunningLocalConstants(ConstIndex) + CP1 - CM2 - DP_JctHydro(jct)
                        If ConstIndex = 1 Then RunningLocalConstants(ConstIndex) = RunningLocalConstants(ConstIndex) - BP1 - BM2
                    Next
                    ' Q2 is used only for the interior pressures written after the loop.
                    RootStatus = CommonNumbers.FindRoot(RunningLocalConstants, MaxConstIndex, Q2, PipeObj(pipe2).FlowUpSecOld(sect2), True, False, True, 0.00001)
                    If RootStatus < RootEnum.FunctionIncreasing Or Q2 < 0 Then
                        Q2 = InteriorPipeFlow(CP1, CM2, BP1, BM2, -RunningLocalConstants(0))
                    End If
                Case CurveFitTypeEnum.CurveFitTypeXYPairs
                    PumpFlow = PipeObj(pipe2).FlowUpSecNew(sect2)
            End Select
        End With

        A1 = LocalConstants(0)
        A2 = LocalConstants(1)
        A3 = LocalConstants(2)
        A4 = LocalConstants(3)
        A5 = LocalConstants(4)


        '===Multi-dimensional Newton-Raphson Method used to obtain solution of
        '   the simultaneous nonlinear equations.
        '   Eqn 1 = Vs - Ds = 0 with some damping to speed up convergence
        '   Eqn 2 = P1 - Ps = 0
        '   Eqn 3 = (P2 + M2) - PL = F(Q): to account for cavitation at a pump,
        '              PL refers to Pvapor for the on-going time step.
        '   Where the iteration process is used to adjust the damping factor,
        '   alph, for Eqn 1.
        MaxSteps = 1000.0#
        ' Stages 0 to 5 rerun Newton with smaller damping and more steps: alph 1, 0.5, 0.1, 0.05,
        ' 0.01, 0.001 with MaxSteps 1000 rising to 1000000. Each stage starts from the best point
        ' stored by the earlier ones.
        NumStages = 5
        Tol = 0.00000001
        ResidualTol = 0.000001
        BestResidual = 1000.0#
        DelAlpha = 1.0

        For i = 0 To NumStages
            StepsWithoutImprovement = 0

            With PipeObj(pipe1)
                FlowUpOld1 = .FlowUpSecOld(sect1)
                ' A zero best value is taken to mean no best point exists yet, so each stage
                ' restarts from the pipes' new-step flows until one is stored. A best flow that is
                ' exactly zero behaves the same way.
                If BestUpFlow = 0 Then
                    UpFlow = .FlowUpSecNew(sect1)
                Else
                    UpFlow = BestUpFlow
                End If
            End With

            With PipeObj(pipe2)
                FlowDnOld2 = .FlowDnSecOld(sect2)
                FlowUpOld2 = .FlowUpSecOld(sect2)
                If BestDnFlow = 0 Then
                    DnFlow = .FlowDnSecNew(sect2)
                    PumpFlow = .FlowUpSecNew(sect2)
                Else
                    DnFlow = BestDnFlow
                    PumpFlow = BestPumpFlow
                End If
            End With

            Select Case i
                Case 1
                    alph = 0.5
                    MaxSteps = 1000.0#
                Case 2
                    alph = 0.1
                    MaxSteps = 5000.0#
                Case 3
                    alph = 0.05
                    MaxSteps = 10000.0#
                Case 4
                    alph = 0.01
                    MaxSteps = 100000.0#
                Case 5
                    alph = 0.001
                    MaxSteps = 1000000.0#
            End Select

            For InnerIter = 1 To MaxSteps

                '-----PRELIMINARY SETUP: EQUATIONS 1 & 2 ----
                '---UpFlow, DnFlow are the flows in the upstream and downstream pipes at the pump
                TestsPassed = 0
                StepsWithoutImprovement = StepsWithoutImprovement + 1

                ' For XY-pair fits the local constants depend on the current flow PumpFlow, so they
                ' are refreshed on every step.
                If JctObj(jct).JPump.PumpConfig(JctObj(jct).JPump.CurrentConfig).CurveFitType = CurveFitTypeEnum.CurveFitTypeXYPairs Then
                    'Since we're using a pump fit by the XY-pairs method, the fit equation peturbation
                    'factors need to be recalculated each time.
                    Call GetConstantsForLineBetweenPumpXYPoints(jct, LocalConstants, PumpFlow, LowFlowLimit, HighFlowLimit, alf, impellerRatio)
                    A1 = LocalConstants(0)
                    A2 = LocalConstants(1)
                    A3 = LocalConstants(2)
                    A4 = LocalConstants(3)
                    A5 = LocalConstants(4)
                End If

                With PipeObj(pipe1)
                    ' EQUATION 1 to be satisfied
                    ' must be double
                    Residual1 = .VVSecOld(sect1, True) + (PSI * (PumpFlow - UpFlow) + (1.0F - PSI) * (FlowUpOld2 - FlowUpOld1)) * (Deps / .rho) - .RTM(sect1) / (CP1 - BP1 * UpFlow - .vp(1))

                    'Derivative of EQUATION 1
                    DF10 = -BP1 * .RTM(sect1) / System.Math.Pow(.vp(1) - CP1 + BP1 * UpFlow, 2.0#) - PSI * Deps / .rho
                    Ds3 = 0
                    Da3 = PSI * Deps / .rho
                End With

                With PipeObj(pipe2)
                    'EQUATION 2 to be satisfied
                    Residual2 = .VVSecOld(sect2, True) + (PSI * (DnFlow - PumpFlow) + (1.0F - PSI) * (FlowDnOld2 - FlowUpOld2)) * (Deps / .rho) - .RTM(sect2) / (CM2 + BM2 * DnFlow - .vp(1))
                    Ds2 = 0
                    Da4 = BM2 * .RTM(sect2) / System.Math.Pow(CM2 + BM2 * DnFlow - .vp(1), 2.0#) + PSI * Deps / .rho
                    Ds4 = -PSI * Deps / .rho
                End With

                '--EQUATION 3: to account for cavitation at the pump
                If PumpFlow > 0.0# Then
                    Residual3 = DelAlpha * (A1 + A2 * PumpFlow + A3 * PumpFlow ^ 2.0# + A4 * PumpFlow ^ 3.0# + A5 * PumpFlow ^ 4.0#) - (CM2 + BM2 * DnFlow - (CP1 - BP1 * UpFlow)) - DP_JctHydro(jct)
                    ' minus sign because this from node 1 to 2
                    DF01 = -BP1
                    DF02 = -BM2
                    DF20 = DelAlpha * (A2 + 2.0F * A3 * PumpFlow + 3.0F * A4 * PumpFlow ^ 2.0# + 4.0F * A5 * PumpFlow ^ 3.0#)
                Else
                    With JctObj(jct).JPump
                        Select Case .PumpConfig(.CurrentConfig).CurveFitType
                            Case CurveFitTypeEnum.CurveFitTypePolynomial
                                'impeller ratio doesn't need to be applied because we're using a polynomial fit.
                                ShutoffPressure = A1
                            Case CurveFitTypeEnum.CurveFitTypeXYPairs
                                If .PressureType = pressureTypeEnum.PressureGaugeOrSolverUnits Then
                                    With ComponentData.RawDataManager(.PumpCurveSetIndex)
                                        ' The XY shutoff pressure is scaled by the squares of alf
                                        ' and impellerRatio. For alf = 0.9 and impellerRatio = 1
                                        ' it is 0.81 of the stored value. The other branch
                                        ' converts head to pressure first.
                                        ShutoffPressure = .GetInterpolatedValueSolverUnits(0.0!, 1, True, 0, False, False, False) * (alf ^ 2) * (impellerRatio ^ 2)
                                    End With
                                Else
                                    With ComponentData.RawDataManager(.PumpCurveSetIndex)
                                        ShutoffPressure = .GetInterpolatedValueSolverUnits(0.0!, 1, True, 0, False, False, False) * JctObj(jct).JPump.GetHtoP() * (alf ^ 2) * (impellerRatio ^ 2)
                                    End With
                                End If

                        End Select
                    End With
                    Residual3 = DelAlpha * (ShutoffPressure) - (CM2 + BM2 * DnFlow - (CP1 - BP1 * UpFlow)) - DP_JctHydro(jct)
                    DF01 = -BP1
                    DF02 = -BM2
                    DF20 = 0.0#
                End If

                ' A point is stored as best only when its residual sum beats every earlier one and
                ' the upstream pressure CP1 - BP1*UpFlow is positive. The starting threshold is 1000.
                ' Storing a point resets the count of non-improving steps.
                If System.Math.Abs(Residual1) + System.Math.Abs(Residual2) + DelAlpha * System.Math.Abs(Residual3) < BestResidual And CP1 - BP1 * UpFlow > 0.0# Then
                    'Store current corrections in case we need them later
                    BestUpFlow = UpFlow
                    BestDnFlow = DnFlow
                    BestPumpFlow = PumpFlow
                    BestResidual = System.Math.Abs(Residual1) + System.Math.Abs(Residual2) + DelAlpha * System.Math.Abs(Residual3)
                    'Reset the number of Out of Speed Range iterations to 0 (zero)
                    StepsWithoutImprovement = 0
                Else
                    ' A stage gives up when the residual exceeds 1e10, or when more than MaxIter
                    ' steps in a row fail to improve the best point.
                    If System.Math.Abs(Residual1) + System.Math.Abs(Residual2) + DelAlpha * System.Math.Abs(Residual3) > 10000000000.0# Then Exit For
                    If StepsWithoutImprovement > MaxIter Then Exit For
                End If

                '---Adjust speed corrections by multiplying by iteration-speed adjustment factor
                Determinant = Da3 * Da4 * DF01 + DF10 * Ds4 * DF02 - DF10 * Da4 * DF20
                If Determinant = 0 Then
                    TransientSolverError = SolverErrorEnum.TRANSIENT_ITERATION_ERROR
                    Exit For
                End If

                UpFlowStep = (Da3 * Da4 * Residual3 - Da3 * Residual2 * DF02 + Residual1 * Ds4 * DF02 - Residual1 * Da4 * DF20) / Determinant
                DnFlowStep = (DF10 * Ds4 * Residual3 + Da3 * Residual2 * DF01 - Residual1 * Ds4 * DF01 - DF10 * Residual2 * DF20) / Determinant
                PumpFlowStep = -((DF10 * Da4 * Residual3 - Residual1 * Da4 * DF01 - DF10 * Residual2 * DF02) / Determinant)

                'This helps smooth the obstacle caused by pump solution cavitation
                UpFlow = UpFlow - UpFlowStep * alph
                DnFlow = DnFlow - DnFlowStep * alph
                PumpFlow = PumpFlow - PumpFlowStep * alph

                'if dh is negative and no iteration is attempted to correct the C+ and C- characteristic equations
                'value of JPump.SpeedSolver is incremented by 0.01.
                'The final converged solution should yield result where the solution pump flow
                'is consistent with the alph pump speed correction factor. In addition, the C+ and C- characteristic
                'equations are satisfied on both error components.
                If CP1 - BP1 * UpFlow < PipeObj(pipe1).vp(1) And System.Math.Abs(Residual1) + System.Math.Abs(Residual2) + DelAlpha * System.Math.Abs(Residual3) < 0.000000000001 And DelAlpha > 0.0 Then
                    DelAlpha = DelAlpha - 0.01
                    'Check to see if max iterations exceeded and make sure that we
                    'don't alter the speed too dramatically.
                    If DelAlpha < 0.9 Then
                        'Transfer out of speed range iteration best results to those used
                        Call SubVpPumpFlowCorrection(UpFlow, DnFlow, PumpFlow, LocalConstants, jct, CP1, CM2, BP1, BM2, alf, impellerRatio)
                        TestsPassed = 99
                        Exit For
                    End If
                    If DelAlpha > 1.0 Then DelAlpha = 1.0
                    MaxIter = 1000
                End If

                'Monitor out of speed range iterations. If number of iterations exceeds maxit,
                'transfer the results from the out of speed range iteration to those obtained from
                'the speed range within the acceptable range. Increase the speed by 1 percent until
                'exceeds sveps value.
                If System.Math.Abs(UpFlow) + System.Math.Abs(DnFlow) + System.Math.Abs(PumpFlow) > 0.00001 Then
                    If System.Math.Abs(UpFlowStep / UpFlow) < Tol Then TestsPassed = 1
                    If System.Math.Abs(DnFlowStep / DnFlow) < Tol Then TestsPassed = TestsPassed + 1
                    If DelAlpha * System.Math.Abs(PumpFlowStep / PumpFlow) < Tol Then TestsPassed = TestsPassed + 1
                Else
                    TestsPassed = 3
                End If
                If System.Math.Abs(UpFlowStep) < Tol Then TestsPassed = TestsPassed + 1
                If System.Math.Abs(DnFlowStep) < Tol Then TestsPassed = TestsPassed + 1
                If DelAlpha * System.Math.Abs(PumpFlowStep) < Tol Then TestsPassed = TestsPassed + 1
                If BestResidual < Tol Then TestsPassed = TestsPassed + 1

                'If cavitation occurs at the tail end of the pipe in the first stage, then set
                'TestsPassed to 0 as the existing solution above is equal to the cavitation solution.
                If CP1 - BP1 * UpFlow < PipeObj(pipe1).vp(1) And i < 1 Then TestsPassed = 0

                'this keeps us inside the range for at least half the iterations OR if case where solution not within range
                '(duty pt objects have null entries), if we get the minimal pressure at too many steps in, give up
                If CP1 - BP1 * UpFlow < 0.0# And i < 5 And DelAlpha = 1.0 Then TestsPassed = 0

                'Better solution boundary control is necessary to catch values for XY-Fit pump curves
                'that fall beyond the max/min values.
                If JctObj(jct).JPump.PumpConfig(JctObj(jct).JPump.CurrentConfig).CurveFitType = CurveFitTypeEnum.CurveFitTypeXYPairs Then
                    ' For XY-pair curves, a flow outside the fitted range that is also below the
                    ' zero crossing of the local line, -a0/a1, is not accepted. LocalConstants(1)
                    ' must be nonzero here.
                    If (PumpFlow > 0.0#) And ((PumpFlow < LowFlowLimit) Or (PumpFlow > HighFlowLimit)) Then
                        If PumpFlow < -LocalConstants(0) / LocalConstants(1) Then
                            TestsPassed = 0
                        End If
                    End If
                End If

                ' The solution is accepted directly only if the upstream side is above vapour
                ' pressure. Otherwise the vapour-pressure correction replaces it first.
                If TestsPassed = 7 Then
                    If CP1 - BP1 * UpFlow > PipeObj(pipe1).vp(1) Then
                        Exit For
                    Else
                        Call SubVpPumpFlowCorrection(UpFlow, DnFlow, PumpFlow, LocalConstants, jct, CP1, CM2, BP1, BM2, alf, impellerRatio)
                        Exit For
                    End If
                End If

            Next InnerIter

            ' A count of 7 (accepted) or 99 (vapour correction applied) ends all stages.
            If TestsPassed > 6 Then Exit For

            ' After the last stage, a residual over ResidualTol or an upstream pressure still
            ' below vapour pressure sets the solver error. Debug.Assert stops only debug builds.
            If i >= NumStages Then
                If System.Math.Abs(Residual1) + System.Math.Abs(Residual2) + System.Math.Abs(Residual3) > ResidualTol Or CP1 - BP1 * UpFlow < PipeObj(pipe1).vp(1) Then
                    System.Diagnostics.Debug.Assert(False)
                    TransientSolverError = SolverErrorEnum.DGCM_PUMP_ITERATION_ERROR
                End If
            End If
        Next i

        '---Assign speed on upstream node of JPump object
        With PipeObj(pipe1)
            ' UpFlow and DnFlow are the pipe-side flows at the pump sections. PumpFlow is written as the
            ' pump-side flow on both, and the difference between them is what changes the vapour
            ' volumes.
            .FlowUpSecNew(sect1) = UpFlow
            .FlowDnSecNew(sect1) = PumpFlow
            .PInteriorNew(sect1) = PP(Q2, pipe1, sect1)
            .PStagSecNew(sect1) = PP(UpFlow, pipe1, sect1)
        End With

        '---Assign speed on downstream node of JPump object
        With PipeObj(pipe2)
            .FlowDnSecNew(sect2) = DnFlow
            .FlowUpSecNew(sect2) = PumpFlow
            .PInteriorNew(sect2) = PM(Q2, pipe2, sect2)
            .PStagSecNew(sect2) = PM(DnFlow, pipe2, sect2)
        End With

        PumpSolnByIteration_DGCM = PumpFlow
        ' This runs after the new flows and pressures are stored.
        Call UpdateVV_DGCM(jct)

    End Function

End Module
