Option Strict Off
Option Explicit On

Imports ImpulseVB6Library
Imports DevExpress.Utils.Drawing
Imports Impulse_Common_Structures

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Flow for a pump with no rotor inertia, for one junction and one time step. The CurrentTime
    ''' parameter hides the module field of the same name.
    ''' </summary>
    Private Sub PumpCalcNoInertia(ByRef jct As Integer, ByRef CurrentTime As Single)

        'Calculate flowrate for a pump with no inertia
        Dim cp1 As Double 'Characteristic equation variables for piping connected to pump
        Dim Bp1 As Double
        Dim CM2 As Double
        Dim BM2 As Double
        Dim Up_Pipe As Integer
        Dim Down_Pipe As Integer
        Dim nSecUp As Long
        Dim nSecDown As Long
        Dim Q1 As Double
        Dim LastSpeed As Single
        Dim PumpSpeedNow As Single
        Dim ControlPressureNow As Single
        Dim PressureNow As Single
        Dim DeltaPnow As Single
        Dim PStagNew As Single

        Q1 = JctObj(jct).JPump.LastPumpFlow
        ' The local LastSpeed is read before the Select below overwrites JPump.LastSpeed, so it
        ' keeps the previous step's speed. The "pump regained control" checks compare against it;
        ' moving this read after the Select would stop those messages from ever firing.
        LastSpeed = JctObj(jct).JPump.LastSpeed

        If JctObj(jct).JPump.PumpType = 0 Then
            Select Case JctObj(jct).JPump.ControlType
                Case 0
                    'speed
                    PumpSpeedNow = CSng(GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadySpeed, -1, -1, False, False, False, 1, 0))
                    JctObj(jct).JPump.LastSpeed = PumpSpeedNow
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow
                Case 3, 4
                    'GPM per Hp & Specific flowrate (flow per unit rotation, sometimes called swallowing capacity
                    PumpSpeedNow = 1
                    JctObj(jct).JPump.LastSpeed = PumpSpeedNow
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow
                Case 1
                    'Flow with pump head control
                    PumpSpeedNow = 1
                    JctObj(jct).JPump.LastSpeed = PumpSpeedNow
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow
                    Q1 = GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadyFlowCombinedPump, 0, -1, False, False, False, 1, 0)
                Case 2
                    'Flow with pump Power control
                    PumpSpeedNow = 1
                    JctObj(jct).JPump.LastSpeed = PumpSpeedNow
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow
                    Q1 = GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadyFlowCombinedPump, 1, -1, False, False, False, 1, 0)
                Case 5, 6
                    'Check valve - Rev1 only or Rev1 & Rev 2
                    If Not JctObj(jct).JPump.IntegralCheckValveClosed Then
                        PumpSpeedNow = 1
                    Else
                        ' While the integral check valve is closed, speed is held at the last
                        ' step's value instead of 1.
                        PumpSpeedNow = JctObj(jct).JPump.LastSpeed
                    End If
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow
            End Select

        Else

            'Load flowrate for PD pump
            Select Case JctObj(jct).JPump.PD_FlowrateType
                'Case 0 is after Q is found for the head control load
                Case 0
                    If JctObj(jct).JPump.PumpType = 1 Then 'cfs
                        Q1 = GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadyFlowCombinedPump, 0, -1, False, False, False, 1, 0) * JctObj(jct).JPump.NumberParallelPumps
                    Else
                        Q1 = GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadyFlowCombinedPump, 1, -1, False, False, False, 1, 0) * JctObj(jct).JPump.NumberParallelPumps
                    End If
                Case 1
                    'At steady state, the pump speed may be something other than full speed and it is located at the control system boundary
                    PumpSpeedNow = CSng(GetControlParameterValue(jct, CurrentTime, JctObj(jct).JPump.SteadySpeed, -1, -1, False, False, False, 1, 0))
                    ' Only during a transient event is a percent-rated boundary speed divided by
                    ' PD_SpeedRPM before being stored as the speed.
                    If (JctObj(jct).TransientExists And JctObj(jct).TransEventFlag <> 0) Then 'Actual pump speed - extract the percentage that may be there at the boundary
                        If JctObj(jct).JPump.PctDependentValues = GlobalDeclarations.PercentRatedEnum.Percent Then
                            PumpSpeedNow /= CSng(JctObj(jct).JPump.PD_SpeedRPM)
                        End If
                    End If
                    JctObj(jct).JPump.LastSpeed = PumpSpeedNow
                    JctObj(jct).JPump.SpeedSolver = PumpSpeedNow

                    'need speed in rpm to calc flowrate

                    If UpdateLastStepVals Then
                        ' UpdateLastStepVals is passed through, so the angle-based periodic flow
                        ' advances its stored state only on committed passes.
                        Q1 = GetPDPumpPeriodicFlowUsingAngle(jct, True)
                    Else
                        Q1 = GetPDPumpPeriodicFlowUsingAngle(jct, False)
                    End If
                    'Convert to intended flow units (which can differ from design flow units) which are per pump
                    If JctObj(jct).JPump.PumpType = 1 Then
                        Q1 = Q1 * Convert_To_CFS(JctObj(jct).JPump.DesignFlowHeadUnits) * JctObj(jct).JPump.rho * JctObj(jct).JPump.NumberParallelPumps * JctObj(jct).JPump.SlurryFlowMultiplier
                    Else
                        Q1 = Q1 * Convert_To_lbm_s(JctObj(jct).JPump.DesignFlowHeadUnits, -1, -1) * JctObj(jct).JPump.NumberParallelPumps * JctObj(jct).JPump.SlurryFlowMultiplier
                    End If
            End Select

        End If

        'Find out what each pump is connected to and if there is sufficient SId - UpPID influence coefficient made available
        GetConnectingPipeSectionNums(jct, Up_Pipe, nSecUp, Down_Pipe, nSecDown)

        'Get pipeline pressure coefficients
        GetCharacteristicConstants(Up_Pipe, nSecUp, Down_Pipe, nSecDown, cp1, CM2, Bp1, BM2)

        If JctObj(jct).JPump.SubmergedPump Then
            Bp1 = 0.0R
            Up_Pipe = 0
            With JctObj(jct).JPump
                'When the Pump is forced to match an hour by hour pressure, the pressure is a match (not a head). 
                If ComponentData.SystemData.VariableGExists And .SubmergedPumpSurfaceType = GlobalDeclarations.SubmergedPumpSurfaceTypeEnum.Head Then
                    ' With variable gravity and a head-type surface, the head above the junction
                    ' inlet elevation is converted to pressure using rho and G and scaled. Ambient
                    ' pressure at that elevation is then added, so cp1 is in pressure units like
                    ' the pipe constants.
                    cp1 = (.SubmergedPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                Else
                    cp1 = JctObj(jct).JPump.SubmergedPressureSolver
                End If
            End With
        End If

        ' The closed check valve holds flow at zero only when SpecialConditionSolver is 0 and the
        ' pump is not flow-, pressure- or fixed-flow controlled. Those pumps fall through to their
        ' own branches even with the flag set.
        If JctObj(jct).JPump.IntegralCheckValveClosed And JctObj(jct).SpecialConditionSolver = 0 And
                Not (JctObj(jct).JPump.IsControlFlowPump Or
                JctObj(jct).JPump.IsControlDischargePressurePump Or
                JctObj(jct).JPump.IsControlSuctionPressurePump Or
                JctObj(jct).JPump.IsFixedFlowPump) Then
            'Check valve closed
            Q1 = 0
            UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                If JctObj(jct).JPump.SubmergedPump Then Up_Pipe = 0
                KnownFlowJctVaporCalculations(jct, Q1, Up_Pipe, nSecUp, Down_Pipe, nSecDown)
            End If

            'Compute added pressure
            With JctObj(jct).JPump
                ' Q1 is 0 here, so the Bp1 term drops out and PStagNew is the pressure the pump
                ' would deliver at zero flow. The valve reopens only if this beats the downstream
                ' pressure by more than DeltaPressureSolver. Reopening only clears the flag, so
                ' flow stays 0 for this step.
                PStagNew = cp1 - Bp1 * Q1 + PumpPressureRiseCalcKnownSpeedAndFlow(jct, PumpSpeedNow, Q1) - DP_JctHydro(jct)

                'Find maximum value of approach pressure
                DeltaPnow = PStagNew - PipeObj(Down_Pipe).PStagSecNew(nSecDown)

                'Struggles to re-open so we help it here
                If DeltaPnow > .DeltaPressureSolver Then
                    .IntegralCheckValveClosed = False
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve opened"), CurrentTime)
                End If
            End With
            JctObj(jct).JPump.PumpIsControllingTransient = False
        ElseIf JctObj(jct).SpecialCondition = 2 And Not JctObj(jct).JPump.TransientExists Then
            'Partially full pipe
            If EmptyPipeConnectedToJct(jct, False, True) Then
                JctCalcEmptyPipe(jct, True, Q1)
            Else
                'Downstream cp1 as in Equation 32, Page 86, Wylie & Streeter, Fluid Transients
                Q1 = InteriorPipeFlow(cp1, CM2, Bp1, BM2, DP_JctHydro(jct))
            End If

            With JctObj(jct).JPump
                If .IntegralCheckValve Then
                    ' The valve closes as soon as flow drops below CloseFlowrateSolver, and the
                    ' flow is forced to zero in the same step.
                    If Not .IntegralCheckValveClosed Then
                        'Check valve opened last step
                        If Q1 < .CloseFlowrateSolver Then
                            'see if DeltaPressure or DeltaHead is less than DeltaHead/P needed to keep open
                            Q1 = 0
                            .IntegralCheckValveClosed = True
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                        End If
                    Else
                        'Check valve closed last step
                        Q1 = 0
                        'Compute change in pump-section pressure using Bernoulli equation
                        If .SubmergedPump Then
                            'This is groundwater - infinite.  Use elevation of center of pump
                            DeltaPnow = .SubmergedPressureSolver - PipeObj(Down_Pipe).PStagSecNew(nSecDown)
                        Else
                            ' With the valve closed in a partially full pipe, no pump pressure
                            ' rise is added. Only the pipe pressures on both sides decide whether
                            ' the valve reopens.
                            DeltaPnow = PipeObj(Up_Pipe).PStagSecNew(nSecUp) - PipeObj(Down_Pipe).PStagSecNew(nSecDown)
                        End If

                        'Struggles to re-open so we help it here
                        If DeltaPnow > .DeltaPressureSolver Then
                            .IntegralCheckValveClosed = False
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                        End If
                    End If
                End If
            End With
            UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, True)
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                PumpVaporCalculations(jct, PumpSpeedNow, Up_Pipe, Down_Pipe, cp1, CM2, Bp1, BM2, CurrentTime)
            End If
            JctObj(jct).JPump.PumpIsControllingTransient = False
        ElseIf JctObj(jct).SpecialCondition = 1 And Not JctObj(jct).JPump.TransientExists Then
            'Empty pipe
            Q1 = 0
            UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                If JctObj(jct).JPump.SubmergedPump Then Up_Pipe = 0
                KnownFlowJctVaporCalculations(jct, Q1, Up_Pipe, nSecUp, Down_Pipe, nSecDown)
            End If
            JctObj(jct).JPump.PumpIsControllingTransient = False
        ElseIf JctObj(jct).JPump.PumpType = 0 And (Not JctObj(jct).JPump.IsControlFlowPump) And
                                               (Not JctObj(jct).JPump.IsControlDischargePressurePump Or JctObj(jct).JPump.ControlIfExceeded >= 1) And
        (Not JctObj(jct).JPump.IsControlSuctionPressurePump Or JctObj(jct).JPump.ControlIfExceeded >= 1) Then
            'Pump with head control, Not check valve closed, Not fixed flowrate, Not head limit or pressure limit reached
            If EmptyPipeConnectedToJct(jct, False, True) Then
                JctCalcEmptyPipe(jct, True, Q1)
            Else 'pump is full
                Q1 = PumpFlowCalcKnownSpeed(jct, cp1, CM2, Bp1, BM2, PumpSpeedNow, CurrentTime, False, 0) 'Now we need to find the flowrate, using updated flow from previous pipe section
                ' Flow is written here only when it is above the GetSpecialOutputFlags(0, True)
                ' threshold and DGCM is not active. Flow at or below the threshold is left for the
                ' check valve logic, which is skipped in that case.
                If Q1 > GetSpecialOutputFlags(0, True) And Not ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                    UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
                End If
            End If 'empty pipe
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM And Q1 > GetSpecialOutputFlags(0, True) Then
                PumpVaporCalculations(jct, PumpSpeedNow, Up_Pipe, Down_Pipe, cp1, CM2, Bp1, BM2, CurrentTime)
            End If

            'Check for check valve and if valve is closed
            With JctObj(jct).JPump
                ' Check valve logic runs only when flow is above the threshold. At or below it,
                ' the valve state stays as it was.
                If .IntegralCheckValve And Q1 > GetSpecialOutputFlags(0, True) Then
                    If Not .IntegralCheckValveClosed Then
                        'Check valve opened last step
                        If Q1 < .CloseFlowrateSolver Then
                            Q1 = 0
                            UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
                            .IntegralCheckValveClosed = True
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                        End If
                    Else
                        ' The valve was closed last step, so flow is held at zero. The shutoff
                        ' pressure, cp1 plus the pump rise at zero flow, is then tested for
                        ' reopening.
                        Q1 = 0
                        UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)

                        'Compute added pressure
                        PStagNew = cp1 + PumpPressureRiseCalcKnownSpeedAndFlow(jct, PumpSpeedNow, Q1) - DP_JctHydro(jct)

                        'Find maximum value of approach pressure
                        DeltaPnow = PStagNew - PipeObj(Down_Pipe).PStagSecNew(nSecDown)

                        'Struggles to re-open so we help it here
                        If DeltaPnow > .DeltaPressureSolver Then
                            .IntegralCheckValveClosed = False
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                        End If

                        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                            PumpVaporCalculations(jct, PumpSpeedNow, Up_Pipe, Down_Pipe, cp1, CM2, Bp1, BM2, CurrentTime)
                        End If
                    End If
                End If
            End With

            With JctObj(jct).JPump
                'Pump has been allowed to run with max pressure control
                'Find value of control targeted.  Use control value solver
                'check to see if we are at the control pressure limit base on pressure.  Use flow rate to derive C* flow.  Use if/then for which one to use based on pressure
                .PumpIsControllingTransient = False
                ' With ControlIfExceeded = 1 the target acts as an upper limit: control starts
                ' when pressure rises above it. With 2 it acts as a lower limit: control starts
                ' when pressure falls below it. Flow dropping under the threshold also starts
                ' control in both cases.
                If .IsControlDischargePressurePump Or .IsControlSuctionPressurePump Then
                    ControlPressureNow = CSng(GetControlParameterValue(jct, CurrentTime, .ControlValueSolver, -1, .ControlType, False, False, False, 1, 0))
                    If .IsControlDischargePressurePump Then
                        If ComponentData.SystemData.VariableGExists And .ControlType = 0 Then
                            ControlPressureNow = (ControlPressureNow - JctObj(jct).JctElevation(2)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(2), 0)
                        End If
                        ' Under DVCM the target is raised to vapour pressure, because no section
                        ' pressure below vapour pressure is allowed to stand.
                        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM And ControlPressureNow < JctObj(jct).VaporPressure Then ControlPressureNow = JctObj(jct).VaporPressure
                        If .ControlPressureStagnation = 1 Then
                            PressureNow = GetStaticPressure(Down_Pipe, nSecDown, 0, True)
                        Else
                            PressureNow = CSng(PipeObj(Down_Pipe).PStagSecNew(nSecDown))
                        End If
                    ElseIf .IsControlSuctionPressurePump Then
                        If ComponentData.SystemData.VariableGExists And .ControlType = 0 Then
                            ControlPressureNow = (ControlPressureNow - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                        End If
                        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM And ControlPressureNow < JctObj(jct).VaporPressure Then ControlPressureNow = JctObj(jct).VaporPressure
                        If .ControlPressureStagnation = 1 Then
                            PressureNow = GetStaticPressure(Up_Pipe, nSecUp, 0, True)
                        Else
                            PressureNow = CSng(PipeObj(Up_Pipe).PStagSecNew(nSecUp))
                        End If
                    End If
                    If (PressureNow > ControlPressureNow Or Q1 < GetSpecialOutputFlags(0, True)) And .ControlIfExceeded = 1 Then
                        PumpControlPressureCalc(jct, CurrentTime, cp1, CM2, Bp1, BM2, Q1)
                        ' PumpControlPressureCalc updates .LastSpeed, so this test sees the speed
                        ' it just solved. The pump counts as controlling only while that speed is
                        ' above zero.
                        If .LastSpeed > 0 Then
                            .PumpIsControllingTransient = True
                        Else
                            .PumpIsControllingTransient = False
                        End If
                        ' The message fires only on a change from zero speed at the start of the
                        ' step to a positive speed now. For example, 0 then 0.8 logs it, and 0.5
                        ' then 0.8 does not.
                        If LastSpeed = 0 And .LastSpeed > 0 Then
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "pump regained control"), CurrentTime)
                        End If
                    ElseIf (PressureNow < ControlPressureNow Or Q1 < GetSpecialOutputFlags(0, True)) And .ControlIfExceeded = 2 Then
                        PumpControlPressureCalc(jct, CurrentTime, cp1, CM2, Bp1, BM2, Q1)
                        If .LastSpeed > 0 Then
                            .PumpIsControllingTransient = True
                        Else
                            .PumpIsControllingTransient = False
                        End If
                        If LastSpeed = 0 And .LastSpeed > 0 Then
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "pump regained control"), CurrentTime)
                        End If
                    End If
                End If
            End With
        ElseIf JctObj(jct).JPump.PumpType = 1 Or JctObj(jct).JPump.PumpType = 2 Then
            'PD Pump
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, True)
            Else
                UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
            End If
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                If JctObj(jct).JPump.SubmergedPump Then Up_Pipe = 0
                KnownFlowJctVaporCalculations(jct, Q1, Up_Pipe, nSecUp, Down_Pipe, nSecDown)
            End If
            JctObj(jct).JPump.PumpIsControllingTransient = False

        ElseIf JctObj(jct).JPump.IsControlFlowPump Then
            'Control flowrate of the junction is supplied with a boundary condition
            'Set the value to the pump flowrate
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, True)
            Else
                UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)
            End If

            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                If JctObj(jct).JPump.SubmergedPump Then Up_Pipe = 0
                KnownFlowJctVaporCalculations(jct, Q1, Up_Pipe, nSecUp, Down_Pipe, nSecDown)
            End If

            With JctObj(jct).JPump
                Select Case .ControlType
                    Case 0 'Speed, pump condition needs be updated if speed = 0
                        ' With speed control, a solved speed of zero moves SpecialConditionSolver
                        ' from 0 to 2, and a nonzero speed moves it from 2 back to 0. Other
                        ' special-condition values are left alone.
                        If .SpeedSolver = 0 And JctObj(jct).SpecialConditionSolver = 0 Then
                            JctObj(jct).SpecialConditionSolver = 2
                        ElseIf .SpeedSolver <> 0 And JctObj(jct).SpecialConditionSolver = 2 Then
                            JctObj(jct).SpecialConditionSolver = 0
                        End If
                    Case 3, 4
                    Case 1, 2 'Head or pressure, pump condition needs be updated if Q = 0
                        ' For head or pressure control, zero flow moves SpecialConditionSolver
                        ' from 0 to 1, and nonzero flow moves it from 1 back to 0.
                        If Q1 = 0 And JctObj(jct).SpecialConditionSolver = 0 Then
                            JctObj(jct).SpecialConditionSolver = 1 'No pump is zero
                        ElseIf Q1 <> 0 And JctObj(jct).SpecialConditionSolver = 1 Then
                            JctObj(jct).SpecialConditionSolver = 0
                        End If
                    Case 5, 6
                End Select
            End With

            ' Speed is rebuilt from the imposed flow only when output is not Simple. Otherwise the
            ' speed set at the top of the routine stays.
            If JctObj(jct).TransientOutput <> SimpleOrExtended.Simple Then
                JctObj(jct).JPump.LastSpeed = CalcCtrlPumpSpeed(jct, 1)
                JctObj(jct).JPump.SpeedSolver = JctObj(jct).JPump.LastSpeed
            End If

            JctObj(jct).JPump.PumpIsControllingTransient = True

        ElseIf JctObj(jct).JPump.IsControlDischargePressurePump Or JctObj(jct).JPump.IsControlSuctionPressurePump Then
            'Control pressure pump
            PumpControlPressureCalc(jct, CurrentTime, cp1, CM2, Bp1, BM2, Q1)
            With JctObj(jct).JPump
                If .LastSpeed > 0 Then
                    .PumpIsControllingTransient = True
                Else
                    .PumpIsControllingTransient = False
                End If
                If LastSpeed = 0 And .LastSpeed > 0 Then
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "pump regained control"), CurrentTime)
                End If
            End With
        End If

        JctObj(jct).JPump.LastPumpFlow = Q1

        'Global control gpm
        If JctObj(jct).JPump.IsControlDischargePressurePump Or JctObj(jct).JPump.IsControlSuctionPressurePump Then
            If Not JctObj(jct).JPump.SubmergedPump Then
                If JctObj(jct).JPump.ControlPressureStagnation = 0 Then
                    JctObj(jct).JPump.LastSuctionPressure = PipeObj(Up_Pipe).PStagSecNew(nSecUp)
                Else
                    JctObj(jct).JPump.LastSuctionPressure = GetStaticPressure(Up_Pipe, nSecUp, 0, True)
                End If
            End If

            If JctObj(jct).JPump.ControlPressureStagnation = 0 Then
                JctObj(jct).JPump.LastDischargePressure = PipeObj(Down_Pipe).PStagSecNew(nSecDown)
            Else
                JctObj(jct).JPump.LastDischargePressure = GetStaticPressure(Down_Pipe, nSecDown, 0, True)
            End If

        End If


        'Update pressures at junction
        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
            'Did updating pressures above cause cavitation?
            If Up_Pipe > 0 Then
                With PipeObj(Up_Pipe)
                    If GetStaticPressure(Up_Pipe, nSecUp, .vp(1), False) < .vp(1) Then .PStagSecNew(nSecUp) = GetStagnationPressure(.vp(1), Up_Pipe, nSecUp)
                End With
            End If
            If Down_Pipe > 0 Then
                With PipeObj(Down_Pipe)
                    If GetStaticPressure(Down_Pipe, nSecDown, .vp(1), False) < .vp(1) Then .PStagSecNew(nSecDown) = GetStagnationPressure(.vp(1), Down_Pipe, nSecDown)
                End With
            End If
        End If

        If JctObj(jct).JPump.PumpType = 0 Then
            ' Power is evaluated per pump, at the per-pump share of the total flow.
            JctObj(jct).JPump.LastPower = JctObj(jct).JPump.CalcPowerSolverUnits(JctObj(jct).JPump.CurrentConfig, Q1 / JctObj(jct).JPump.NumberParallelPumps, True, JctObj(jct).JPump.LastSpeed, False)
        End If

    End Sub

    ''' <summary>
    ''' Flow for a pump with rotor inertia. PumpFourQuadIteration solves speed and flow together,
    ''' and the results are read back from the pump object afterwards.
    ''' </summary>
    Private Sub PumpCalcInertia(ByRef jct As Integer, ByRef CurrentTime As Single)
        'Calculate flowrate for a pump with inertia

        Dim Q1 As Double
        Dim Up_Pipe As Integer
        Dim Down_Pipe As Integer
        Dim nSecUp As Long
        Dim nSecDown As Long
        Dim cp1 As Double
        Dim Bp1 As Double
        Dim CM2 As Double
        Dim BM2 As Double
        Dim PumpSpeedNow As Double
        Dim PStagNew As Single
        Dim DeltaPnow As Single

        'Find out what each pump is connected to and if there is sufficient SId - UpPID influence coefficient made available
        GetConnectingPipeSectionNums(jct, Up_Pipe, nSecUp, Down_Pipe, nSecDown)

        'Get pipeline pressure coefficients
        GetCharacteristicConstants(Up_Pipe, nSecUp, Down_Pipe, nSecDown, cp1, CM2, Bp1, BM2)

        If JctObj(jct).JPump.SubmergedPump Then
            Bp1 = 0.0R
            Up_Pipe = 0
            With JctObj(jct).JPump
                'When the Pump is forced to match an hour by hour pressure, the pressure is a match (not a head). 
                If ComponentData.SystemData.VariableGExists And .SubmergedPumpSurfaceType = GlobalDeclarations.SubmergedPumpSurfaceTypeEnum.Head Then
                    cp1 = (.SubmergedPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                Else
                    cp1 = JctObj(jct).JPump.SubmergedPressureSolver
                End If
            End With
        End If

        'I think we need to give a guess of the flowrate for PumpFourQuadIteration - Not going to worry about changes in pump sucion head for now
        With JctObj(jct).JPump
            ' A speed is passed only when the flag is True. For lumped or web inertia during
            ' start-up or shutdown, False and 0 leave the speed to the iteration.
            Select Case .TransientModel
                Case GlobalDeclarations.pumpTransModelEnum.LumpedInertiaModel, GlobalDeclarations.pumpTransModelEnum.WebInertiaModel 'spin down curve
                    If .PumpOperation = GlobalDeclarations.PumpOperationEnum.PumpOperationNormal Then 'normal pump not starting up, not shutting down
                        PumpSpeedNow = .SteadySpeed
                        PumpFourQuadIteration(jct, CurrentTime, cp1, CM2, Bp1, BM2, True, PumpSpeedNow)
                    Else
                        PumpFourQuadIteration(jct, CurrentTime, cp1, CM2, Bp1, BM2, False, 0.0R)
                    End If
                Case GlobalDeclarations.pumpTransModelEnum.VarSpeedPumpModel
                    PumpSpeedNow = .SteadySpeed
                    PumpFourQuadIteration(jct, CurrentTime, cp1, CM2, Bp1, BM2, True, PumpSpeedNow)
                Case GlobalDeclarations.pumpTransModelEnum.BasicMomentumEnergyModel
                    PumpSpeedNow = GetControlParameterValue(jct, CurrentTime, .SteadySpeed, -1, -1, False, False, False, 1, 0)
                    PumpFourQuadIteration(jct, CurrentTime, cp1, CM2, Bp1, BM2, True, PumpSpeedNow)


            End Select


            'Convert volumetric flow to mass flow. Note that the multiplier was actually in mass flow at the time it was evaluated in PumpFourQuadIteration
            '***************************************************************************************
            'Warning:  The multiplier of the four quad is in flow units and not mass (unlike it was
            'calculated in FourQuadInteration).
            '***************************************************************************************
            Q1 = .MR * .V * .NumberParallelPumps

            ' The check valve flag is updated after the iteration. The flow stored below comes
            ' from the iteration unless the valve has just closed.
            If .IntegralCheckValve Then
                If Not .IntegralCheckValveClosed Then
                    'Check valve opened last step
                    If Q1 < .CloseFlowrateSolver Then
                        'see if DeltaPressure or DeltaHead is less than DeltaHead/P needed to keep open
                        Q1 = 0
                        .IntegralCheckValveClosed = True
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                    End If
                Else
                    'Check valve closed last step
                    PStagNew = cp1 - Bp1 * Q1 + .H * .PR - DP_JctHydro(jct)

                    'Find maximum value of approach pressure
                    DeltaPnow = PStagNew - PipeObj(Down_Pipe).PStagSecNew(nSecDown)

                    'Struggles to re-open so we help it here
                    If DeltaPnow > .DeltaPressureSolver Then
                        .IntegralCheckValveClosed = False
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                    End If
                End If
            End If


            UpdateData_KnownFlow(jct, Q1, False, 0, 0, False, False)

            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then
                ' .alpha is passed as the speed and is also stored as LastSpeed below.
                PumpVaporCalculations(jct, CSng(.alpha), Up_Pipe, Down_Pipe, cp1, CM2, Bp1, BM2, CurrentTime)
            End If

            ' Last-step values are written only when UpdateLastStepVals is set. A pass without it
            ' leaves LastPumpFlow, LastSpeed, LastPower and SpeedSolver untouched, so the step can
            ' be solved again from the same starting state.
            If UpdateLastStepVals Then
                .LastPumpFlow = Q1
                .LastSpeed = CSng(.alpha)
                .LastPower = .CalcPowerSolverUnits(.CurrentConfig, Q1 / .NumberParallelPumps, True, .LastSpeed, False)
                .SpeedSolver = .LastSpeed
            End If
        End With
    End Sub

    ''' <summary>
    ''' Outputs are zeroed first, so a pipe index of 0 gives zero constants for that side. For
    ''' example, Up_Pipe = 0 returns cp1 = Bp1 = 0.
    ''' </summary>
    Private Sub GetCharacteristicConstants(ByVal Up_Pipe As Integer, ByVal nSecUp As Long, ByVal Down_Pipe As Integer, ByVal nSecDown As Long, ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double)

        If EXE_Mode Then
            On Error Resume Next
        End If
        'Zero out the BC Variables
        BP1 = 0.0R
        cp1 = 0.0R
        BM2 = 0.0R
        CM2 = 0.0R

        If (Up_Pipe <> 0) Then
            With PipeObj(Up_Pipe)
                BP1 = .BP(nSecUp)
                cp1 = .cp(nSecUp)
            End With
        End If

        If (Down_Pipe <> 0) Then
            With PipeObj(Down_Pipe)
                BM2 = .BM(nSecDown)
                CM2 = .CM(nSecDown)
            End With
        End If
        Exit Sub

    End Sub


End Module
