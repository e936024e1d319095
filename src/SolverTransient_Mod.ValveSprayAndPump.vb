' Computes the transient boundary condition at three kinds of junction: valves, spray or discharge
' outlets, and pumps. ValveCalc first works out an effective Cv from the valve's loss type and
' control parameters. It then combines that Cv with the characteristic constants cp1, BP1, CM2 and
' BM2 of the adjoining pipe sections to get a flow, or solves it iteratively against a data curve,
' and writes the result back with UpdateData_KnownFlow or UpdateData_KnownPressure. SprayCalc
' builds an effective CdA and hands it to a discharge routine that returns the junction pressure.
' PumpCalc maps the transient model and event flag to a pump operation and dispatches to an
' inertia or no-inertia routine. Each routine stores values such as LastCv, ExitFlowrate or
' TransientJctPressure that the next time step reads back.
Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

    'stores the cavitation model status during the transient solve

    Private Sub ValveCalc(ByRef jct As Integer, ByRef CurrentTime As Single, Optional ByVal CvTransientAfterControl As Boolean = False)

        Dim CvLast As Single
        Dim Cv As Single
        Dim Kv As Single
        Dim OpenPct As Single
        Dim K As Single
        Dim cp1 As Double
        Dim BM2 As Double
        Dim CM2 As Double
        Dim FlowRate As Double
        Dim SectionNumber As Long
        Dim BP1 As Double
        Dim PipeIndex As Integer
        Dim PipeIndexDownstream As Integer
        Dim SectionNumberDownstream As Long
        Dim ControlParameter As Single
        Dim ValveBackPressure As Double
        ' Set only on the curve-driven path (GroveFlexflowUsed with TransEventFlag 2); elsewhere
        ' it stays False.
        Dim ValveStatic As Boolean
        ' Assigned only when the curve-driven valve is open; in every other case it keeps its
        ' default of 0.
        Dim CrackPressure As Single

        Dim jctcheck As Integer
        Dim v1 As Single

        '*******************************************************************
        '* Purpose:    Calculates the flow rate through a valve junction.
        'v 7.2j added support for open percent control
        'v 8.0 added TransientControl.ReliefValveRelax
        '*******************************************************************

        Dim relax As Single
        ' Relaxation is accepted only in the range (0, 1]; any other setting, such as 0 or 1.5,
        ' falls back to 0.5.
        If (ComponentData.TransientControl.ReliefValveRelax > 0.0 And ComponentData.TransientControl.ReliefValveRelax <= 1.0) Then
            relax = CSng(ComponentData.TransientControl.ReliefValveRelax)
        Else
            relax = 0.5
        End If
        'Control valve whose opening changes during the transient
        If CvTransientAfterControl Then

            ' The after-control pass handles only control-type junctions; any other junction
            ' returns with nothing changed.
            If JctObj(jct).JctType <> ComponentData.JunctionTypeEnum.JctTypeControl Then Exit Sub

            ' Pipe sections and characteristic constants are fetched before Cv is found, because
            ' ValveFlowCalc and ValveVaporCalculations both need them.
            GetConnectingPipeSectionNums(jct, PipeIndex, SectionNumber, PipeIndexDownstream, SectionNumberDownstream)
            GetCharacteristicConstants(PipeIndex, SectionNumber, PipeIndexDownstream, SectionNumberDownstream, cp1, CM2, BP1, BM2)

            With JctObj(jct).JControlValve

                ' Special condition 6 skips the control parameter evaluation entirely and forces
                ' the fully open Cv.
                If (JctObj(jct).SpecialCondition = 6) Then ' Special condition 6
                    'set CV to fully open CV
                    Cv = .FullyOpenCV
                Else
                    ' For Kv-based valves the previous Cv is passed to the parameter evaluation as
                    ' a Kv, and the Kv that comes back is converted to Cv, so the control equation
                    ' always works in Kv units.
                    Dim KvFromParameter As Single
                    Select Case .LossType
                        Case ValveLossTypeEnum.ValveKv 'Unit (Kv)
                            'First get Kv from parameter equation.
                            KvFromParameter = GetControlParameterValue(jct, CurrentTime, Units_Mod.Cv_To_Kv(.LastCv), -1, -1, False, False, False, 1, 0)
                            'Then convert it Cv
                            Cv = CvFromParameter(KvFromParameter, .LossType, jct)
                        Case Else
                            ' For every other loss type the control equation works on Cv directly,
                            ' with the previous step's Cv as the base value.
                            Cv = GetControlParameterValue(jct, CurrentTime, .LastCv, -1, -1, False, False, False, 1, 0)
                    End Select
                End If

            End With

            ' Under DGCM, ValveCalcDGCM takes over both the flow calculation and the data update;
            ' otherwise flow comes from ValveFlowCalc and is then pushed to the pipe ends.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

                ValveCalcDGCM(jct, Cv, FlowRate, 0, DP_JctHydro(jct), False)

            Else
                FlowRate = ValveFlowCalc(cp1, CM2, BP1, BM2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                '*** Call UpdateInletValveData with known flowrate
                UpdateData_KnownFlow(jct, FlowRate, False, 0, 0, False, False)

                ' DVCM vapor handling runs only after the flow has been written, so it sees the
                ' updated section data.
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    ValveVaporCalculations(jct, Cv, PipeIndex, PipeIndexDownstream, cp1, CM2, BP1, BM2)
                End If
            End If

            ' The Cv is saved so that the next time step's control evaluation starts from it.
            JctObj(jct).JControlValve.LastCv = Cv

        Else

            With JctObj(jct).JValve

                Select Case .LossType
                    Case ValveLossTypeEnum.ValveCv '0 GROVE (Cv)

                        ' Curve-driven valves (GroveFlexflowUsed while TransEventFlag is 2) skip
                        ' the parameter evaluation, because their flow is solved iteratively
                        ' further down.
                        If Not (.GroveFlexflowUsed And JctObj(jct).TransEventFlag = 2) Then
                            ' With PctDependentValues 2 the control acts on a fractional opening.
                            ' For example, if the steady Cv maps to 40%, 0.4 is passed in; a
                            ' result of 0.25 becomes 25%, and Cv is read from the OpenPctInfo
                            ' table at 25%, with negative values clipped to 0.
                            If JctObj(jct).JValve.PctDependentValues = 2 Then
                                OpenPct = GetControlParameterValue(jct, CurrentTime, .GetOpenPctFromCV(.SteadyCv, False) / 100, -1, -1, False, False, False, 1, 0) * 100
                                Cv = JctObj(jct).JValve.OpenPctInfo.GetInterpolatedValue(OpenPct, 1, True, False, 0)
                                If Cv < 0 Then Cv = 0
                            Else
                                ' Otherwise the control acts on Cv itself, and the opening percent
                                ' is derived back from that Cv so it can be stored as LastOpenPct.
                                Cv = GetControlParameterValue(jct, CurrentTime, .SteadyCv, -1, -1, False, False, False, 1, 0)
                                OpenPct = .GetOpenPctFromCV(Cv, False)
                            End If

                        Else
                            ' A previous Cv below 1e-10 marks the valve as statically closed, and
                            ' the loop below then forces zero flow.
                            If .LastCv < 0.0000000001 Then
                                ' set flag for static valve
                                Cv = 0.0
                                ValveStatic = True
                            Else
                                ' An open curve-driven valve starts from SteadyCv; the crack
                                ' pressure gates whether any flow is solved.
                                Cv = .SteadyCv
                                CrackPressure = .CrackPressureDPSolver
                                ValveStatic = False
                            End If
                        End If

                    Case ValveLossTypeEnum.ValveKv 'UNIT
                        ' This follows the same two paths as the Cv case but in Kv, and the result
                        ' is converted to Cv on the shared line after the If block.
                        If JctObj(jct).JValve.PctDependentValues = 2 Then
                            OpenPct = GetControlParameterValue(jct, CurrentTime, .GetOpenPctFromCV(.SteadyKv, False) / 100, -1, -1, False, False, False, 1, 0) * 100
                            Kv = JctObj(jct).JValve.OpenPctInfo.GetInterpolatedValue(OpenPct, 1, True, False, 0)
                            If Kv < 0 Then Kv = 0
                        Else
                            Kv = GetControlParameterValue(jct, CurrentTime, .SteadyKv, -1, -1, False, False, False, 1, 0)
                            OpenPct = .GetOpenPctFromCV(Kv, False)
                        End If
                        Cv = CvFromParameter(Kv, .LossType, jct)

                    Case 1
                        ' A K value from the control equation is converted to Cv through
                        ' CvFromParameter for this loss type.
                        K = GetControlParameterValue(jct, CurrentTime, .SteadyK, -1, -1, False, True, True, 1, 0)
                        Cv = CvFromParameter(K, .LossType, jct)
                        OpenPct = .GetOpenPctFromCV(Cv, False)

                    Case 3
                        GetConnectingPipeSectionNums(jct, PipeIndex, SectionNumber, PipeIndexDownstream, SectionNumberDownstream)

                        ' K comes from FindKFactor using the flow at the downstream end of the
                        ' upstream pipe from the previous step.
                        K = FindKFactor(jct, .LossType, .FlowType, CSng(PipeObj(PipeIndex).FlowDnSecOld(SectionNumber)), PipeIndex, JctObj(jct).PipeAreaForLossSqFt, False)

                        ' Only the TV_Simple and TV_Brunone friction models scale K by the
                        ' non-Newtonian correction.
                        If ComponentData.TransientControl.TransientFrictionModel = transientFrictionModelEnum.TV_Simple Or ComponentData.TransientControl.TransientFrictionModel = transientFrictionModelEnum.TV_Brunone Then
                            Dim KPipeIndex As Integer
                            ' A positive signed index on the second pipe selects that pipe's
                            ' first-section flow; otherwise the last-section flow of the first
                            ' pipe is used as the velocity input.
                            If (JctObj(jct).PipeIndexSigned(2) > 0) Then
                                'Use the flow in the pipe on the upstream side of the junction
                                KPipeIndex = JctObj(jct).PipeIndex(2)
                                v1 = PipeObj(KPipeIndex).FlowUpSecNew(0)
                            Else
                                KPipeIndex = JctObj(jct).PipeIndex(1)
                                v1 = PipeObj(KPipeIndex).FlowDnSecNew(PipeObj(KPipeIndex).NSections)
                            End If

                            K *= GetKCorrectForNonnewtonian(jct, KPipeIndex, 1, -1, v1, False)
                        End If


                        ' K is turned into Cv on the reduced solver area of the upstream pipe, and
                        ' the reported opening comes from special output flag 3.
                        Cv = Cv_From_K_Fathom(PipeIndex, K, diaChangeEnum.diaSolverReduced)
                        OpenPct = GetSpecialOutputFlags(3, False)

                    Case 2
                        'assume fully open

                End Select

                ' A positive Cv is divided by the square root of DesignFactor; for example, a
                ' DesignFactor of 4 halves Cv. A Cv of zero is left untouched.
                If Cv > 0.0 Then
                    Cv /= JctObj(jct).DesignFactor ^ 0.5
                End If

            End With

            ' Settings for the curve iteration: a relative tolerance of 1e-5, at most 1000 passes,
            ' and an initial pressure step of 0.01 for sampling the curve.
            Dim RelativeChange As Single = 1.0
            Dim RelTolerance As Single = 0.00001
            Dim QuasiCount As Int64 = 0
            Dim QuasiMaxLoops As Int64 = 1000
            Dim Increment As Single = 0.01
            Dim DpPrevious As Double
            Dim DpCurveMax As Single
            Dim DpValve As Double
            Dim DpValveNext As Double
            Dim Qold As Double
            Dim DpFlnCheck As Double

            'SteadyCV of Zero means the valve is statically closed and requires no calculation (flow and press are zero)
            If Cv <> 0.0 And EmptyPipeConnectedToJct(jct, False, True) Then
                ' When an empty pipe is connected and the valve is not closed, the empty-pipe
                ' routine replaces the whole liquid calculation.
                JctCalcEmptyPipe(jct, False, 0)
            Else       '[EPC]
                'Get values that need to be calculated for both modeling assumptions and for liquid
                GetConnectingPipeSectionNums(jct, PipeIndex, SectionNumber, PipeIndexDownstream, SectionNumberDownstream)
                GetCharacteristicConstants(PipeIndex, SectionNumber, PipeIndexDownstream, SectionNumberDownstream, cp1, CM2, BP1, BM2)

                ' Liquid Calcs
                ' =================================================================
                'Check to see if connected to gas pocket
                Dim PartialPipeConnected As Boolean
                ' CM2 and BM2 are reused from here on: CM2 carries the back pressure and
                ' BM2 is zeroed, so ValveFlowCalc and the loop below see cp1 - CM2 as the
                ' pressure drop with no downstream resistance term.
                If JctObj(jct).JValve.ExitType <> ExitTypeEnum.SpecifyExitTypeNormal Then 'valve with an exit other than normal (back pressure exit)
                    BM2 = 0
                    With JctObj(jct).JValve
                        ' With variable gravity and a pressure exit, the back pressure is shifted
                        ' by the elevation head and by the ambient pressure at the exit elevation;
                        ' otherwise the solver back pressure is used as is.
                        If ComponentData.SystemData.VariableGExists And .BackPressureType = ExitPressureTypeEnum.PressureExit Then
                            ValveBackPressure = (.BackPressureSolver - JctObj(jct).JctElevation(2)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(2), 0)
                        Else
                            ValveBackPressure = .BackPressureSolver
                        End If
                    End With
                    CM2 = ValveBackPressure
                    ' Only valves with a non-normal exit are checked for a partially full
                    ' connected pipe; normal exits never start in the gas-pocket state.
                    PartialPipeConnected = PartiallyFullPipeConnectedToJct(jct, True, False)
                Else
                    PartialPipeConnected = False
                End If

                If Not PartialPipeConnected Then

                    If Not (JctObj(jct).JValve.GroveFlexflowUsed And JctObj(jct).TransEventFlag = 2) Then
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcDGCM(jct, Cv, FlowRate, ValveBackPressure, DP_JctHydro(jct), False)
                        Else
                            FlowRate = ValveFlowCalc(cp1, CM2, BP1, BM2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                            '*** Call UpdateInletValveData with known flowrate
                            UpdateData_KnownFlow(jct, FlowRate, False, 0, 0, False, False)
                        End If
                    Else
                        'Test exit pressure against valve opening
                        If cp1 - CM2 < CrackPressure Or ValveStatic Then
                            ' Below the crack pressure, or when the valve is static, flow and Cv
                            ' are forced to zero and written directly.
                            FlowRate = 0
                            Cv = 0.0
                            UpdateData_KnownFlow(jct, FlowRate, False, 0, 0, False, False)
                        Else
                            ' Cv to be solved
                            '===============================
                            Dim DpCurveMin As Single
                            With JctObj(jct).TransientData1
                                ' The curve's first and last valid x values bound the pressure
                                ' drops at which it is sampled.
                                DpCurveMin = .FirstValidSolverXValue(1)
                                DpCurveMax = .LastValidSolverXValue(1)
                            End With
                            ' Starting at -1 makes the first relative change large, so the loop
                            ' always runs at least twice before it can converge.
                            DpFlnCheck = -1

                            ' The loop exits once the relative change in pressure drop falls below
                            ' 1e-5, or after more than 1000 passes.
                            While Not (RelativeChange < RelTolerance Or QuasiCount > QuasiMaxLoops)
                                QuasiCount = QuasiCount + 1
                                Qold = FlowRate
                                ' DpValve here holds the pressure drop across the valve for the
                                ' current flow guess. Values below the first valid x of the curve
                                ' are raised to it.
                                DpValve = cp1 - BP1 * FlowRate - CM2 - BM2 * FlowRate

                                'Keep the value inside the valid range of the data
                                If DpValve < DpCurveMin Then DpValve = DpCurveMin
                                ' If the step vanishes when added to DpValve, it is re-sized to 0.1%
                                ' of DpValve. The new Increment is kept for the rest of the loop.
                                DpValveNext = DpValve + Increment
                                If DpValve = DpValveNext Then
                                    Increment = CSng(DpValve * 0.001)
                                    DpValveNext = DpValve + Increment
                                End If

                                'upper limit bound test
                                If DpValve < DpCurveMax And DpValveNext > DpCurveMax Then DpValveNext = DpValve - Increment

                                'interpolate between the two values around the point of interest
                                Dim slope As Single
                                Dim intercpt As Single
                                Dim Dp1 As Single
                                Dim Dp2 As Single
                                ' The curve is sampled at two nearby drops, and a line through the
                                ' two samples gives a local slope and intercept.
                                Dp1 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CSng(DpValve), 1, False, 0, False, False, False)
                                Dp2 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CSng(DpValveNext), 1, False, 0, False, False, False)

                                CommonNumbers.GetStraightLineEqn(CSng(DpValve), Dp1, CSng(DpValveNext), Dp2, slope, intercpt)

                                ' Slope and intercept are scaled by the same factor that the Cv
                                ' back-calculation further down divides out, so the line gives
                                ' flow over the square root of the drop as a function of the drop.
                                intercpt = intercpt * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657
                                slope = slope * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657

                                DpPrevious = DpFlnCheck
                                ' This is the drop implied by the current flow guess, without the
                                ' clamp applied to DpValve; convergence is judged on it.
                                DpFlnCheck = cp1 - CM2 - BP1 * FlowRate - BM2 * FlowRate
                                ' With a flat curve the drop follows from (Q / intercept)^2;
                                ' otherwise the line is inverted for the drop, and a non-positive
                                ' drop gives zero flow.
                                If slope = 0.0# Then
                                    FlowRate = (cp1 - CM2 - (FlowRate / intercpt) ^ 2) / (BP1 + BM2)
                                Else
                                    If DpFlnCheck > 0.0# Then
                                        FlowRate = (cp1 - CM2 - ((FlowRate / DpFlnCheck ^ 0.5) - intercpt) / slope) / (BP1 + BM2)
                                    Else

                                        FlowRate = 0.0#
                                    End If
                                End If

                                ' The new flow is under-relaxed. For example, with Qold 10, a raw
                                ' result of 14 and relax 0.5, the flow becomes 12.
                                FlowRate = Qold + relax * (FlowRate - Qold)
                                'determine if converged
                                If Not DpFlnCheck = 0.0# Then
                                    ' The change is relative to the current drop; when the drop is
                                    ' exactly zero an absolute change is used instead.
                                    RelativeChange = CSng(Math.Abs((DpFlnCheck - DpPrevious) / DpFlnCheck))

                                Else
                                    RelativeChange = CSng(Math.Abs(DpFlnCheck - DpPrevious))

                                End If

                            End While

                            ' The iteration fails only if the loop ran out and the change is still
                            ' above 10 times the tolerance. The error is set and the routine
                            ' returns before LastCv is stored.
                            If QuasiCount > QuasiMaxLoops And RelativeChange > RelTolerance * 10 Then
                                Debug.Assert(False)
                                TransientSolverError = SolverErrorEnum.VALVE_ITERATION_ERROR
                                Exit Sub
                            End If

                            UpdateData_KnownFlow(jct, FlowRate, False, 0, 0, False, False)


                            ' If the junction has dropped below vapor pressure, the stagnation
                            ' pressures on both sides are reset from vp(1) so that DP_JctHydro
                            ' stays consistent.
                            If PressureLowerThanVaporPresAtJct(jct, 0) Then
                                'Set PStagSec, used by DP_JctHydro, to value consistent with the cavitation model
                                With PipeObj(PipeIndex)
                                    .PStagSecNew(SectionNumber) = GetStagnationPressure(.vp(1), PipeIndex, SectionNumber)
                                End With
                                If PipeIndexDownstream <> 0 Then
                                    With PipeObj(PipeIndexDownstream)
                                        .PStagSecNew(SectionNumberDownstream) = GetStagnationPressure(.vp(1), PipeIndexDownstream, SectionNumberDownstream)
                                    End With
                                End If
                            End If

                            'if inflow to the junction then compute Cv from the pressure difference
                            If FlowRate > 0.0 Then
                                ' The drop used to back-calculate Cv is taken to the downstream
                                ' pipe section, or to the back pressure when there is no
                                ' downstream pipe.
                                If PipeIndexDownstream <> 0 Then
                                    DpValve = PipeObj(PipeIndex).PStagSecNew(SectionNumber) - PipeObj(PipeIndexDownstream).PStagSecNew(SectionNumberDownstream)
                                Else
                                    DpValve = PipeObj(PipeIndex).PStagSecNew(SectionNumber) - ValveBackPressure
                                End If
                                ' Cv is inverted from flow and drop. A flow of zero or less gives
                                ' Cv 0, which is stored as LastCv and so marks the valve static on
                                ' the next step.
                                Cv = CSng(FlowRate * 7.897784499465657 / (0.0022280100000000003 * JctObj(jct).rho ^ 1.5 * DpValve ^ 0.5))
                            Else
                                Cv = 0.0
                            End If

                        End If      '[ValveStatic]
                    End If
                Else        '[GasPocket]

                    ' With a partially full pipe, the junction is held at the back pressure
                    ' instead of a computed flow.
                    UpdateData_KnownPressure(jct, ValveBackPressure, True, 0, False, False, False, 0, 0, 0, 0, Nothing)

                End If      '[Exceed pressure or partial pipe?]

                If PipesSupportPartiallyFull Then
                    'Additional check for junction with a pipe having a gas pocket that drains from the high end of the pipe
                    If Not PartialPipeConnected And PipeObj(PipeIndex).PartialPipeStatus >= 1 Then
                        If GetFlowIntoJct(jct, PipeIndex) < 0 And jct = PipeObj(PipeIndex).JctIndexHighElevation Then
                            PartialPipeConnected = True
                            UpdateData_KnownPressure(jct, ValveBackPressure, True, 0, False, False, False, 0, 0, 0, 0, Nothing)
                        End If
                    End If
                End If
                If PartialPipeConnected Then
                    JctObj(jct).GasPocketExists = True
                Else
                    JctObj(jct).GasPocketExists = False
                End If

                ' DVCM vapor calculations run on every liquid path, using the final Cv and
                ' whatever CM2 and BM2 hold at this point.
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    ValveVaporCalculations(jct, Cv, PipeIndex, PipeIndexDownstream, cp1, CM2, BP1, BM2)
                End If
            End If   '[EPC]

            JctObj(jct).JValve.LastCv = Cv
            ' Kv is assigned only on the Kv loss path, so other loss types store 0 here.
            JctObj(jct).JValve.LastKv = Kv
            JctObj(jct).JValve.LastOpenPct = OpenPct

        End If  '[Prop and Control]

        ' The restricted-area vapor check runs only when vapor data exists and the junction has a
        ' restricted area; it emits a message and does not alter the solution.
        If VaporDataExists(JctObj(jct).FluidIndex) Then
            If GetJctRestrictedArea(jct) > 0.0 Then  'special set of vapor checks will be required

                Dim Velocity As Single
                Dim StaticPress As Single
                Dim FluidStagPress As Single
                Dim StaticRho As Single
                Dim RVpJct As Single
                ' For non-negative flow the upstream pipe supplies the velocity, pressure, density
                ' and vapor pressure; otherwise the downstream pipe does, or the upstream pipe
                ' with the back pressure when there is no downstream pipe.
                If PipeObj(PipeIndex).FlowDnSecNew(SectionNumber) >= 0.0 Then      'Flow out of pipe
                    Velocity = CSng(Math.Abs(PipeObj(PipeIndex).FlowDnSecNew(SectionNumber) / PipeObj(PipeIndex).rho / PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced)))
                    StaticPress = CSng(PipeObj(PipeIndex).PStagSecNew(SectionNumber))
                    StaticRho = PipeObj(PipeIndex).rho
                    RVpJct = PipeObj(PipeIndex).vp(1)
                Else
                    If PipeIndexDownstream <> 0 Then     'if flow into pipe
                        Velocity = CSng(Math.Abs(PipeObj(PipeIndexDownstream).FlowUpSecNew(SectionNumberDownstream) / PipeObj(PipeIndexDownstream).rho / PipeObj(PipeIndexDownstream).Area(diaChangeEnum.diaSolverReduced)))
                        StaticPress = CSng(PipeObj(PipeIndexDownstream).PStagSecNew(SectionNumberDownstream))
                        StaticRho = PipeObj(PipeIndexDownstream).rho
                        RVpJct = PipeObj(PipeIndexDownstream).vp(1)
                    Else
                        Velocity = CSng(Math.Abs(PipeObj(PipeIndex).FlowDnSecNew(SectionNumber) / PipeObj(PipeIndex).rho / PipeObj(PipeIndex).Area(diaChangeEnum.diaSolverReduced)))
                        StaticPress = JctObj(jct).JValve.BackPressureSolver
                        StaticRho = PipeObj(PipeIndex).rho
                        RVpJct = PipeObj(PipeIndex).vp(1)
                    End If
                End If
                ' The pressure at the restricted area is derived from the chosen static pressure,
                ' using the upstream pipe's flow magnitude in every case.
                FluidStagPress = SolveMod.StaticPress(StaticPress, Math.Abs(PipeObj(PipeIndex).FlowDnSecNew(SectionNumber)), CSng(GetJctRestrictedArea(jct)), StaticRho)
                If FluidStagPress < RVpJct Then
                    Dim msgs As New List(Of String)
                    msgs.Add(JctObj(jct).NumberAndName(True, 1, False))
                    MessageManager.addMessage(MessageMgr.messageTypeEnum.TransRestrAreaBelowVaporPressure, msgs, JctObj(jct).Number, False)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the spray outlet's effective CdA and exit pressure, solves discharge flow and junction
    ''' pressure, and stores both for the next step.
    ''' </summary>
    Private Sub SprayCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim SumC As Double
        Dim SumB As Double
        Dim JctPressure As Double
        Dim CdaFire2 As Single
        Dim Pdown As Single
        Dim FlowRate As Double
        Dim FlowRateLast As Double
        Dim PressureChng As Single
        Dim AvgVelChng As Double

        Dim Va(4) As Single
        Dim ContinueSearch As Boolean
        Dim Unstable As Boolean
        Dim Quadratic As Common_Mod.rootEnum
        Dim Cda As Single
        Dim msg As String

        Dim JctLastPressure As Single
        Dim CvEquivalent As Single
        Dim PipeIndex As Integer
        Dim SecNum As Long
        Dim PipeIndexDownstream As Integer
        Dim SecNumDownstream As Long
        With JctObj(jct).JSpray
            Select Case .LossType
                Case 0 'Steady State
                    'correct the coefficient for actual size
                    Cda = CSng(GetControlParameterValue(jct, CurrentTime, .SteadyCdA, -1, -1, False, False, False, 1, 0) / JctObj(jct).DesignFactor ^ 0.5)
                    If .SpargerHoles > 0 Then Cda *= .SpargerHoles
                Case 1 ' 1 Sprinkler
                    ' A sprinkler without transient data keeps its steady CdA; with transient data
                    ' a K-factor from the control equation is converted to CdA using KFireFactor.
                    If .TransientExists = False Then
                        Cda = CSng(.SteadyCdA / JctObj(jct).DesignFactor ^ 0.5)
                        If .SpargerHoles > 0 Then Cda *= .SpargerHoles
                    Else
                        Dim KFire As Single = GetControlParameterValue(jct, CurrentTime, .SteadyKFire, -1, -1, False, False, False, 1, 0)
                        Cda = CSng(KFire * CommonNumbers.Sqrt(0.006731509123029702) * .KFireFactor / JctObj(jct).DesignFactor ^ 0.5)
                        If .SpargerHoles > 0 Then Cda *= .SpargerHoles
                    End If
            End Select

            ' Same exit-pressure rule as the valve: under variable gravity a pressure exit is
            ' shifted by elevation head and ambient pressure.
            If ComponentData.SystemData.VariableGExists And .ExitPressureType = ExitPressureTypeEnum.PressureExit Then
                Pdown = (.ExitPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
            Else
                Pdown = .ExitPressureSolver
            End If
            ' The previous step's exit flow is kept as the starting value for the discharge and
            ' vapor routines.
            FlowRateLast = .ExitFlowrate
            .LastCdA = Cda
        End With

        '[EPC]
        Dim PartialPipeConnected As Boolean = PartiallyFullPipeConnectedToJct(jct, True, False)
        JctLastPressure = CSng(JctObj(jct).TransientJctPressure)
        ' SumB and SumC are used only by the vapor branch below.
        SumJct(jct, SumB, SumC)

        ' A partially full connected pipe pins the junction at the exit pressure with no flow.
        If PartialPipeConnected Then
            JctPressure = Pdown
            FlowRate = 0.0#
        Else
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

                CvEquivalent = CSng(Cda / 0.00018279880617578758)

                ' A zero equivalent Cv on a two-pipe junction would divide by zero, so the
                ' lossless DGCM routine runs instead, and the pressure is read from the upstream
                ' pipe section.
                If CvEquivalent = 0.0 AndAlso JctObj(jct).NumberOfPipes = 2 Then    ' bypass since equation has a divide by 0
                    'lossless calcs
                    JctCalcLosslessDGCM(jct, False, 1)
                    GetConnectingPipeSectionNums(jct, PipeIndex, SecNum, PipeIndexDownstream, SecNumDownstream)
                    JctPressure = PipeObj(PipeIndex).PStagSecNew(SecNum)
                    FlowRate = 0.0
                Else
                    DischargeCalcDGCM(jct, Pdown, FlowRateLast, FlowRate, CvEquivalent, JctPressure)
                End If

            Else
                DischargeCalc(jct, Cda, FlowRateLast, Pdown, FlowRate, JctPressure)
            End If

        End If

        'partial pipe with gas pocket check
        If Not PartialPipeConnected And JctObj(jct).PartialConnectedPipeStatus >= 1 Then
            If FlowRate < 0.0 Then
                PartialPipeConnected = True
                JctPressure = Pdown
                FlowRate = 0
            End If
        End If

        If PartialPipeConnected Then
            JctObj(jct).GasPocketExists = True
        Else
            JctObj(jct).GasPocketExists = False
        End If

        ' The known-pressure update runs unless cavitation is modeled and the pressure is at or
        ' below vapor pressure without a gas pocket; that case goes to the vapor branch, with
        ' flows negated.
        If Not ModelCavitation Or JctPressure > JctObj(jct).VaporPressure Or PartialPipeConnected Then
            If Not PartialPipeConnected Then
                UpdateData_KnownPressure(jct, JctPressure, False, 0, False, False, True, 0, 0, 0, 0, Nothing)
            Else
                UpdateData_KnownPressure(jct, JctPressure, True, 0, False, False, False, 0, 0, 0, 0, Nothing)
            End If
        Else
            BranchVaporCalculations(jct, -FlowRate, -FlowRateLast, SumC, SumB, 0)
        End If
        '[EPC]

        JctObj(jct).JSpray.ExitFlowrate = FlowRate
        ' Exit flow and junction pressure are stored for the next step's FlowRateLast and
        ' TransientJctPressure.
        JctObj(jct).TransientJctPressure = JctPressure

    End Sub

    ''' <summary>
    ''' Chooses the pump calculation from the transient model and event flag. Event flag values
    ''' other than 0, 1 and 2 keep the previous PumpOperation.
    ''' </summary>
    Private Sub PumpCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        With JctObj(jct).JPump

            ' Special condition 1 bypasses the model dispatch completely; the warning checks still
            ' run.
            If .TransientSpecialCondition = 1 Then
                PumpCalcTransSpecialConditions(jct, CurrentTime)
            Else

                Select Case .TransientModel
                    Case 0, 1
                        PumpCalcNoInertia(jct, CurrentTime)
                    ' Model 2 uses the no-inertia routine at the start time or under any special
                    ' condition; otherwise flag 1 means trip and flag 2 means startup.
                    Case 2
                        If CurrentTime = TransientStartTimeSeconds Or .TransientSpecialCondition <> pumpSpecialConditions.pumpNoSpecialCondition Then
                            PumpCalcNoInertia(jct, CurrentTime)
                        Else
                            Select Case JctObj(jct).TransEventFlag
                                Case 0
                                    .PumpOperation = PumpOperationEnum.PumpOperationNormal
                                Case 1
                                    .PumpOperation = PumpOperationEnum.PumpOperationTripped
                                Case 2
                                    .PumpOperation = PumpOperationEnum.PumpOperationStartup
                            End Select
                            Select Case .PumpOperation
                                Case PumpOperationEnum.PumpOperationNormal
                                    PumpCalcNoInertia(jct, CurrentTime)
                                Case PumpOperationEnum.PumpOperationTripped
                                    ' A tripped pump stops being the controlling element before
                                    ' the inertia curve calculation.
                                    .IsPumpControlling = False
                                    PumpCalcStandardCurveWithInertia(jct, CurrentTime)
                                Case PumpOperationEnum.PumpOperationStartup
                                    PumpCalcStandardCurveWithInertia(jct, CurrentTime)
                            End Select
                        End If

                    ' Model 5 follows model 2, except that flags 1 and 2 are swapped: 1 means
                    ' startup and 2 means trip.
                    Case 5
                        If CurrentTime = TransientStartTimeSeconds Or .TransientSpecialCondition <> pumpSpecialConditions.pumpNoSpecialCondition Then
                            PumpCalcNoInertia(jct, CurrentTime)
                        Else
                            Select Case JctObj(jct).TransEventFlag
                                Case 0
                                    .PumpOperation = PumpOperationEnum.PumpOperationNormal
                                Case 1
                                    .PumpOperation = PumpOperationEnum.PumpOperationStartup
                                Case 2
                                    .PumpOperation = PumpOperationEnum.PumpOperationTripped
                            End Select
                            Select Case .PumpOperation
                                Case PumpOperationEnum.PumpOperationNormal
                                    PumpCalcNoInertia(jct, CurrentTime)
                                Case PumpOperationEnum.PumpOperationTripped
                                    .IsPumpControlling = False
                                    PumpCalcStandardCurveWithInertia(jct, CurrentTime)
                                Case PumpOperationEnum.PumpOperationStartup
                                    PumpCalcStandardCurveWithInertia(jct, CurrentTime)
                            End Select
                        End If

                    ' Models 3 and 7 always use the inertia routine, with the same flag mapping as
                    ' model 2.
                    Case 3, 7
                        Select Case JctObj(jct).TransEventFlag
                            Case 0
                                .PumpOperation = PumpOperationEnum.PumpOperationNormal
                            Case 1
                                .PumpOperation = PumpOperationEnum.PumpOperationTripped
                            Case 2
                                .PumpOperation = PumpOperationEnum.PumpOperationStartup
                        End Select

                        PumpCalcInertia(jct, CurrentTime)

                    ' Models 4 and 6 use the inertia routine with the swapped mapping of model 5.
                    Case 4, 6
                        Select Case JctObj(jct).TransEventFlag
                            Case 0
                                .PumpOperation = PumpOperationEnum.PumpOperationNormal
                            Case 1
                                .PumpOperation = PumpOperationEnum.PumpOperationStartup
                            Case 2
                                .PumpOperation = PumpOperationEnum.PumpOperationTripped
                        End Select

                        PumpCalcInertia(jct, CurrentTime)
                End Select
            End If

            'after each time step check for min or max angular velocity
            PumpTransientWarningChecks(jct, CurrentTime)
        End With

    End Sub

End Module
