' Solves one transient time step for a control valve junction. The control setting imposes an
' upstream pressure, a downstream pressure or a flow, and the adjacent pipe ends' characteristic
' helpers supply the other unknowns. From that state the routine back-calculates the Cv the valve
' would need, and CheckCvBounds clamps it to what the valve can reach. If the Cv had to be
' clamped, flow is re-solved from the clamped Cv before results are written to the pipe ends. When
' UpdateLastStepVals is set, a state machine (controlling, failed open, failed closed) is advanced
' and stored in TransientState along with LastCv and LastFlow. The next step reads these values
' for its rate limits, its static pressure term and its clamping rules.
Option Compare Text

Imports System.Numerics
Imports System.Math
Imports CodeBase.SolveMod
Imports CodeBase.ComponentData
Imports CodeBase.GlobalDeclarations

Partial Module SolverTransient_Mod

#Region " Control Valve "
    ''' <summary>
    ''' Advances control valve junction jct at CurrentTime. Results reach the pipe ends through
    ''' UpdateData_KnownFlow or the DGCM valve routines, and the junction's control fields are
    ''' updated at the end.
    ''' </summary>
    Private Sub ControlValveCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        Dim CP1 As Double, CM2 As Double, BP1 As Double, BM2 As Double, PressureOutJct As Double
        Dim TargetPressure As Double, CVState As GlobalDeclarations.cvStateEnum
        Dim ControlledCv As Single, MaxCv As Double, MinCv As Double
        Dim FlowControlValue As Double
        Dim UpstrmPipe As Integer, DnStrmPipe As Integer
        Dim UpstrmSection As Long, DnStrmSection As Long
        Dim Q_flow As Double, PressureInJct As Double, CvOutOfBounds As Boolean
        ' These section numbers feed GetCharacteristicConstants, whose CP1, CM2, BP1 and BM2 are
        ' used again by CheckCvBounds and ValveFlowCalc further down.
        GetConnectingPipeSectionNums(jct, UpstrmPipe, UpstrmSection, DnStrmPipe, DnStrmSection)
        GetCharacteristicConstants(UpstrmPipe, UpstrmSection, DnStrmPipe, DnStrmSection, CP1, CM2, BP1, BM2)
        With GlobalDeclarations.JctObj(jct).JControlValve
            Select Case .ValveType
                Case GlobalDeclarations.valveLocationTypeEnum.valveLocationUpstream
                    If ComponentData.SystemData.VariableGExists And .ControlType = GlobalDeclarations.valveControlTypeEnum.valveControlPressure Then
                        ' With variable gravity and pressure control, the inlet elevation is
                        ' subtracted from the setpoint and the result is scaled by density, G and
                        ' a fixed factor. Ambient pressure at that elevation is then added to form
                        ' the target.
                        TargetPressure = (.PressureControlSolver - GlobalDeclarations.JctObj(jct).JctElevation(GlobalDeclarations.jctInletEnum.JunctionInlet_US)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(GlobalDeclarations.jctInletEnum.JunctionInlet_US), 0)
                    Else
                        ' Otherwise the target comes from the control schedule at CurrentTime plus
                        ' StaticMultiplier times last step's flow squared. For example, LastFlow =
                        ' 10 and StaticMultiplier = 0.02 raise the target by 2.
                        TargetPressure = GetControlParameterValue(jct, CurrentTime, .PressureControlSolver, -1, .ControlType, False, False, False, 1, 0.0F) + .StaticMultiplier * (.LastFlow) ^ 2.0#
                    End If
                Case GlobalDeclarations.valveLocationTypeEnum.valveLocationDnstream
                    If ComponentData.SystemData.VariableGExists And .ControlType = GlobalDeclarations.valveControlTypeEnum.valveControlPressure Then
                        ' Same as the upstream case, but the downstream-side elevation is used
                        ' because the controlled pressure is at the valve outlet.
                        TargetPressure = (.PressureControlSolver - GlobalDeclarations.JctObj(jct).JctElevation(GlobalDeclarations.jctInletEnum.JunctionInlet_DS)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(GlobalDeclarations.jctInletEnum.JunctionInlet_DS), 0)
                    Else
                        TargetPressure = GetControlParameterValue(jct, CurrentTime, .PressureControlSolver, -1, .ControlType, False, False, False, 1, 0.0F) + .StaticMultiplier * (.LastFlow) ^ 2.0#
                    End If
                Case GlobalDeclarations.valveLocationTypeEnum.valveLocationFlow
                    FlowControlValue = GetControlParameterValue(jct, CurrentTime, .FlowControlSolver, .ControlType, -1, False, False, False, 1, 0.0F)
                    ' A zero flow setpoint marks the valve as commanded closed. CheckCvBounds
                    ' reads FCV_ControlledClosed so that a zero Cv then is not treated as lost
                    ' control.
                    If FlowControlValue = 0 Then
                        .FCV_ControlledClosed = True
                    Else
                        .FCV_ControlledClosed = False
                    End If
            End Select
            ' TransientState holds last step's state as a number and is read back here as the
            ' state enum.
            CVState = CType(.TransientState, GlobalDeclarations.cvStateEnum)
            Select Case CVState
                Case cvStateEnum.cvStateCvTrasnsientAfterControl
                    ' Once control has ended, the valve is solved as a plain valve by ValveCalc.
                    ' None of the control logic below runs, so LastCv and TransientState stay as
                    ' they were.
                    ValveCalc(jct, CurrentTime, True)
                Case Else
                    If .ApplyOpeningRate Then
                        ' The opening rate lets Cv rise by at most the rate, looked up at the
                        ' current percent open, times DeltaTime, capped at FullyOpenCV. For
                        ' example, FullyOpenCV 100, LastCv 40, rate 50 and DeltaTime 0.1 give
                        ' MaxCv = Min(100, 45) = 45.
                        MaxCv = Min(.FullyOpenCV, .LastCv + .GetMaxControlValveRate(jct, 1, .LastCv / .FullyOpenCV * 100.0#) * DeltaTime)
                    Else
                        MaxCv = .FullyOpenCV
                    End If
                    If .ApplyClosingRate Then
                        MinCv = .LastCv - .GetMaxControlValveRate(jct, 0, .LastCv / .FullyOpenCV * 100.0#) * DeltaTime
                        ' The floor stops a fast closing rate from producing a negative lower
                        ' bound.
                        MinCv = Max(MinCv, 0)
                    Else
                        MinCv = 0
                    End If
                    Select Case .ValveType
                        Case GlobalDeclarations.valveLocationTypeEnum.valveLocationFlow
                            ' With flow control, the flow is imposed and each end pressure follows
                            ' from its own pipe characteristic.
                            Q_flow = FlowControlValue
                            PressureInJct = PP(Q_flow, UpstrmPipe, UpstrmSection)
                            PressureOutJct = PM(Q_flow, DnStrmPipe, DnStrmSection)
                            ' Under DGCM the imposed value goes straight into the gas-cavity
                            ' model. The DGCM branch below reads the resulting pipe values back
                            ' instead of using these locals.
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then ValveCalcKnownFLowDGCM(jct, Q_flow, 0, 0, 0, 0, 0, False, 0)
                        Case GlobalDeclarations.valveLocationTypeEnum.valveLocationUpstream
                            ' With upstream pressure control, the inlet pressure is imposed. MP
                            ' gives the flow the upstream characteristic allows at that pressure,
                            ' and PM gives the outlet pressure for that flow.
                            PressureInJct = TargetPressure
                            Q_flow = MP(PressureInJct, UpstrmPipe, UpstrmSection, False, 0)
                            PressureOutJct = PM(Q_flow, DnStrmPipe, DnStrmSection)
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then ValveCalcKnownPressureDGCM(jct, PressureInJct, 0, 0, Q_flow, 0, 0, GlobalDeclarations.StagStaticTypeEnum.StagnationType)
                        Case GlobalDeclarations.valveLocationTypeEnum.valveLocationDnstream
                            ' With downstream pressure control, the outlet pressure is imposed. MM
                            ' gives the flow from the downstream characteristic, and PP gives the
                            ' matching inlet pressure.
                            PressureOutJct = TargetPressure
                            Q_flow = MM(PressureOutJct, DnStrmPipe, DnStrmSection, False, 0)
                            PressureInJct = PP(Q_flow, UpstrmPipe, UpstrmSection)
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then ValveCalcKnownPressureDGCM(jct, 0, PressureOutJct, 0, Q_flow, 0, 0, GlobalDeclarations.StagStaticTypeEnum.StagnationType)
                    End Select
                    ' Checking for vapor conditions at the junction
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM And VaporExistsAtJct(jct, 0, False) Then
                        ' The later branches put vapor pressure on one side only while the
                        ' opposite side stays above its own vapor pressure. Otherwise the
                        ' pressures computed above are kept.
                        If GlobalDeclarations.PipeObj(UpstrmPipe).VVSecOld(UpstrmSection, True) > 0 And GlobalDeclarations.PipeObj(DnStrmPipe).VVSecOld(DnStrmSection, True) > 0 Then
                            ' Vapor cavity existed either in the branch pipes from previous time step, put vapor pressure on both sides of the junction
                            ' Temporarily setting vapor pressure on both sides of the junction making sure the Q provided from the curve matches the Q calculated here.
                            PressureInJct = GlobalDeclarations.PipeObj(UpstrmPipe).vp(1)
                            PressureOutJct = PressureInJct
                            Q_flow = 0                                 'for a closed valve, the flow in pipes will become zero when a vapor cavity forms
                        ElseIf GlobalDeclarations.PipeObj(UpstrmPipe).VVSecOld(UpstrmSection, True) > 0 And PressureOutJct > GlobalDeclarations.PipeObj(DnStrmPipe).vp(1) Then
                            ' Vapor cavity existed in the upstream branch from the previous time step, put vapor pressure on the upstream side of the junction
                            PressureInJct = GlobalDeclarations.PipeObj(UpstrmPipe).vp(1)
                        ElseIf GlobalDeclarations.PipeObj(DnStrmPipe).VVSecOld(DnStrmSection, True) > 0 And PressureInJct > GlobalDeclarations.PipeObj(UpstrmPipe).vp(1) Then
                            ' Vapor cavity existed in the dnstream branch from the previous time step, put vapor pressure on the dnstream side of the junction
                            PressureOutJct = GlobalDeclarations.PipeObj(DnStrmPipe).vp(1)
                        End If
                    End If
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                        ' Cv is back-calculated from the orifice relation: its magnitude is |Q|
                        ' divided by a fixed factor times the square root of |dP| times density.
                        ' Doubling Q doubles Cv, and quadrupling dP halves it. The sign follows
                        ' dP, so a reversed pressure difference gives a negative Cv.
                        ControlledCv = PressureInJct - (PressureOutJct + DP_JctHydro(jct))
                        ControlledCv = CommonNumbers.Sign(ControlledCv, True) * CommonNumbers.Sqrt(Q_flow ^ 2 / Abs(ControlledCv) / (GlobalDeclarations.JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))         '7/27/99
                        ' CheckCvBounds may replace ControlledCv with MinCv, MaxCv, 0 or
                        ' FullyOpenCV, and it reports through CvOutOfBounds whether it did.
                        CheckCvBounds(ControlledCv, MaxCv, MinCv, CvOutOfBounds, TargetPressure, CP1, CM2, PressureInJct, PressureOutJct, jct)        '7/18/07
                        If CvOutOfBounds Then                                                                                                        '7/18/07
                            ' A clamped Cv means the imposed pressure or flow can no longer hold.
                            ' Flow is therefore re-solved from both characteristics with the
                            ' clamped Cv, and UpdateData_KnownFlow sets the pressures from that
                            ' flow.
                            Q_flow = ValveFlowCalc(CP1, CM2, BP1, BM2, ControlledCv, GlobalDeclarations.JctObj(jct).rho, DP_JctHydro(jct))
                            UpdateData_KnownFlow(jct, Q_flow, False, 0, 0, False, False)                                         '7-18-07 move the update to theg global variables here
                            ValveVaporCalculations(jct, ControlledCv, UpstrmPipe, DnStrmPipe, CP1, CM2, BP1, BM2)    '7-18-07 after the bounds are checked
                        Else
                            UpdateData_KnownFlow(jct, Q_flow, False, 0, 0, False, False)
                            ' Vapor calculations follow the bounds check, so they always see the
                            ' final, possibly clamped Cv.
                            ValveVaporCalculations(jct, ControlledCv, UpstrmPipe, DnStrmPipe, CP1, CM2, BP1, BM2)    '3-31-08
                        End If
                    ElseIf ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ' Under DGCM, the Cv is derived from the values the cavity model stored at
                        ' the pipe ends. The vapor-pressure adjustments above apply only to DVCM.
                        Q_flow = GlobalDeclarations.PipeObj(UpstrmPipe).FlowDnSecNew(UpstrmSection)
                        PressureInJct = GlobalDeclarations.PipeObj(UpstrmPipe).PStagSecNew(UpstrmSection)
                        PressureOutJct = GlobalDeclarations.PipeObj(DnStrmPipe).PStagSecNew(DnStrmSection)
                        ControlledCv = PressureInJct - (PressureOutJct + DP_JctHydro(jct))
                        ControlledCv = CommonNumbers.Sign(ControlledCv, True) * CommonNumbers.Sqrt(Q_flow ^ 2 / Abs(ControlledCv) / (GlobalDeclarations.JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))         '7/27/99
                        CheckCvBounds(ControlledCv, MaxCv, MinCv, CvOutOfBounds, TargetPressure, CP1, CM2, PressureInJct, PressureOutJct, jct)        '7/18/07
                        If CvOutOfBounds Then                                                                                                        '7/18/07
                            ' Only a clamped Cv triggers a DGCM recompute. Otherwise the result
                            ' stored by the earlier DGCM call stands.
                            ValveCalcDGCM(jct, ControlledCv, Q_flow, 0.0#, DP_JctHydro(jct), False)
                        End If
                    Else
                        ' Without a cavitation model, this follows the DVCM path but skips the
                        ' vapor calculations.
                        ControlledCv = PressureInJct - (PressureOutJct + DP_JctHydro(jct))
                        ControlledCv = CommonNumbers.Sign(ControlledCv, True) * CommonNumbers.Sqrt(Q_flow ^ 2 / Abs(ControlledCv) / (GlobalDeclarations.JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))         '7/27/99
                        CheckCvBounds(ControlledCv, MaxCv, MinCv, CvOutOfBounds, TargetPressure, CP1, CM2, PressureInJct, PressureOutJct, jct)        '7/18/07
                        If CvOutOfBounds Then                                                                                                        '7/18/07
                            Q_flow = ValveFlowCalc(CP1, CM2, BP1, BM2, ControlledCv, GlobalDeclarations.JctObj(jct).rho, DP_JctHydro(jct))
                            UpdateData_KnownFlow(jct, Q_flow, False, 0, 0, False, False)                                         '7-18-07 move the update to the global variables here
                                                                                                     ' v11.7 not setting local Junction variables for Cv or its control
                        Else
                            UpdateData_KnownFlow(jct, Q_flow, False, 0, 0, False, False)
                        End If
                    End If
                    ' Junction variables are updated for new transients routine
                    If UpdateLastStepVals Then
                        Select Case CVState
                            Case GlobalDeclarations.cvStateEnum.cvStateControlling
                                ' In this state, if the Cv was limited then the control was lost.
                                ' Otherwise, the algorithm continues in state 1 & checks that pressures are reasonable
                                If CvOutOfBounds Then
                                    ' A Cv near MaxCv means the clamp went to the upper
                                    ' bound. Any other clamp counts as failed closed.
                                    If CommonNumbers.NearRealNumbers(ControlledCv, MaxCv, 0.99999) Then CVState = GlobalDeclarations.cvStateEnum.cvStateFailedOpen Else CVState = GlobalDeclarations.cvStateEnum.cvStateFailedClosed
                                    ' Losing control switches the state and logs an event message
                                    ' at CurrentTime.
                                    GlobalDeclarations.JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "could not maintain control"), CurrentTime)
                                End If
                            Case GlobalDeclarations.cvStateEnum.cvStateFailedOpen, GlobalDeclarations.cvStateEnum.cvStateFailedClosed
                                ' In this state, if the Cv is still limited then stay in that state,
                                ' otherwise go back to control
                                If Not CvOutOfBounds Then
                                    ' Any step that needs no clamping returns a failed valve to
                                    ' controlling.
                                    CVState = GlobalDeclarations.cvStateEnum.cvStateControlling
                                    GlobalDeclarations.JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                                Else
                                    ' While clamping continues, the failed state switches only
                                    ' when the Cv now sits near the opposite bound. A clamp near
                                    ' neither bound keeps the current failed state.
                                    If CommonNumbers.NearRealNumbers(ControlledCv, MaxCv, 0.99999) And Not CVState = GlobalDeclarations.cvStateEnum.cvStateFailedOpen Then
                                        CVState = GlobalDeclarations.cvStateEnum.cvStateFailedOpen
                                    ElseIf CommonNumbers.NearRealNumbers(ControlledCv, MinCv, 0.99999) And Not CVState = GlobalDeclarations.cvStateEnum.cvStateFailedClosed Then
                                        CVState = GlobalDeclarations.cvStateEnum.cvStateFailedClosed
                                    End If
                                End If
                        End Select
                        .LastCv = ControlledCv
                        ' LastFlow is read from the upstream pipe's end as written by the update
                        ' routines, not from the local Q_flow. It therefore reflects any clamp
                        ' recompute or DGCM result.
                        .LastFlow = GlobalDeclarations.PipeObj(UpstrmPipe).FlowDnSecNew(UpstrmSection)
                        .TransientState = CVState
                    End If
            End Select
        End With    'cv/pv component
    End Sub

    ''' <summary>
    ''' Checks the back-calculated Cv against the control target and the rate-limited Cv range. When
    ''' control cannot hold, ControlledCv is overwritten with a bound chosen by the valve's inlet or
    ''' outlet failure action. Both results return through ByRef arguments.
    ''' </summary>
    Private Sub CheckCvBounds(ByRef ControlledCv As Double, MaxCv As Double, MinCv As Double, ByRef CvOutOfBounds As Boolean, ControlPressure As Double, CP As Double, CM As Double, P_up As Double, P_Down As Double, jct As Integer)
        '7/18/07
        Dim UpstrmPipe As Integer, DnStrmPipe As Integer, UpstrmSection As Long, DnStrmSection As Long
        Dim flow As Object

        UpstrmPipe = GlobalDeclarations.JctObj(jct).PipeIndex(GlobalDeclarations.jctPortEnum.JunctionOutlet) ' Since the junction is either pipe's downstream end
        DnStrmPipe = GlobalDeclarations.JctObj(jct).PipeIndex(GlobalDeclarations.jctPortEnum.JunctionInlet)
        ' The valve sits between the upstream pipe's last section and the downstream pipe's
        ' section 0.
        UpstrmSection = GlobalDeclarations.PipeObj(UpstrmPipe).NSections
        DnStrmSection = 0
        flow = GlobalDeclarations.PipeObj(UpstrmPipe).FlowDnSecNew(UpstrmSection)
        Select Case GlobalDeclarations.JctObj(jct).JControlValve.TransientState
            ' A valve already in a failed state is forced fully closed (Cv 0) or fully open
            ' (FullyOpenCV), ignoring the rate-limited MinCv and MaxCv.
            Case 9 'ValveFailedClosed
                CvOutOfBounds = True
                ControlledCv = 0
            Case 8 'ValveFailedOpen
                CvOutOfBounds = True
                ControlledCv = GlobalDeclarations.JctObj(jct).JControlValve.FullyOpenCV
            Case Else
                With GlobalDeclarations.JctObj(jct).JControlValve
                    If .ValveType = GlobalDeclarations.valveLocationTypeEnum.valveLocationFlow Then
                        ' And binds tighter than Or, so this reads (Cv above a positive MaxCv) or
                        ' (Cv at or below zero without a commanded closure). A MaxCv of zero
                        ' disables the upper test.
                        If ControlledCv > MaxCv And MaxCv > 0 Or ControlledCv <= 0 And Not .FCV_ControlledClosed Then
                            If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionReverse Then
                                ControlledCv = MaxCv
                            Else
                                ControlledCv = MinCv
                            End If
                            CvOutOfBounds = True
                        ElseIf ControlledCv < MinCv And Not MinCv = 0 Then
                            ControlledCv = MinCv
                            CvOutOfBounds = True
                        Else
                            CvOutOfBounds = False
                        End If
                    Else
                        ' The first three tests ask whether the characteristics can reach the
                        ' target at all, regardless of Cv. The CM-based tests apply only when the
                        ' downstream end had no vapor volume last step.
                        If CP < CM And ControlPressure < CM And CP < ControlPressure And GlobalDeclarations.PipeObj(DnStrmPipe).VVSecOld(DnStrmSection, True) <= 0 Then
                            If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                ControlledCv = MinCv
                            Else
                                ControlledCv = MaxCv
                            End If
                            CvOutOfBounds = True
                        ElseIf CP < ControlPressure Then
                            If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                ControlledCv = MinCv
                            Else
                                ControlledCv = MaxCv
                            End If
                            CvOutOfBounds = True
                        ElseIf CM > ControlPressure And GlobalDeclarations.PipeObj(DnStrmPipe).VVSecOld(DnStrmSection, True) <= 0 Then
                            If .FailureActionOutlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                ControlledCv = MinCv
                            Else
                                ControlledCv = MaxCv
                            End If
                            CvOutOfBounds = True
                        Else
                            ' When the target is reachable, plain range limits apply.
                            ' Upstream-controlled valves follow the outlet failure action, and
                            ' downstream-controlled valves follow the inlet one.
                            If ControlledCv > MaxCv And MaxCv > 0 Or ControlledCv < 0 Then
                                If .ValveType = GlobalDeclarations.valveLocationTypeEnum.valveLocationUpstream Then
                                    If .FailureActionOutlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                        ControlledCv = MinCv
                                    Else
                                        ControlledCv = MaxCv
                                    End If
                                    CvOutOfBounds = True
                                ElseIf .ValveType = GlobalDeclarations.valveLocationTypeEnum.valveLocationDnstream Then
                                    If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                        ControlledCv = MinCv
                                    Else
                                        ControlledCv = MaxCv
                                    End If
                                    CvOutOfBounds = True
                                End If
                            ElseIf ControlledCv < MinCv And Not MinCv = 0 Then
                                ControlledCv = MinCv
                                CvOutOfBounds = True
                            Else
                                CvOutOfBounds = False
                            End If
                            ' Even with Cv in range, if the controlled pressure misses the target
                            ' by more than NearRealNumbers' tolerance, control counts as lost.
                            ' This test overrides the range result above.
                            If .ValveType = GlobalDeclarations.valveLocationTypeEnum.valveLocationUpstream And Not CommonNumbers.NearRealNumbers(P_up, ControlPressure, 0.99999) Then
                                If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                    ControlledCv = MinCv
                                Else
                                    ControlledCv = MaxCv
                                End If
                                CvOutOfBounds = True
                            ElseIf .ValveType = GlobalDeclarations.valveLocationTypeEnum.valveLocationDnstream And Not CommonNumbers.NearRealNumbers(P_Down, ControlPressure, 0.99999) Then
                                If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                    ControlledCv = MinCv
                                Else
                                    ControlledCv = MaxCv
                                End If
                                CvOutOfBounds = True
                            End If
                            ' Under DGCM, reverse flow at the upstream pipe's end also counts as
                            ' lost control.
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                                Select Case .ValveType
                                    Case GlobalDeclarations.valveLocationTypeEnum.valveLocationUpstream
                                        ' For an upstream valve, the side with the higher pressure
                                        ' decides whether the inlet or outlet failure action
                                        ' applies.
                                        If flow < 0 And P_up > P_Down Then
                                            If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                                ControlledCv = MinCv
                                            Else
                                                ControlledCv = MaxCv
                                            End If
                                            CvOutOfBounds = True
                                        ElseIf flow < 0 And P_Down > P_up Then
                                            If .FailureActionOutlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                                ControlledCv = MinCv
                                            Else
                                                ControlledCv = MaxCv
                                            End If
                                            CvOutOfBounds = True
                                        End If
                                    Case GlobalDeclarations.valveLocationTypeEnum.valveLocationDnstream
                                        If flow < 0 < 0 And P_up < ControlPressure Then
                                            If .FailureActionInlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                                ControlledCv = MinCv
                                            Else
                                                ControlledCv = MaxCv
                                            End If
                                            CvOutOfBounds = True
                                        ElseIf flow < 0 And CM > ControlPressure Then
                                            If .FailureActionOutlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                                ControlledCv = MinCv
                                            Else
                                                ControlledCv = MaxCv
                                            End If
                                            CvOutOfBounds = True
                                        ElseIf flow < 0 And P_up > P_Down Then
                                            If .FailureActionOutlet = GlobalDeclarations.secondaryFailureActionEnum.valveSecFailActionClose Then
                                                ControlledCv = MinCv
                                            Else
                                                ControlledCv = MaxCv
                                            End If
                                            CvOutOfBounds = True
                                        End If
                                    Case GlobalDeclarations.valveLocationTypeEnum.valveLocationFlow
                                End Select
                            End If
                        End If
                    End If
                End With
        End Select
    End Sub
#End Region

End Module
