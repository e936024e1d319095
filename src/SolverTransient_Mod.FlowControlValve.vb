' Runs one transient time step for a flow control valve junction and moves the valve through its
' control states. It first reads the flow setpoint from either the override control or the normal
' control. It then gets the characteristic constants of the pipe sections on each side and,
' depending on the current state, works out a Cv and a flow. That flow is imposed with
' UpdateData_KnownFlow, with extra DGCM or DVCM cavitation calls where those models are active.
' The resulting state, flow and Cv are written back to JControlValve as TransientState, LastFlow
' and LastCv. The next step reads them, so each rate limit is measured from the previous step's
' LastCv.
Partial Module SolverTransient_Mod

#Region "Control Valve"

    ''' <summary>
    ''' Works on a local copy of the state (thisCS) throughout and writes it back only at the end. A
    ''' transition inside one Case therefore takes effect on the next call, not within this one. The
    ''' cvStateCvTrasnsientAfterControl state leaves early through ValveCalc, before the closing
    ''' block. In that case TransientState, LastFlow, LastCv and the extrapolation flag are not
    ''' updated here.
    ''' </summary>
    Private Sub ControlValveFCVCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim cvSetting As Single, cp1 As Double, cvLimitFlow As Double
        Dim CM2 As Double, BP1 As Double, BM2 As Double
        Dim PipeNumIn As Integer, SectNumIn As Long
        Dim PipeNumOut As Integer, SectNumOut As Long
        Dim thisCS As cvStateEnum
        Dim flowSetting As Double
        Dim deltaT As Single
        Dim extrapolated As Boolean
        Dim msg As String, profileKv As Single, newCV As Single
        Dim cvSetTemp As Single, neededCv As Single
        Dim LimitingFlow As Boolean
        Dim closingRateForCV As Single, openingRateForCV As Single
        Dim deltaP As Single, deltaPeq As Double, impliedCv As Single

        With JctObj(jct).JControlValve
            ' While an override is active, the setpoint comes from OverrideControlSolver and
            ' OverrideType, with 2 as the ninth argument. Otherwise it comes from
            ' FlowControlSolver and ControlType with 1. The state is read the same way in both
            ' branches.
            If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                thisCS = .TransientState
                flowSetting = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, .OverrideType, -1, False, False, False, 2, 0)
            Else
                thisCS = .TransientState
                flowSetting = GetControlParameterValue(jct, CurrentTime, .FlowControlSolver, .ControlType, -1, False, False, False, 1, 0)
                If .TransientState = cvStateEnum.cvStateCvTrasnsientAfterControl Then
                    ' The control is no longer active. The Cv in the control is the control setting
                    ' and can be used as a last resort if all else fails and when the transient after control is done.
                    ValveCalc(jct, CurrentTime, True)
                    Return
                End If
            End If
        End With

        ' The inlet and outlet pipe and section numbers found here are used for every pressure
        ' read and vapor correction below.
        GetConnectingPipeSectionNums(jct, PipeNumIn, SectNumIn, PipeNumOut, SectNumOut)

        ' cp1, CM2, BP1 and BM2 come from the sections on each side. They are the inputs
        ' ValveFlowCalc and InteriorPipeFlow use to solve flow for a given Cv, or for no valve
        ' loss.
        GetCharacteristicConstants(PipeNumIn, SectNumIn, PipeNumOut, SectNumOut, cp1, CM2, BP1, BM2)

        Select Case thisCS

            ' Controlling or override-controlling. The valve tries to pass exactly the setpoint
            ' flow. It loses control when even a fully open valve would need more pressure drop
            ' than the pipes supply.
            Case cvStateEnum.cvStateControlling, cvStateEnum.cvStateOverrideControl

                With JctObj(jct).JControlValve
                    ' With an empty connected pipe, the setpoint is not imposed. The flow is
                    ' whatever JctCalcEmptyPipe produces.
                    If EmptyPipeConnectedToJct(jct, False, True) Then
                        JctCalcEmptyPipe(jct, True, cvLimitFlow)
                    Else
                        cvLimitFlow = flowSetting
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcKnownFLowDGCM(jct, cvLimitFlow, 0, 0, 0, 0, 0, False, 0)
                        End If
                    End If

                    ' The equivalent drop below is worked out for a fully open valve. It is the
                    ' smallest drop that can still push the setpoint flow through the valve.
                    cvSetting = .FullyOpenCV

                    If cvSetting > 0.0# Then
                        ' Uses the same flow, Cv, density and pressure-drop relation that later
                        ' back-calculates neededCv. If both use the same flow, a drop equal to
                        ' deltaPeq gives back Cv equal to FullyOpenCV. A zero FullyOpenCV skips
                        ' the division and leaves an equivalent drop of zero.
                        deltaPeq = (cvLimitFlow ^ 2) / (cvSetting ^ 2) / (JctObj(jct).rho * 62.375) / (0.00222801 ^ 2)
                    Else
                        deltaPeq = 0.0#
                    End If

                    ' Adds the junction hydrostatic term so deltaPeq can be compared directly with
                    ' the deltaP below, which subtracts outlet pressure plus that same term.
                    deltaPeq = deltaPeq + DP_JctHydro(jct)

                    If Not EmptyPipeConnectedToJct(jct, False, True) Then
                        ' Rate-limited control happens in three steps. First the setpoint is
                        ' imposed to learn the resulting pressures. Then the Cv needed for it is
                        ' back-calculated. Finally that Cv is limited to what the valve can reach
                        ' from LastCv in one time step, and the flow is recomputed from the
                        ' limited Cv.
                        If .ApplyClosingRate Or .ApplyOpeningRate Then
                            LimitingFlow = False
                            ' Imposing the setpoint first updates PStagSecNew on both sides, which
                            ' the drop on the next line reads.
                            UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                            deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - _
                                     (PipeObj(PipeNumOut).PStagSecNew(SectNumOut) + _
                                      DP_JctHydro(jct)))
                            ' With no positive drop the square root cannot be taken. A fully open
                            ' request is used instead, and the rate checks below may still hold it
                            ' back.
                            If deltaP <= 0.0# Then
                                neededCv = .FullyOpenCV
                            Else
                                neededCv = CommonNumbers.Sqrt((cvLimitFlow ^ 2) / Math.Abs(deltaP) / _
                                   (JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))
                            End If
                            ' Example: LastCv 50 with FullyOpenCV 100 passes 50 percent to
                            ' GetMaxControlValveRate. If that returns 10 per unit time and
                            ' TimeStep is 0.1, cvSetTemp is 49. A neededCv of 40 is then below 49,
                            ' so the valve only reaches 49 and the flow is limited.
                            If neededCv < .LastCv And .ApplyClosingRate Then
                                closingRateForCV = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV * 100.0#))
                                cvSetTemp = (.LastCv - (closingRateForCV * ComponentData.SectioningData.TimeStep))
                                ' The closing step cannot take Cv below zero.
                                If cvSetTemp < 0 Then cvSetTemp = 0
                                If neededCv < cvSetTemp Then LimitingFlow = True
                            ElseIf neededCv > .LastCv And .ApplyOpeningRate Then
                                openingRateForCV = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV * 100.0#))
                                cvSetTemp = (.LastCv + (openingRateForCV * ComponentData.SectioningData.TimeStep))
                                ' The opening step cannot take Cv above FullyOpenCV.
                                If cvSetTemp > .FullyOpenCV Then cvSetTemp = .FullyOpenCV
                                If neededCv > cvSetTemp Then LimitingFlow = True
                            End If
                            If LimitingFlow Then
                                cvSetting = cvSetTemp
                            Else
                                cvSetting = neededCv
                            End If
                            ' When the needed Cv was reachable, the flow from this Cv should give
                            ' back roughly the setpoint. When the Cv was limited, the flow differs
                            ' from the setpoint.
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                            Else
                                cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, _
                                        cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                            End If
                            ' Re-imposes the flow just computed, which replaces the setpoint
                            ' pressures written at the start of this branch.
                            UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                               ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                        Else
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ValveCalcKnownFLowDGCM(jct, cvLimitFlow, 0, 0, 0, 0, 0, False, 0)
                            Else
                                UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                                ' This drop is only computed on the non-DGCM path. The DVCM check
                                ' below relies on it, and DVCM and DGCM are separate values of
                                ' ActiveCavitationModel.
                                deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - _
                                                    (PipeObj(PipeNumOut).PStagSecNew(SectNumOut) + _
                                                    DP_JctHydro(jct)))
                            End If
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                If deltaP <= 0.0# Then
                                    ' the max flow conditions in the loop check below will calc the actual Cv
                                    cvSetting = .FullyOpenCV
                                Else
                                    cvSetting = CommonNumbers.Sqrt((cvLimitFlow ^ 2) / Math.Abs(deltaP) / _
                                           (JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))
                                End If
                                ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                            End If
                        End If
                    End If

                    ' Reads the drop after all of this step's updates. This is what decides
                    ' whether the valve keeps control.
                    deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - _
                                          (PipeObj(PipeNumOut).PStagSecNew(SectNumOut) + _
                                           DP_JctHydro(jct)))

                    'If current control valve setting is fully open and check for max flow for (pump only case)
                    If deltaP <= deltaPeq Then
                        ' Control is lost because the available drop cannot push the setpoint
                        ' through a fully open valve. The valve is driven toward fully open, still
                        ' limited by the opening rate from LastCv, and the flow is then whatever
                        ' that Cv allows.
                        cvSetting = JctObj(jct).JControlValve.FullyOpenCV
                        If .ApplyOpeningRate Then
                            If cvSetting > .LastCv Then
                                openingRateForCV = .GetMaxControlValveRate(jct, 1, .LastCv / .FullyOpenCV * 100.0#)
                                cvSetTemp = .LastCv + openingRateForCV * ComponentData.SectioningData.TimeStep
                                If cvSetting > cvSetTemp Then cvSetting = cvSetTemp
                            End If
                        End If
                        ' A zero setting, from a zero FullyOpenCV or a limited opening step of
                        ' zero, is treated as a connection with no valve loss rather than as a
                        ' shut valve.
                        If cvSetting > 0 Then
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                            Else
                                cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, _
                                               cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                            End If
                        Else
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then JctCalcLosslessDGCM(jct, False, 1)
                            cvLimitFlow = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                        End If
                        UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                        ' A lost override goes straight to failed open and returns the override to
                        ' normal. The next call then reads the normal control's setpoint.
                        If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                            thisCS = cvStateEnum.cvStateFailedOpen
                            .TransientStartTime = 0.0#
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            msg = BuildEventMessage(jct, CurrentTime, "override lost control and failed open")
                        Else
                            ' FailureActionInlet of 1 means the valve fails closed. If a closing
                            ' profile exists, it ramps along it from now: TransientStartTime is
                            ' set to CurrentTime and StartIndexClosing to 0 so the profile is read
                            ' from its start. Without a profile the valve is shut at once. Any
                            ' other value fails open.
                            If .FailureActionInlet = 1 Then
                                If .TransientExistsClosing Then
                                    thisCS = cvStateEnum.cvStateClosingTowardsFailure
                                    msg = BuildEventMessage(jct, CurrentTime, "started to fail closed")
                                Else
                                    thisCS = cvStateEnum.cvStateFailedClosed
                                    msg = BuildEventMessage(jct, CurrentTime, "failed closed")
                                End If
                                .TransientStartTime = CurrentTime
                                .StartIndexClosing = 0
                            Else
                                thisCS = cvStateEnum.cvStateFailedOpen
                                .TransientStartTime = 0.0#
                                msg = BuildEventMessage(jct, CurrentTime, "failed open")
                            End If
                        End If
                        ' Every branch above sets msg, so one event message is posted for each
                        ' loss of control.
                        JctObj(jct).AddTransientMessage(msg, CurrentTime)
                    End If
                End With

            ' The valve moves toward fully open at the opening rate, measured from LastCv. Each
            ' step can still hand control back if the open valve passes at least the setpoint.
            Case cvStateEnum.cvStateFailedOpen, cvStateEnum.cvStateFailedOpenPermanent

                cvSetting = JctObj(jct).JControlValve.FullyOpenCV
                With JctObj(jct).JControlValve
                    If .ApplyOpeningRate Then
                        If cvSetting > .LastCv Then
                            openingRateForCV = .GetMaxControlValveRate(jct, 1, .LastCv / .FullyOpenCV * 100.0#)
                            ' Example: LastCv 20, an opening rate of 30 and TimeStep 0.5 give 35.
                            ' This is capped at FullyOpenCV.
                            cvSetting = .LastCv + openingRateForCV * ComponentData.SectioningData.TimeStep
                            If cvSetting > .FullyOpenCV Then cvSetting = .FullyOpenCV
                        End If
                    Else
                        cvSetting = .FullyOpenCV
                    End If
                End With

                If EmptyPipeConnectedToJct(jct, False, True) Then
                    JctCalcEmptyPipe(jct, True, cvLimitFlow)
                Else
                    ' As in the controlling case, a zero Cv falls back to flow with no valve loss.
                    If cvSetting > 0.0# Then
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                        Else
                            cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, _
                                  cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                        End If
                    Else
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then JctCalcLosslessDGCM(jct, False, 1)
                        cvLimitFlow = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                    End If
                    UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                        ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                End If
                ' When SpecialCondition is 2 and the junction has no transient, the regain test is
                ' skipped and the open-valve flow stands.
                If JctObj(jct).SpecialCondition = 2 And Not JctObj(jct).TransientExists Then
                ElseIf cvLimitFlow >= flowSetting Then
                    cvLimitFlow = flowSetting
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        ValveCalcKnownFLowDGCM(jct, cvLimitFlow, 0, 0, 0, 0, 0, False, 0)
                    End If
                    UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                    deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - _
                                (PipeObj(PipeNumOut).PStagSecNew(SectNumOut) + DP_JctHydro(jct)))

                    ' The Cv that would pass exactly the setpoint at the drop produced by imposing
                    ' it.
                    neededCv = CommonNumbers.Sqrt((cvLimitFlow ^ 2) / Math.Abs(deltaP) / _
                           (JctObj(jct).rho * 62.375) / (0.00222801 ^ 2))

                    With JctObj(jct).JControlValve
                        If .ApplyClosingRate Then
                            closingRateForCV = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV * 100.0#))
                            cvSetTemp = (.LastCv - (closingRateForCV * ComponentData.SectioningData.TimeStep))
                            ' If the valve cannot close as far as needed in one step, it sits at
                            ' the rate-limited Cv and the flow is recomputed from it. Otherwise
                            ' the setpoint flow stays in cvLimitFlow.
                            If neededCv < cvSetTemp Then
                                cvSetting = cvSetTemp
                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                                Else
                                    cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, _
                                           cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                                End If
                            End If
                        End If
                    End With

                    UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                    ' Under DVCM this uses the known-flow vapor routine, since the flow was
                    ' imposed rather than found from a Cv.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then KnownFlowJctVaporCalculations(jct, cvLimitFlow, PipeNumIn, SectNumIn, PipeNumOut, SectNumOut)

                    deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - _
                                (PipeObj(PipeNumOut).PStagSecNew(SectNumOut) + DP_JctHydro(jct)))
                    ' A positive drop after imposing the flow means the valve can throttle to the
                    ' setpoint, so control is regained. From the next step it is handled by the
                    ' controlling case.
                    If deltaP > 0 Then
                        thisCS = cvStateEnum.cvStateControlling
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                        Exit Select
                    End If
                End If

            ' Failed closed moves Cv down by the closing rate each step, floored at zero. Without
            ' a closing rate it is shut at once with zero flow and no flow solve.
            Case cvStateEnum.cvStateFailedClosed, cvStateEnum.cvStateFailedClosedPermanent
                With JctObj(jct).JControlValve
                    If .ApplyClosingRate Then
                        closingRateForCV = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV * 100.0#))
                        ' This uses the previous LastCv. The closing block then applies the same
                        ' step to LastCv again for the next call.
                        cvSetting = (.LastCv - (closingRateForCV * ComponentData.SectioningData.TimeStep))
                        If cvSetting < 0.0# Then cvSetting = 0.0#
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                        Else
                            cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                        End If
                    Else
                        cvSetting = 0.0#
                        cvLimitFlow = 0.0#
                    End If
                End With

                UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                    ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)

            ' Ramps toward the failure position along the closing profile in TransientData1, using
            ' time measured from TransientStartTime. StartIndexClosing was reset to 0 when the
            ' ramp began.
            Case cvStateEnum.cvStateClosingTowardsFailure
                With JctObj(jct).JControlValve
                    ' Process the transient data and update Cv setting
                    deltaT = CurrentTime - .TransientStartTime
                    Select Case .LossType
                        Case cvModelEnum.cvModelCV
                            ' With percent values, the interpolated profile value is scaled by
                            ' FullyOpenCV. For example, FullyOpenCV 80 and a profile value of 0.25
                            ' give Cv 20. Otherwise the profile value is the Cv itself.
                            If .PctDependentValuesFailure = 1 Then
                                ' condition for transient loss value in percent (not Cv)
                                cvSetting = .FullyOpenCV * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                       (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                            Else
                                ' condition for transient loss values in Cv (not in percent)
                                cvSetting = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                   (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                            End If
                        Case cvModelEnum.cvModelKv
                            If .PctDependentValuesFailure = 1 Then
                                ' condition for transient loss value in percent (not Kv)
                                profileKv = (Units_Mod.Cv_To_Kv(.FullyOpenCV) * _
                                             JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False))
                                cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                            Else
                                ' condition for transient loss value in Kv (not in percent)
                                profileKv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                       (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                                cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                            End If
                        Case cvModelEnum.cvModelDP
                            If .PctDependentValuesFailure = 1 Then
                                ' condition for transient loss value in percent (not deltaP)
                                cvSetTemp = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                                        (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, True, False)
                            Else
                                ' condition for transient loss value in deltaP (not in percent)
                                cvSetTemp = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                         (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, True, False)
                            End If
                            ' Pressure-drop profiles are read with the sixth flag True and turned
                            ' into a Cv by CvFromParameter, which gets the loss type and junction.
                            cvSetting = CvFromParameter(cvSetTemp, .LossType, jct)
                    End Select
                    ' A setting of -1 or below is treated as no valve loss. Zero up to -1 means
                    ' the ramp has reached shut: the state becomes failed closed and the time base
                    ' is cleared. Any positive value is solved as a valve.
                    If cvSetting <= -1.0# Then
                        cvLimitFlow = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                    ElseIf cvSetting <= 0.0# Then
                        thisCS = cvStateEnum.cvStateFailedClosed
                        cvSetting = 0.0#
                        .TransientStartTime = 0.0#
                        cvLimitFlow = 0.0#
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "failed closed"), CurrentTime)
                    ElseIf cvSetting > 0.0# Then
                        cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                    End If
                    ' Under DGCM, ValveCalcDGCM is called with the profile Cv after the flow above
                    ' has been set.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                    End If
                    If EmptyPipeConnectedToJct(jct, False, True) Then
                        JctCalcEmptyPipe(jct, True, cvLimitFlow)
                    Else
                        UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                            ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                    End If

                End With

            ' Both ramps back toward control follow a profile from TransientStartTime. Opening
            ' uses TransientData2 with StartIndexOpening, and closing uses TransientData1 with
            ' StartIndexClosing. Loss types are handled the same way as in the failure ramp.
            Case cvStateEnum.cvStateOpeningTowardsControl, cvStateEnum.cvStateClosingTowardsControl

                With JctObj(jct).JControlValve
                    deltaT = CurrentTime - .TransientStartTime
                    If thisCS = cvStateEnum.cvStateOpeningTowardsControl Then
                        Select Case .LossType
                            Case cvModelEnum.cvModelCV
                                If .PctDependentValuesFailure = 1 Then
                                    cvSetting = .FullyOpenCV * JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                       (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, False, False)
                                Else
                                    cvSetting = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                       (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, False, False)
                                End If
                            Case cvModelEnum.cvModelKv
                                If .PctDependentValuesFailure = 1 Then
                                    ' condition for transient loss value in percent (not Kv)
                                    profileKv = (Units_Mod.Cv_To_Kv(.FullyOpenCV) * _
                                                 JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                    (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, False, False))
                                    cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                                Else
                                    ' condition for transient loss value in Kv (not in percent)
                                    profileKv = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                           (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, False, False)
                                    cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                                End If
                            Case cvModelEnum.cvModelDP
                                If .PctDependentValuesFailure = 1 Then
                                    ' condition for transient loss value in percent (not deltaP)
                                    cvSetTemp = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                           (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, True, False)
                                Else
                                    ' condition for transient loss value in deltaP (not in percent)
                                    cvSetTemp = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits _
                                                            (deltaT, 1, AllowExtrapolation, .StartIndexOpening, extrapolated, True, False)
                                End If
                                cvSetting = CvFromParameter(cvSetTemp, .LossType, jct)
                        End Select

                    ElseIf thisCS = cvStateEnum.cvStateClosingTowardsControl Then

                        Select Case .LossType
                            Case cvModelEnum.cvModelCV
                                If .PctDependentValuesFailure = 1 Then
                                    cvSetting = .FullyOpenCV * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                           (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                                Else
                                    cvSetting = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                                    (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                                End If
                            Case cvModelEnum.cvModelKv
                                If .PctDependentValuesFailure = 1 Then
                                    ' condition for transient loss value in percent (not Kv)
                                    profileKv = (Units_Mod.Cv_To_Kv(.FullyOpenCV) * _
                                                 JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                    (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False))
                                    cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                                Else
                                    ' condition for transient loss value in Kv (not in percent)
                                    profileKv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                           (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, False, False)
                                    cvSetting = Units_Mod.Kv_To_Cv(profileKv)
                                End If
                            Case cvModelEnum.cvModelDP
                                If .PctDependentValuesFailure = 1 Then
                                    ' condition for transient loss value in percent (not deltaP)
                                    cvSetTemp = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                        (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, True, False)
                                Else
                                    ' condition for transient loss value in deltaP (not in percent)
                                    cvSetTemp = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits _
                                                                (deltaT, 1, AllowExtrapolation, .StartIndexClosing, extrapolated, True, False)
                                End If
                                cvSetting = CvFromParameter(cvSetTemp, .LossType, jct)
                        End Select

                    End If

                    ' The flow is solved from the profile Cv first. Only then is it checked
                    ' whether the valve has moved far enough to take control back.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        ValveCalcDGCM(jct, cvSetting, cvLimitFlow, 0, DP_JctHydro(jct), False)
                    Else
                        cvLimitFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, cvSetting, JctObj(jct).rho, DP_JctHydro(jct))
                    End If

                    deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - PipeObj(PipeNumOut).PStagSecNew(SectNumOut)) _
                                                                                                           + DP_JctHydro(jct)
                    If deltaP > 0.0# Then
                        ' impliedCv holds the Cv implied by the computed flow and
                        ' the current drop, in the same form used to back-calculate Cv when
                        ' controlling. It is set to -1 when there is no positive drop, and then
                        ' the opening test below passes for any profile Cv above -1.
                        impliedCv = cvLimitFlow / (JctObj(jct).rho * 0.00222801) / (((deltaP * 62.375) _
                                                           / JctObj(jct).rho)) ^ 0.5
                    Else
                        impliedCv = -1.0#
                    End If

                    ' Control is regained once the profile flow exceeds the setpoint and the valve
                    ' has passed the Cv implied by the flow and drop, in the direction of the
                    ' ramp. For example, when opening, a profile Cv of 60, an implied Cv of 50 and
                    ' a flow of 120 against a setpoint of 100 switch the valve to controlling and
                    ' set the flow to 100.
                    If cvLimitFlow > flowSetting And ((impliedCv < cvSetting And _
                        thisCS = cvStateEnum.cvStateOpeningTowardsControl) Or _
                        (impliedCv > cvSetting And _
                        thisCS = cvStateEnum.cvStateClosingTowardsControl)) Then
                        thisCS = cvStateEnum.cvStateControlling
                        cvLimitFlow = flowSetting
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ValveCalcKnownFLowDGCM(jct, cvLimitFlow, 0, 0, 0, 0, 0, False, 0)
                        End If
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                    Else
                        ' Still ramping, so the profile-driven flow is imposed, or the empty-pipe
                        ' result if a connected pipe is empty.
                        If EmptyPipeConnectedToJct(jct, False, True) Then
                            JctCalcEmptyPipe(jct, True, cvLimitFlow)
                        Else
                            UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                                                           ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                        End If
                    End If

                End With

        End Select

        ' Under DVCM, a section whose static pressure has fallen below vapor pressure vp(1) has
        ' its stagnation pressure reset to the value matching vp(1), on both the inlet and the
        ' outlet side.
        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
            ' cavitation - bracket pressures at minimum of vp
            With PipeObj(PipeNumIn)
                If GetStaticPressure(PipeNumIn, SectNumIn, .vp(1), False) < .vp(1) Then .PStagSecNew(SectNumIn) = GetStagnationPressure(.vp(1), PipeNumIn, SectNumIn)
            End With
            With PipeObj(PipeNumOut)
                If GetStaticPressure(PipeNumOut, SectNumOut, .vp(1), False) < .vp(1) Then .PStagSecNew(SectNumOut) = GetStagnationPressure(.vp(1), PipeNumOut, SectNumOut)
            End With
        End If

        ' The flag is only ever set here, never cleared. One extrapolated profile read in any step
        ' stays recorded on the junction.
        If extrapolated Then JctObj(jct).TransientDataExtrapolated = True

        With JctObj(jct).JControlValve
            .TransientState = thisCS
            ' LastFlow is the flow as left in cvLimitFlow at the end of whichever state branch
            ' ran.
            .LastFlow = cvLimitFlow
            Select Case thisCS
                ' The stored LastCv is the base for the next step's rate limits and percent-open
                ' arguments. How it is stored depends on the state reached after this step's
                ' transitions.
                Case cvStateEnum.cvStateFailedClosed, _
                     cvStateEnum.cvStateFailedClosedPermanent
                    If .ApplyClosingRate Then
                        ' Example: LastCv 10, a closing rate of 40 and TimeStep 0.1 give 6. A
                        ' result below zero is stored as 0.
                        closingRateForCV = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV * 100.0#))
                        newCV = (.LastCv - (closingRateForCV * ComponentData.SectioningData.TimeStep))
                        If newCV < 0.0# Then newCV = 0.0#
                        .LastCv = newCV
                    Else
                        .LastCv = 0.0#
                    End If
                Case cvStateEnum.cvStateFailedOpen, _
                     cvStateEnum.cvStateFailedOpenPermanent
                    If .ApplyOpeningRate Then
                        openingRateForCV = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV * 100.0#))
                        newCV = (.LastCv + (openingRateForCV * ComponentData.SectioningData.TimeStep))
                        If newCV > .FullyOpenCV Then newCV = .FullyOpenCV
                        .LastCv = newCV
                    Else
                        ' Without an opening rate the setting just used is stored, floored at -1.
                        .LastCv = cvSetting
                        If .LastCv < -1.0# Then .LastCv = -1.0#
                    End If
                ' This range depends on the numeric order of cvStateEnum. Every state whose value
                ' lies between these two members stores the profile-driven setting, floored at -1.
                Case cvStateEnum.cvStateClosingTowardsFailure To cvStateEnum.cvStateClosingTowardsControl
                    .LastCv = cvSetting
                    If .LastCv < -1.0# Then .LastCv = -1.0#
                Case cvStateEnum.cvStateCvTrasnsientAfterControl
                    .LastCv = cvSetting
                    If .LastCv < -1.0# Then .LastCv = -1.0#
                ' Reached for the controlling states, and for any other state not listed. The
                ' stored Cv is back-calculated from the final flow and drop, so the next step's
                ' rate limits start from what the valve actually passed.
                Case Else
                    deltaP = (PipeObj(PipeNumIn).PStagSecNew(SectNumIn) - PipeObj(PipeNumOut).PStagSecNew(SectNumOut)) _
                                                                                                           + DP_JctHydro(jct)
                    If deltaP > 0.0# Then
                        ' With no rate limits, the Cv is simply what the final flow implies.
                        If Not .ApplyOpeningRate And Not .ApplyClosingRate Then
                            ' valve is direct control valve
                            cvSetting = cvLimitFlow / (JctObj(jct).rho * 0.00222801) / (((deltaP * 62.375) _
                                                               / JctObj(jct).rho)) ^ 0.5
                        ' When the implied Cv would open the valve, it is capped at LastCv plus
                        ' one step of opening rate. When only the closing rate applies, or the Cv
                        ' is not rising, the setting from the state branch is kept.
                        ElseIf .ApplyOpeningRate And cvSetting > .LastCv Then
                            cvSetting = cvLimitFlow / (JctObj(jct).rho * 0.00222801) / (((deltaP * 62.375) _
                                                               / JctObj(jct).rho)) ^ 0.5
                            openingRateForCV = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV * 100.0#))
                            newCV = (.LastCv + (openingRateForCV * ComponentData.SectioningData.TimeStep))
                            If cvSetting > newCV Then cvSetting = newCV
                        End If
                        ' Imposes the final flow again after the Cv bookkeeping, so the pressures
                        ' match the flow stored in LastFlow.
                        UpdateData_KnownFlow(jct, cvLimitFlow, False, 0, 0, False, False)
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then _
                            ValveVaporCalculations(jct, cvSetting, PipeNumIn, PipeNumOut, cp1, CM2, BP1, BM2)
                        .LastCv = cvSetting
                    Else
                        ' With no positive drop a Cv cannot be back-calculated. The stored value
                        ' is -1, the same floor used by the other states.
                        .LastCv = -1.0#
                    End If
            End Select
        End With

    End Sub

#End Region

End Module
