' Holds shared state for the transient solver (pressure history lists, gas bubble objects,
' run-time counters, debug flags, the active cavitation model) and checks whether a control valve
' at a junction has lost control during a time step. CheckControlValveFailure takes the junction's
' characteristic coefficients and its current valve flow. If the valve has opening or closing rate
' limits, it limits how far the Cv may move this step and recomputes the flow. It then compares
' the drop available across the junction with the drop the fully open valve needs for that flow.
' On failure it sets the valve's state and resets its transient bookkeeping, and for some outcomes
' it recomputes the flow. Junction data is refreshed with UpdateData_KnownFlow before section
' pressures are read and after every flow change, ahead of the cavitation routines chosen by
' ActiveCavitationModel.
Option Explicit On
Option Strict On
Imports System.Drawing.Color
Imports DevExpress.XtraTreeList.Nodes

Partial Module SolverTransient_Mod
    Friend ConnectorLinks As New List(Of ConnectorLink)

    ''' <summary>
    ''' Three levels of nested Single lists. The two fields below have the two-level and one-level
    ''' shapes.
    ''' </summary>
    Friend StaticPressureOfAllSectionsAcrossAllTime As New List(Of List(Of List(Of Single)))
    Friend StaticPressuresOfAllPipesSections As New List(Of List(Of Single))
    Friend StaticPressuresOf1PipesSections As New List(Of Single)
    Friend GasBubbleObject As New List(Of GasBubble)
    Private BubbleAddedByAirValve As New List(Of Integer)
    ''' <summary>
    ''' Because this is a HashSet, adding a junction index that is already present leaves the set
    ''' unchanged.
    ''' </summary>
    Private FillingDrainingWarningJunctionIndices As New HashSet(Of Integer)
    Friend LongRuntimeChecks As ExcessiveRunTimeChecks
    Friend UpdateLastStepVals As Boolean
    Friend NumArtificialTransient As Long
    Private Trans_Exec_Time As Single
    Friend DebugOutput As Boolean
    Friend DebugSummary As Boolean
    Friend DebugDetails As Boolean
    Private ModelCavitation As Boolean
    ''' <summary>
    ''' CheckControlValveFailure reads this to choose its cavitation routine. DVCM runs
    ''' ValveVaporCalculations and DGCM runs ValveCalcDGCM. Any other value runs neither, so only
    ''' the flow and pressure updates happen.
    ''' </summary>
    Private ActiveCavitationModel As cavitationModelEnum
    Private EventsExist As Boolean
    Private TransientStartTimeSeconds As Single
    Private TransientStopTimeSeconds As Single
    Private DeltaTime As Single
    Private DeltaTimeSingleStep As Single
    Private StartTimeStep As Long
    Friend CurrentStep As Long
    Private WriteCount As Long
    ''' <summary>
    ''' CheckControlValveFailure has a parameter with the same name, which shadows this field inside
    ''' that method. Its messages and start times therefore use the caller's argument.
    ''' </summary>
    Friend CurrentTime As Single
    Private NumSavedErrorMessages As Long
    Private SavedErrorMessages() As String
    Private PSI As Single
    Private UserAutoSaveSetting As Boolean
    Private InternalException As Exception
    Private ForceInterfaceRefreshTimer As Stopwatch
    Private ArtificialTransientResolution_RunFlag As Boolean

    ''' <summary>
    ''' Of its ByRef parameters, only mDotValve and State are assigned here. State changes only when
    ''' the failure test below is met; otherwise it keeps the caller's value. cp1, CM2, BP1 and BM2
    ''' are passed unchanged to the flow and vapor routines. The control valve's OverrideState,
    ''' TransientStartTime and start indices are updated according to the failure outcome.
    ''' </summary>
    Private Sub CheckControlValveFailure(ByRef jct As Integer, ByRef CurrentTime As Single,
                                         ByRef LocalValveType As Integer,
                                         ByRef ControlPressure As Double,
                                         ByRef LocalStagnation As Integer, ByRef cp1 As Double, ByRef CM2 As Double,
                                         ByRef BP1 As Double,
                                         ByRef BM2 As Double, ByRef mDotValve As Double, ByRef Up_Pipe As Integer,
                                         ByRef nSecUp As Long,
                                         ByRef Down_Pipe As Integer, ByRef nSecDown As Long,
                                         ByRef State As cvStateEnum, ByRef ShowMessages As Boolean)

        ' TempCV, CVToCalc, DPOPER, RateLimitedCV and DelP are Single. Double results are
        ' narrowed by CSng, so DPOPER is compared with the Double DelC at Single precision.
        Dim TempCV, CVToCalc, DPOPER, RateLimitedCV, DelP As Single
        ' DelC is the pressure drop the valve needs at FullyOpenCV to pass the incoming mDotValve.
        ' The failure test compares the available drop against it.
        Dim DelC, ActualPressure As Double
        ' CVRateLimited starts False as a local default and can only become True inside the
        ' rate-limit block.
        Dim CVRateLimited As Boolean

        Dim ControlValve = JctObj(jct).JControlValve

        ' CVToCalc starts at FullyOpenCV. The DVCM branch without rate limits keeps this value
        ' when DelC is zero.
        CVToCalc = ControlValve.FullyOpenCV

        ' DelC grows with the square of the flow and falls with the square of the Cv. Doubling
        ' mDotValve quadruples DelC, and doubling FullyOpenCV quarters it. A Cv of zero or less
        ' leaves DelC at 0, so the drop test below then fails only when DPOPER is negative.
        If CVToCalc > 0.0# Then
            DelC = mDotValve ^ 2 / CVToCalc ^ 2 / (JctObj(jct).rho * 62.375) /
                        4.964028560100001E-06
        Else
            DelC = 0.0#
        End If


        ' For a rate-limited valve, find the Cv the current flow needs at the present drop, then
        ' keep the change from LastCv within one time step's allowed movement.
        If ControlValve.ApplyClosingRate Or ControlValve.ApplyOpeningRate Then
            CVRateLimited = False

            ' Refresh the junction with the incoming flow before the section stagnation pressures
            ' are read for DelP.
            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

            ' DelP leaves out DP_JctHydro, unlike DPOPER further down, so the two drops differ by
            ' that term.
            DelP = CSng(PipeObj(Up_Pipe).get_PStagSecNew(nSecUp) - PipeObj(Down_Pipe).get_PStagSecNew(nSecDown))

            ' With no forward drop or with reverse flow, no Cv can be back-calculated. A type 0
            ' valve then asks to close fully. Any other type asks to open fully, but asks for zero
            ' if the flow is reversed.
            If DelP <= 0.0# Or mDotValve < 0.0# Then
                If LocalValveType = 0 Then
                    TempCV = 0.0!
                Else
                    TempCV = ControlValve.FullyOpenCV
                    If mDotValve < 0.0# Then
                        TempCV = 0.0#
                    End If
                End If
            Else
                ' This is the inverse of the DelC formula. If DelP equals DelC, TempCV comes out
                ' at FullyOpenCV; if DelP is four times DelC, TempCV is half of FullyOpenCV.
                TempCV = CSng(CommonNumbers.Sqrt((mDotValve ^ 2) / Math.Abs(DelP) / (JctObj(jct).rho * 62.375) /
                         4.964028560100001E-06))
            End If

            ' The percent-open argument is LastCv over FullyOpenCV. For example, LastCv 50 and
            ' FullyOpenCV 100 give 50. With a closing rate of 10 per second and a 0.5 s time step,
            ' the limit is 45. A TempCV of 40 then sets the flag and 45 is used, while a TempCV of
            ' 47 is used as is.
            If TempCV < ControlValve.LastCv And ControlValve.ApplyClosingRate Then
                Dim CurrentValveRate = ControlValve.GetMaxControlValveRate(jct, 0,
                                                                 CSng(ControlValve.LastCv / ControlValve.FullyOpenCV * 100.0#))
                RateLimitedCV = ControlValve.LastCv - CurrentValveRate * ComponentData.SectioningData.TimeStep
                ' The clamp keeps a fast closing rate from driving the limit below a closed valve.
                If RateLimitedCV < 0.0# Then RateLimitedCV = 0.0#
                ' The flag is raised only when the wanted Cv lies beyond this step's limit. A
                ' wanted Cv between the limit and LastCv passes through unchanged.
                If TempCV < RateLimitedCV Then CVRateLimited = True
            ElseIf TempCV > ControlValve.LastCv And ControlValve.ApplyOpeningRate Then
                ' This mirrors the closing case with direction 1. The limit is clamped at
                ' FullyOpenCV, so LastCv 95 plus a step of 10 on a 100 Cv valve gives 100.
                Dim CurrentValveRate = ControlValve.GetMaxControlValveRate(jct, 1,
                                                                 CSng(ControlValve.LastCv / ControlValve.FullyOpenCV * 100.0#))
                RateLimitedCV = ControlValve.LastCv + CurrentValveRate * ComponentData.SectioningData.TimeStep
                If RateLimitedCV > ControlValve.FullyOpenCV Then RateLimitedCV = ControlValve.FullyOpenCV
                If TempCV > RateLimitedCV Then CVRateLimited = True
            End If

            ' RateLimitedCV and the flag are both set only in the two rate branches above.
            ' Whenever the flag is true, RateLimitedCV holds this step's limit, and the uses
            ' below rely on that.
            If CVRateLimited Then
                CVToCalc = RateLimitedCV
            Else
                CVToCalc = TempCV
            End If

            ' Recompute the flow for the chosen Cv. The ByRef mDotValve now carries this value,
            ' and later steps start from it.
            mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc, JctObj(jct).rho,
                                      DP_JctHydro(jct))


            ' Refresh the junction with the new flow so the cavitation routine and DPOPER work
            ' from it.
            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)


            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
            ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
            End If
        Else
            ' Without rate limits only DVCM does any work here, and DGCM is not called in this
            ' path. The Cv back-calculated from DelC recovers FullyOpenCV apart from Single
            ' rounding. With zero flow, DelC is 0 and CVToCalc stays at FullyOpenCV.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                If DelC > 0.0# Then
                    CVToCalc = CSng(CommonNumbers.Sqrt((mDotValve ^ 2) / Math.Abs(DelC) / (JctObj(jct).rho * 62.375) /
                                      4.964028560100001E-06))
                End If
                ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
            End If
        End If

        ' DPOPER is the drop actually available across the junction, with DP_JctHydro added on the
        ' downstream side.
        DPOPER = CSng(PipeObj(Up_Pipe).get_PStagSecNew(nSecUp) -
                 (PipeObj(Down_Pipe).get_PStagSecNew(nSecDown) + DP_JctHydro(jct)))

        ' The valve has lost control when even the fully open valve needs more drop than is
        ' available, or when flow is reversed, or when the rate limit bound this step. For
        ' example, with DelC 10 and DPOPER 8 the test fails. If none of these holds, the method
        ' returns with State unchanged.
        If DPOPER < DelC Or mDotValve < 0.0# Or CVRateLimited Then

            ' Without a closing rate, the flow is zeroed before the state is chosen. With a
            ' closing rate, the rate-limited flow from above is kept.
            If ControlValve.ApplyClosingRate = False Then
                CVToCalc = 0.0#
                mDotValve = 0.0#
            End If

            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
            End If

            ' A LocalValveType other than 0 or 1 matches no case. The flow may then already be
            ' zeroed, but no state is set and no message is added.
            Select Case LocalValveType
                Case 0 ' downstream control valve trying to control downstream
                    ' Stagnation pressure is the default. A LocalStagnation of 1 switches to the
                    ' static pressure of the same section.
                    ActualPressure = PipeObj(Down_Pipe).get_PStagSecNew(nSecDown)

                    If LocalStagnation = 1 Then
                        ActualPressure = GetStaticPressure(Down_Pipe, nSecDown, 0.0!, True)
                    End If

                    ' Downstream pressure above the set point is checked in priority order. An
                    ' active override fails closed, then FailureActionOutlet of 1 fails closed,
                    ' then an opening transient starts opening, and otherwise the valve fails open
                    ' at once. The failed closed outcomes keep the flow from above and do not
                    ' recompute it.
                    If ActualPressure > ControlPressure Then
                        ' Clearing the override back to normal stops the override branch from
                        ' being taken again once this failure is recorded.
                        If ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "override lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexClosing = 0
                        ElseIf ControlValve.FailureActionOutlet = 1 Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime,
                                                                                  "lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexClosing = 0
                        ElseIf ControlValve.TransientExistsOpening = True Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime,
                                                                                  "lost control and started to open"), CurrentTime)
                            State = cvStateEnum.cvStateOpeningTowardsFailure
                            ControlValve.TransientStartTime = CurrentTime
                            ControlValve.StartIndexOpening = 0
                        Else
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime,
                                                                                  "lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ' Failing open takes effect in this step. The flow is recomputed at
                            ' full Cv instead of waiting for a transient.
                            CVToCalc = ControlValve.FullyOpenCV

                            ' When an empty pipe is attached, JctCalcEmptyPipe supplies mDotValve
                            ' and the valve flow formula is skipped.
                            If EmptyPipeConnectedToJct(jct, False, True) Then
                                JctCalcEmptyPipe(jct, True, mDotValve)
                            Else
                                ' A FullyOpenCV of zero or less would make ValveFlowCalc
                                ' meaningless. InteriorPipeFlow is used instead, and the junction
                                ' is treated like plain pipe.
                                If CVToCalc > 0.0# Then
                                    mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                           JctObj(jct).rho, DP_JctHydro(jct))
                                Else
                                    mDotValve = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                                End If

                                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                    ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                                End If
                            End If
                        End If
                    Else
                        ' At or below the set point, the flow is recomputed with the rate-limited
                        ' or fully open Cv before the outcome is chosen. Every outcome below
                        ' therefore starts from this flow, and the failed closed outcome
                        ' recomputes it again at zero.
                        If CVRateLimited Then
                            CVToCalc = RateLimitedCV
                        Else
                            CVToCalc = ControlValve.FullyOpenCV
                        End If

                        If EmptyPipeConnectedToJct(jct, False, True) Then
                            JctCalcEmptyPipe(jct, True, mDotValve)
                        Else
                            If CVToCalc > 0.0# Then
                                mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                       JctObj(jct).rho, DP_JctHydro(jct))
                            Else
                                mDotValve = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                            End If

                            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                            ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                            End If
                        End If

                        If ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "override lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexOpening = 0
                        ElseIf ControlValve.FailureActionInlet = 0 Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexOpening = 0
                        ElseIf ControlValve.TransientExistsClosing Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and started to close"), CurrentTime)
                            State = cvStateEnum.cvStateClosingTowardsFailure
                            ' The closing transient is timed from CurrentTime and restarted from
                            ' its first entry, just as the opening case above.
                            ControlValve.TransientStartTime = CurrentTime
                            ControlValve.StartIndexClosing = 0
                        Else
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ' For failed closed, ValveFlowCalc is called directly with zero Cv.
                            ' There is no InteriorPipeFlow fallback here.
                            CVToCalc = 0.0#

                            If EmptyPipeConnectedToJct(jct, False, True) Then
                                JctCalcEmptyPipe(jct, True, mDotValve)
                            Else
                                mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                          JctObj(jct).rho, DP_JctHydro(jct))

                                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                    ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                                End If
                            End If
                        End If
                    End If
                Case 1 ' upstream control valve trying to control upstream
                    ' The upstream valve checks its upstream section instead. The stagnation or
                    ' static choice follows the same LocalStagnation rule as case 0.
                    ActualPressure = PipeObj(Up_Pipe).get_PStagSecNew(nSecUp)

                    If LocalStagnation = 1 Then
                        ActualPressure = GetStaticPressure(Up_Pipe, nSecUp, 0.0!, True)
                    End If

                    ' And binds tighter than Or, so the test reads as low pressure Or (override
                    ' active And upstream flow not positive). An active override with zero
                    ' upstream flow enters even when the pressure is above the set point. Both Or
                    ' and And evaluate every operand, so get_FlowSecNew is always called.
                    If ActualPressure < ControlPressure Or ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive And PipeObj(Up_Pipe).get_FlowSecNew(nSecUp) <= 0.0# Then
                        If ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "override lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexClosing = 0
                        ElseIf ControlValve.FailureActionInlet = 1 Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime,
                                                                                  "lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexClosing = 0
                        ElseIf ControlValve.TransientExistsOpening Then
                            ' The message says the valve will open fully. The state and start
                            ' bookkeeping match the opening transient of case 0.
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and started to open fully"), CurrentTime)
                            State = cvStateEnum.cvStateOpeningTowardsFailure
                            ControlValve.TransientStartTime = CurrentTime
                            ControlValve.StartIndexOpening = 0
                        Else
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ' Failed open is handled as in case 0, recomputing the flow at full Cv
                            ' with the same empty-pipe and zero-Cv fallbacks.
                            CVToCalc = ControlValve.FullyOpenCV

                            If EmptyPipeConnectedToJct(jct, False, True) Then
                                JctCalcEmptyPipe(jct, True, mDotValve)
                            Else
                                If CVToCalc > 0.0# Then
                                    mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                           JctObj(jct).rho, DP_JctHydro(jct))
                                Else
                                    mDotValve = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                                End If

                                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                    ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                                End If
                            End If
                        End If
                    Else
                        ' As in case 0, the Cv is fixed and the flow recomputed before the outcome
                        ' is chosen from the override, FailureActionOutlet and closing transient
                        ' checks.
                        If CVRateLimited Then
                            CVToCalc = RateLimitedCV
                        Else
                            CVToCalc = JctObj(jct).JControlValve.FullyOpenCV
                        End If


                        If EmptyPipeConnectedToJct(jct, False, True) Then
                            JctCalcEmptyPipe(jct, True, mDotValve)
                        Else
                            If CVToCalc > 0.0# Then
                                mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                       JctObj(jct).rho, DP_JctHydro(jct))
                            Else
                                mDotValve = InteriorPipeFlow(cp1, CM2, BP1, BM2, DP_JctHydro(jct))
                            End If

                            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                            ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                            End If
                        End If

                        If ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "override lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexClosing = 0
                        ElseIf ControlValve.FailureActionOutlet = 0 Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and failed open"), CurrentTime)
                            State = cvStateEnum.cvStateFailedOpen
                            ControlValve.TransientStartTime = 0.0!
                            ControlValve.StartIndexOpening = 0
                        ElseIf ControlValve.TransientExistsClosing Then
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and started to close"), CurrentTime)
                            State = cvStateEnum.cvStateClosingTowardsFailure
                            ControlValve.TransientStartTime = CurrentTime
                            ControlValve.StartIndexClosing = 0
                        Else
                            If ShowMessages Then _
                                JctObj(jct).AddTransientMessage(BuildEventMessage(
                                    jct, CurrentTime, "lost control and failed closed"), CurrentTime)
                            State = cvStateEnum.cvStateFailedClosed
                            ' Failed closed recomputes the flow through ValveFlowCalc at zero Cv,
                            ' with no InteriorPipeFlow fallback, as in case 0.
                            CVToCalc = 0.0#

                            If EmptyPipeConnectedToJct(jct, False, True) Then
                                JctCalcEmptyPipe(jct, True, mDotValve)
                            Else
                                mDotValve = ValveFlowCalc(cp1, CM2, BP1, BM2, CVToCalc,
                                                          JctObj(jct).rho, DP_JctHydro(jct))

                                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0.0!, False, False)

                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                    ValveVaporCalculations(jct, CVToCalc, Up_Pipe, Down_Pipe, cp1, CM2, BP1, BM2)
                                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ValveCalcDGCM(jct, CVToCalc, mDotValve, 0.0#, 0.0#, False)
                                End If
                            End If
                        End If
                    End If
            End Select
        End If
    End Sub

End Module
