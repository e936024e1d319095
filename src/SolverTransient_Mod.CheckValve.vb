' Works out, for one junction and one transient time step, a check valve's effective Cv and Kv,
' the flow through it, and any change of open/closed state. It first picks a starting Cv from the
' inertia model and the saved state. It then adjusts that Cv by state: swing and translating
' valves are recomputed by their model routines, opening and closing valves follow a time-based
' control parameter, and closed valves are zero. Flow is then solved from the pipe
' characteristics, and close-on-deceleration valves sample upstream velocity to find the flow at
' which they close. After that the state transitions are applied. Values persist in
' JctObj(jct).JCheckValve between calls, and LastCv, LastKv and TransientState are written back
' only when UpdateLastStepVals is set. Option Compare Text makes string comparisons here, such as
' the JctClosedBy test, case-insensitive.
Option Compare Text

Partial Module SolverTransient_Mod
#Region "Transient Check Valve Calculations"
    ''' <summary>
    ''' Returns nothing; results go into JctObj(jct), the pipe solution through UpdateData_KnownFlow
    ''' or ValveCalcDGCM, transient messages, and TransientSolverError when the measured
    ''' deceleration is outside the performance data range.
    ''' </summary>
    Private Sub CheckValveCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        '----------------------------------------------------------------------------------------
        'Purpose: Calculate Cv/K/Leakage Flow for a Check Valve for the Current time step
        ' (and change state if dictated by the solution)
        '----------------------------------------------------------------------------------------
        Dim cp1, CM2, BP1, BM2, flowrate As Double
        ' uNum/utn name the upstream pipe and its section index, and dNum/dtn the downstream ones;
        ' GetConnectingPipeSectionNums fills them before any use.
        Dim uNum, dNum As Integer
        Dim utn, dtn As Long
        ' dP is only assigned when the state is Closed, so in every other state it keeps its
        ' default of zero for the reopen tests below.
        Dim dP As Single
        Dim SolverDP As Single
        Dim UpstreamVel As Double
        Dim NonDimDecel As Double
        Dim JctStatus As jctstatusEnum
        Dim K, KV, ValveCv As Single
        Dim TrialCv, LowCv, HighCv, TrialFlow, TrialDP, rhoJct As Double
        Dim Converged As Boolean
        Dim IterCount, SubIterCount As Integer

        ' Chooses the starting Cv: swing and translating valves continue from the previous step's
        ' Cv, and all other inertia models start from the steady Cv.
        With JctObj(jct).JCheckValve
            If (.ValveInertiaModel = CheckValve.checkvalveInertiaType.SwingCheck Or ' swing check valve
                .ValveInertiaModel = CheckValve.checkvalveInertiaType.TranslatingDisk) Then ' translating check valve
                If JctObj(jct).SpecialConditionSolver = 2 Then  'jct is being closed in steady solver due to low steady state pressure
                    'rather than close the valve when the Cv gets too low, call it closed from the get-go
                    ValveCv = .SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
                Else
                    ' LastCv is the value saved at the end of the last call that had
                    ' UpdateLastStepVals set, so the valve's dynamic position carries over between
                    ' time steps.
                    ValveCv = .LastCv
                End If
            Else
                ' Example: SteadyCV 100 with DesignFactor 4 gives 100 / 2 = 50. Dividing by the
                ' square root of the factor is the same scaling applied at every other place a
                ' steady Cv is used here.
                ValveCv = .SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
            End If
            ' KV must always be re-derived from ValveCv, so that the pair saved at the end stays
            ' consistent.
            KV = Cv_To_Kv(ValveCv)
            ' SolverDP is the pressure-difference threshold that the closed valve's dP must exceed
            ' before any reopening is attempted.
            SolverDP = .DeltaPressureSolver
            ' JctStatus is a local working copy of the state; the saved TransientState changes
            ' only in the write-back at the end.
            JctStatus = .TransientState
        End With

        ' Adjusts the starting Cv according to the state saved from the previous step.
        Select Case JctStatus
            ' In the Open state only the swing and translating models recompute Cv; other models
            ' keep the steady Cv chosen above.
            Case jctstatusEnum.jctstatusOpen
                Select Case JctObj(jct).JCheckValve.ValveInertiaModel
                    Case CheckValve.checkvalveInertiaType.SwingCheck
                        If JctObj(jct).SpecialConditionSolver = 2 Then
                            'keep the steady Cv
                        Else
                            ' KV is re-derived after the call so the saved pair follows whatever
                            ' Cv the model routine leaves in ValveCv.
                            CalcSwingCheckValveCv(jct, ValveCv)
                            KV = Cv_To_Kv(ValveCv)
                        End If
                    Case CheckValve.checkvalveInertiaType.TranslatingDisk
                        If JctObj(jct).SpecialConditionSolver = 2 Then
                            'keep the steady Cv
                        Else
                            CalcTranslatingCheckValveCv(jct, ValveCv)
                            KV = Cv_To_Kv(ValveCv)
                        End If
                End Select
            ' A closed valve carries no flow coefficient at all for this step.
            Case jctstatusEnum.jctstatusClosed
                ValveCv = 0
                KV = 0
            ' Inadequate leaves ValveCv and KV exactly as they were set before the Select.
            Case jctstatusEnum.jctstatusInadequate
            ' Opening follows a control-parameter curve evaluated at CurrentTime, and
            ' TransientExists is copied from the valve's opening flag so the junction reports
            ' whether that curve is in effect.
            Case jctstatusEnum.jctstatusOpening
                With JctObj(jct).JCheckValve
                    JctObj(jct).TransientExists = .TransientExistsOpening
                    ' LossType selects the parameter the curve is given in: 0 gives Cv directly, 1
                    ' gives K and 7 gives Kv, both converted to Cv by CvFromParameter. Any other
                    ' value leaves ValveCv as it was set before the Select.
                    Select Case .LossType
                        Case 0
                            ValveCv = GetControlParameterValue(jct, CurrentTime, .SteadyCV, -1, -1, False, False, False, 1, 0)
                        Case 1
                            K = GetControlParameterValue(jct, CurrentTime, .SteadyK, -1, -1, False, True, True, 1, 0)
                            ValveCv = CvFromParameter(K, .LossType, jct)
                        Case 7
                            KV = GetControlParameterValue(jct, CurrentTime, .SteadyKv, -1, -1, False, False, False, 1, 0)
                            ValveCv = CvFromParameter(KV, .LossType, jct)
                    End Select
                    ' The curve value is scaled by DesignFactor in the same way as the steady Cv,
                    ' so the comparison that follows is like for like.
                    ValveCv = ValveCv / (JctObj(jct).DesignFactor ^ 0.5)
                    KV = Cv_To_Kv(ValveCv)
                    ' Once the curve reaches the scaled steady Cv, the valve is treated as fully
                    ' open. Cv is clamped to that value, and the event flag and start time are
                    ' cleared so no curve is applied next step.
                    If ValveCv >= .SteadyCV / (JctObj(jct).DesignFactor ^ 0.5) Then
                        JctStatus = jctstatusEnum.jctstatusOpen
                        JctObj(jct).TransEventFlag = 0
                        ValveCv = .SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
                        KV = Cv_To_Kv(ValveCv)
                        .TransientStartTime = 0
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "finished reopening"), CurrentTime)
                    End If
                End With
            ' Closing mirrors the Opening case using the closing flag and the closing curve.
            Case jctstatusEnum.jctstatusClosing
                With JctObj(jct).JCheckValve
                    JctObj(jct).TransientExists = .TransientExistsClosing
                    Select Case .LossType
                        Case 0
                            ValveCv = GetControlParameterValue(jct, CurrentTime, .SteadyCV, -1, -1, False, False, False, 1, 0)
                        Case 1
                            K = GetControlParameterValue(jct, CurrentTime, .SteadyK, -1, -1, False, True, True, 1, 0)
                            ValveCv = CvFromParameter(K, .LossType, jct)
                        Case 7
                            KV = GetControlParameterValue(jct, CurrentTime, .SteadyKv, -1, -1, False, False, False, 1, 0)
                            ValveCv = CvFromParameter(KV, .LossType, jct)
                    End Select
                    ValveCv = ValveCv / (JctObj(jct).DesignFactor ^ 0.5)
                    KV = Cv_To_Kv(ValveCv)
                    ' A curve value at or below zero ends the closing event, pins Cv and Kv to
                    ' zero and records the closed message.
                    If ValveCv <= 0 Then
                        JctStatus = jctstatusEnum.jctstatusClosed
                        JctObj(jct).TransEventFlag = 0
                        ValveCv = 0
                        KV = 0
                        .TransientStartTime = 0
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                    End If
                End With
        End Select

        ' The pipe section numbers are needed below for the characteristic constants, the
        ' stagnation pressures and the upstream pipe area.
        GetConnectingPipeSectionNums(jct, uNum, utn, dNum, dtn)
        ' With an empty connected pipe, flow comes from JctCalcEmptyPipe, and the characteristic
        ' solve and deceleration tracking are skipped for this step.
        If EmptyPipeConnectedToJct(jct, False, True) = True Then
            'this is expected during the initial steady state solution stage when flows are much higher than the rated check valve flow.
            JctCalcEmptyPipe(jct, True, flowrate)
        Else
            'Find the D/S coeff
            GetCharacteristicConstants(uNum, utn, dNum, dtn, cp1, CM2, BP1, BM2)

            ' Under the DGCM cavitation model, ValveCalcDGCM returns the flow for this Cv.
            ' Otherwise ValveFlowCalc combines the characteristic constants with Cv, density and
            ' the hydrostatic junction term, and the result is stored through
            ' UpdateData_KnownFlow.
            If (ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM) Then
                '  'call a quick iterative solution for the current time step to calculate
                '  'the correct flowrate/KV for the given transient state (i.e. partially opened)
                ValveCalcDGCM(jct, ValveCv, flowrate, 0#, DP_JctHydro(jct), False)
            Else
                'get the D/S head loss constant
                flowrate = ValveFlowCalc(cp1, CM2, BP1, BM2, ValveCv, JctObj(jct).rho, DP_JctHydro(jct))
                '  'Save updated data into component variables
                UpdateData_KnownFlow(jct, flowrate, False, 0, 0, False, False)
            End If

            ' Deceleration tracking for close-on-deceleration valves, which close when flow falls
            ' to the threshold derived here.
            With JctObj(jct).JCheckValve
                ' When closed, all tracking is cleared and ResetCheckValve is set to False, so any
                ' later forward flow starts a fresh measurement and a new threshold.
                If (JctStatus = jctstatusEnum.jctstatusClosed And .ValveInertiaModel = CheckValve.checkvalveInertiaType.CloseOnDeceleration) Then
                    JctObj(jct).SpecialConditionSolver = 1
                    .MaxClosingVelocity = 0
                    .CloseFlowrateSolver = 0
                    .ResetCheckValve = False
                    .DecelData.Clear()
                    .DecelStarted = False
                ElseIf (.ValveInertiaModel = CheckValve.checkvalveInertiaType.CloseOnDeceleration And
                      Not (.ResetCheckValve)) Then
                    ' UpstreamVel holds the upstream velocity here: mass flow divided by density and
                    ' reduced pipe area. This is the inverse of the CloseFlowrateSolver formula
                    ' below.
                    UpstreamVel = flowrate / GetRhoAtJct(jct, uNum) / PipeObj(uNum).Area(diaChangeEnum.diaSolverReduced)
                    ' Forward or zero velocity adds samples. Negative velocity means flow has
                    ' reversed, which triggers the one-time deceleration calculation in the Else
                    ' branch.
                    If UpstreamVel >= 0 Then
                        ' A negative window size measures deceleration from the steady velocity to
                        ' the last velocity below it, rather than from a fixed-length sample
                        ' window.
                        If (.DecelWindowSize < 0) Then
                            'special handling with a window size of -1 is handled differently
                            If UpstreamVel < .SteadyVelForDecel _
                And Not CommonNumbers.NearRealNumbers(UpstreamVel, .SteadyVelForDecel, 0.99999) Then
                                ' Start time is set only on the first decelerating step; later
                                ' steps move only the stop time and final velocity.
                                If Not .DecelStarted Then
                                    .DecelStarted = True
                                    'velocity does not change first step in transient, so we must fake a start for this condition.
                                    .DecelStartTime = CurrentTime - ComponentData.SectioningData.TimeStep
                                End If
                                'when decel then stops, DecelStopTime equals time step and DecelStopVel takes on stopping velocity.
                                .DecelStopTime = CurrentTime
                                ' The final velocity is overwritten every decelerating step, so it
                                ' holds the last sample taken before velocity recovered or
                                ' reversed.
                                .FinalVelForDecel = UpstreamVel
                            ElseIf (UpstreamVel >= .SteadyVelForDecel And .DecelStarted) Then
                                ' Velocity back at or above steady ends the run, so the next drop
                                ' resets DecelStartTime. DecelStopTime and FinalVelForDecel keep
                                ' their last values.
                                .DecelStarted = False
                            End If
                        Else
                            ' Sliding window capped at DecelWindowSizeTimeSteps samples. Example:
                            ' with a size of 3 and samples [5, 4, 3], a new 2 gives [4, 3, 2].
                            If .DecelData.Count = .DecelWindowSizeTimeSteps Then
                                .DecelData.RemoveAt(0)
                                .DecelData.Add(UpstreamVel)
                            Else
                                .DecelData.Add(UpstreamVel)
                            End If
                        End If
                    Else
                        ' Deceleration is computed only when JctClosedBy is empty; the comparison
                        ' is case-insensitive under Option Compare Text.
                        If JctObj(jct).JctClosedBy = "" Then
                            If (.DecelWindowSize < 0) Then
                                ' Example: steady velocity 10, final velocity 4, start time 0.9
                                ' and stop time 1.5 give (10 - 4) / 0.6 = 10.
                                .Deceleration = (.SteadyVelForDecel - .FinalVelForDecel) / (.DecelStopTime - .DecelStartTime)
                            Else
                                ' Oldest minus newest sample over the window's time span. Example:
                                ' [4, 3, 2] with a time step of 0.01 gives 2 / (2 × 0.01) = 100.
                                .Deceleration = (.DecelData(0) - .DecelData(.DecelData.Count - 1)) / ((.DecelData.Count - 1) * ComponentData.SectioningData.TimeStep)
                            End If
                            ' The performance data type decides whether deceleration is made
                            ' non-dimensional before the closing velocity is looked up.
                            Select Case .PerformanceDataType
                                Case checkvalvePerformanceDataType.NonDimensional
                                    ' Example: deceleration 10, DiaForDecel 0.5 and
                                    ' MinFullOpenVelocity 5 give 10 × 0.5 / 25 = 0.2. The
                                    ' looked-up result is then scaled back by MinFullOpenVelocity.
                                    NonDimDecel = .Deceleration * .DiaForDecel / (.MinFullOpenVelocity ^ 2)
                                    If (DecelerationInValidRange(.PerformanceDataType, .DynamicPerformanceDataSource, NonDimDecel, -1)) Then
                                        .MaxClosingVelocity = .MinFullOpenVelocity * GetCheckValveMaxClosingVelocity(.PerformanceDataType, .DynamicPerformanceDataSource, NonDimDecel, -1)
                                        ' Converts the closing velocity into a mass flow
                                        ' threshold, velocity × reduced area × density, which is
                                        ' compared directly with flowrate in the transition logic
                                        ' below.
                                        .CloseFlowrateSolver = .MaxClosingVelocity * PipeObj(uNum).Area(diaChangeEnum.diaSolverReduced) * JctObj(jct).rho
                                        ' Setting ResetCheckValve stops further sampling, because
                                        ' the tracking branch requires it to be False. The
                                        ' threshold then stays fixed until the Closed branch
                                        ' clears it.
                                        .ResetCheckValve = True
                                        ' The message reports the closing velocity and the
                                        ' deceleration converted from ft/s and ft/s² into the
                                        ' user's preferred units.
                                        Dim msg As New System.Text.StringBuilder
                                        Dim dTemp As Single
                                        msg.Append("closing parameters set")
                                        dTemp = .MaxClosingVelocity * Convert_From_FPS(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData))
                                        msg.Append(" (").Append(LanguageObj.GetLangString(LangGroupEnum.langgroupSPECIAL_VALVE_INFO, "Forward Velocity to Close Valve", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData)).Append(", ")
                                        dTemp = .Deceleration * Convert_From_ft_p_sec2(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData))
                                        msg.Append(LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Fluid Deceleration", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData)).Append(")")
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, msg.ToString), CurrentTime)
                                    Else
                                        ' An out-of-range deceleration sets the solver error and
                                        ' jumps to the end. The state transitions and the
                                        ' write-back of Cv, Kv and state are skipped.
                                        TransientSolverError = SolverErrorEnum.CHKVLV_DECELERATION_OUTOFRANGE
                                        GoTo EndofValveCalcActive     '<< Skips to the end to get out of the subroutine.
                                    End If
                                ' Dimensional data is looked up with the raw deceleration, and the
                                ' result is used as the closing velocity without rescaling.
                                Case checkvalvePerformanceDataType.Dimensional
                                    If (DecelerationInValidRange(.PerformanceDataType, .DynamicPerformanceDataSource, .Deceleration, -1)) Then
                                        'Assume parameter passed in is FPS...
                                        .MaxClosingVelocity = GetCheckValveMaxClosingVelocity(.PerformanceDataType, .DynamicPerformanceDataSource, .Deceleration, -1)
                                        .CloseFlowrateSolver = .MaxClosingVelocity * PipeObj(uNum).Area(diaChangeEnum.diaSolverReduced) * JctObj(jct).rho
                                        .ResetCheckValve = True
                                        Dim msg As New System.Text.StringBuilder
                                        Dim dTemp As Single
                                        msg.Append("closing parameters set")
                                        dTemp = .MaxClosingVelocity * Convert_From_FPS(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData))
                                        msg.Append(" (").Append(LanguageObj.GetLangString(LangGroupEnum.langgroupSPECIAL_VALVE_INFO, "Forward Velocity to Close Valve", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData)).Append(", ")
                                        dTemp = .Deceleration * Convert_From_ft_p_sec2(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData))
                                        msg.Append(LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Fluid Deceleration", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData)).Append(")")
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, msg.ToString), CurrentTime)
                                    Else
                                        TransientSolverError = SolverErrorEnum.CHKVLV_DECELERATION_OUTOFRANGE
                                        GoTo EndofValveCalcActive
                                    End If
                                ' User-defined data passes jct where the other types pass -1, so
                                ' both the range check and the lookup receive the junction.
                                Case checkvalvePerformanceDataType.UserDefined
                                    If (DecelerationInValidRange(.PerformanceDataType, .DynamicPerformanceDataSource, .Deceleration, jct)) Then
                                        'Assume parameter passed in is FPS...
                                        .MaxClosingVelocity = GetCheckValveMaxClosingVelocity(.PerformanceDataType, .DynamicPerformanceDataSource, .Deceleration, jct)
                                        .CloseFlowrateSolver = .MaxClosingVelocity * PipeObj(uNum).Area(diaChangeEnum.diaSolverReduced) * JctObj(jct).rho
                                        .ResetCheckValve = True
                                        Dim msg As New System.Text.StringBuilder
                                        Dim dTemp As Single
                                        msg.Append("closing parameters set")
                                        dTemp = .MaxClosingVelocity * Convert_From_FPS(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData))
                                        msg.Append(" (").Append(LanguageObj.GetLangString(LangGroupEnum.langgroupSPECIAL_VALVE_INFO, "Forward Velocity to Close Valve", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.LengthperTimeData)).Append(", ")
                                        dTemp = .Deceleration * Convert_From_ft_p_sec2(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData))
                                        msg.Append(LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Fluid Deceleration", "", "", "", "", "", "")).Append(": ").Append(FormattedNumber(CStr(dTemp), CStr(dTemp), CStr(dTemp), ComponentData.OutputData.Digits)).Append(" ").Append(ComponentData.ParameterData.PreferredUnits(FieldDataEnum.AccelerationData)).Append(")")
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, msg.ToString), CurrentTime)
                                    Else
                                        TransientSolverError = SolverErrorEnum.CHKVLV_DECELERATION_OUTOFRANGE
                                        GoTo EndofValveCalcActive
                                    End If
                            End Select
                        End If
                    End If
                End If
            End With
        End If

        'If Closed, find the pressure difference across the valve
        If JctStatus = jctstatusEnum.jctstatusClosed Then
            ' Upstream minus downstream new stagnation pressure; a positive value larger than
            ' SolverDP is what allows reopening below.
            dP = PipeObj(uNum).PStagSecNew(utn) - PipeObj(dNum).PStagSecNew(dtn)
        End If

        ' Swing and translating valves handle the transitions themselves, closing on zero Cv and
        ' reopening by solving for a Cv.
        If JctObj(jct).JCheckValve.ValveInertiaModel = CheckValve.checkvalveInertiaType.SwingCheck Or JctObj(jct).JCheckValve.ValveInertiaModel = CheckValve.checkvalveInertiaType.TranslatingDisk Then
            ' A junction under a special solver condition keeps its state unless reopening in the
            ' transient is allowed.
            If JctObj(jct).SpecialConditionSolver > 0 And Not JctObj(jct).JCheckValve.AllowOpenInTransient Then
                'do nothing
            ElseIf ValveCv <= 0 And JctStatus = jctstatusEnum.jctstatusOpen Then
                ' check valve goes to (or stays at) zero flow, and the valve was open
                JctStatus = jctstatusEnum.jctstatusClosed
                ' The stored angle or position values are zeroed, so the model routine's next
                ' calculation starts from zero.
                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                Select Case JctObj(jct).JCheckValve.ValveInertiaModel
                    Case CheckValve.checkvalveInertiaType.SwingCheck
                        With JctObj(jct).JCheckValve
                            .OldTheta = 0
                            .PrevTheta = 0
                        End With
                    Case CheckValve.checkvalveInertiaType.TranslatingDisk
                        With JctObj(jct).JCheckValve
                            .OldXPos = 0
                            .PrevXPos = 0
                        End With
                End Select
            ElseIf dP > SolverDP And JctStatus = jctstatusEnum.jctstatusClosed Then
                'check valve at zero flow, and the pressure difference shows flow in forward direction
                rhoJct = GetRhoAtJct(jct, uNum)
                With JctObj(jct).JCheckValve
                    'bisect for the Cv that matches the pressure difference across the valve
                    Converged = False
                    ' Bisection over Cv between 0 and the unscaled SteadyCV, starting at its
                    ' midpoint; flow is recomputed for each trial Cv.
                    HighCv = JctObj(jct).JCheckValve.SteadyCV
                    TrialCv = HighCv / 2
                    LowCv = 0
                    IterCount = 0
                    ' Both loops are bounded at 10000 passes; a count above that marks the search
                    ' as failed.
                    Do While Not Converged And IterCount <= 10000
                        IterCount = IterCount + 1
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcDGCM(jct, TrialCv, TrialFlow, 0#, DP_JctHydro(jct), False)
                        Else
                            TrialFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, TrialCv, JctObj(jct).rho, DP_JctHydro(jct))
                        End If
                        ' A negative trial flow raises LowCv to the trial value and moves the
                        ' trial halfway toward HighCv, repeating until the flow is positive.
                        If TrialFlow < 0 Then
                            SubIterCount = 0
                            Do While TrialFlow <= 0 And SubIterCount <= 10000
                                SubIterCount = SubIterCount + 1
                                LowCv = TrialCv
                                TrialCv = (HighCv + LowCv) / 2
                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, TrialCv, TrialFlow, 0#, DP_JctHydro(jct), False)
                                Else
                                    TrialFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, TrialCv, JctObj(jct).rho, DP_JctHydro(jct))
                                End If
                            Loop
                        End If
                        If SubIterCount > 10000 Then
                            Exit Do
                        End If
                        ' Pressure drop implied by the trial flow through the trial Cv, using
                        ' fixed constants and the junction density. Doubling the flow at the same
                        ' Cv quadruples TrialDP.
                        TrialDP = TrialFlow ^ 2 / (TrialCv ^ 2 * 0.0000049640285601 * rhoJct * 62.375)
                        ' In VB And binds tighter than Or. The search converges when TrialDP is
                        ' within 0.001 of dP, or when both bracket gaps are within 1e-6.
                        If Math.Abs(TrialDP - dP) < 0.001 Or Math.Abs(TrialCv - LowCv) <= 0.000001 And Math.Abs(HighCv - TrialCv) <= 0.000001 Then
                            Converged = True
                        ElseIf TrialDP > dP Then
                            LowCv = TrialCv
                            TrialCv = (HighCv + LowCv) / 2
                        Else
                            HighCv = TrialCv
                            TrialCv = (HighCv + LowCv) / 2
                        End If
                    Loop

                    ' Whether or not the search succeeded, the disk is set to its maximum angle or
                    ' close length, and the model routine then computes Cv from there. A failed
                    ' search passes in a Cv of zero.
                    Select Case JctObj(jct).JCheckValve.ValveInertiaModel
                        Case CheckValve.checkvalveInertiaType.SwingCheck
                            If SubIterCount > 10000 Or IterCount > 10000 Then
                                ValveCv = 0
                                .PrevTheta = .ThetaMax
                                .OldTheta = .ThetaMax
                            Else
                                ValveCv = TrialCv
                                .PrevTheta = .ThetaMax
                                .OldTheta = .ThetaMax
                            End If
                            CalcSwingCheckValveCv(jct, ValveCv)
                        Case CheckValve.checkvalveInertiaType.TranslatingDisk
                            If SubIterCount > 10000 Or IterCount > 10000 Then
                                ValveCv = 0
                                .PrevXPos = .FullCloseLengthFt
                                .OldXPos = .FullCloseLengthFt
                            Else
                                ValveCv = TrialCv
                                .PrevXPos = .FullCloseLengthFt
                                .OldXPos = .FullCloseLengthFt
                            End If
                            CalcTranslatingCheckValveCv(jct, ValveCv)
                    End Select
                End With

                ' Flow is recomputed with the Cv the model routine returned, so this step's stored
                ' flow matches the reopened valve.
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    ValveCalcDGCM(jct, ValveCv, flowrate, 0#, DP_JctHydro(jct), False)
                Else
                    flowrate = ValveFlowCalc(cp1, CM2, BP1, BM2, ValveCv, JctObj(jct).rho, DP_JctHydro(jct))
                    UpdateData_KnownFlow(jct, flowrate, False, 0, 0, False, False)
                End If
                ' Only a positive Cv actually reopens the valve; otherwise it stays closed with no
                ' message.
                If ValveCv > 0 Then
                    JctStatus = jctstatusEnum.jctstatusOpen
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "reopened"), CurrentTime)
                End If
            End If
        Else
            ' The other inertia models open and close by thresholds: flow against
            ' CloseFlowrateSolver for closing, and dP against SolverDP for reopening.
            If JctObj(jct).SpecialConditionSolver > 0 And Not JctObj(jct).JCheckValve.AllowOpenInTransient Then
                'do nothing
            ElseIf flowrate <= JctObj(jct).JCheckValve.CloseFlowrateSolver And
                   (JctStatus = jctstatusEnum.jctstatusOpen Or JctStatus = jctstatusEnum.jctstatusOpening) Then
                ' 'CLOSE needs to THROTTLE Kv down from OPEN to K value where QL = QT
                ' 'i.e. we still need to overcome some W* so it must "cling" to the original steady state Kv for "slow" speeds
                If JctObj(jct).JCheckValve.TransientExistsClosing Then
                    ' Starts a closing event, with the event start time offset back by
                    ' GetEventStartTime. This step's Cv is unchanged; the Closing case applies the
                    ' curve from the next step.
                    JctStatus = jctstatusEnum.jctstatusClosing
                    JctObj(jct).EventStartTime = CurrentTime - GetEventStartTime(jct, 1)
                    JctObj(jct).TransEventFlag = 2
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to close"), CurrentTime)
                Else
                    ' Instant closure zeroes the flow and pushes it into the solution at once.
                    ' SpecialConditionSolver is set to 1 for close-on-deceleration valves, whose
                    ' tracking is reset in the Closed branch on the next step.
                    JctStatus = jctstatusEnum.jctstatusClosed
                    ValveCv = 0
                    KV = 0
                    flowrate = 0
                    UpdateData_KnownFlow(jct, flowrate, False, 0, 0, False, False)
                    If JctObj(jct).JCheckValve.ValveInertiaModel = CheckValve.checkvalveInertiaType.CloseOnDeceleration Then
                        JctObj(jct).SpecialConditionSolver = 1
                    End If
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                End If
            ElseIf dP > SolverDP And (JctStatus = jctstatusEnum.jctstatusClosed Or JctStatus = jctstatusEnum.jctstatusClosing) Then
                ' 'OPEN needs to THROTTLE Kv UP from base-level leakage Kv to the K values where QL = QT
                ' 'i.e. we still need to overcome some W* so it must "cling" to the original steady state Kv for "slow" speeds
                If JctObj(jct).JCheckValve.TransientExistsOpening Then
                    ' Starts an opening event, the counterpart of starting to close, using the
                    ' opening offset and event flag 1.
                    JctStatus = jctstatusEnum.jctstatusOpening
                    JctObj(jct).EventStartTime = CurrentTime - GetEventStartTime(jct, 0)
                    JctObj(jct).TransEventFlag = 1
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to reopen"), CurrentTime)
                Else
                    ' Instant reopening goes straight to the scaled steady Cv and recomputes the
                    ' flow with it.
                    JctStatus = jctstatusEnum.jctstatusOpen
                    ValveCv = JctObj(jct).JCheckValve.SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
                    KV = Cv_To_Kv(ValveCv)

                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        ValveCalcDGCM(jct, ValveCv, flowrate, 0#, DP_JctHydro(jct), False)
                    Else
                        flowrate = ValveFlowCalc(cp1, CM2, BP1, BM2, ValveCv, JctObj(jct).rho, DP_JctHydro(jct))
                        UpdateData_KnownFlow(jct, flowrate, False, 0, 0, False, False)
                    End If
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "reopened"), CurrentTime)
                End If
            End If
        End If

        ' Under the DVCM cavitation model, vapor calculations run on the final Cv of this step.
        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
            ValveVaporCalculations(jct, ValveCv, uNum, dNum, cp1, CM2, BP1, BM2)
        End If

        ' When UpdateLastStepVals is False, Cv, Kv and state are not persisted, so the next call
        ' starts again from the previously saved values.
        If UpdateLastStepVals = True Then
            JctObj(jct).JCheckValve.LastCv = ValveCv
            JctObj(jct).JCheckValve.LastKv = KV
            With JctObj(jct).JCheckValve
                .TransientState = JctStatus 'save the status for the next step
            End With
        End If

' Target of the deceleration range error jumps; everything after the tracking block is skipped.
EndofValveCalcActive:
    End Sub
#End Region
End Module
