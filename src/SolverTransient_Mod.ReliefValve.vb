' Advances one relief-valve junction through one transient time step. It first turns the valve's
' crack, blowdown, overpressure and back-pressure settings into solver pressures. It then picks a
' working Cv from the valve state (open, closed, opening or closing) and passes that Cv, or a
' solved junction pressure, to the UpdateData routines that set the connecting pipe-end
' conditions. The state is read from JReliefValve.TransientState once, may change inside the step,
' and is written back with LastCv, LastKv and LastValveFlow only when UpdateLastStepVals is set.
' Pressure control comes from CalcCvAndFlowForInternalOrExitRV or CalcFlowandPressForInlineExitRV,
' and timed movement comes from GetControlParameterValue curves, with optional opening and closing
' rate limits.
Imports System.Math
Imports DevExpress.Charts.Model
Imports DevExpress.Utils.Taskbar.Core
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Layout
Imports Microsoft.Threading
Imports ParametricDataDotNetStandard
Imports System.Collections.Concurrent
Imports System.Runtime
Imports System.Security.Cryptography
Imports System.Windows.Automation.Peers
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports C1.Win.C1Ribbon
Imports CodeBase.CommonNumbers
Imports CodeBase.CompDesigner_Mod
Imports CodeBase.CompDesigner_Mod.CompDesigners
Imports CodeBase.ComponentData
Imports CodeBase.DVBoundaries_Mod
Imports CodeBase.EditorData_Mod
Imports CodeBase.GlobalBytes
Imports CodeBase.GlobalDeclarations
Imports CodeBase.NPUMP_Mod
Imports CodeBase.Pipe_Mod
Imports CodeBase.PressLocCompDesigner_Mod
Imports CodeBase.RawDataManager_Mod
Imports CodeBase.Solver3
Imports CodeBase.SolverDataPacket_Mod
Imports CodeBase.SolveMod
Imports CodeBase.SolverTransient_Mod.BoundsSurge_Mod
Imports CodeBase.SolverTransient_Mod.FlowControl_Mod
Imports CodeBase.StringsAndUnitConversion_Mod
Imports CodeBase.Units_Mod
Imports CodeBase.Workspace_Mod

Partial Module SolverTransient_Mod


