' Advances one air valve junction by one transient time step. A closed valve either treats its
' trapped gas pocket as an accumulator or solves the junction as lossless. An open valve runs a
' damped Newton iteration on the ratio of gas pressure to external pressure. Both paths use the
' pipe end characteristic constants A, B, C and D and hand their result back through
' UpdateData_KnownPressure or UpdateData_KnownFlow. Each call starts from the values the previous
' call left on JctObj(jct).JAirValve, such as Zone, DelayTimer, GasMass, GasVolume, GasPressure,
' PRatio, LastFlowIn and LastLiquidFlowOut. Solver failures and exceptions set
' TransientSolverError rather than propagating.
Option Strict Off
Option Explicit On


Partial Module SolverTransient_Mod

#Region "Air Valve Calculation"

    ''' <summary>
    ''' jct selects the junction whose JAirValve state is read and rewritten; CurrentTime is used
    ''' only to stamp the opened, closed and orifice event messages. Neither ByRef argument is
    ''' assigned here.
    ''' </summary>
    Private Sub AirValveCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        ' Characteristic constants of the connected pipe ends, filled by
        ' GetCharacteristicConstants; C and D are tested for zero before any division by them.
        Dim A, B, C As Double
        Dim D As Double
        Dim UpPipe As Integer
        Dim DnPipe As Integer
        ' Station of each pipe that touches the junction; for partially filled pipes it is
        ' replaced below by the liquid level station.
        Dim WhichEndUp, WhichEndDn As Long
        Dim SumC, SumCV As Double

        Try

            Dim Flow As Double
            Dim UpRho, DnRho As Single
            Dim dResidual_dPRatio As Double
            Dim Ptemp As Double
            Dim UpFlowOld, DnFlowOld As Double
            Dim rho As Single
            Dim C1, C2, C3, C4 As Double
            ' Passed to UpdateData_KnownPressure in the accumulator branch; it is only ever set to
            ' False here.
            Dim First As Boolean
            Dim tol As Single
            Dim ValveOpen As Boolean
            Dim WasOpen As Boolean

            Dim Residual As Double
            Dim MaxSolverIters As Long
            Dim dP_Iter As Double

            ' Floor for newPRatio, set from vapor pressure under DVCM or to a tiny positive value,
            ' so fractional powers of the ratio stay defined.
            Dim MinAllowedPressureRatio As Double
            Dim NewGasVolume, CurrentValveFlow As Double

            ' Counts restarts of the Newton solve from a new starting ratio; after ten restarts
            ' without convergence an error is recorded.
            Dim NumOuterLoops As Long
            ' Previous intermediate orifice flag, kept so that a change in state can be reported
            ' as an event message.
            Dim UseIntOrificeLast As Boolean
            Dim CurrentFlowOut As Double

            'get these skipped warnings out of the way
            NumOuterLoops = 0

            'Get pipes connected to jct
            GetConnectingPipeSectionNums(jct, UpPipe, WhichEndUp, DnPipe, WhichEndDn)

            ' When a pipe reports PartialPipeStatus 3 or higher, its liquid level station is used
            ' in place of the end station, so the characteristic constants and end flows below are
            ' read at the liquid front.
            If UpPipe > 0 Then
                With PipeObj(UpPipe)
                    If .PartialPipeStatus >= 3 Then
                        WhichEndUp = .CurrentLiquidLevelStation
                    End If
                End With
            End If

            If DnPipe > 0 Then
                With PipeObj(DnPipe)
                    If .PartialPipeStatus >= 3 Then
                        WhichEndDn = .CurrentLiquidLevelStation
                    End If
                End With
            End If

            'get values of characteristic lines calculated when the pipes were solved
            Call GetCharacteristicConstants(UpPipe, WhichEndUp, DnPipe, WhichEndDn, A, B, C, D)

            ' DelayTimer accumulates time spent at or below crack pressure and resets to zero
            ' whenever the start-of-step pressure is above it; for example three steps of 0.01 at
            ' or below crack give 0.03. The open test further down compares it with DelaySetpoint
            ' for types other than 2.
            With JctObj(jct).JAirValve
                If (JctObj(jct).TransientJctPressure > .CrackPressurePSIA) Then
                    .DelayTimer = 0
                Else
                    .DelayTimer = .DelayTimer + ComponentData.TransientControl.TimeStep
                End If
            End With

            ' Zone 0 is the closed state; a nonzero zone means the valve ended the previous step
            ' open, and this block is skipped.
            If (JctObj(jct).JAirValve.Zone = 0) Then
                ' With a partially filled pipe at the junction the present junction pressure is
                ' imposed, and only a type 1 valve keeps its gas pocket flag.
                If (JctObj(jct).PartialConnectedPipeStatus >= 3) Then
                    Call UpdateData_KnownPressure(jct, JctObj(jct).TransientJctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                    If (JctObj(jct).JAirValve.ValveType <> 1) Then
                        JctObj(jct).GasPocketExists = False
                    End If

                Else
                    With JctObj(jct).JAirValve

                        ' A closed type 1 or 2 valve that still holds gas acts as an accumulator:
                        ' the pocket volume follows the liquid flow out and the gas pressure
                        ' follows from P·V^m held constant.
                        If ((.ValveType = 1) Or (.ValveType = 2)) And .GasMass > 0 Then

                            JctObj(jct).GasPocketExists = True

                            'if there is a gas pocket at a fill/drain valve then get the gas volume and pressure 
                            'at the new time

                            rho = JctObj(jct).rho
                            Dim Vol_Half As Double
                            Dim Vol_Old As Double
                            Dim P_Old_Gas As Double
                            Dim PV_m As Single
                            Dim qprev As Double
                            Dim qnew As Double
                            Dim m As Single

                            ' Pocket state left by the previous step: volume, pressure and the
                            ' liquid flow out of the junction at its end.
                            Vol_Old = .GasVolume
                            P_Old_Gas = .GasPressure
                            qprev = .LastLiquidFlowOut
                            'Liquid flowing out of accumulator is positive, flowing in is negative

                            'polytropic index
                            m = 1

                            ' With m = 1 the product stays P·V, the isothermal case, so PV_m is
                            ' the old pressure times the old volume.
                            PV_m = P_Old_Gas * (Vol_Old ^ m)

                            ' Junction pressure is C3 + C4·q for an accumulator outflow q; for
                            ' example SumCV 300, SumC 2 and q 10 give 150 + 5 = 155, matching
                            ' Ptemp below.
                            Call SumJct(jct, SumC, SumCV)
                            C3 = SumCV / SumC
                            C4 = 1 / SumC

                            ' Half-step volume from the previous flow: Vol_Old 1, qprev -10,
                            ' DeltaTime 0.02 and rho 50 give 1 - 0.002 = 0.998.
                            ' GasAccumulatorIteration receives this volume and the same
                            ' DeltaTime/(2·rho) factor.
                            Vol_Half = Vol_Old + qprev * DeltaTime / (2 * rho)

                            qnew = qprev

                            ' A negative half-step volume with the flow still negative would drive
                            ' the pocket further below zero, so the flow is turned positive and a
                            ' caution is raised.
                            If Vol_Half < 0 AndAlso qnew < 0 Then
                                qnew = System.Math.Abs(qnew)

                                ' VacValveMgsShown is never reset here, so once any junction has
                                ' stored this caution no later call stores it again.
                                If Not (VacValveMgsShown) Then
                                    VacValveMgsShown = True
                                    NumStoredWarnings = NumStoredWarnings + 1
                                    ' StoredWarnings grows by one slot; ReDim Preserve keeps the
                                    ' earlier entries and index NumStoredWarnings is the new one.
                                    ReDim Preserve StoredWarnings(NumStoredWarnings)
                                    With StoredWarnings(NumStoredWarnings)
                                        .WarningLevel = warninglevelEnum.warninglevelCaution
                                        .LangGroup = LangGroupEnum.langgroupSPECIAL_VALVE_INFO
                                        .MsgString = "It is recommended that you run this model again with shorter time steps and shorter pipe sections as selected in the Pipe Sectioning and Output group in Analysis Setup – this may " & _
                                        "provide better accuracy in the air valve calculation at junction " & JctObj(jct).NumberAndName(False, 1, True)

                                        .ObjType = ComponentData.objtypesEnum.objtypeJct
                                        .ObjIndex = jct


                                        ' The same caution goes to MessageManager with the
                                        ' junction's number and name as its single argument.
                                        Dim m1 As New List(Of String)
                                        m1.Add(JctObj(jct).NumberAndName(False, 1, True))
                                        MessageManager.addMessage(MessageMgr.messageTypeEnum.ImpVacValveRunWithShorterTimeStepAndPipeSections, m1, JctObj(jct).Number, False)

                                    End With
                                End If
                            End If

                            ' If the accumulator iteration fails, the error code and junction are
                            ' recorded and the step ends without imposing anything on the
                            ' junction.
                            If Not GasAccumulatorIteration(C3, C4, Vol_Half, DeltaTime / (2 * rho), PV_m, m, qnew) Then
                                TransientSolverError = SolverErrorEnum.AIR_VALVE_ITERATION_ERROR
                                TransientSolverErrorObjID = jct
                                Return
                            End If

                            ' Pressure from the solved accumulator flow, the same C3 + C4·qnew
                            ' form; under DVCM it is then kept from falling below vapor pressure.
                            Ptemp = (SumCV + qnew) / SumC

                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                If (Ptemp < JctObj(jct).VaporPressure) Then
                                    Ptemp = JctObj(jct).VaporPressure
                                End If
                            End If
                            First = False
                            ' Trapezoidal volume update over the full step: Vol_Old 1, DeltaTime
                            ' 0.02, qnew -10, qprev -12 and rho 50 give 1 - 0.0044 = 0.9956. A
                            ' result of zero or less means the pocket has emptied.
                            NewGasVolume = Vol_Old + (DeltaTime / 2) * (qnew + qprev) / rho
                            ' Pressure is still on the closed side of crack, or a type 1 valve's delay
                            ' has not passed, so the pocket acts as an accumulator for this step and
                            ' nothing below runs.
                            If (.ValveType = 1 And (Ptemp > .CrackPressurePSIA Or (.DelayTimer <= .DelaySetpoint And NewGasVolume > 0))) Or (.ValveType = 2 And Ptemp < .CrackPressurePSIA) Then
                                ' Accumulator result: Ptemp is imposed on the junction, and gas
                                ' pressure, liquid flow out and volume are stored so that the next
                                ' step starts from them.
                                Call UpdateData_KnownPressure(jct, Ptemp, True, 0, First, False, False, 0, 0, 0, 0, Nothing)
                                .GasPressure = Ptemp
                                .LastLiquidFlowOut = qnew
                                .GasVolume = NewGasVolume
                                ' Partially full pipes also take the gas pressure as the pressure
                                ' at their moving liquid boundary.
                                If PartiallyFullPipeConnectedToJct(jct, True, False) Then
                                    If UpPipe > 0 Then
                                        PipeObj(UpPipe).PressureAtMovingBoundary = .GasPressure
                                    End If
                                    If DnPipe > 0 Then
                                        PipeObj(DnPipe).PressureAtMovingBoundary = .GasPressure
                                    End If
                                End If
                                Return

                            Else
                                If NewGasVolume > 0 Then
                                    ' The valve may open, and the ValveOpen logic below decides.
                                    JctObj(jct).TransientJctPressure = Ptemp
                                Else
                                    ' The emptied pocket is given a small positive volume so the
                                    ' pressure formula does not divide by zero; GasPressure then
                                    ' follows from GasMass, GasTemperature and GasConstant in the
                                    ' ideal gas form.
                                    .GasVolume = 0.000001
                                    .GasPressure = .GasMass * .GasTemperature * .GasConstant * 0.0069444438888889 / (.GasVolume)
                                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                                        If (Ptemp < JctObj(jct).VaporPressure) Then
                                            Ptemp = JctObj(jct).VaporPressure
                                        End If
                                    End If
                                    ' The liquid side is solved with Ptemp, not with the gas
                                    ' pressure just recomputed.
                                    Call UpdateData_KnownPressure(jct, Ptemp, True, 0, First, False, False, 0, 0, 0, 0, Nothing)
                                    ' LastLiquidFlowOut is the net liquid flow leaving the
                                    ' junction, averaged over the old and new time levels: flow
                                    ' arriving through the upstream pipe end counts negative and
                                    ' flow leaving into the downstream pipe counts positive. With
                                    ' one pipe, whether that pipe ends or starts at the junction
                                    ' chooses the sign.
                                    If (JctObj(jct).NumberOfPipes = 2) Then
                                        .LastLiquidFlowOut = -0.5 * (PipeObj(UpPipe).FlowDnSecOld(WhichEndUp) + PipeObj(UpPipe).FlowDnSecNew(WhichEndUp))
                                        .LastLiquidFlowOut = .LastLiquidFlowOut + 0.5 * (PipeObj(DnPipe).FlowUpSecOld(WhichEndDn) + PipeObj(DnPipe).FlowUpSecNew(WhichEndDn))
                                    ElseIf (PipeObj(UpPipe).DownstreamJctIndex = jct) Then
                                        .LastLiquidFlowOut = -0.5 * (PipeObj(UpPipe).FlowDnSecOld(WhichEndUp) + PipeObj(UpPipe).FlowDnSecNew(WhichEndUp))
                                    Else
                                        .LastLiquidFlowOut = 0.5 * (PipeObj(UpPipe).FlowUpSecOld(WhichEndUp) + PipeObj(UpPipe).FlowUpSecNew(WhichEndUp))
                                    End If
                                    ' The step ends here, so the open-valve solve below is not
                                    ' reached in this step even though Zone stays 0.
                                    JctObj(jct).GasPocketExists = False
                                    Return
                                End If
                            End If

                        Else
                            'do the lossless junction calculation
                            'use past flow if there is more than one pipe at the junction

                            If JctObj(jct).NumberOfPipes = 1 Then
                                ' A single pipe at a closed junction is a dead end with zero flow;
                                ' with two pipes the lossless flow comes from DGCM or from the
                                ' characteristic constants.
                                Flow = 0
                            Else
                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    JctCalcLosslessDGCM(jct, True, Flow)
                                Else
                                    Flow = InteriorPipeFlow(A, B, C, D, 0)
                                End If
                            End If

                            ' Flow, not pressure, is imposed on this path, and the gas pocket flag
                            ' is cleared.
                            Call UpdateData_KnownFlow(jct, Flow, True, 0, 0, True, False)
                            JctObj(jct).GasPocketExists = False
                        End If
                    End With
                End If
            End If

            With JctObj(jct).JAirValve

                ' Open test: a valve already open stays open, types other than 2 open once
                ' DelayTimer exceeds DelaySetpoint, and type 2 opens at or above crack pressure
                ' while it holds gas. TransientJctPressure may already hold Ptemp from the
                ' accumulator branch.
                ValveOpen = False

                If (.Zone <> 0) Then
                    ValveOpen = True
                ElseIf (.ValveType <> 2) And (.DelayTimer > .DelaySetpoint) Then
                    ValveOpen = True
                ElseIf .ValveType = 2 Then
                    If JctObj(jct).TransientJctPressure >= .CrackPressurePSIA Then
                        If .GasMass > 0 Then
                            ValveOpen = True
                        End If
                    End If
                End If

                ' A valve judged closed leaves this block untouched, so whatever the closed-zone
                ' code imposed above stands for this step.
                If (ValveOpen) Then

                    ' An open valve with neither flow area positive goes to the nogas branch,
                    ' which resets the gas state.
                    If (.CdAInFt2 > 0) Or (.CdAOutFt2 > 0) Then

                        ' Defaults for tolerance, iteration cap and relaxation; positive values in
                        ' TransientControl replace them, and AirValveRelax is used only when it
                        ' lies in (0, 1].
                        tol = 0.000001
                        MaxSolverIters = 10000

                        Dim newPRatio As Double
                        Dim GasMass_New As Double
                        Dim Done As Boolean
                        Dim nIterations As Long

                        Done = False
                        nIterations = 0

                        Dim rhoext As Double
                        Dim RelaxFactor As Single

                        If ComponentData.TransientControl.AirValveRelax > 0 And ComponentData.TransientControl.AirValveRelax <= 1 Then
                            RelaxFactor = ComponentData.TransientControl.AirValveRelax
                        Else
                            RelaxFactor = 0.1 'default
                        End If

                        If ComponentData.TransientControl.AirValveMaxIter > 0 Then
                            MaxSolverIters = ComponentData.TransientControl.AirValveMaxIter
                        End If

                        If ComponentData.TransientControl.AirValveTol > 0 Then
                            tol = ComponentData.TransientControl.AirValveTol
                        End If

                        ' Zone 0 on entry here means the valve opens in this step, so the event is
                        ' logged once rather than every step.
                        If .Zone = 0 Then
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "opened"), CurrentTime)
                        End If

                        'constants
                        If JctObj(jct).NumberOfPipes = 2 Then

                            ' Old-time-level flows at the junction ends and the liquid densities;
                            ' a side with no pipe gets zero flow and the other side's density, so
                            ' the coefficient formulas below need no special case for it.
                            UpFlowOld = PipeObj(UpPipe).FlowDnSecOld(WhichEndUp)
                            DnFlowOld = PipeObj(DnPipe).FlowUpSecOld(WhichEndDn)

                            UpRho = PipeObj(UpPipe).rho  'lb/cuft
                            DnRho = PipeObj(DnPipe).rho  'lb/cuft

                        Else
                            If PipeObj(UpPipe).DownstreamJctIndex = jct Then

                                UpFlowOld = PipeObj(UpPipe).FlowDnSecOld(WhichEndUp)
                                DnFlowOld = 0

                                UpRho = PipeObj(UpPipe).rho  'lb/cuft
                                DnRho = UpRho

                            Else

                                UpFlowOld = 0
                                DnFlowOld = PipeObj(UpPipe).FlowUpSecOld(WhichEndUp)

                                DnRho = PipeObj(UpPipe).rho  'lb/cuft
                                UpRho = DnRho

                            End If
                        End If

                        'get minimum allowed pressure ratio
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                            ' Under DVCM the floor is vapor pressure over external pressure, for
                            ' example 0.5 / 14.7 ≈ 0.034.
                            If JctObj(jct).VaporPressure > 0 Then
                                MinAllowedPressureRatio = JctObj(jct).VaporPressure / .GasExternalPressurePSIA
                            Else
                                MinAllowedPressureRatio = 0.0000000001
                            End If
                        Else
                            MinAllowedPressureRatio = 0.0000000001
                        End If

                        ' A characteristic term is included only for a connected pipe that is not
                        ' empty and whose C or D is nonzero, which also avoids division by zero.
                        ' With no such pipe C1 = 0 and Residual becomes linear in the ratio.
                        If JctObj(jct).NumberOfPipes = 2 Then
                            'Junction has two pipes connected
                            If (EmptyPipeConnectedToJct(jct, True, False) = False) And (D <> 0) And (C <> 0) Then
                                ' C1 multiplies the ratio squared; each included pipe adds the
                                ' external pressure over its characteristic coefficient times its
                                ' density.
                                C1 = .GasExternalPressurePSIA * ((1 / (D * DnRho)) + (1 / (C * UpRho)))
                                ' C2 combines twice the gas volume over DeltaTime with the old end
                                ' flows and the A or B terms of included pipes; for example
                                ' GasVolume 2 and DeltaTime 0.01 contribute 400.
                                C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho) - (UpFlowOld / UpRho) - (B / (D * DnRho)) - (A / (C * UpRho))

                            ElseIf (PipeObj(UpPipe).PartialPipeStatus <> 5) And (C <> 0) Then
                                C1 = .GasExternalPressurePSIA * ((1 / (C * UpRho)))
                                C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho) - (UpFlowOld / UpRho) - (A / (C * UpRho))

                            ElseIf (PipeObj(DnPipe).PartialPipeStatus <> 5) And (D <> 0) Then
                                C1 = .GasExternalPressurePSIA * ((1 / (D * DnRho)))
                                C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho) - (UpFlowOld / UpRho) - (B / (D * DnRho))

                            Else
                                ' No pipe term can be included, so only the volume and old-flow
                                ' parts remain in C2.
                                C1 = 0
                                C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho) - (UpFlowOld / UpRho)
                            End If
                        Else
                            'Junction has one pipe connected
                            If PipeObj(UpPipe).DownstreamJctIndex = jct Then
                                'Pipe is upstream of junction
                                If (EmptyPipeConnectedToJct(jct, True, False) = False) And (C <> 0) Then
                                    C1 = .GasExternalPressurePSIA * ((1 / (C * UpRho)))
                                    C2 = (2 * .GasVolume / DeltaTime) - (UpFlowOld / UpRho) - (A / (C * UpRho))

                                Else
                                    C1 = 0
                                    C2 = (2 * .GasVolume / DeltaTime) - (UpFlowOld / UpRho)

                                End If
                            Else
                                'Pipe is downstream of junction
                                If (EmptyPipeConnectedToJct(jct, True, False) = False) And (D <> 0) Then
                                    C1 = .GasExternalPressurePSIA * ((1 / (D * DnRho)))
                                    C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho) - (B / (D * DnRho))

                                Else
                                    C1 = 0
                                    C2 = (2 * .GasVolume / DeltaTime) + (DnFlowOld / DnRho)

                                End If
                            End If
                        End If
                        ' C3 and C4 carry the gas mass balance scaled by CMult: C4 holds twice the
                        ' current mass over DeltaTime plus the previous valve flow, and C3
                        ' multiplies the new valve flow, matching the trapezoidal mass update
                        ' after the solve.
                        C3 = -.CMult
                        C4 = -.CMult * ((2 * .GasMass / DeltaTime) + .LastFlowIn)
                        ' The solve starts from the ratio stored by the last step; when none is
                        ' stored, type 2 starts from junction pressure over crack pressure and
                        ' other types from 1.
                        newPRatio = .PRatio

                        If newPRatio = 0 Then
                            If .ValveType = 2 Then
                                newPRatio = JctObj(jct).TransientJctPressure / .CrackPressurePSIA   'PRATIO
                            Else
                                newPRatio = 1                 'PRATIO
                            End If
                        End If

                        ' Every pass of the inner loop overwrites this value before it is used,
                        ' and the flow trigger reads LastFlowIn on the first pass instead.
                        CurrentValveFlow = 1.0E+10

                        CurrentFlowOut = CurrentValveFlow

                        ' Outer loop: restarts the Newton solve from a new ratio after
                        ' non-convergence, or when the ratio ends on the floor while gas remains;
                        ' Exit Do leaves once a result is accepted.
                        Do
                            ' Damped Newton iteration on newPRatio, ending when the residual drops
                            ' below tol or the count passes MaxSolverIters.
                            Do While (nIterations <= MaxSolverIters) And (Not (Done))

                                nIterations = nIterations + 1

                                'Ensure PRatio does not drop below minimum allowed pressure ratio
                                If (newPRatio < MinAllowedPressureRatio) Then
                                    newPRatio = MinAllowedPressureRatio
                                End If

                                ' The intermediate orifice flag is rebuilt from False on every
                                ' pass, and only type 3 valves whose Zone from the previous pass
                                ' or step is 3 or 4 can set it.
                                UseIntOrificeLast = .UseIntOrifice
                                .UseIntOrifice = False
                                If (.ValveType = 3) Then
                                    If (.Zone >= 3) Then

                                        ' Density of the gas at the valve, at pressure
                                        ' newPRatio·GasExternalPressurePSIA.
                                        rhoext = newPRatio * .GasExternalPressurePSIA / (.GasTemperature * .GasConstant * 0.0069444438888889) 'UNITS: lb/ft^3

                                        'Check if secondary orifice should be activated based on ratio of internal to external pressure
                                        Select Case .IntermediateOrificeTriggerType

                                            ' Trigger type 0 engages the intermediate orifice
                                            ' while the ratio exceeds PRatioIntOrifice.
                                            Case 0 'Based on pressure ratio
                                                If (.PRatioIntOrifice < newPRatio) Then
                                                    .UseIntOrifice = True
                                                End If

                                            ' Trigger type 1 turns the valve flow into a volume
                                            ' flow using rhoext, with outflow made positive, and
                                            ' engages the orifice while that outflow stays below
                                            ' IntermediateOrificeTriggerCFS.
                                            Case 1 'Based on flow (in cfs)
                                                If (nIterations = 1) Then
                                                    CurrentFlowOut = -.LastFlowIn / rhoext
                                                Else
                                                    CurrentFlowOut = -CurrentValveFlow / rhoext
                                                End If

                                                If (.IntermediateOrificeTriggerCFS > CurrentFlowOut) Then
                                                    .UseIntOrifice = True
                                                End If

                                        End Select

                                        'Add transient message if state changes
                                        If (.UseIntOrifice <> UseIntOrificeLast) Then
                                            If (.UseIntOrifice) Then
                                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "intermediate orifice engaged"), CurrentTime)
                                            Else
                                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "intermediate orifice disengaged"), CurrentTime)
                                            End If
                                        End If
                                    End If
                                End If

                                ' Zone follows from the ratio and PRatioCritical; with
                                ' PRatioCritical 0.5, a ratio of 0.3 gives zone 1, 0.7 and 1.0
                                ' give zone 2, 1.6 gives zone 3 and 2.4 gives zone 4. In zones 3
                                ' and 4 the flow formulas carry a minus sign.
                                If (newPRatio <= .PRatioCritical) Then
                                    'Valve is open but in critical (sonic flow) zone
                                    .Zone = 1
                                    CurrentValveFlow = .FlowSonicIn
                                    'UNITS: CurrentValveFlow - cfs
                                    Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + (C3 * CurrentValveFlow) + C4
                                    ' dResidual_dPRatio is dResidual/dPRatio. In the sonic inflow zone the flow
                                    ' does not depend on the ratio, so only the quadratic part
                                    ' contributes.
                                    dResidual_dPRatio = 2 * C1 * newPRatio + C2
                                ElseIf (newPRatio < 1) Then
                                    'Valve is open but in subsonic zone
                                    .Zone = 2
                                    ' Subsonic inflow from CSubIn and exponents exp1 and exp2; the
                                    ' full derivative is used only when the bracket is positive,
                                    ' because its -0.5 power is undefined at zero.
                                    CurrentValveFlow = .CSubIn * (newPRatio ^ (.exp1) - newPRatio ^ (.exp2)) ^ 0.5
                                    'UNITS: CurrentValveFlow - cfs
                                    Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + C3 * CurrentValveFlow + C4
                                    If (newPRatio ^ (.exp1) - newPRatio ^ (.exp2)) > 0 Then
                                        dResidual_dPRatio = 2 * C1 * newPRatio + C2 + C3 * 0.5 * (.CSubIn) * (newPRatio ^ (.exp1) - newPRatio ^ (.exp2)) ^ -0.5 * (.exp1 * Math.Pow(newPRatio, .exp1 - 1) - .exp2 * Math.Pow(newPRatio, .exp2 - 1))

                                    Else
                                        dResidual_dPRatio = 2 * C1 * newPRatio + C2
                                    End If
                                ElseIf (newPRatio = 1) Then
                                    'Valve is open but pressure at valve is equal to outside pressure
                                    .Zone = 2
                                    ' At a ratio of exactly 1 no gas flows, so the residual has no
                                    ' valve flow term.
                                    CurrentValveFlow = 0
                                    Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + (C3 * CurrentValveFlow) + C4
                                    dResidual_dPRatio = 2 * C1 * newPRatio + C2
                                ElseIf (newPRatio < (1 / .PRatioCritical)) Then
                                    'Valve is open but in subsonic zone with back pressure
                                    .Zone = 3
                                    ' Outflow uses the intermediate orifice coefficient when the
                                    ' flag is set, otherwise CSubOut; its derivative applies the
                                    ' product rule to newPRatio times the root term.
                                    If (.UseIntOrifice) Then
                                        CurrentValveFlow = -.CSubOutIntermediate * newPRatio * ((newPRatio ^ (-.exp1)) - (newPRatio ^ (-.exp2))) ^ 0.5
                                    Else
                                        CurrentValveFlow = -.CSubOut * newPRatio * ((newPRatio ^ (-.exp1)) - (newPRatio ^ (-.exp2))) ^ 0.5
                                    End If
                                    'UNITS: CurrentValveFlow - cfs
                                    Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + C3 * CurrentValveFlow + C4
                                    If (newPRatio ^ (-.exp1) - newPRatio ^ (-.exp2)) > 0 Then
                                        If (.UseIntOrifice) Then
                                            dResidual_dPRatio = 2 * C1 * newPRatio + C2 - C3 * .CSubOutIntermediate * ((newPRatio ^ (-.exp1) - newPRatio ^ (-.exp2)) ^ 0.5) - C3 * 0.5 * newPRatio * (.CSubOutIntermediate) * ((newPRatio ^ (-.exp1) - newPRatio ^ (-.exp2)) ^ (-0.5)) * ((-.exp1 * (newPRatio ^ (-.exp1 - 1))) + (.exp2 * (newPRatio ^ (-.exp2 - 1))))


                                        Else
                                            dResidual_dPRatio = 2 * C1 * newPRatio + C2 - C3 * .CSubOut * ((newPRatio ^ (-.exp1) - newPRatio ^ (-.exp2)) ^ 0.5) - C3 * 0.5 * newPRatio * (.CSubOut) * ((newPRatio ^ (-.exp1) - newPRatio ^ (-.exp2)) ^ (-0.5)) * ((-.exp1 * (newPRatio ^ (-.exp1 - 1))) + (.exp2 * (newPRatio ^ (-.exp2 - 1))))

                                        End If
                                    Else

                                        dResidual_dPRatio = 2 * C1 * newPRatio + C2
                                    End If

                                Else
                                    'Valve is open but in sonic zone with back pressure
                                    .Zone = 4
                                    ' Sonic outflow is linear in the ratio, so the valve term adds
                                    ' the constant -C3 times the chosen coefficient to the
                                    ' derivative.
                                    If (.UseIntOrifice = True) Then
                                        CurrentValveFlow = -.CSonicOutIntermediate * newPRatio
                                    Else
                                        CurrentValveFlow = -.CSonicOut * newPRatio
                                    End If
                                    'UNITS: CurrentValveFlow - cfs
                                    If .UseIntOrifice Then
                                        Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + C3 * CurrentValveFlow + C4
                                        dResidual_dPRatio = 2 * C1 * newPRatio + C2 - C3 * .CSonicOutIntermediate
                                    Else
                                        Residual = (C1 * newPRatio ^ 2) + (C2 * newPRatio) + C3 * CurrentValveFlow + C4
                                        dResidual_dPRatio = 2 * C1 * newPRatio + C2 - C3 * .CSonicOut
                                    End If
                                End If

                                'Update RatioPressure based on F20
                                dP_Iter = -(Residual / dResidual_dPRatio) * RelaxFactor

                                ' The Newton step is dP_Iter = −Residual / dResidual_dPRatio, scaled by RelaxFactor.
                                ' For example, Residual = 0.5, dResidual_dPRatio = 10 and RelaxFactor = 0.1 give
                                ' −0.005. A step that would go below MinAllowedPressureRatio lands
                                ' exactly on it instead, so the fractional powers below always see
                                ' a positive ratio.
                                If newPRatio + dP_Iter >= MinAllowedPressureRatio Then
                                    newPRatio = newPRatio + dP_Iter
                                Else
                                    dP_Iter = newPRatio - MinAllowedPressureRatio
                                    newPRatio = MinAllowedPressureRatio
                                End If

                                ' Convergence is tested on the residual from before this step, so
                                ' newPRatio has already taken one more damped step.
                                If (Math.Abs(Residual) < tol) Then
                                    ' Done stops the inner loop with nIterations still at or below
                                    ' MaxSolverIters, which is how the test below tells
                                    ' convergence from exhaustion.
                                    Done = True
                                End If

                            Loop

                            ' After exhaustion the solve restarts with nIterations cleared and a
                            ' guess of GasExternalPressurePSIA times NumOuterLoops times 10, for
                            ' example 14.7 · 1 · 10 = 147 on the first restart. After ten restarts
                            ' the error is recorded and the mass update still runs with the last
                            ' ratio.
                            If (nIterations > MaxSolverIters) Then
                                'Satisfactory solution not reached
                                If (NumOuterLoops < 10) Then
                                    nIterations = 0
                                    NumOuterLoops = NumOuterLoops + 1
                                    newPRatio = .GasExternalPressurePSIA * NumOuterLoops * 10
                                    Done = False
                                    Continue Do
                                Else
                                    Debug.Assert(False)
                                    TransientSolverError = SolverErrorEnum.AIR_VALVE_ITERATION_ERROR
                                    TransientSolverErrorObjID = jct
                                End If
                            End If

                            'Compute new gas mass after current time interval
                            If ((.ValveType = 1) And (CurrentValveFlow < 0)) Or ((.ValveType = 2) And (CurrentValveFlow > 0)) Then
                                ' Types 1 and 2 pass gas one way only: type 1 keeps no negative
                                ' flow and type 2 no positive flow, so a flow of the wrong sign is
                                ' zeroed before the mass update.
                                CurrentValveFlow = 0
                            End If

                            ' Trapezoidal mass update. For example, GasMass 0.01, DeltaTime 0.002,
                            ' LastFlowIn 0.5 and CurrentValveFlow 0.3 give 0.01 + 0.001·0.8 =
                            ' 0.0108.
                            GasMass_New = .GasMass + (DeltaTime / 2) * (.LastFlowIn + CurrentValveFlow)

                            ' With gas left but the ratio on the floor, the solve restarts from
                            ' external pressure times NumOuterLoops times 20; with no gas left
                            ' control jumps to nogas.
                            If GasMass_New > 0 Then
                                If newPRatio <= MinAllowedPressureRatio Then
                                    NumOuterLoops = NumOuterLoops + 1
                                    newPRatio = .GasExternalPressurePSIA * NumOuterLoops * 20
                                    Done = False
                                    Continue Do
                                End If
                            Else
                                GoTo nogas
                            End If

                            ' Reached only with positive new gas mass and a ratio above the floor.
                            Exit Do 'Exits Do-Loop
                        Loop

                        ' The step is committed: gas pressure from the ratio, the new mass, and
                        ' this step's valve flow as LastFlowIn for the next trapezoidal update;
                        ' the volume is then recomputed in the ideal gas form at the new pressure.
                        .GasPressure = newPRatio * .GasExternalPressurePSIA
                        .GasMass = GasMass_New
                        .LastFlowIn = CurrentValveFlow

                        'UNITS: LastFlowIn - cfs
                        .GasVolume = .GasMass * .GasTemperature * .GasConstant * 0.0069444438888889 / .GasPressure
                        .PRatio = newPRatio

                        ' The gas pressure is imposed on the junction and the gas pocket flag is
                        ' set.
                        Call UpdateData_KnownPressure(jct, .GasPressure, True, 0, False, False, False, 0, 0, 0, 0, Nothing)
                        JctObj(jct).GasPocketExists = True

                        ' A type 1 valve closes once the gas pressure exceeds the external
                        ' pressure, and a type 2 once it falls below it; Zone 0 then sends the
                        ' next step through the accumulator path, starting from LastLiquidFlowOut.
                        If (.ValveType = 1 And newPRatio > 1) Or (.ValveType = 2 And newPRatio < 1) Then
                            .Zone = 0
                            If (JctObj(jct).NumberOfPipes = 2) Then
                                .LastLiquidFlowOut = -0.5 * (PipeObj(UpPipe).FlowDnSecOld(WhichEndUp) + PipeObj(UpPipe).FlowDnSecNew(WhichEndUp))
                                .LastLiquidFlowOut = .LastLiquidFlowOut + 0.5 * (PipeObj(DnPipe).FlowUpSecOld(WhichEndDn) + PipeObj(DnPipe).FlowUpSecNew(WhichEndDn))
                            ElseIf (PipeObj(UpPipe).DownstreamJctIndex = jct) Then
                                .LastLiquidFlowOut = -0.5 * (PipeObj(UpPipe).FlowDnSecOld(WhichEndUp) + PipeObj(UpPipe).FlowDnSecNew(WhichEndUp))
                            Else
                                .LastLiquidFlowOut = 0.5 * (PipeObj(UpPipe).FlowUpSecOld(WhichEndUp) + PipeObj(UpPipe).FlowUpSecNew(WhichEndUp))
                            End If
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                        End If

                        ' Under the filling and draining model the junction is added to
                        ' BubbleAddedByAirValve once.
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelFillingDraining Then
                            If Not BubbleAddedByAirValve.Contains(jct) Then
                                BubbleAddedByAirValve.Add(jct)
                            End If
                        End If

                    Else
' Reached when the open valve has no flow area, or by GoTo when the new gas mass would be zero or
' less. The gas state is cleared and PRatio is set to crack over external pressure, the value the
' next opening starts from.
nogas:
                        'Gas mass is zero, valve remains closed

                        WasOpen = (.Zone <> 0)
                        .Zone = 0
                        .GasMass = 0
                        .GasVolume = 0
                        .LastFlowIn = 0
                        .GasPressure = .CrackPressurePSIA
                        .PRatio = .CrackPressurePSIA / .GasExternalPressurePSIA

                        ' With an empty pipe at the junction the present pressure is imposed;
                        ' otherwise flow is solved as for a lossless junction, as in the
                        ' closed-zone branch.
                        If (EmptyPipeConnectedToJct(jct, True, False)) Then
                            Call UpdateData_KnownPressure(jct, JctObj(jct).TransientJctPressure, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                            JctObj(jct).GasPocketExists = False
                        Else
                            If JctObj(jct).NumberOfPipes = 1 Then
                                Flow = 0
                            Else
                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    JctCalcLosslessDGCM(jct, True, Flow)
                                Else
                                    Flow = InteriorPipeFlow(A, B, C, D, 0)
                                End If

                            End If
                            Call UpdateData_KnownFlow(jct, Flow, True, 0, 0, False, False)
                            JctObj(jct).GasPocketExists = False
                        End If

                        ' The closed event is logged only when Zone was nonzero on entry to this
                        ' branch.
                        If WasOpen Then
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                        End If

                    End If

                End If

            End With

        Catch ex As Exception
            ' Any exception is shown to the user and reported as an air valve iteration error.
            Common_Mod.ShowMessage(ex, Nothing, "")
            TransientSolverError = SolverErrorEnum.AIR_VALVE_ITERATION_ERROR
        End Try

    End Sub

#End Region

End Module
