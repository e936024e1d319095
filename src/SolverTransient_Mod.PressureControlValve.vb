' Advances one pressure control valve junction through a single transient time step. It first
' picks the pressure setpoint from either normal or override control, converts it for elevation
' when gravity varies, and floors it for the active cavitation model. It then branches on the
' valve's transient state to get flow and an effective Cv. While controlling, the setpoint is
' imposed as a known pressure on the controlled side and the flow is read back. In failed or
' scheduled states, Cv comes from rate limits or time tables and flow follows from the
' characteristic constants. The chosen state, the setpoint and a rate-limited LastCv are written
' back to the valve for the next step.
Imports DevExpress.Utils.Drawing
Imports System.CodeDom
Imports DevExpress.Pdf.Native.BouncyCastle.Utilities
Imports C1.Util.Win.Layout
Imports System.Transactions
Imports System.Drawing.Drawing2D
Imports DevExpress.XtraPrinting.Native
Imports System.Reflection
Imports DevExpress.DashboardWin.Native
Imports DevExpress.XtraRichEdit.Layout
Imports System.Threading

Partial Module SolverTransient_Mod
#Region "Control Valve Pressure"


    ''' <summary>
    ''' Reads and writes shared junction and pipe state (JctObj, PipeObj) for junction jct at
    ''' CurrentTime. It leaves the new state in .TransientState, the setpoint in .LastPressure and
    ''' the Cv to carry forward in .LastCv. The one exception is a stored state of 10, which hands
    ''' the whole step to ValveCalc and returns before any of that bookkeeping.
    ''' </summary>
    Private Sub ControlValvePressureCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        '---------------------------------------------------------------------
        'SUBROUTINE TO CALCULATE FLOW PROPERTIES THROUGH PRESSURE
        'CONTROL VALVES IN TERMS OF A SPECIFIED UPSTREAM OR DOWNSTREAM PRESSURE.
        '---------------------------------------------------------------------
        Dim PressureControlSolver As Double
        Dim Cv As Single
        Dim Kv As Single
        Dim A1 As Double
        Dim A2 As Double
        Dim B1 As Double
        Dim B2 As Double
        Dim QGiven As Double
        Dim Upipe As Integer
        Dim UPsec As Long
        Dim Dpipe As Integer
        Dim DPsec As Long
        Dim PStagDrop As Single
        Dim CvNew As Single
        ' Elapsed time since .TransientStartTime; it is the abscissa used to look up the opening
        ' and closing schedules in TransientData1 and TransientData2.
        Dim CVTime As Single
        ' Raised by any schedule lookup that had to extrapolate; it is copied to the junction's
        ' TransientDataExtrapolated flag at the end of the step.
        Dim CVTimeExtrapolatedData As Boolean
        Dim SmallDPDown As Double = 0.00000001 'Where the control valve solver expects an input velocity
        Dim PCheck As Double 'Downstream static pressure when incorporating vapor pockets

        ' 0 means the pressure downstream of the valve is held and 1 means the pressure upstream
        ' is held; every later branch splits on this value.
        Dim ValveType As Integer
        Dim ValveStagnation As Integer
        Dim OverrideControlSolver As Double ' Used when in override control
        Dim BoundaryFlowSolver As Double
        Dim Index1 As Integer
        Dim OverrideType As Integer
        Dim OverrideStagnation As Integer
        Dim StateNeeded As cvStateEnum
        Dim StateOverride As cvStateEnum
        ' Keeps the failed-closed state so it can be restored if the valve wants to regain control
        ' but the override cannot actually take over.
        Dim SaveState As cvStateEnum
        Dim Message As String
        Dim CvChange As Single
        Dim MaxClosingRate As Single
        Dim MaxOpeningRate As Single
        ' Scratch value for a rate-limited Cv, built from .LastCv plus or minus the maximum rate
        ' times the time step.
        Dim tempCv As Single
        Dim ValveLossParameter As Single


        ' This block only decides the setpoint, the side it applies to and the stagnation flag; no
        ' pipe data is touched until the With block ends.
        With JctObj(jct).JControlValve
            '------------------------------------------------------------------
            'SOLVE FOR FLOW THROUGH THE VALVE USING THE CONTROL VALVE SOLVER:
            'DETERMINE APPROPRIATE PRESSURE LOSS EXPRESSION TO USE
            '------------------------------------------------------------------
            If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                StateNeeded = .TransientState
                ' With override active, the setpoint comes from the override solver and the
                ' override control type. The call passes 2 here, where the normal path passes 1.
                PressureControlSolver = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, -1, .OverrideType, False, False, False, 2, 0)
                ' A high-outlet override behaves like a downstream-controlled valve (0), and a
                ' low-inlet override like an upstream one (1). Any other function leaves ValveType
                ' at its default of 0.
                Select Case .OverrideFunction
                    Case cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure
                        ValveType = 0
                    Case cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure
                        ValveType = 1
                End Select
                ValveStagnation = .OverrideStagnation
            Else
                ' Both branches start from the stored transient state; only the source of the
                ' setpoint differs.
                StateNeeded = .TransientState
                PressureControlSolver = GetControlParameterValue(jct, CurrentTime, .PressureControlSolver, -1, .ControlType, False, False, False, 1, 0)
                ' Returning here skips everything below, including the final write-back of state,
                ' LastPressure and LastCv.
                If .TransientState = 10 Then
                    Call ValveCalc(jct, CurrentTime, True) 'Don't show pressure control specific messages when fully open
                    Exit Sub
                End If
                ValveType = .ValveType
                ValveStagnation = .Stagnation
            End If

            ' When variable gravity is on and ControlType is 0, the value from
            ' GetControlParameterValue is replaced. The raw setpoint field has the side's
            ' elevation subtracted and is scaled by rho and G, then the ambient pressure at that
            ' elevation is added. The test uses .ControlType even on the override path.
            If ComponentData.SystemData.VariableGExists And .ControlType = 0 Then
                If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                    If .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure Then
                        ' Outlet-side settings use elevation index 2 and inlet-side settings use
                        ' index 1, in both the override and the normal branch.
                        PressureControlSolver = (.OverrideControlSolver - JctObj(jct).JctElevation(2)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(2), 0)
                    ElseIf .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure Then
                        PressureControlSolver = (.OverrideControlSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                    End If
                Else
                    'Downstream
                    If ValveType = 0 Then
                        PressureControlSolver = (.PressureControlSolver - JctObj(jct).JctElevation(2)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(2), 0)
                        'Upstream
                    ElseIf ValveType = 1 Then
                        PressureControlSolver = (.PressureControlSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                    End If
                End If
            End If

            ' Keeps the setpoint from going below vapor pressure. DVCM floors it exactly at vapor
            ' pressure, while DGCM floors it 0.001 above. For example, with vapor pressure 0.3 and
            ' a setpoint of 0.1, DVCM gives 0.3 and DGCM gives 0.301.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM And PressureControlSolver < JctObj(jct).VaporPressure Then
                PressureControlSolver = JctObj(jct).VaporPressure
            ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM And PressureControlSolver < JctObj(jct).VaporPressure Then
                PressureControlSolver = JctObj(jct).VaporPressure + 0.001
            End If
        End With

        ' Finds the upstream and downstream pipes and their sections at this junction; every later
        ' PipeObj read or write goes through these four indices.
        Call GetConnectingPipeSectionNums(jct, Upipe, UPsec, Dpipe, DPsec)

        'Get constants used in solving for Cv/Kv during normal transient operation
        Call GetCharacteristicConstants(Upipe, UPsec, Dpipe, DPsec, A1, B1, A2, B2)

        ' The active state decides how Cv and flow are found. StateNeeded may be changed inside a
        ' case and is then stored as the new state after the Select.
        Select Case StateNeeded
            ' Normal control and override control share one path; only the setpoint, ValveType and
            ' ValveStagnation chosen above differ.
            Case cvStateEnum.cvStateControlling, cvStateEnum.cvStateOverrideControl
                With JctObj(jct).JControlValve
                    '------------------------------------------------------------------
                    'SET UP FLOW SOLVER TO USE UPSTREAM OR DOWNSTREAM
                    'WATER LEVEL IN "INFINITE" RESERVOIR DEPENDING UPON
                    'WHICH TYPE OF PRESSURE CONTROL VALVE IT IS.
                    '------------------------------------------------------------------
                    If EmptyPipeConnectedToJct(jct, False, True) Then
                        Call JctCalcEmptyPipe(jct, True, QGiven)
                        GoTo SkipSolver
                    End If

                    If ValveType = 0 Then 'DOWNSTREAM PRESSURE CONTROL VALVE
                        ' For a downstream valve, the setpoint is imposed on the downstream pipe
                        ' first. The stagnation choice is passed as a Boolean that is True when
                        ' ValveStagnation is 0. The upstream pipe can only be updated after this,
                        ' because its flow is read from the downstream result.
                        Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Dpipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                        If ValveStagnation = 1 Then
                            Call CalcLocalLosses(jct, PressureControlSolver, Dpipe) 'TBis call is only to get the SourceSKN values - it calls GetContributingSKN().
                        End If

                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ' Under DGCM the flow for the known downstream pressure is solved
                            ' directly; otherwise it is read from the downstream pipe's first
                            ' section, which the known-pressure update has just set.
                            Call ValveCalcKnownPressureDGCM(jct, 0, PressureControlSolver, 0, QGiven, 0, 0, ValveStagnation)
                        Else
                            QGiven = PipeObj(Dpipe).FlowUpSecNew(DPsec)
                        End If
                        ' Passes that same flow into the upstream pipe, so the flows on the two
                        ' sides of the valve match.
                        Call UpdateData_KnownFlow(jct, QGiven, False, Upipe, 0, False, False)
                    ElseIf ValveType = 1 Then 'UPSTREAM PRESSURE CONTROL VALVE
                        ' Mirror of the downstream case: the setpoint goes on the upstream pipe,
                        ' and the resulting flow at its last section is then pushed into the
                        ' downstream pipe.
                        Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Upipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                        If ValveStagnation = 1 Then
                            Call CalcLocalLosses(jct, PressureControlSolver, Upipe) 'TBis call is only to get the SourceSKN values - it calls GetContributingSKN().
                        End If

                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            Call ValveCalcKnownPressureDGCM(jct, PressureControlSolver, 0, 0, QGiven, 0, 0, ValveStagnation)
                        Else
                            QGiven = PipeObj(Upipe).FlowDnSecNew(UPsec)
                        End If
                        Call UpdateData_KnownFlow(jct, QGiven, False, Dpipe, 0, False, False)
                    End If
SkipSolver:
                    ' Reached both after a normal solve and from the empty-pipe shortcut. It gets
                    ' the setpoint, the characteristic constants, the flow and the section
                    ' indices, and it decides whether the valve can keep control.
                    Call CheckControlValveFailure(jct, CurrentTime, ValveType, PressureControlSolver, ValveStagnation, A1, B1, A2, B2, QGiven, Upipe, UPsec, Dpipe, DPsec, StateNeeded, True)


                    ' PStagDrop here holds upstream minus downstream stagnation pressure plus
                    ' DP_JctHydro, which is the drop across the valve.
                    PStagDrop = PipeObj(Upipe).PStagSecNew(UPsec) - PipeObj(Dpipe).PStagSecNew(DPsec) + DP_JctHydro(jct)

                    ' Cv is derived from flow and pressure drop as QGiven / (rho * 0.00222801) /
                    ' sqrt(PStagDrop * 62.375 / rho). With rho 62.375, QGiven 1.38972 and PStagDrop
                    ' 100, the first quotient is 10 and the root is 10, so Cv is 1. The same
                    ' expression recurs wherever Cv is derived from flow.
                    Cv = QGiven / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5

                    ' A negative FullyOpenCV turns this cap off. When the cap applies, the flow is
                    ' recomputed from the capped Cv so that flow and Cv stay consistent.
                    If (Cv > .FullyOpenCV) And (.FullyOpenCV >= 0.0#) Then
                        Cv = .FullyOpenCV
                        'can't use control solver from valve data flow, must reverse the process and get Flow that produces the Cv reduced in the control solver
                        'this will fix the oscilation because state 2 will be forced when P is less than the Pconrol solver since the Q and P' are iterating together
                        QGiven = ValveFlowCalc(A1, B1, A2, B2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                    ElseIf Cv < 0.0 Then
                        Cv = 0
                        QGiven = InteriorPipeFlow(A1, B1, A2, B2, DP_JctHydro(jct))
                    ElseIf (ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM) And (ValveType = 1) And (StateNeeded = cvStateEnum.cvStateControlling) Then
                        Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Upipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                        If ValveStagnation = 1 Then
                            Call CalcLocalLosses(jct, PressureControlSolver, Upipe)
                        End If

                        ' PCheck keeps the upstream stagnation pressure that results from imposing
                        ' the setpoint. It is the reference the loop below tries to get back to.
                        PCheck = PipeObj(Upipe).PStagSecNew(UPsec)
                        QGiven = PipeObj(Upipe).FlowDnSecNew(UPsec)

                        'First solve for QGven - assuming that PStagDown = PControlSolver
                        Call UpdateData_KnownFlow(jct, QGiven, False, Dpipe, 0, False, False)

                        'If there is an intermediate vapor pocket in Dpipe or if the pressure downstream is flowing full - if any velocity is negative or a vapor pocket exists in SKN then use the stagnation pressure in the control solver
                        If PipeObj(Dpipe).PStagSecNew(DPsec) < PipeObj(Dpipe).vp(1) Or PipeObj(Dpipe).VVSecOld(DPsec, True) > 0.0# Then
                            PStagDrop = PCheck - PipeObj(Dpipe).vp(1) + DP_JctHydro(jct)
                        Else
                            PStagDrop = PCheck - PipeObj(Dpipe).PStagSecNew(DPsec) + DP_JctHydro(jct)
                        End If

                        ' A drop that is zero or negative cannot give a Cv from the formula, so
                        ' the fully open Cv is used instead.
                        If PStagDrop > 0.0# Then
                            Cv = QGiven / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5
                        Else
                            Cv = .FullyOpenCV
                        End If

                        'Call the vapor pocket General calculations
                        Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)

                        'Iterate again for PStagDrop since now we will use the vapor pocket pressure...
                        If Not NearRealNumbers(PipeObj(Upipe).PStagSecNew(UPsec), PCheck, 0.999) Or PipeObj(Dpipe).VVSecNew(DPsec) > 0.0# Then
                            'set for 1st iteration
                            For Index1 = 1 To 15
                                ' Up to 15 passes: re-impose the setpoint, rebuild the drop and
                                ' the Cv from the new upstream flow, and run the vapor routine
                                ' again. The loop stops early once the upstream stagnation
                                ' pressure is within the 0.999 tolerance of PCheck.
                                Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Upipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                                If ValveStagnation = 1 Then
                                    Call CalcLocalLosses(jct, PressureControlSolver, Upipe)
                                End If
                                ' This drop uses the downstream stagnation pressure directly,
                                ' without the vapor-pressure substitution used in the first pass.
                                PStagDrop = PipeObj(Upipe).PStagSecNew(UPsec) - PipeObj(Dpipe).PStagSecNew(DPsec) + DP_JctHydro(jct)
                                Cv = PipeObj(Upipe).FlowDnSecNew(UPsec) / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5

                                'Call the vapor pocket General calculations
                                Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)

                                If NearRealNumbers(PipeObj(Upipe).PStagSecNew(UPsec), PCheck, 0.999) Then
                                    Exit For
                                End If
                            Next Index1
                        End If

                    End If
                End With

            ' A failed-open valve either steps toward full open by the maximum opening rate, or
            ' jumps straight to full open. For example, with LastCv 40, FullyOpenCV 100, a
            ' returned rate of 10 and a time step of 0.5, the rate is looked up at 40 percent and
            ' Cv becomes 45.
            Case cvStateEnum.cvStateFailedOpen, cvStateEnum.cvStateFailedOpenPermanent
                With JctObj(jct).JControlValve
                    If JctObj(jct).JControlValve.ApplyOpeningRate = True Then
                        MaxOpeningRate = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV) * 100.0)
                        Cv = .LastCv + MaxOpeningRate * ComponentData.SectioningData.TimeStep
                        If Cv > .FullyOpenCV Then Cv = .FullyOpenCV
                    Else
                        Cv = .FullyOpenCV
                    End If
                End With

                ' An empty connected pipe takes over the flow calculation; otherwise the flow
                ' follows from Cv.
                If EmptyPipeConnectedToJct(jct, False, True) Then
                    Call JctCalcEmptyPipe(jct, True, QGiven)
                Else
                    ' A Cv of zero is treated as a closed valve, using the InteriorPipeFlow form.
                    If Cv > 0.0# Then
                        QGiven = ValveFlowCalc(A1, B1, A2, B2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                    Else
                        QGiven = InteriorPipeFlow(A1, B1, A2, B2, DP_JctHydro(jct))
                    End If
                    ' Under DGCM the pressures are solved from Cv before the flow update. Under
                    ' DVCM the vapor routine runs after it. The flow update passes pipe 0 instead
                    ' of naming one side.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then Call ValveCalcDGCM(jct, Cv, QGiven, 0, DP_JctHydro(jct), False) 'Calculate the pressures based on the Cv
                    Call UpdateData_KnownFlow(jct, QGiven, False, 0, 0, False, False)
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)
                End If
                ' Only the non-permanent failed-open state can recover; a permanent failure stays
                ' failed open.
                If StateNeeded = cvStateEnum.cvStateFailedOpen Then
                    With JctObj(jct).JControlValve
                        Select Case ValveType
                            Case 0  'Downstream is controlled
                                ' The valve regains control if it can hold the setpoint at the
                                ' current Cv. With a closing schedule defined, it first follows
                                ' that schedule from CurrentTime with its index reset. Without
                                ' one, it goes straight to controlling. The upstream case below
                                ' uses the same logic.
                                If ControlValveCanControl(jct, PressureControlSolver, Cv, ValveType, ValveStagnation) Then
                                    If .TransientExistsClosing Then
                                        StateNeeded = cvStateEnum.cvStateClosingTowardsControl
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to regain control"), CurrentTime)
                                        .TransientStartTime = CurrentTime
                                        .StartIndexClosing = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        StateNeeded = cvStateEnum.cvStateControlling
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                                    End If
                                End If
                            Case 1  'Upstream is controlled
                                If ControlValveCanControl(jct, PressureControlSolver, Cv, ValveType, ValveStagnation) Then
                                    If .TransientExistsClosing Then
                                        StateNeeded = cvStateEnum.cvStateClosingTowardsControl
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to regain control"), CurrentTime)
                                        .TransientStartTime = CurrentTime
                                        .StartIndexClosing = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        StateNeeded = cvStateEnum.cvStateControlling
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                                    End If
                                End If
                        End Select
                    End With
                End If

            ' A failed-closed valve either steps toward zero by the maximum closing rate, or shuts
            ' at once with zero flow. For example, with LastCv 30, a returned rate of 20 and a
            ' time step of 0.5, Cv becomes 20, and it would floor at 0 if the step went past zero.
            Case cvStateEnum.cvStateFailedClosed, cvStateEnum.cvStateFailedClosedPermanent
                With JctObj(jct).JControlValve
                    If JctObj(jct).JControlValve.ApplyClosingRate = True Then
                        MaxClosingRate = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV) * 100.0)
                        Cv = .LastCv - MaxClosingRate * ComponentData.SectioningData.TimeStep
                        If Cv < 0.0# Then Cv = 0.0#
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ' Under DGCM the flow is left to ValveCalcDGCM; otherwise it comes
                            ' from the Cv and the characteristic constants.
                            Call ValveCalcDGCM(jct, Cv, QGiven, 0, DP_JctHydro(jct), False) 'Calculate the pressures based on the Cv
                        Else
                            QGiven = ValveFlowCalc(A1, B1, A2, B2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                        End If
                    Else
                        Cv = 0.0#
                        QGiven = 0.0
                    End If
                End With
                Call UpdateData_KnownFlow(jct, QGiven, False, 0, 0, False, False)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)

                ' Only the non-permanent failed-closed state is checked for recovery.
                If StateNeeded = cvStateEnum.cvStateFailedClosed Then
                    With JctObj(jct).JControlValve
                        Select Case ValveType
                            Case 0  'Downstream is controlled
                                ' A downstream-controlled valve that is shut regains control once
                                ' the downstream stagnation pressure falls below the setpoint,
                                ' because it must then open to raise it.
                                If PipeObj(Dpipe).PStagSecNew(DPsec) < PressureControlSolver Then
                                    SaveState = StateNeeded
                                    If .TransientExistsOpening Then
                                        StateNeeded = cvStateEnum.cvStateOpeningTowardsControl
                                        Message = "started to regain control"
                                        .TransientStartTime = CurrentTime
                                        .StartIndexOpening = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        Message = "regained control"
                                        StateNeeded = cvStateEnum.cvStateControlling
                                        ' When there is no opening schedule, the starting Cv is
                                        ' still rate limited from LastCv if an opening rate
                                        ' applies; otherwise it is set to fully open.
                                        If .ApplyOpeningRate = True Then
                                            MaxOpeningRate = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV) * 100.0)
                                            Cv = .LastCv + MaxOpeningRate * ComponentData.SectioningData.TimeStep
                                            If Cv > .FullyOpenCV Then Cv = .FullyOpenCV
                                        Else
                                            Cv = .FullyOpenCV
                                        End If
                                    End If
                                    ' When an override function is configured, the intended state
                                    ' is stored first so that the override state check sees it. If
                                    ' the override becomes active and can control starting from Cv
                                    ' 0, the message is posted and the stored state is used.
                                    ' Otherwise the valve returns to the saved failed-closed state
                                    ' and the override is reset to normal.
                                    If .OverrideFunction <> 0 Then
                                        'It wants to regain control, but it can't until it exits override control
                                        .TransientState = StateNeeded
                                        'Check if we are in override control in TM, during failure and in which port or ports
                                        Call CheckCVOverrideStateChange(jct, CurrentTime, False, Message)
                                        If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                                            'Set up the control parameters for control
                                            OverrideControlSolver = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, -1, .OverrideType, False, False, False, 2, 0)

                                            Select Case .OverrideFunction
                                                Case cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure
                                                    OverrideType = 0
                                                Case cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure
                                                    OverrideType = 1
                                            End Select
                                            OverrideStagnation = .OverrideStagnation
                                            Cv = 0.0#
                                            If ControlValveCanControl(jct, OverrideControlSolver, Cv, OverrideType, OverrideStagnation) Then
                                                Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                                StateNeeded = .TransientState
                                            Else
                                                StateNeeded = SaveState
                                                .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                                            End If
                                        Else
                                            Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                            StateNeeded = .TransientState
                                        End If
                                    Else
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                    End If
                                ' Even while the downstream pressure does not call for opening, a
                                ' configured low-inlet override is tested from a closed valve (Cv
                                ' 0). If it can control, a separate override message is posted.
                                ElseIf .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure Then
                                    'Check if the Override function is holding the valve closed
                                    OverrideControlSolver = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, -1, .OverrideType, False, False, False, 2, 0)
                                    OverrideType = 1
                                    OverrideStagnation = .OverrideStagnation
                                    Cv = 0.0#
                                    If ControlValveCanControl(jct, OverrideControlSolver, Cv, OverrideType, OverrideStagnation) Then
                                        Message = "override regained control"
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                        StateNeeded = .TransientState
                                    End If
                                End If
                            Case 1  'Upstream is controlled
                                ' An upstream-controlled valve that is shut regains control once
                                ' the upstream stagnation pressure rises above the setpoint. The
                                ' rest of this case mirrors the downstream one.
                                If PipeObj(Upipe).PStagSecNew(UPsec) > PressureControlSolver Then
                                    SaveState = StateNeeded
                                    If .TransientExistsOpening Then
                                        StateNeeded = cvStateEnum.cvStateOpeningTowardsControl
                                        Message = "started to regain control"
                                        .TransientStartTime = CurrentTime
                                        .StartIndexOpening = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        StateNeeded = cvStateEnum.cvStateControlling
                                        Message = "regained control"
                                        If .ApplyOpeningRate = True Then
                                            MaxOpeningRate = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV) * 100.0)
                                            Cv = .LastCv + MaxOpeningRate * ComponentData.SectioningData.TimeStep
                                            If Cv > .FullyOpenCV Then Cv = .FullyOpenCV
                                        Else
                                            Cv = .FullyOpenCV
                                        End If
                                    End If
                                    If .OverrideFunction <> 0 Then
                                        .TransientState = StateNeeded
                                        Call CheckCVOverrideStateChange(jct, CurrentTime, False, Message)
                                        If .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                                            OverrideControlSolver = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, -1, .OverrideType, False, False, False, 2, 0)
                                            Select Case .OverrideFunction
                                                Case cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure
                                                    OverrideType = 0
                                                Case cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure
                                                    OverrideType = 1
                                            End Select
                                            OverrideStagnation = .OverrideStagnation
                                            Cv = 0.0#
                                            If ControlValveCanControl(jct, OverrideControlSolver, Cv, OverrideType, OverrideStagnation) Then
                                                Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                                StateNeeded = .TransientState
                                            Else
                                                StateNeeded = SaveState
                                                .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                                            End If
                                        Else
                                            Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                            StateNeeded = .TransientState
                                        End If
                                    Else
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                    End If
                                ' In this case the override tested while the valve stays shut is
                                ' the high-outlet one, given as type 0.
                                ElseIf .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure Then
                                    'Check if the Override function is holding the valve closed
                                    OverrideControlSolver = GetControlParameterValue(jct, CurrentTime, .OverrideControlSolver, -1, .OverrideType, False, False, False, 2, 0)
                                    OverrideType = 0
                                    OverrideStagnation = .OverrideStagnation
                                    Cv = 0.0#
                                    If ControlValveCanControl(jct, OverrideControlSolver, Cv, OverrideType, OverrideStagnation) Then
                                        Message = "override regained control"
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, Message), CurrentTime)
                                        StateNeeded = .TransientState
                                    End If
                                End If
                        End Select
                    End With
                End If

            ' While closing toward failure, Cv comes from the closing table (TransientData1) at
            ' the elapsed time. LossType 0 reads Cv itself, 7 reads a K value and converts it, and
            ' 1 maps the value through CvFromParameter. With a percent-dependent table, types 0
            ' and 7 scale by the fully open value: for example, FullyOpenCV 200 and a table value
            ' of 0.25 give Cv 50.
            Case cvStateEnum.cvStateClosingTowardsFailure
                With JctObj(jct).JControlValve
                    CVTime = CurrentTime - .TransientStartTime
                    Select Case .LossType
                        Case 0    'Minor Loss Parameter
                            If .PctDependentValuesFailure = 1 Then
                                ' Any LossType other than 0, 7 or 1 leaves Cv at its starting
                                ' value of zero, which leads to the failed-closed transition
                                ' below.
                                Cv = .FullyOpenCV * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                            Else
                                Cv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                            End If
                        Case 7    'Minor Loss coefficient K
                            If .PctDependentValuesFailure = 1 Then
                                Kv = Cv_To_Kv(.FullyOpenCV) * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                            Else
                                Kv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                            End If
                            Cv = Kv_To_Cv(Kv)
                        Case 1    'opening % open absolute
                            If .PctDependentValuesFailure = 1 Then
                                ValveLossParameter = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, True, False)
                            Else
                                ValveLossParameter = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, True, False)
                            End If
                            Cv = CvFromParameter(ValveLossParameter, .LossType, jct)
                    End Select

                    ' Reaching zero Cv ends the schedule. The state becomes failed closed, the
                    ' start time is cleared and the flow is set to zero.
                    If Cv <= 0.0# Then
                        StateNeeded = cvStateEnum.cvStateFailedClosed
                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "lost control and failed closed"), CurrentTime)
                        Cv = 0.0#
                        .TransientStartTime = 0
                        QGiven = 0.0#
                    ElseIf Cv > 0.0# Then
                        QGiven = ValveFlowCalc(A1, B1, A2, B2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                    End If
                    ' Under DGCM the pressures are solved from Cv even when Cv is zero.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        Call ValveCalcDGCM(jct, Cv, QGiven, 0, DP_JctHydro(jct), False) 'Calculate the pressures based on the Cv
                    End If

                    If EmptyPipeConnectedToJct(jct, False, True) Then
                        Call JctCalcEmptyPipe(jct, True, QGiven)
                    Else
                        Call UpdateData_KnownFlow(jct, QGiven, False, 0, 0, False, False)

                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)
                    End If

                End With

                ' A valve that is still closing toward failure may catch the setpoint early. If
                ' so, it either switches to the opening schedule from now or returns to control at
                ' once.
                If StateNeeded = cvStateEnum.cvStateClosingTowardsFailure Then
                    With JctObj(jct).JControlValve
                        Select Case ValveType
                            Case 0  'Downstream is controlled
                                If ControlValveCanControl(jct, PressureControlSolver, Cv, ValveType, ValveStagnation) Then
                                    If .TransientExistsOpening Then
                                        StateNeeded = cvStateEnum.cvStateOpeningTowardsControl
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to regain control"), CurrentTime)
                                        .TransientStartTime = CurrentTime
                                        .StartIndexOpening = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                                        StateNeeded = cvStateEnum.cvStateControlling
                                    End If
                                End If
                            Case 1  'Upstream is controlled
                                If ControlValveCanControl(jct, PressureControlSolver, Cv, ValveType, ValveStagnation) Then
                                    If .TransientExistsOpening Then
                                        StateNeeded = cvStateEnum.cvStateOpeningTowardsControl
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to regain control"), CurrentTime)
                                        .TransientStartTime = CurrentTime
                                        .StartIndexOpening = 0 ' Startup time has to go back to zero to set new start values
                                    Else
                                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                                        StateNeeded = cvStateEnum.cvStateControlling
                                    End If
                                End If
                        End Select
                    End With
                End If

            ' In these three scheduled transitions, the scheduled Cv is compared against the Cv
            ' that direct control would need, to decide when control takes over.
            Case cvStateEnum.cvStateOpeningTowardsFailure, cvStateEnum.cvStateOpeningTowardsControl, cvStateEnum.cvStateClosingTowardsControl
                With JctObj(jct).JControlValve
                    CVTime = CurrentTime - .TransientStartTime

                    ' Opening states read TransientData2 with StartIndexOpening; closing toward
                    ' control reads TransientData1 with StartIndexClosing. The LossType handling
                    ' matches the failure schedule above.
                    If StateNeeded = cvStateEnum.cvStateOpeningTowardsControl Or StateNeeded = cvStateEnum.cvStateOpeningTowardsFailure Then
                        Select Case .LossType
                            Case 0    'Minor Loss Parameter
                                If .PctDependentValuesFailure = 1 Then
                                    Cv = .FullyOpenCV * JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, False, False)
                                Else
                                    Cv = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, False, False)
                                End If
                            Case 7    'Minor Loss coefficient K
                                If .PctDependentValuesFailure = 1 Then
                                    Kv = Cv_To_Kv(.FullyOpenCV) * JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, False, False)
                                Else
                                    Kv = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, False, False)
                                End If
                                Cv = Kv_To_Cv(Kv)
                            Case 1    'opening % open absolute
                                If .PctDependentValuesFailure = 1 Then
                                    ValveLossParameter = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, True, False)
                                Else
                                    ValveLossParameter = JctObj(jct).TransientData2.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexOpening, CVTimeExtrapolatedData, True, False)
                                End If
                                Cv = CvFromParameter(ValveLossParameter, .LossType, jct)
                        End Select
                    ElseIf StateNeeded = cvStateEnum.cvStateClosingTowardsControl Then
                        Select Case .LossType
                            Case 0    'Minor Loss Parameter
                                If .PctDependentValuesFailure = 1 Then
                                    Cv = .FullyOpenCV * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                                Else
                                    Cv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                                End If
                            Case 7    'Minor Loss coefficient K
                                If .PctDependentValuesFailure = 1 Then
                                    Kv = Cv_To_Kv(.FullyOpenCV) * JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                                Else
                                    Kv = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, False, False)
                                End If
                                Cv = Kv_To_Cv(Kv)
                            Case 1    'opening % open absolute
                                If .PctDependentValuesFailure = 1 Then
                                    ValveLossParameter = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, True, False)
                                Else
                                    ValveLossParameter = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CVTime, 1, AllowExtrapolation, .StartIndexClosing, CVTimeExtrapolatedData, True, False)
                                End If
                                Cv = CvFromParameter(ValveLossParameter, .LossType, jct)
                        End Select
                    End If

                    ' The setpoint is imposed exactly as in the controlling case. The resulting
                    ' flow and drop show what Cv the controller would need; this solve may be
                    ' replaced below.
                    If EmptyPipeConnectedToJct(jct, False, True) Then
                        Call JctCalcEmptyPipe(jct, True, QGiven)
                    Else
                        If ValveType = 0 Then 'DOWNSTREAM PRESSURE CONTROL VALVE
                            Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Dpipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                            If ValveStagnation = 1 Then
                                Call CalcLocalLosses(jct, PressureControlSolver, Dpipe)
                            End If

                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                Call ValveCalcKnownPressureDGCM(jct, 0, PressureControlSolver, 0, QGiven, 0, 0, ValveStagnation)
                            Else
                                QGiven = PipeObj(Dpipe).FlowUpSecNew(DPsec)
                            End If
                            Call UpdateData_KnownFlow(jct, QGiven, False, Upipe, 0, False, False)
                        ElseIf ValveType = 1 Then 'UPSTREAM PRESSURE CONTROL VALVE
                            Call UpdateData_KnownPressure(jct, PressureControlSolver, False, Upipe, False, False, ValveStagnation = 0, 0, 0, 0, 0, Nothing)
                            If ValveStagnation = 1 Then
                                Call CalcLocalLosses(jct, PressureControlSolver, Upipe)
                            End If

                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                Call ValveCalcKnownPressureDGCM(jct, PressureControlSolver, 0, 0, QGiven, 0, 0, ValveStagnation)
                            Else
                                QGiven = PipeObj(Upipe).FlowDnSecNew(UPsec)
                            End If
                            Call UpdateData_KnownFlow(jct, QGiven, False, Dpipe, 0, False, False)
                        End If
                    End If

                    ' The Cv needed by control is computed only when the drop is above
                    ' SmallDPDown; otherwise CvNew is set to -1.
                    PStagDrop = PipeObj(Upipe).PStagSecNew(UPsec) - PipeObj(Dpipe).PStagSecNew(DPsec) + DP_JctHydro(jct)
                    If PStagDrop > SmallDPDown Then 'has less velocity than the controlVALVESOlver
                        CvNew = QGiven / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5
                    Else
                        CvNew = -1
                    End If

                    ' Since And binds tighter than Or, control takes over when an opening valve
                    ' needs less Cv than scheduled, or a closing valve needs more. For example,
                    ' opening with a scheduled Cv of 30 and a CvNew of 25 regains control. A CvNew
                    ' of -1 while opening also regains control. In the opening-toward-failure
                    ' state the schedule is always kept.
                    If CvNew < Cv And StateNeeded = cvStateEnum.cvStateOpeningTowardsControl Or CvNew > Cv And StateNeeded = cvStateEnum.cvStateClosingTowardsControl Then
                        Call JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "regained control"), CurrentTime)
                        StateNeeded = cvStateEnum.cvStateControlling
                    Else
                        ' When the schedule wins, the setpoint-based pipe values are replaced by a
                        ' flow computed from the scheduled Cv. A Cv of zero gives zero flow.
                        If Cv > 0.0# Then
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                Call ValveCalcDGCM(jct, Cv, QGiven, 0, DP_JctHydro(jct), False) 'Calculate the pressures based on the Cv
                            Else
                                QGiven = ValveFlowCalc(A1, B1, A2, B2, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                            End If
                        Else
                            QGiven = 0.0#
                        End If
                        If EmptyPipeConnectedToJct(jct, False, True) Then
                            Call JctCalcEmptyPipe(jct, True, QGiven)
                        Else
                            Call UpdateData_KnownFlow(jct, QGiven, False, 0, 0, False, False)
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, Cv, Upipe, Dpipe, A1, B1, A2, B2)
                        End If
                    End If
                End With

        End Select

        ' Under DVCM, after every state, any adjacent section whose static pressure is below vapor
        ' pressure has its stagnation pressure reset to the value for static pressure at vapor
        ' pressure.
        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
            With PipeObj(Upipe)
                If GetStaticPressure(Upipe, UPsec, .vp(1), False) < .vp(1) Then
                    'Lock static pressure in the vapor section and below at .vp(1)
                    .PStagSecNew(UPsec) = GetStagnationPressure(.vp(1), Upipe, UPsec)
                End If
            End With

            With PipeObj(Dpipe)
                If GetStaticPressure(Dpipe, DPsec, .vp(1), False) < .vp(1) Then
                    'Lock static pressure in the vapor section and below at .vp(1)
                    .PStagSecNew(DPsec) = GetStagnationPressure(.vp(1), Dpipe, DPsec)
                End If
            End With
        End If

        ' This only ever sets the junction flag; nothing in this routine clears it.
        If CVTimeExtrapolatedData = True Then JctObj(jct).TransientDataExtrapolated = True

        With JctObj(jct).JControlValve

            ' Everything that changed StateNeeded above takes effect only here. The setpoint used
            ' this step is kept in LastPressure.
            .TransientState = StateNeeded
            .LastPressure = PressureControlSolver

            ' LastCv is the starting point for the next step's rate limits. Its rule depends on
            ' the final state, not on the state the step started in.
            Select Case StateNeeded
                Case cvStateEnum.cvStateFailedClosed, cvStateEnum.cvStateFailedClosedPermanent
                    ' The same ramp as used earlier is applied from LastCv, so LastCv moves one
                    ' time step's worth toward zero, or straight to zero without a closing rate.
                    If .ApplyClosingRate Then
                        MaxClosingRate = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV) * 100.0)
                        tempCv = .LastCv - MaxClosingRate * ComponentData.SectioningData.TimeStep
                        If tempCv < 0 Then tempCv = 0
                        .LastCv = tempCv
                    Else
                        .LastCv = 0.0#
                    End If

                Case cvStateEnum.cvStateFailedOpen, cvStateEnum.cvStateFailedOpenPermanent
                    ' Moves LastCv one opening step toward full open, or straight to full open
                    ' without an opening rate.
                    If .ApplyOpeningRate Then
                        MaxOpeningRate = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV) * 100.0)
                        tempCv = .LastCv + MaxOpeningRate * ComponentData.SectioningData.TimeStep
                        If tempCv > .FullyOpenCV Then tempCv = .FullyOpenCV
                        .LastCv = tempCv
                    Else
                        .LastCv = .FullyOpenCV
                    End If
                ' For states numbered 4 to 7, the Cv chosen in this step is kept as is.
                Case 4 To 7
                    .LastCv = Cv

                Case Else
                    ' For every other state, Cv is recomputed from the final flow and the
                    ' stagnation drop across the valve.
                    PStagDrop = PipeObj(Upipe).PStagSecNew(UPsec) - PipeObj(Dpipe).PStagSecNew(DPsec) + DP_JctHydro(jct)

                    'Due to artifacts during the response of the model changing the valve Cv dynamically and to simplify the controller algorithm in the order in which code is called
                    'we will not allow the valve to choke per the proper equation while under control.

                    If PStagDrop > SmallDPDown Then
                        ' Without rate limits, LastCv is the Cv recomputed from flow, unless the
                        ' solver's own Cv is positive and no larger; the smaller of the two is
                        ' kept. For example, a recomputed 12 and a solver Cv of 10 give 10.
                        If Not .ApplyOpeningRate And Not .ApplyClosingRate Then
                            .LastCv = QGiven / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5
                            'Ensure that the control CV is never smaller than the Cv calculated by the control
                            'This ensures that the valve found by the solver is set and that we never decrease the Cv
                            If Cv <= .LastCv And Cv > 0.0 Then
                                .LastCv = Cv
                            End If

                        Else 'use the control output for rate calcs

                            ' With rate limits, the recomputed Cv may differ from LastCv by at
                            ' most one step of the allowed rate. For example, with LastCv 50,
                            ' FullyOpenCV 100, a returned opening rate of 4 and a time step of
                            ' 0.5, a recomputed 60 is capped at 52.
                            Cv = QGiven / (JctObj(jct).rho * 0.0022280100000000003) / (PStagDrop * 62.375 / JctObj(jct).rho) ^ 0.5
                            If .ApplyOpeningRate = True And Cv > .LastCv Then
                                MaxOpeningRate = .GetMaxControlValveRate(jct, 1, (.LastCv / .FullyOpenCV) * 100.0)
                                tempCv = .LastCv + MaxOpeningRate * ComponentData.SectioningData.TimeStep
                                If Cv > tempCv Then Cv = tempCv
                            ElseIf .ApplyClosingRate = True And Cv < .LastCv Then
                                MaxClosingRate = .GetMaxControlValveRate(jct, 0, (.LastCv / .FullyOpenCV) * 100.0)
                                tempCv = .LastCv - MaxClosingRate * ComponentData.SectioningData.TimeStep
                                If Cv < tempCv Then Cv = tempCv
                            End If
                            .LastCv = Cv
                        End If
                    Else
                        'Set .LasCv to negative so will not pass the tie state check
                        .LastCv = -1
                        ' When the drop is too small to derive a Cv, the Cv already chosen is kept
                        ' if both adjacent sections are at or below vapor pressure. Otherwise zero
                        ' flow gives a LastCv of 0, and any other flow keeps Cv.
                        If GetStaticPressure(Upipe, UPsec, 0.0#, False) <= PipeObj(Upipe).vp(1) And GetStaticPressure(Dpipe, DPsec, 0.0#, False) <= PipeObj(Dpipe).vp(1) Then
                            'Do not check for flow since we are at a Dynamic Head control state (state 2) and we are controlling at the .FullyOpen Value to be conservative
                            .LastCv = Cv
                        ElseIf QGiven = 0.0 Then
                            ' A valve that passed no flow this step is recorded as fully shut for
                            ' the next step's rate limits.
                            .LastCv = 0.0#
                        Else
                            .LastCv = Cv
                        End If

                    End If
            End Select
        End With
    End Sub

#End Region

End Module