#Region "TRANSIENT RELIEF VALVE CALCULATION"

    ''' <summary>
    ''' jct indexes JctObj, and CurrentTime drives the timed opening and closing curves and the
    ''' event messages. The routine returns early, without saving last-step values, when a
    ''' pressure-control solve reports RELIEF_VALVE_ITERATION_ERROR. It also returns early when a
    ''' variable Cv curve is in use and the inlet pressure lies below that curve's first point.
    ''' </summary>
    Private Sub ReliefValveCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        ' Only the opening and closing branches assign this, through a Kv curve, for loss types 7
        ' and 8.
        Dim TransientKv As Single

        ' Working coefficient, already divided by the square root of DesignFactor. A Single starts
        ' at 0, so any path that never assigns it leaves the valve shut.
        Dim Cv As Single
        Dim K As Single
        Dim NewFlow As Double
        Dim NewExitFlow As Double
        Dim NewPipeFlow1 As Double
        Dim NewPipeFlow2 As Double
        Dim PressureControlCv As Double
        Dim FlowIn As Double
        Dim FlowOut As Double
        ' Junction pressure used by valve type 3, whose routines solve for pressure and exit flow
        ' together.
        Dim NewPJct As Double
        Dim K1 As Double
        Dim K2 As Double
        Dim PW As Double
        Dim PA As Double
        Dim PressureControlPJct As Double
        ' Local copy of the valve state. Transitions change only this copy until it is stored at
        ' the end of the step.
        Dim RVState As jctstatusEnum

        Dim pipe1 As Integer
        Dim pipe2 As Integer
        Dim End2 As Long
        Dim End1 As Long
        ' pipe1/End1 is the side whose stagnation pressure is tested against the set points, and
        ' pipe2/End2 is the downstream side that valve type 1 reads.
        Call GetConnectingPipeSectionNums(jct, pipe1, End1, pipe2, End2)

        ' K1, K2, FlowIn and FlowOut tie end pressure to flow. The opening and closing branches
        ' use the upstream one as P = K1 - FlowIn * Q to estimate junction pressure.
        Call GetCharacteristicConstants(pipe1, End1, pipe2, End2, K1, K2, FlowIn, FlowOut)

        Dim CrackPressure As Single
        Dim CrackPressureLow As Single
        Dim BlowdownPressure As Single
        Dim OverPressure As Single
        Dim BackPressure As Single

        With JctObj(jct).JReliefValve

            ' The transition tests below compare balanced valves by absolute inlet pressure and
            ' unbalanced valves by inlet pressure minus downstream pressure, so the two kinds
            ' convert their settings differently.
            If .Balanced = True Then
                ' Settings are reconverted only when VariableGExists and CrackPressureType is 0.
                ' Otherwise the *Solver values already on the valve are used unchanged. Each
                ' conversion is also skipped when UnitsExist is false for its units, which keeps
                ' the earlier value.
                If SystemData.VariableGExists And (.CrackPressureType = 0) Then
                    If UnitsExist(.OverPressureUnits) Then
                        ' Head in feet minus junction elevation, times rho, G and the fixed
                        ' factor, plus ambient pressure at that elevation. For example, a 100 ft
                        ' setting at a 20 ft junction gives an 80 ft column times rho*G*factor,
                        ' plus ambient.
                        .OverpressureSolver = ((.OverPressure * Convert_To_Feet(.OverPressureUnits)) - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                    End If
                    If UnitsExist(.BlowdownPressureUnits) Then
                        .BlowdownPressureSolver = ((.BlowdownPressure * Convert_To_Feet(.BlowdownPressureUnits)) - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                    End If
                    If .UseRemoteSensing Then
                        ' With remote sensing, the set points use the elevation and density of the
                        ' tagged remote pipe at the end chosen by RemoteLocationType, and the
                        ' ambient pressure there, rather than the junction's values.
                        Dim RemoteSensingElevation As Double = PipeObj(PipeIndexFromTag(.RemotePipeNumber)).PipeElevationFeet(.RemoteLocationType)
                        Dim RemoteSensingPAmbient As Double = GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, RemoteSensingElevation, 0)

                        If UnitsExist(.RemoteSetpointHighUnits) Then
                            .CrackPressureSolver = ((.RemoteSetpointHigh * Convert_To_Feet(.RemoteSetpointHighUnits)) - RemoteSensingElevation) * PipeObj(PipeIndexFromTag(.RemotePipeNumber)).rho * G * 0.0002158399718807119 + RemoteSensingPAmbient
                        End If
                        ' Surge anticipation adds a low set point, so the valve can also act when
                        ' remote pressure falls. Without it, the low set point is forced to zero.
                        If .UseSurgeAnticipation Then 'Surge anticipation activated
                            If UnitsExist(.RemoteSetpointLowUnits) Then
                                .CrackPressureLowSolver = ((.RemoteSetpointLow * Convert_To_Feet(.RemoteSetpointLowUnits)) - RemoteSensingElevation) * PipeObj(PipeIndexFromTag(.RemotePipeNumber)).rho * G * 0.0002158399718807119 + RemoteSensingPAmbient
                            End If
                        Else
                            ' With zero, the low-pressure comparisons further down stay inactive
                            ' for any positive remote pressure.
                            .CrackPressureLowSolver = 0
                        End If
                    Else
                        If UnitsExist(.CrackPressureUnits) Then
                            .CrackPressureSolver = (.CrackPressure * Convert_To_Feet(.CrackPressureUnits) - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                        End If
                    End If

                    ' Only valve types 2 and 3 discharge against a back pressure. Type 1 reads its
                    ' downstream pressure from pipe2 instead.
                    If .ValveType = 2 Or .ValveType = 3 Then
                        If UnitsExist(.BackPressureUnits) Then
                            .BackPressureSolver = (.BackPressure * Convert_To_Feet(.BackPressureUnits) - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                        End If
                    End If
                End If


                ' The set points are copied to Single locals, and every test in the rest of the
                ' step uses these copies.
                CrackPressure = .CrackPressureSolver
                CrackPressureLow = .CrackPressureLowSolver
                BlowdownPressure = .BlowdownPressureSolver
                OverPressure = .OverpressureSolver
                If .ValveType = 2 Or .ValveType = 3 Then
                    BackPressure = .BackPressureSolver
                End If

                ' Starting values per type: type 1 computes a flow from last step's Cv and the
                ' junction's hydrostatic difference, type 2 reuses last step's flow, and type 3
                ' starts from last step's junction pressure.
                Select Case .ValveType
                    Case 1
                        NewFlow = ValveFlowCalc(K1, K2, FlowIn, FlowOut, .LastCv, JctObj(jct).rho, DP_JctHydro(jct))
                    Case 2
                        NewFlow = .LastValveFlow
                    Case 3
                        NewPJct = JctObj(jct).TransientJctPressure
                End Select

            ' Unbalanced settings carry no elevation or ambient term, so they stay as pressure
            ' differences across the valve. The back pressure still uses the elevation-and-ambient
            ' form.
            ElseIf .Balanced = False Then

                If SystemData.VariableGExists And (.CrackPressureType = 0) Then
                    If UnitsExist(.OverPressureUnits) Then
                        .OverpressureSolver = (.OverPressure * Convert_To_Feet(.OverPressureUnits)) * JctObj(jct).rho * G * 0.0002158399718807119
                    End If
                    If UnitsExist(.BlowdownPressureUnits) Then
                        .BlowdownPressureSolver = (.BlowdownPressure * Convert_To_Feet(.BlowdownPressureUnits)) * JctObj(jct).rho * G * 0.0002158399718807119
                    End If
                    If UnitsExist(.CrackPressureUnits) Then
                        .CrackPressureSolver = (.CrackPressure * Convert_To_Feet(.CrackPressureUnits)) * JctObj(jct).rho * G * 0.0002158399718807119
                    End If
                    If .ValveType = 2 Or .ValveType = 3 Then
                        If UnitsExist(.BackPressureUnits) Then
                            .BackPressureSolver = ((.BackPressure * Convert_To_Feet(.BackPressureUnits)) - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                        End If
                    End If
                End If

                OverPressure = .OverpressureSolver
                CrackPressure = .CrackPressureSolver
                BlowdownPressure = .BlowdownPressureSolver
                If .ValveType = 2 Or .ValveType = 3 Then
                    BackPressure = .BackPressureSolver
                End If

                ' Unbalanced types 1 and 2 both start from last step's flow.
                Select Case .ValveType
                    Case 1, 2
                        NewFlow = .LastValveFlow
                    Case 3
                        NewPJct = JctObj(jct).TransientJctPressure
                End Select
            End If

            ' Type 2 discharges to a fixed back pressure. Zeroing FlowOut and loading BackPressure
            ' into K2 makes every later call see a constant downstream pressure.
            If .ValveType = 2 Then
                FlowOut = 0
                K2 = BackPressure
            End If

        End With


        ' A special transient condition overrides the state logic and the rate limits. FlowClosed
        ' gives Cv 0, FlowConstant gives the steady Cv, and any other nonzero condition leaves Cv
        ' at 0.
        If JctObj(jct).SpecialCondition Then
            If JctObj(jct).SpecialCondition = jctTransientConditionTypeEnum.jctTransientConditionType_FlowClosed Then
                Cv = 0.0
            ElseIf JctObj(jct).SpecialCondition = jctTransientConditionTypeEnum.jctTransientConditionType_FlowConstant Then
                Cv = JctObj(jct).JReliefValve.SteadyCv / (JctObj(jct).DesignFactor ^ 0.5)
            End If

            ' Type 3 always passes BackPressure as the last argument, while the other types pass
            ' 0.0 because their downstream pressure is already inside K2.
            If JctObj(jct).JReliefValve.ValveType = 3 Then
                UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
            Else
                UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
            End If
        Else

            ' The loop body normally runs once. The state-transition block at its end runs only on
            ' the first pass and may use Continue Do, which reruns the state branch with the new
            ' state in the same time step. The second pass always reaches Exit Do, so there are at
            ' most two passes.
            Dim Iterations As Integer = 0
            Dim RateControlled As Boolean = False
            Dim ValveClosed As Boolean

            Do
                ValveClosed = False
                Iterations = Iterations + 1

                With JctObj(jct).JReliefValve

                    ' The stored state is read only once, so a second pass works on the state set
                    ' by the transition block.
                    If Iterations = 1 Then
                        RVState = .TransientState
                    End If

                    ' Type 3 presets Cv by loss type: 0, 1 and 7 take the steady Cv, and 3, 5 and
                    ' 8 take last step's Cv. Other loss types keep whatever Cv holds, which is 0
                    ' on the first pass.
                    If .ValveType = 3 Then
                        Select Case .LossType
                            Case 0, 1, 7
                                Cv = .SteadyCv / (JctObj(jct).DesignFactor ^ 0.5)
                            Case 3, 5, 8
                                Cv = .LastCv
                        End Select
                    End If
                End With

                Select Case RVState

                    ' Open valve: it holds either the full steady Cv or a Cv found by pressure
                    ' control.
                    Case jctstatusEnum.jctstatusOpen
                        Dim PressureControl As Boolean = False
                        ' OpeningType 0 or 1 keeps the steady Cv until SwitchRVToPressureControl
                        ' is set. OpeningType 2 always uses pressure control.
                        Select Case JctObj(jct).JReliefValve.OpeningType
                            Case 0, 1
                                If JctObj(jct).JReliefValve.SwitchRVToPressureControl = False Then
                                    Cv = JctObj(jct).JReliefValve.SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
                                    If JctObj(jct).JReliefValve.ValveType = 3 Then
                                        UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                                    Else
                                        UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                                    End If
                                    If JctObj(jct).JReliefValve.ValveType = 3 Then
                                        ' For type 3 with ClosingType 2, the flag takes effect
                                        ' from the next step. This step has already been solved
                                        ' with the steady Cv.
                                        If JctObj(jct).JReliefValve.ClosingType = 2 Then JctObj(jct).JReliefValve.SwitchRVToPressureControl = True
                                    End If
                                Else
                                    PressureControl = True
                                End If
                            Case 2
                                PressureControl = True
                        End Select
                        If PressureControl = True Then
                            With JctObj(jct).JReliefValve
                                Dim ValveFullyClosed As Boolean
                                Dim DPComp As Double
                                Dim PComp As Double
                                ' DPComp is the present pressure measure across the valve, and
                                ' PComp is the blowdown threshold on the same basis. At or below
                                ' the threshold, the solve is skipped and the valve shuts.
                                Select Case .ValveType
                                    Case 1
                                        If .Balanced = True Then
                                            ' For a balanced type 1 valve, setting
                                            ' ValveFullyClosed to True bypasses the blowdown
                                            ' comparison, so Cv always comes from the solver.
                                            ValveFullyClosed = True
                                        ElseIf .Balanced = False Then
                                            ValveFullyClosed = False
                                            DPComp = K1 - K2
                                            PComp = BlowdownPressure
                                        End If
                                    Case 2
                                        ValveFullyClosed = False
                                        DPComp = K1 - K2
                                        If .Balanced = True Then
                                            ' For type 2, K2 was replaced by BackPressure, so K1 -
                                            ' K2 against blowdown minus back pressure amounts to
                                            ' comparing K1 with blowdown. For example, K1 150,
                                            ' back pressure 20 and blowdown 100 give 130 > 80, so
                                            ' the solver runs.
                                            PComp = BlowdownPressure - BackPressure
                                        Else
                                            PComp = BlowdownPressure
                                        End If
                                    Case 3
                                        ValveFullyClosed = False
                                        ' This is a mean of K1 and K2 weighted by FlowOut and
                                        ' FlowIn, minus BackPressure. For example, K1 100, K2 60
                                        ' and FlowIn = FlowOut = 1 give 80 - BackPressure.
                                        DPComp = ((K1 * FlowOut) + (K2 * FlowIn)) / (FlowIn + FlowOut) - BackPressure
                                        If .Balanced = True Then
                                            PComp = BlowdownPressure - BackPressure
                                        Else
                                            PComp = BlowdownPressure
                                        End If
                                End Select

                                If ValveFullyClosed = False And DPComp <= PComp Then
                                    Cv = 0.0
                                    If .ValveType = 3 Then NewExitFlow = 0.0
                                Else
                                    If .ValveType = 3 Then
                                        ' The type 3 solve starts from last step's junction
                                        ' pressure and returns the new pressure, exit flow and Cv
                                        ' through its arguments.
                                        NewPJct = JctObj(jct).TransientJctPressure
                                        If .Balanced = True Then
                                            Call CalcFlowandPressForInlineExitRV(jct, K1, K2, FlowIn, FlowOut, BackPressure, OverPressure, BlowdownPressure, NewExitFlow, NewPJct, Cv, TransientSolverError)
                                        Else
                                            ' Unbalanced set points are differentials, so adding
                                            ' BackPressure puts overpressure and blowdown on the
                                            ' same basis as the junction pressure the routine
                                            ' solves for.
                                            Call CalcFlowandPressForInlineExitRV(jct, K1, K2, FlowIn, FlowOut, BackPressure, OverPressure + BackPressure, BlowdownPressure + BackPressure, NewExitFlow, NewPJct, Cv, TransientSolverError)
                                        End If
                                    Else
                                        Call CalcCvAndFlowForInternalOrExitRV(jct, K1, K2, FlowIn, FlowOut, OverPressure, BlowdownPressure, TransientSolverError, NewFlow, Cv)
                                    End If

                                    ' On a solver failure the routine leaves at once. No pipe
                                    ' update is made, nothing is stored as last-step data, and
                                    ' TransientSolverError stays set for the caller.
                                    If TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR Then
                                        Exit Sub
                                    End If

                                    ' The solved Cv is held between 0 and MaxCv scaled by the
                                    ' square root of DesignFactor.
                                    If Cv > (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                        Cv = (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                                    ElseIf Cv < 0 Then
                                        Cv = 0
                                    End If
                                End If

                                RateControlled = False

                                ' Closing rate: the valve may not lose more than MaxRate *
                                ' TimeStep of Cv per step. GetMaxRate receives the last opening as
                                ' a percent of the scaled MaxCv. For example, LastCv 100 and
                                ' scaled max 200 give 50 percent; with MaxRate 40 and TimeStep 0.5
                                ' the floor is 80, so a solved Cv of 30 becomes 80.
                                If Cv < .LastCv And .ApplyClosingRate = True Then
                                    Dim RateLimitCv As Single
                                    Dim MaxRate As Single = GetMaxRate(jct, 0, .LastCv / (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) * 100)
                                    RateLimitCv = .LastCv - (MaxRate * SectioningData.TimeStep)
                                    If RateLimitCv < 0 Then
                                        RateLimitCv = 0
                                    End If
                                    If Cv < RateLimitCv Then
                                        Cv = RateLimitCv
                                        RateControlled = True
                                    End If
                                ' Opening rate: symmetric to the closing limit, it caps the rise
                                ' at LastCv + MaxRate * TimeStep, and never above the scaled
                                ' MaxCv. It is skipped whenever the closing limit was taken.
                                ElseIf .ApplyOpeningRate = True Then
                                    Dim RateLimitCv As Single
                                    Dim MaxRate As Single = GetMaxRate(jct, 1, .LastCv / (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) * 100)
                                    RateLimitCv = .LastCv + (MaxRate * SectioningData.TimeStep)
                                    If RateLimitCv > (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                        RateLimitCv = (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                                    End If
                                    If Cv > RateLimitCv Then
                                        Cv = RateLimitCv
                                        RateControlled = True
                                    End If

                                End If

                                'Check that Cv is positive
                                If Cv <= 0.0 Then
                                    ' A zero Cv sets ValveClosed. The transition block reads that
                                    ' flag as a request to close or start closing.
                                    Cv = 0.0
                                    If .ValveType = 3 Then NewExitFlow = 0.0
                                    ValveClosed = True
                                End If

                                Select Case .ValveType
                                    Case 1
                                        If ValveClosed = False Then
                                            ' Type 1 applies the new Cv first. If vapor then
                                            ' exists at the junction on the pipe2 side, Cv is
                                            ' recomputed from the resulting flow and pressures.
                                            UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                                            If VaporExistsAtJct(jct, pipe2, True) = True Then

                                                'Cavitation case
                                                If .Balanced = False Then
                                                    If NewFlow > 0.0 Then
                                                        ' Unbalanced cavitation case: Cv is back-calculated
                                                        ' as flow, converted with fixed factors and rho,
                                                        ' divided by the square root of the scaled
                                                        ' stagnation-pressure drop between the two pipe
                                                        ' ends. Zero or reverse flow gives Cv 0.
                                                        Dim FlowGPM As Double = NewFlow / 0.0022280100000000003 / JctObj(jct).rho
                                                        Dim DPRP As Object = (PipeObj(pipe1).PStagSecNew(End1) - PipeObj(pipe2).PStagSecNew(End2)) * (62.375 / JctObj(jct).rho)
                                                        Cv = FlowGPM / CommonNumbers.Sqrt(DPRP)
                                                    Else
                                                        Cv = 0.0
                                                    End If
                                                Else
                                                    Dim CvLow As Single
                                                    Dim CVHi As Single
                                                    Dim LoPStag As Single
                                                    Dim HiPStag As Single
                                                    ' Balanced cavitation case: Cv is a straight line in
                                                    ' inlet stagnation pressure. With no variable data,
                                                    ' the line runs from blowdown at Cv 0 to
                                                    ' overpressure at MaxCv. Otherwise it runs between
                                                    ' the two curve points that bracket the inlet
                                                    ' pressure.
                                                    If JctObj(jct).JReliefValve.VariableDataType = RVDataProcessEnum.RVDataProcessNone Then
                                                        CvLow = 0
                                                        CVHi = JctObj(jct).JReliefValve.MaxCv
                                                        LoPStag = BlowdownPressure
                                                        HiPStag = OverPressure
                                                    Else
                                                        ' Inlet pressure below the curve's first point means
                                                        ' no relief flow. The routine exits with NewFlow 0
                                                        ' and does not store this step's values.
                                                        If PipeObj(pipe1).PStagSecNew(End1) < RawDataManager(.RDSetIndexCV).FirstValidSolverXValue(1) Then
                                                            NewFlow = 0.0
                                                            Exit Sub
                                                        End If
                                                        Dim XStag As Single
                                                        ' Pressures above the last curve point are held at
                                                        ' that point, so the interpolation never runs past
                                                        ' the data.
                                                        If PipeObj(pipe1).PStagSecNew(End1) > RawDataManager(.RDSetIndexCV).LastValidSolverXValue(1) Then
                                                            XStag = RawDataManager(.RDSetIndexCV).LastValidSolverXValue(1)
                                                        Else
                                                            XStag = PipeObj(pipe1).PStagSecNew(End1)
                                                        End If
                                                        Dim StartIndex As Integer
                                                        Dim EndIndex As Integer
                                                        Dim Look As Boolean = RawDataManager(.RDSetIndexCV).GetDataPointsForInterpolation(XStag, StartIndex, EndIndex, 1, False, False)

                                                        If Look = True Then
                                                            LoPStag = RawDataManager(.RDSetIndexCV).XValueSolverUnits(StartIndex)
                                                            CvLow = RawDataManager(.RDSetIndexCV).YValueSolverUnits(StartIndex, 1)
                                                            HiPStag = RawDataManager(.RDSetIndexCV).XValueSolverUnits(EndIndex)
                                                            CVHi = RawDataManager(.RDSetIndexCV).YValueSolverUnits(EndIndex, 1)
                                                        End If
                                                    End If

                                                    ' Curve and MaxCv values are in unscaled terms, so
                                                    ' they get the same DesignFactor scaling as the
                                                    ' working Cv.
                                                    CvLow = CvLow / (JctObj(jct).DesignFactor ^ 0.5)
                                                    CVHi = CVHi / (JctObj(jct).DesignFactor ^ 0.5)
                                                    Dim Slope As Single
                                                    Dim Intercept As Single

                                                    ' For example, blowdown 50 at Cv 0 and overpressure
                                                    ' 110 at Cv 120 give slope 2 and intercept -100, so
                                                    ' an inlet pressure of 80 yields Cv 60.
                                                    GetStraightLineEqn(LoPStag, CvLow, HiPStag, CVHi, Slope, Intercept)

                                                    Cv = (Slope * PipeObj(pipe1).PStagSecNew(End1)) + Intercept

                                                    If Cv > (JctObj(jct).JReliefValve.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                                        Cv = (JctObj(jct).JReliefValve.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                                                    ElseIf Cv < 0.0 Then
                                                        Cv = 0
                                                    End If
                                                End If

                                                RateControlled = False

                                                ' The same closing and opening rate limits are
                                                ' applied again, this time to the cavitation-derived
                                                ' Cv.
                                                If Cv < .LastCv And .ApplyClosingRate = True Then
                                                    Dim RateLimitCv As Single
                                                    Dim MaxRate As Single = GetMaxRate(jct, 0, .LastCv / (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) * 100)
                                                    RateLimitCv = .LastCv - (MaxRate * SectioningData.TimeStep)
                                                    If RateLimitCv < 0 Then
                                                        RateLimitCv = 0
                                                    End If
                                                    If Cv < RateLimitCv Then
                                                        Cv = RateLimitCv
                                                        RateControlled = True
                                                    End If
                                                ElseIf .ApplyOpeningRate = True Then
                                                    Dim RateLimitCv As Single
                                                    Dim MaxRate As Single = GetMaxRate(jct, 1, .LastCv / (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) * 100)
                                                    RateLimitCv = .LastCv + (MaxRate * SectioningData.TimeStep)
                                                    If RateLimitCv > (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                                        RateLimitCv = (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                                                    End If
                                                    If Cv > RateLimitCv Then
                                                        Cv = RateLimitCv
                                                        RateControlled = True
                                                    End If

                                                End If

                                                'Check that Cv is positive
                                                If Cv <= 0.0 Then
                                                    Cv = 0.0
                                                    ValveClosed = True
                                                End If

                                                ' The pipe update is repeated only when the rate
                                                ' limit moved Cv. Otherwise the flow from the
                                                ' earlier update stands.
                                                If RateControlled = True Then
                                                    UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                                                End If
                                            End If

                                        End If

                                    Case 2
                                        If ValveClosed = False Then
                                            UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                                        End If
                                    Case 3
                                        ' Type 3 uses the Cv-based update when the solved pressure
                                        ' no longer matches the final Cv, that is when the valve
                                        ' is shut, rate-limited or at maximum Cv. Otherwise it
                                        ' imposes the solved junction pressure directly.
                                        If ValveClosed = True Or RateControlled = True Or Cv >= CSng(.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                            UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                                        Else

                                            ' The solved exit flow is passed negated as the
                                            ' junction's external flow, together with the solved
                                            ' pressure NewPJct.
                                            UpdateData_KnownPressure(jct, NewPJct, True, 0, False, False, True, 0, 0, 0, -1 * NewExitFlow, Nothing)
                                            ' Vapor handling at the valve runs only under the DVCM
                                            ' cavitation model.
                                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then

                                                Call ValveVaporCalculations(jct, -1, pipe1, pipe2, K1, K2, FlowIn, FlowOut)

                                            End If
                                        End If

                                End Select
                            End With
                        End If

                    ' A closed valve passes zero Cv, so the pipe ends see no through or relief
                    ' flow.
                    Case jctstatusEnum.jctstatusClosed
                        Cv = 0.0
                        If JctObj(jct).JReliefValve.ValveType = 3 Then
                            UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                        Else
                            UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                        End If

                    Case jctstatusEnum.jctstatusClosing
                        ' For type 3, junction pressure is estimated from the upstream relation,
                        ' using the flow at pipe1's section at this junction end. The reopen test
                        ' then uses this estimate.
                        If JctObj(jct).JReliefValve.ValveType = 3 Then
                            Dim FlowSec As Integer = GetPipeSectionAtEnd(jct, pipe1, -1)
                            Dim FlowDown As Double = PipeObj(pipe1).FlowUpSecNew(FlowSec)
                            NewPJct = K1 - (FlowIn * FlowDown)
                        End If
                        With JctObj(jct).JReliefValve
                            ' Closing follows a time curve, and TransientExists reflects whether
                            ' that curve is defined.
                            JctObj(jct).TransientExists = .TransientExistsClosing
                            ' LossType selects which curve parameter is read. EventStartTimeOffset
                            ' shifts the curve time, so a close that starts from a partial opening
                            ' continues from the matching curve point.
                            Select Case .LossType
                                Case 0, 5
                                    Cv = GetControlParameterValue(jct, CurrentTime, .SteadyCv, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                Case 7, 8
                                    TransientKv = GetControlParameterValue(jct, CurrentTime, .SteadyKV, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                    Cv = CvFromParameter(TransientKv, .LossType, jct)
                                Case 1
                                    K = GetControlParameterValue(jct, CurrentTime, .SteadyK, -1, -1, False, True, True, 1, JctObj(jct).EventStartTimeOffset)
                                    Cv = CvFromParameter(K, .LossType, jct)
                                Case 12
                                    ' Loss type 12 reads a flow area, stores it in solver units,
                                    ' rebuilds the junction loss data, and converts the resulting
                                    ' loss constant to Cv.
                                    .FlowAreaSolver = Convert_To_Feet_Squared(.FlowAreaUnits) * GetControlParameterValue(jct, CurrentTime, .SteadyCv, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                    Call SetJctLossData(jct, True, False)
                                    Cv = Cv_From_K_Fathom(JctObj(jct).PipeIndex(1), JctConstant(jct, 0), diaChangeEnum.diaSolverReduced)
                                ' Loss types 2, 3, 4 and 6 assign nothing here, so Cv keeps its
                                ' earlier value.
                                Case 2
                                Case 3
                                Case 4
                                Case 6
                            End Select
                            Cv = Cv / (JctObj(jct).DesignFactor ^ 0.5)

                        End With
                        With JctObj(jct).JReliefValve
                            ' Closing ends when the curve reaches zero Cv. The event flag and time
                            ' offset are cleared so the next event starts fresh.
                            If Cv <= 0.0 Then
                                Cv = 0.0
                                RVState = jctstatusEnum.jctstatusClosed
                                JctObj(jct).TransEventFlag = 0
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                                JctObj(jct).EventStartTimeOffset = 0.0
                            Else
                                ' With OpeningType 1, a valve that is still closing can reverse.
                                ' It starts opening again if inlet pressure, or its difference
                                ' across the valve for unbalanced valves, climbs back to the crack
                                ' setting.
                                If .OpeningType = 1 Then
                                    Dim OpenValve As Boolean = False
                                    Dim CurrentP As Double
                                    If JctObj(jct).JReliefValve.ValveType = 3 Then
                                        CurrentP = NewPJct
                                    Else
                                        CurrentP = PipeObj(pipe1).PStagSecNew(End1)
                                    End If

                                    If .Balanced = True Then
                                        If CurrentP >= CrackPressure Then
                                            OpenValve = True
                                        End If
                                    ElseIf .Balanced = False Then
                                        PW = CrackPressure
                                        If .ValveType = 1 Then
                                            PA = PipeObj(pipe2).PStagSecNew(End2)
                                        ElseIf .ValveType = 2 Or .ValveType = 3 Then
                                            PA = BackPressure
                                        End If

                                        If CurrentP - PA >= PW Then
                                            OpenValve = True
                                        End If
                                    End If

                                    If OpenValve = True Then
                                        RVState = jctstatusEnum.jctstatusOpening
                                        JctObj(jct).EventStartTime = CurrentTime
                                        JctObj(jct).TransEventFlag = 1

                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to open"), CurrentTime)
                                        ' TransEventFlag was just set to 1, so the opening curve
                                        ' TransientData0 is inverted at the current unscaled Cv.
                                        ' For example, if that curve reaches this Cv at 0.8 s, the
                                        ' offset of 0.8 lets the opening resume there instead of
                                        ' from Cv 0.
                                        If Cv > 0 Then
                                            Select Case JctObj(jct).TransEventFlag
                                                Case 1
                                                    JctObj(jct).EventStartTimeOffset = JctObj(jct).TransientData0.GetInterpolatedXValueFromY(Cv * (JctObj(jct).DesignFactor ^ 0.5), 1, True, 0, False)
                                                Case 2
                                                    JctObj(jct).EventStartTimeOffset = JctObj(jct).TransientData1.GetInterpolatedXValueFromY(Cv * (JctObj(jct).DesignFactor ^ 0.5), 1, True, 0, False)
                                            End Select
                                        Else
                                            JctObj(jct).EventStartTimeOffset = 0.0
                                        End If
                                    End If
                                End If
                            End If
                            If JctObj(jct).JReliefValve.ValveType = 3 Then
                                UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                            Else
                                UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                            End If
                        End With

                    ' Opening valve: Cv follows the opening curve in the same way the closing
                    ' branch follows its curve.
                    Case jctstatusEnum.jctstatusOpening
                        If JctObj(jct).JReliefValve.ValveType = 3 Then
                            Dim FlowSec As Integer = GetPipeSectionAtEnd(jct, pipe1, -1)
                            Dim FlowDown As Double = PipeObj(pipe1).FlowUpSecNew(FlowSec)
                            NewPJct = K1 - (FlowIn * FlowDown)
                        End If
                        With JctObj(jct).JReliefValve
                            JctObj(jct).TransientExists = .TransientExistsOpening
                            Select Case .LossType
                                Case 0, 5
                                    Cv = GetControlParameterValue(jct, CurrentTime, .SteadyCv, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                Case 7, 8
                                    TransientKv = GetControlParameterValue(jct, CurrentTime, .SteadyKV, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                    Cv = CvFromParameter(TransientKv, .LossType, jct)
                                Case 1
                                    K = GetControlParameterValue(jct, CurrentTime, .SteadyK, -1, -1, False, True, True, 1, JctObj(jct).EventStartTimeOffset)
                                    Cv = CvFromParameter(K, .LossType, jct)
                                Case 12
                                    .FlowAreaSolver = Convert_To_Feet_Squared(.FlowAreaUnits) * GetControlParameterValue(jct, CurrentTime, .SteadyCv, -1, -1, False, False, False, 1, JctObj(jct).EventStartTimeOffset)
                                    Call SetJctLossData(jct, True, False)
                                    Cv = Cv_From_K_Fathom(JctObj(jct).PipeIndex(1), JctConstant(jct, 0), diaChangeEnum.diaSolverReduced)
                                Case 2
                                Case 3
                                Case 4
                                Case 6
                            End Select
                            Cv = Cv / (JctObj(jct).DesignFactor ^ 0.5)

                        End With
                        With JctObj(jct).JReliefValve
                            ' Reaching the steady Cv completes the opening. Cv is held at that
                            ' value and the event bookkeeping is cleared. With ClosingType 2,
                            ' later steps switch to pressure control.
                            If Cv >= (.SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                Cv = .SteadyCV / (JctObj(jct).DesignFactor ^ 0.5)
                                RVState = jctstatusEnum.jctstatusOpen
                                JctObj(jct).TransEventFlag = 0
                                JctObj(jct).EventStartTime = 0
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "finished opening"), CurrentTime)
                                If .ClosingType = 2 Then .SwitchRVToPressureControl = True
                                JctObj(jct).EventStartTimeOffset = 0.0
                            ' With ClosingType 2, a pressure-control solve runs alongside the
                            ' curve. The temporary outputs keep the curve-based values intact
                            ' unless a switch happens.
                            ElseIf .ClosingType = 2 Then
                                If .ValveType = 3 Then

                                    PressureControlPJct = NewPJct
                                    If .Balanced = True Then
                                        CalcFlowandPressForInlineExitRV(jct, K1, K2, FlowIn, FlowOut, BackPressure, OverPressure, BlowdownPressure, NewPipeFlow1, PressureControlPJct, PressureControlCv, TransientSolverError)
                                    ElseIf .Balanced = False Then
                                        CalcFlowandPressForInlineExitRV(jct, K1, K2, FlowIn, FlowOut, BackPressure, OverPressure + BackPressure, BlowdownPressure + BackPressure, NewPipeFlow1, PressureControlPJct, PressureControlCv, TransientSolverError)
                                    End If
                                Else
                                    CalcCvAndFlowForInternalOrExitRV(jct, K1, K2, FlowIn, FlowOut, OverPressure, BlowdownPressure, TransientSolverError, NewPipeFlow2, PressureControlCv)
                                End If

                                If TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR Then
                                    Exit Sub
                                End If

                                If PressureControlCv > (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) Then
                                    PressureControlCv = (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                                ElseIf PressureControlCv < 0 Then
                                    PressureControlCv = 0
                                End If
                                ' Control passes to pressure control as soon as it asks for less
                                ' Cv than the curve. The valve is then treated as open and takes
                                ' that solve's Cv and flow, plus the junction pressure for type 3.
                                If PressureControlCv < Cv Then
                                    .SwitchRVToPressureControl = True
                                    RVState = jctstatusEnum.jctstatusOpen
                                    Cv = PressureControlCv
                                    If .ValveType = 3 Then
                                        If Cv <= 0.0 Then
                                            NewExitFlow = 0.0
                                            ValveClosed = True
                                        End If
                                        NewPJct = PressureControlPJct
                                        NewExitFlow = NewPipeFlow1
                                    Else
                                        NewFlow = NewPipeFlow2
                                    End If
                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "switched from time control to pressure control"), CurrentTime)
                                End If
                            End If
                            ' With ClosingType 1, an opening valve starts closing once pressure
                            ' falls to blowdown. For unbalanced valves the test uses pressure
                            ' minus the downstream pressure.
                            If .ClosingType = 1 Then
                                Dim CloseValve As Boolean = False
                                Dim CurrentP As Double
                                If JctObj(jct).JReliefValve.ValveType = 3 Then
                                    CurrentP = NewPJct
                                Else
                                    CurrentP = PipeObj(pipe1).PStagSecNew(End1)
                                End If
                                If .Balanced = True Then
                                    If CurrentP <= BlowdownPressure Then
                                        CloseValve = True
                                    End If
                                ElseIf .Balanced = False Then
                                    PW = BlowdownPressure
                                    If .ValveType = 1 Then
                                        PA = PipeObj(pipe2).PStagSecNew(End2)
                                    ElseIf .ValveType = 2 Or .ValveType = 3 Then
                                        PA = BackPressure
                                    End If
                                    If CurrentP - PA <= PW Then
                                        CloseValve = True
                                    End If
                                End If

                                If CloseValve = True Then
                                    RVState = jctstatusEnum.jctstatusClosing
                                    JctObj(jct).EventStartTime = CurrentTime
                                    JctObj(jct).TransEventFlag = 2

                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to close"), CurrentTime)
                                    ' TransEventFlag was just set to 2, so the closing curve
                                    ' TransientData1 supplies the offset matching the current Cv.
                                    If Cv > 0 Then
                                        Select Case JctObj(jct).TransEventFlag
                                            Case 1
                                                JctObj(jct).EventStartTimeOffset = JctObj(jct).TransientData0.GetInterpolatedXValueFromY(Cv * (JctObj(jct).DesignFactor ^ 0.5), 1, True, 0, False)
                                            Case 2
                                                JctObj(jct).EventStartTimeOffset = JctObj(jct).TransientData1.GetInterpolatedXValueFromY(Cv * (JctObj(jct).DesignFactor ^ 0.5), 1, True, 0, False)
                                        End Select
                                    Else
                                        JctObj(jct).EventStartTimeOffset = 0.0
                                    End If
                                End If
                            End If
                            If JctObj(jct).JReliefValve.ValveType = 3 Then
                                UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                            Else
                                UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                            End If
                        End With
                End Select


                ' State transitions are judged only on the first pass. A Continue Do below applies
                ' a new open or closed state within the same step.
                If Iterations = 1 Then
                    With JctObj(jct).JReliefValve
                        If JctObj(jct).JReliefValve.Balanced = True Then
                            Dim UpStreamP As Double
                            If .UseRemoteSensing = True Then
                                ' Remote pressure is read at section 0 or at the last section of
                                ' the tagged pipe, according to RemoteLocationType 1 or 2.
                                Dim Pipe As Integer = PipeIndexFromTag(.RemotePipeNumber)
                                Dim sect As Integer
                                Select Case .RemoteLocationType
                                    Case 1
                                        sect = 0
                                    Case 2
                                        sect = PipeObj(Pipe).NSections
                                End Select


                                UpStreamP = PipeObj(Pipe).PStagSecNew(sect)

                                ' While the valve is open, surge anticipation records that the
                                ' remote pressure has reached the high set point. That record
                                ' enables the later high-side close test.
                                If .UseSurgeAnticipation And RVState = jctstatusEnum.jctstatusOpen Then
                                    If .OpenedOnHighPressure = False Then
                                        If UpStreamP >= CrackPressure Then .OpenedOnHighPressure = True
                                    End If
                                End If

                            End If

                            ' NewPipeFlow1 is reused here to hold pipe1's stagnation pressure at
                            ' this junction end, which is then tested against blowdown and crack
                            ' pressure.
                            NewPipeFlow1 = PipeObj(pipe1).PStagSecNew(End1)
                            Dim SetLowP As Boolean = False
                            Dim SetHighP As Boolean = False

                            ' Remote-sense close requests: without surge anticipation, remote
                            ' pressure below the crack setting. With surge anticipation and a
                            ' high-pressure opening, remote pressure that has returned between the
                            ' low and high settings.
                            If .UseRemoteSensing = True And .UseSurgeAnticipation = False And UpStreamP < CrackPressure Then
                                SetLowP = True
                            ElseIf .UseSurgeAnticipation = True And .OpenedOnHighPressure = True And UpStreamP < CrackPressure And UpStreamP > CrackPressureLow Then
                                SetHighP = True
                            End If

                            Dim SetHighP2 As Boolean = False
                            Dim SetLowP2 As Boolean = False
                            ' Remote-sense open requests need inlet pressure above blowdown, plus
                            ' remote pressure at or above the crack setting, or at or below the
                            ' low setting when surge anticipation is on.
                            If .UseRemoteSensing = True And UpStreamP >= CrackPressure And NewPipeFlow1 > BlowdownPressure Then
                                SetHighP2 = True
                            ElseIf .UseSurgeAnticipation = True And UpStreamP <= CrackPressureLow And NewPipeFlow1 > BlowdownPressure Then
                                SetLowP2 = True
                            End If

                            ' VB evaluates And before Or, so this reads as (open and a close
                            ' condition holds) or ValveClosed was set this step.
                            If (RVState = jctstatusEnum.jctstatusOpen And (NewPipeFlow1 <= BlowdownPressure Or SetLowP = True Or SetHighP = True) Or ValveClosed = True) Then
                                ' With ClosingType 2 and a closing rate, the valve steps down by
                                ' MaxRate * TimeStep rather than shutting at once. It stays partly
                                ' open while the stepped Cv is still positive.
                                If Cv > 0 And .ClosingType = 2 And .ApplyClosingRate = True Then
                                    Dim MaxRate As Single = GetMaxRate(jct, 0, .LastCv / (.MaxCv / (JctObj(jct).DesignFactor ^ 0.5)) * 100)
                                    Dim RateLimitCv As Single = .LastCv - (MaxRate * SectioningData.TimeStep)

                                    If RateLimitCv > 0 Then
                                        Cv = RateLimitCv
                                        RateControlled = True
                                        If JctObj(jct).JReliefValve.ValveType = 3 Then
                                            UpdateData_KnownReliefValveCv(jct, Cv, NewExitFlow, K1, K2, FlowIn, FlowOut, BackPressure)
                                        Else
                                            UpdateData_KnownReliefValveCv(jct, Cv, NewFlow, K1, K2, FlowIn, FlowOut, 0.0)
                                        End If
                                    Else
                                        Cv = 0
                                        ValveClosed = True
                                    End If
                                End If

                                Dim ValveFullyClosed As Boolean
                                ' ClosingType 3 never counts as fully closed here. Otherwise only
                                ' a rate-limited, still-positive Cv keeps the valve from closing.
                                If .ClosingType = 3 Then
                                    ValveFullyClosed = False
                                Else
                                    If ValveClosed = True Then
                                        ValveFullyClosed = True
                                    ElseIf RateControlled = True Then
                                        ValveFullyClosed = False
                                    Else
                                        ValveFullyClosed = True
                                    End If
                                End If
                                If ValveFullyClosed = True Then
                                    JctObj(jct).EventStartTimeOffset = 0.0
                                    .SwitchRVToPressureControl = False
                                    ' If a closing curve exists, the valve enters the closing
                                    ' state and this step keeps the flows already applied.
                                    ' Otherwise it closes now, clears the surge flags, and the
                                    ' pass reruns as closed.
                                    If .TransientExistsClosing = True Then
                                        RVState = jctstatusEnum.jctstatusClosing
                                        JctObj(jct).EventStartTime = CurrentTime
                                        JctObj(jct).TransEventFlag = 2
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to close"), CurrentTime)
                                    Else
                                        If .UseSurgeAnticipation = True Then
                                            .OpenedOnLowPressure = False
                                            .OpenedOnHighPressure = False
                                        End If
                                        RVState = jctstatusEnum.jctstatusClosed
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                                        Continue Do 'restart sequence of valve events
                                    End If
                                End If

                            ElseIf RVState = jctstatusEnum.jctstatusClosed And ((.UseRemoteSensing = False And NewPipeFlow1 >= CrackPressure) Or SetHighP2 = True Or SetLowP2 = True) Then
                                ' Opening mirrors closing: a defined opening curve starts the
                                ' opening state, and otherwise the valve opens immediately and the
                                ' pass is rerun in the open branch.
                                JctObj(jct).EventStartTimeOffset = 0.0
                                If .TransientExistsOpening = True Then
                                    RVState = jctstatusEnum.jctstatusOpening
                                    JctObj(jct).EventStartTime = CurrentTime
                                    JctObj(jct).TransEventFlag = 1
                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to open"), CurrentTime)
                                Else
                                    ' Surge anticipation records which set point triggered the
                                    ' opening, so the later close tests can tell a low-side event
                                    ' from a high-side one.
                                    If .UseSurgeAnticipation = True Then
                                        If UpStreamP <= CrackPressureLow Then
                                            .OpenedOnLowPressure = True
                                            .OpenedOnHighPressure = False
                                        ElseIf UpStreamP >= CrackPressure Then
                                            .OpenedOnLowPressure = False
                                            .OpenedOnHighPressure = True
                                        End If
                                    End If
                                    RVState = jctstatusEnum.jctstatusOpen
                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "opened"), CurrentTime)
                                    Continue Do 'restart sequence of valve events
                                End If

                            End If

                        ElseIf JctObj(jct).JReliefValve.Balanced = False Then

                            ' For unbalanced valves PW and PA are reused as blowdown and crack
                            ' thresholds. NewPipeFlow1 and NewPipeFlow2 hold the inlet pressure
                            ' and the downstream or back pressure. For example, inlet 180 and back
                            ' pressure 30 give 150, which is compared with both thresholds.
                            PW = BlowdownPressure
                            PA = CrackPressure
                            NewPipeFlow1 = PipeObj(pipe1).PStagSecNew(End1)
                            If .ValveType = 1 Then
                                NewPipeFlow2 = PipeObj(pipe2).PStagSecNew(End2)
                            ElseIf .ValveType = 2 Or .ValveType = 3 Then
                                NewPipeFlow2 = BackPressure
                            End If

                            ' VB evaluates And before Or, so this reads as (open and difference at
                            ' or below blowdown) or ValveClosed was set this step.
                            If (RVState = jctstatusEnum.jctstatusOpen And (NewPipeFlow1 - NewPipeFlow2 <= PW) Or ValveClosed = True) Then
                                Dim ValveFullyClosed As Boolean
                                If .ClosingType = 3 Then
                                    ValveFullyClosed = False
                                Else
                                    If ValveClosed = True Then
                                        ValveFullyClosed = True
                                    ElseIf RateControlled = True Then
                                        ValveFullyClosed = False
                                    Else
                                        ValveFullyClosed = True
                                    End If
                                End If
                                If ValveFullyClosed = True Then
                                    JctObj(jct).EventStartTimeOffset = 0.0
                                    .SwitchRVToPressureControl = False
                                    If .TransientExistsClosing = True Then
                                        RVState = jctstatusEnum.jctstatusClosing
                                        JctObj(jct).EventStartTime = CurrentTime
                                        JctObj(jct).TransEventFlag = 2
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to close"), CurrentTime)
                                    Else
                                        RVState = jctstatusEnum.jctstatusClosed
                                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "closed"), CurrentTime)
                                        Continue Do 'restart sequence of valve events
                                    End If
                                End If

                            ElseIf RVState = jctstatusEnum.jctstatusClosed And (NewPipeFlow1 - NewPipeFlow2 >= PA) Then
                                ' The unbalanced open test uses the same difference against the
                                ' crack setting, and the open or opening choice then follows the
                                ' balanced case.
                                JctObj(jct).EventStartTimeOffset = 0.0
                                If .TransientExistsOpening = True Then
                                    RVState = jctstatusEnum.jctstatusOpening
                                    JctObj(jct).EventStartTime = CurrentTime
                                    JctObj(jct).TransEventFlag = 1
                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started to open"), CurrentTime)
                                Else
                                    RVState = jctstatusEnum.jctstatusOpen
                                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "opened"), CurrentTime)
                                    Continue Do 'restart sequence of valve events
                                End If

                            End If
                        End If
                    End With
                End If

                ' Reached on a normal pass or on the second pass, so the loop never runs a third
                ' time.
                Exit Do
            Loop

        End If
        ' Last-step values are saved only when the caller enables UpdateLastStepVals. The next
        ' step's rate limits, starting values and state all read from them.
        If UpdateLastStepVals Then
            With JctObj(jct).JReliefValve
                .TransientState = RVState
                .LastCv = Cv
                ' For type 3, LastKv takes the value read from the Kv curve for loss types 7 and
                ' 8; otherwise TransientKv is still 0.
                If .ValveType = 3 Then
                    .LastKv = TransientKv
                    .LastValveFlow = NewExitFlow
                Else
                    ' For types 1 and 2 the stored Kv is converted from the final Cv, so it always
                    ' matches LastCv.
                    .LastKv = Cv_To_Kv(Cv)
                    .LastValveFlow = NewFlow
                End If
            End With
        End If

    End Sub


#End Region


End Module
