''' <summary>
''' What the solvers share: gravity, the error codes, the junctions' control parameters over time
''' (their transient profiles), loss factors and hydrostatic pressure differences.
''' </summary>
Public Module SolveMod

    Public Enum ValveLossTypeEnum
        ValveCv = 0
        ValveKv = 7
        ValveKvGauge = 8
    End Enum

    Public Enum VariableDataTypeEnum
        VarDataNone = 0
    End Enum

    ''' <summary>The solvers' error codes; the "no error" names are all 0.</summary>
    Public Enum SolverErrorEnum
        NO_ERRORS = 0
        NO_ERROR = 0
        OK = 0
        TRANSIENT_NONE = 0
        GENERAL_ERROR = 1
        GENERAL_TRANSIENT_ERROR = 2
        TRANSIENT_INPUT_ERROR = 3
        TRANSIENT_ITERATION_ERROR = 4
        INTERIOR_FLOW_ERROR = 5
        PIPE_SECTION_ERROR = 6
        CANCEL_SOLVER = 7
        CANCEL_SOLVER_KEEP_OUTPUT = 8
        ARTIFICIAL_TRANSIENT_ERROR = 9
        SIMULATION_END_ON_EVENT = 10
        SIMULATION_END_ON_DESIGN_ALERT = 11
        ACCUMULATOR_ITERATION_ERROR = 12
        AIR_VALVE_ITERATION_ERROR = 13
        CHKVLV_DECELERATION_OUTOFRANGE = 14
        CHKVLV_SWINGCHK_ITERATION_ERROR = 15
        DGCM_GENCOMP_ITERATION_ERROR = 16
        DGCM_PUMP_ITERATION_ERROR = 17
        DGCM_SPRAY_ERROR = 18
        DGCM_VALVE_ITERATION_ERROR = 19
        FILLING_DRAINING_ATR_NO_RESOLUTION = 20
        FILLING_DRAINING_CONVERGENCE_ERROR = 21
        FILLING_DRAINING_INVALID_BUBBLE = 22
        FILLING_DRAINING_TWOPHASECONDITION = 23
        GAS_ACCUMULATOR_GAS_VOLUME_OUT_OF_BOUNDS = 24
        GAS_ACCUMULATOR_INITIAL_LIQUID_HEIGHT_CONVERGENCE_ERROR = 25
        IMPROPER_PARTIAL_PIPE = 26
        INFINITE_PIPE_ERROR = 27
        ItplUsingDGCM = 28
        LOCAL_LOSS_ROOT_ERROR = 29
        PAT_DECOUPLED_STEADY_STATE_ERROR = 30
        PAT_SPEED_ITERATION_ERROR = 31
        PUMP_FOUR_QUAD_ITERATION_ERROR = 32
        PUMP_INERTIA_ERROR = 33
        PUMP_SPEED_ITERATION_ERROR = 34
        RELIEF_VALVE_ITERATION_ERROR = 35
        TRANSIENT_INVALID_JUNCTION_CONNECTOR_LINKS = 36
        TRANSIENT_JUNCTION_CONNECTOR_ERROR = 37
        VALVE_ITERATION_ERROR = 38
    End Enum

    ''' <summary>Units conversion: lbm-ft/lbf-s2.</summary>
    Private Const Gc As Double = 32.174

    ''' <summary>Gravity (ft/s²).</summary>
    Public G As Double = 32.174
    ''' <summary>Whether data tables extrapolate beyond their ends.</summary>
    Public AllowExtrapolation As Boolean
    Public SolverError As SolverErrorEnum
    Public TransientSolverError As SolverErrorEnum
    ''' <summary>The junction (index) whose routine set TransientSolverError.</summary>
    Public TransientSolverErrorObjID As Integer
    ''' <summary>The pressure bounds the root finders search in (psia).</summary>
    Public MinPressureLimit As Double = 0.0001
    Public MaxPressureLimit As Double = 1000000.0

    ''' <summary>
    ''' The hydrostatic pressure difference (psi) across a junction, from its inlet elevation to its
    ''' outlet elevation: positive when the inlet is higher.
    ''' </summary>
    Public Function DP_JctHydro(jct As Integer) As Double
        With JctObj(jct)
            Return (.JctElevation(1) - .JctElevation(2)) * .rho * G / (Gc * 144)
        End With
    End Function

    ''' <summary>
    ''' A junction's control parameter (Cv, K, speed, flow, pressure, ...) at CurrentTime: the Y
    ''' value (column TableColumn) of its transient profile at the profile's time. Without a
    ''' transient the steady value SteadyValue comes back; so it does before the junction's
    ''' event has started. A time-based profile (no events) is TransientData0 read at the run's
    ''' time; event n's profile is TransientData(n-1) read at the time since the event started,
    ''' plus TimeOffset (where a stroke resumes part way through its profile).
    ''' </summary>
    Public Function GetControlParameterValue(jct As Integer, CurrentTime As Double, SteadyValue As Double,
                                             Optional FlowType As Integer = -1, Optional PressureType As Integer = -1,
                                             Optional IsPressure As Boolean = False, Optional IsK As Boolean = False,
                                             Optional IsResistance As Boolean = False,
                                             Optional TableColumn As Integer = 1, Optional TimeOffset As Double = 0) As Double
        With JctObj(jct)
            If Not .TransientExists Then Return SteadyValue
            Dim Table As RawDataSet
            Dim ProfileTime As Double
            If .JctHasEvents Then
                Select Case .TransEventFlag
                    Case 1 : Table = .TransientData0
                    Case 2 : Table = .TransientData1
                    Case Else : Return SteadyValue
                End Select
                ProfileTime = CurrentTime - .EventStartTime + TimeOffset
            Else
                Table = .TransientData0
                ProfileTime = CurrentTime + TimeOffset
            End If
            If Table Is Nothing OrElse Table.NumDataPoints = 0 Then Return SteadyValue
            Dim Extrapolated As Boolean
            Dim Value = Table.GetInterpolatedValueSolverUnits(ProfileTime, TableColumn, False, 0, Extrapolated, False, False)
            If Extrapolated Then .TransientDataExtrapolated = True
            Return Value
        End With
    End Function

    ''' <summary>
    ''' The junction's loss factor K (based on the area given), from the loss data of its type:
    ''' a K itself, or a Cv or Kv turned into K for that area.
    ''' </summary>
    Public Function FindKFactor(jct As Integer, LossType As Integer, FlowType As Integer, Flow As Double, Pipe As Integer, AreaSqFt As Double, Optional Transient As Boolean = False) As Double
        Dim K As Double = JctObj(jct).SteadyKFactor
        If K > 0 OrElse AreaSqFt <= 0 Then Return K
        Dim Cv = JctObj(jct).SteadyCvFactor
        If Cv <= 0 Then Return 0
        ' K = 2 Ct-equivalent: ΔP = K ρ V² / (2 gc 144) and ṁ² = Cv² ρ 62.375 4.964e-6 ΔP.
        Return 2 * Gc * 144 * AreaSqFt ^ 2 / (Cv ^ 2 * 62.375 * 0.0000049640285601)
    End Function

    ''' <summary>The loss factor of a tee's branch pipe: the tee's K for that pipe.</summary>
    Public Function FindTeeLoss(jct As Integer, Pipe As Integer, FlowType As Integer, Transient As Boolean) As Double
        Return JctObj(jct).SteadyKFactor
    End Function

    ''' <summary>Whether the junction is an exit to a back pressure (one pipe).</summary>
    Public Function Is_Exit_Type(jct As Integer) As Boolean
        Return JctObj(jct).NumberOfPipes = 1
    End Function

    ''' <summary>The stagnation pressure from a static pressure and a flow in a pipe's section.</summary>
    Public Function StaticPress(Static_Renamed As Double, Flow As Double, Pipe As Integer, ToStagnation As Boolean) As Double
        Dim Dyn = PipeObj(Pipe).AP * Flow ^ 2
        Return If(ToStagnation, Static_Renamed + Dyn, Static_Renamed - Dyn)
    End Function

    ''' <summary>Shows the run's progress on the progress window.</summary>
    Public Sub UpdateFormIterateTimeStep(PercentComplete As Integer, CurrentStep As Integer)
        If FORMSolutionProgress Is Nothing OrElse FORMSolutionProgress.IsDisposed Then Exit Sub
        With FORMSolutionProgress
            .PRG_Transient.Value = Math.Max(0, Math.Min(100, PercentComplete))
            .LBL_PercentComplete.Text = PercentComplete & " %"
        End With
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Whether an expression event (operator EventOperator on its parameter) has started at
    ''' CurrentTime: events are time events here, started once the time reaches the event's value.
    ''' </summary>
    Public Function StartNewEventsMulti(jct As Integer, EventIndex As Integer, EventOperator As Integer, CurrentTime As Double, Offset As Double) As Boolean
        If jct <= 0 Then Return False
        With JctObj(jct)
            If .EventValueSolver Is Nothing OrElse EventIndex >= .EventValueSolver.Length Then Return False
            Return CurrentTime >= .EventValueSolver(EventIndex) - Offset
        End With
    End Function

End Module

''' <summary>The checks of the model that warn of a long run.</summary>
Public Class ExcessiveRunTimeChecks
    Public MoreTimeConsumingCalculations As Boolean
End Class
