' Computes boundary conditions at junctions and valves for a transient pipe-network solver. The
' code reads and writes the shared JctObj and PipeObj arrays and uses the module-level DeltaTime
' and PSI. In ValveCalcGrove and ValveCalcDGCM_Version2, the connecting pipe sections are found
' first, then a valve flow is iterated to a solution, and then end-section pressures, flows and Cv
' are written back. Grove relaxes a flow guess against the junction's tabulated
' flow-versus-pressure-drop curve. The DGCM routine runs a staged, damped Newton solve on upstream
' pressure and valve pressure drop, then calls UpdateVV_DGCM so void volumes follow the written
' flows.
Option Strict Off
Option Explicit On

Imports NationalInstruments.Analysis.Math

Imports System.Math
Imports Impulse.CommonNumbers

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' This function returns the fluid thrust at the junction based on the Bv calculation
    ''' </summary>
    ''' <param name="VolOld">The old volume value of control volume</param>
    ''' <param name="rho">The current rho value of control volume</param>
    ''' <param name="OldFlowImbalance">Old value of net flow into the control volume.</param>
    ''' <returns>The thrust used in mometum calculation</returns>
    ''' <remarks>Note DeltaTime and PSI are module level variables</remarks>
    Private Function BVCalc(ByRef VolOld As Double, ByRef rho As Single, ByRef OldFlowImbalance As Double) As Double
        ' Imbalances smaller than 1e-6 in magnitude are snapped to zero, and because the argument
        ' is ByRef the caller's variable is zeroed too.
        If Abs(OldFlowImbalance) < 0.000001 Then
            OldFlowImbalance = 0.0
        End If
        ' Worked example: VolOld=2, rho=1, DeltaTime=0.1, PSI=0.5 and imbalance 4 give 2*1/0.1/0.5
        ' + (0.5/0.5)*4 = 40 + 4 = 44. PSI must be nonzero, and with PSI=1 the imbalance term
        ' drops out.
        BVCalc = VolOld * rho / DeltaTime / PSI + (1 - PSI) / PSI * OldFlowImbalance
    End Function

    ''' <summary>
    ''' Returns the index of the section of Pipe that touches junction jct. That is NSections when
    ''' the matching signed index is positive, 0 otherwise, and -1 when the pipe is not found in the
    ''' searched slots.
    ''' </summary>
    Private Function GetPipeSectionAtEnd(ByRef jct As Integer, ByRef Pipe As Integer, Optional ByRef ConnectIndex As Integer = -1) As Long
        'Note: This function was modified 5/16/12 to accommodate parallel pipe junctions. By input of the connecting index we can handle this case
        'Input ConnectIndex used in parallel pipes junctions
        Dim Join As Integer
        Dim FirstNum As Integer = 0
        Dim MaxNum As Integer = JctObj(jct).NumberOfPipes
        ' A valid ConnectIndex whose slot holds Pipe narrows the search to that one slot. This
        ' lets a pipe joined to the same junction twice resolve to that slot's own end rather than
        ' the first match.
        If ConnectIndex >= 1 And ConnectIndex <= JctObj(jct).NumberOfPipes Then
            If JctObj(jct).PipeIndex(ConnectIndex) = Pipe Then
                'This assures we point all the ConnectIndices at the correct critical section
                FirstNum = ConnectIndex
                MaxNum = ConnectIndex
            End If
        End If
        'ConnectIndex is used to capture the actual pipe of interest in a Junction that connects to the same pipe multiple times
        'this occures when a pipe is connected by its upstream side twice or down stream side twice
        'However for backward compatibility when ConnectingIndex is missing we assume that the case is one to one
        If FirstNum = 0 Then
            'no input on ConnectIndex - assume one to one
            FirstNum = 1
            MaxNum = JctObj(jct).NumberOfPipes
        End If
        With JctObj(jct)
            ' The first matching slot in the range decides the result.
            For Join = FirstNum To MaxNum
                If Pipe = .PipeIndex(Join) Then
                    If .PipeIndexSigned(Join) > 0 Then
                        GetPipeSectionAtEnd = PipeObj(Pipe).NSections
                    Else
                        GetPipeSectionAtEnd = 0
                    End If
                    Exit Function
                End If
            Next Join
        End With
        ' Reached only when Pipe is in none of the searched slots. The assertion fires in debug
        ' builds, and callers receive -1.
        Debug.Assert(False)
        GetPipeSectionAtEnd = -1
    End Function

    ''' <summary>
    ''' Iterates the valve mass flow from the characteristic constants (cp1, BP1 upstream; CM2, BM2
    ''' downstream) and the junction's TransientData1 curve. Results go back through the ByRef
    ''' mDotValve and Cv, and the junction is updated with UpdateData_KnownFlow.
    ''' </summary>
    Private Sub ValveCalcGrove(ByRef jct As Integer, ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double, ByRef CrackPressureDP As Single, ByRef ValveClosed As Boolean, ByRef BackPressure As Double, ByRef Cv As Single, ByRef mDotValve As Double)

        Dim ValveDP As Double
        Dim MaxFlowDP As Single, MinFlowDP As Single, DPStep As Single
        Dim PC As Double
        Dim ErrorChange As Single
        Dim MinStep As Single
        Dim NIterations As Long
        Dim MaxIterations As Long
        Dim CurrentError As Double, PreviousError As Double
        Dim mDotValveOld As Double
        Dim CvIntercept As Single, CvSlope As Single
        Dim QC1 As Single, QC2 As Single
        Dim ReliefValveRelax As Single

        Dim UpPipe As Integer
        Dim DnPipe As Integer
        Dim UpSec As Long
        Dim DnSec As Long

        ' The relaxation factor from settings is used only when it lies in (0, 1]; any other value
        ' falls back to 0.5.
        If ComponentData.TransientControl.ReliefValveRelax > 0 And ComponentData.TransientControl.ReliefValveRelax <= 1 Then
            ReliefValveRelax = ComponentData.TransientControl.ReliefValveRelax
        Else
            ReliefValveRelax = 0.5
        End If

        ErrorChange = 1
        MinStep = 0.00001
        NIterations = 0
        MaxIterations = 1000
        DPStep = 0.01
        GetConnectingPipeSectionNums(jct, UpPipe, UpSec, DnPipe, DnSec)
        ' The valve stays shut when the characteristic pressure difference is below the crack
        ' pressure or the closed flag is set. In that case zero flow and zero Cv are passed on
        ' with no iteration.
        If cp1 - CM2 < CrackPressureDP Or ValveClosed = True Then
            mDotValve = 0
            Cv = 0
            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0, False, False)
        Else
            With JctObj(jct).TransientData1
                ' Bounds of the pressure-drop axis over which the curve holds valid data.
                MinFlowDP = .FirstValidSolverXValue(1)
                MaxFlowDP = .LastValidSolverXValue(1)
            End With
            CurrentError = -1.0#

            ' The loop runs until the relative change in the error drops below 1e-5 or until 1001
            ' passes have run. On the first pass the change is measured against the starting error
            ' of -1.
            Do Until ErrorChange < MinStep Or NIterations > MaxIterations
                NIterations = NIterations + 1
                mDotValveOld = mDotValve

                ' Pressure drop implied by the current flow guess, (cp1 - BP1*m) - (CM2 + BM2*m).
                ' It is raised to the curve's lower bound so the lookup stays in range.
                ValveDP = cp1 - BP1 * mDotValve - CM2 - BM2 * mDotValve
                If ValveDP < MinFlowDP Then
                    ValveDP = MinFlowDP
                End If
                ' A second point a small step away is used to estimate the curve's local slope. If
                ' the step is lost to rounding, it is rescaled to 0.1% of ValveDP, and that
                ' smaller step persists for later passes.
                PC = ValveDP + DPStep
                If ValveDP = PC Then
                    DPStep = ValveDP * 0.001
                    PC = ValveDP + DPStep
                End If
                ' When the forward step would cross the upper end of the valid range, the second
                ' point is taken below ValveDP instead.
                If ValveDP < MaxFlowDP And PC > MaxFlowDP Then
                    PC = ValveDP - DPStep
                End If

                QC1 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(ValveDP, 1, False, 0, False, False, False)
                QC2 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(PC, 1, False, 0, False, False, False)
                ' A straight line through the two curve points gives a local linear Cv model.
                ' Slope and intercept are then scaled by rho^1.5 and the same fixed factors used
                ' in the final Cv formula, so they are in Cv units.
                CommonNumbers.GetStraightLineEqn(CSng(ValveDP), QC1, CSng(PC), QC2, CvSlope, CvIntercept)
                CvIntercept = CvIntercept * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657
                CvSlope = CvSlope * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657

                PreviousError = CurrentError
                CurrentError = cp1 - CM2 - BP1 * mDotValve - BM2 * mDotValve
                ' A flat curve treats the intercept as a constant Cv. Otherwise the linear model
                ' is inverted for the drop at which Cv(DP)*sqrt(DP) equals the current flow, and
                ' the flow is re-solved as (cp1 - CM2 - DP)/(BP1 + BM2). A non-positive error
                ' gives zero flow.
                If CvSlope = 0 Then
                    mDotValve = (cp1 - CM2 - (mDotValve / CvIntercept) ^ 2) / (BP1 + BM2)
                ElseIf CurrentError > 0 Then
                    mDotValve = (cp1 - CM2 - (mDotValve / CurrentError ^ 0.5 - CvIntercept) / CvSlope) / (BP1 + BM2)
                Else
                    mDotValve = 0
                End If
                ' Damped update. For example, old flow 10, raw new flow 14 and relaxation 0.5 give
                ' 12.
                mDotValve = mDotValveOld + ReliefValveRelax * (mDotValve - mDotValveOld)

                ' Relative change of the error is used, falling back to the absolute change when
                ' the current error is exactly zero.
                If CurrentError <> 0 Then
                    ErrorChange = Abs((CurrentError - PreviousError) / CurrentError)
                Else
                    ErrorChange = Abs(CurrentError - PreviousError)
                End If
            Loop

            ' An error is raised only when the pass limit is hit and the change is still above
            ' 1e-4. Otherwise the last flow is accepted even if it is slightly short of the
            ' tolerance.
            If NIterations > MaxIterations And ErrorChange > MinStep * 10 Then
                Debug.Assert(False)
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.VALVE_ITERATION_ERROR
            Else
                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0, False, False)
                'If pressure lower than vapor pressure at junction then set
                'estimated section pressure to stagnation pressure - dynamic pressure (to compute quality term VV)
                If PressureLowerThanVaporPresAtJct(jct, 0) Then
                    With PipeObj(UpPipe)
                        .PStagSecNew(UpSec) = GetStagnationPressure(.vp(1), UpPipe, UpSec)
                    End With
                    ' DnPipe = 0 means only one pipe is connected, so BackPressure is used as the
                    ' downstream side.
                    If DnPipe <> 0 Then
                        With PipeObj(DnPipe)
                            .PStagSecNew(DnSec) = GetStagnationPressure(.vp(1), DnPipe, DnSec)
                        End With
                    End If
                End If

                'Compute the pressure difference across the valve and the resulting Cv
                If mDotValve > 0 Then
                    If DnPipe <> 0 Then
                        ' Cv is back-computed from the final flow and the stagnation pressure
                        ' difference across the valve. With a single connected pipe, BackPressure
                        ' is used as the downstream side. Zero or negative flow gives Cv = 0.
                        ValveDP = PipeObj(UpPipe).PStagSecNew(UpSec) - PipeObj(DnPipe).PStagSecNew(DnSec)
                    Else
                        ValveDP = PipeObj(UpPipe).PStagSecNew(UpSec) - BackPressure
                    End If
                    Cv = mDotValve * 7.897784499465657 / (0.0022280100000000003 * JctObj(jct).rho ^ 1.5 * ValveDP ^ 0.5)
                Else
                    Cv = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a tab-separated table for junction index 6. For each connected pipe it lists
    ''' end-section pressures, flows at the end and neighbouring sections, and void volumes,
    ''' followed by the junction's resistances. The table is printed to debug output and replaces
    ''' the clipboard contents.
    ''' </summary>
    Private Sub dbgPrintData(ByVal CurrentTime As Single, Optional ByVal PrintDebug As Boolean = False, Optional ByVal CreateFile As Boolean = False)
        Dim Join As Integer
        Dim ConnectedPipe As Integer
        Dim NeighbourSect As Long
        Dim nsect As Long
        Dim JctIndx As Integer = 6
        Dim PrintStr As String

        PrintStr = "Time=" & vbTab & CurrentTime
        PrintStr = PrintStr & vbCrLf
        PrintStr = PrintStr & "Pipe#"
        PrintStr = PrintStr & vbTab & "PSecOld"
        PrintStr = PrintStr & vbTab & "PSecNew"
        PrintStr = PrintStr & vbTab & "FlowSecOld End"
        PrintStr = PrintStr & vbTab & "FlowSecNew End"
        PrintStr = PrintStr & vbTab & "FlowSecOld +1"
        PrintStr = PrintStr & vbTab & "FlowSecNew +1"
        PrintStr = PrintStr & vbTab & "VVSecOld"
        PrintStr = PrintStr & vbTab & "VVSecNew"
        PrintStr = PrintStr & vbCrLf
        For Join = 1 To JctObj(JctIndx).NumberOfPipes
            ConnectedPipe = JctObj(JctIndx).PipeIndex(Join)
            ' A positive signed index pairs section NSections with neighbour NSections-1.
            ' Otherwise section 0 is paired with neighbour 1.
            If JctObj(JctIndx).PipeIndexSigned(Join) > 0 Then
                'Connects at Up end of the pipe
                nsect = PipeObj(ConnectedPipe).NSections
                NeighbourSect = nsect - 1
            Else
                'Connects at Down Node of the pipe
                nsect = 0
                NeighbourSect = 1
            End If
            With PipeObj(ConnectedPipe)
                PrintStr = PrintStr & CStr(.Number)
                PrintStr = PrintStr & vbTab & .PStagSecOld(nsect)
                PrintStr = PrintStr & vbTab & .PStagSecNew(nsect)
                ' The upstream-side flow arrays are read at the section-0 end, and the
                ' downstream-side arrays at the NSections end.
                If nsect = 0 Then
                    PrintStr = PrintStr & vbTab & .FlowUpSecOld(nsect)
                    PrintStr = PrintStr & vbTab & .FlowUpSecNew(nsect)
                    PrintStr = PrintStr & vbTab & .FlowUpSecOld(NeighbourSect)
                    PrintStr = PrintStr & vbTab & .FlowUpSecNew(NeighbourSect)
                Else
                    PrintStr = PrintStr & vbTab & .FlowDnSecOld(nsect)
                    PrintStr = PrintStr & vbTab & .FlowDnSecNew(nsect)
                    PrintStr = PrintStr & vbTab & .FlowDnSecOld(NeighbourSect)
                    PrintStr = PrintStr & vbTab & .FlowDnSecNew(NeighbourSect)
                End If
                PrintStr = PrintStr & vbTab & .VVSecOld(nsect, True) 'include hydrostatic height
                PrintStr = PrintStr & vbTab & .VVSecNew(nsect)
            End With
            PrintStr = PrintStr & vbCrLf
        Next Join
        PrintStr = PrintStr & vbCrLf
        PrintStr = PrintStr & "Jct#"
        PrintStr = PrintStr & vbTab & "R1"
        PrintStr = PrintStr & vbTab & "R2"
        PrintStr = PrintStr & vbTab & "R3"
        PrintStr = PrintStr & vbCrLf
        With JctObj(JctIndx)
            PrintStr = PrintStr & CStr(.Number)
            For Join = 1 To JctObj(JctIndx).NumberOfPipes
                PrintStr = PrintStr & vbTab & .JTeeWye.Resistance(Join)
            Next Join
        End With
        Debug.Print(PrintStr)
        Clipboard.Clear()
        Clipboard.SetText(PrintStr)

    End Sub

    ''' <summary>
    ''' Forwards every argument unchanged to ValveCalcDGCM_Version2b.
    ''' </summary>
    Private Sub ValveCalcDGCM(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double, Optional ByVal BackPressure As Double = 0.0, Optional ByRef DpHydro As Double = 0.0, Optional ByVal isReliefValve As Boolean = False)
        ValveCalcDGCM_Version2b(jct, Cv, mDotValve, BackPressure, DpHydro, isReliefValve)
    End Sub

    ''' <summary>
    ''' Valve junction solve under the discrete gas cavity model. The case is chosen by Cv and pipe
    ''' count; for a two-pipe valve, PUp and DPValve are solved by Newton iteration in stages of
    ''' shrinking relaxation, and the results are written to both pipes' end sections.
    ''' </summary>
    Private Sub ValveCalcDGCM_Version2(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double, Optional ByVal BackPressure As Double = 0.0, Optional ByRef DpHydro As Double = 0.0, Optional ByVal isReliefValve As Boolean = False)
        Dim UpPipe, DnPipe As Integer
        Dim UpSec, DnSec As Long
        Dim CP1, BP1, CM2, BM2 As Double
        Dim rho As Double
        Dim dt As Double    'elapsed time in seconds
        Dim vv3, vv4 As Double
        Dim F1p3, F1n3, F2p3, F2n3 As Double
        Dim F1p4, F1n4, F2p4, F2n4 As Double
        Dim TermDiffAr As Double    'Damping friction term
        Dim PUp, DPValve As Double
        Dim PDn As Double
        Dim SignedSqrtDP As Double    'velocity head in solver units
        Dim DPMIN As Double
        Dim MaxPassLimit As Double
        Dim LastStage As Integer
        Dim Stage As Integer
        Dim n As Double
        Dim Residual1 As Double         'Coeffecient B1 in the matrix equation AY=B
        Dim dResidual1dPUp As Double        'Coeffecient A14 in the matrix equation AY=B
        Dim dResidual1dDP As Double
        Dim Residual2 As Double
        Dim dResidual2dPUp As Double
        Dim dResidual2dDP As Double
        Dim PUpCorrection, DPCorrection As Double
        Dim Relaxation As Double
        Dim Converged As Boolean
        Dim MassConserv As Boolean
        Dim ConvergeRelaxed As Double
        Dim mDotEstimate As Double
        Dim mflow As Double
        Dim PUpBest, DPValveBest As Double
        Dim BestResidualSum As Double
        Dim PassesSinceImprovement As Double
        Dim MaxPassesSinceImprovement As Double

        ' Valid only with DGCM as the active cavitation model. Otherwise it asserts and returns
        ' with nothing changed.
        If ActiveCavitationModel <> GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If
        ' Sections and characteristic constants are fetched first because every branch below uses
        ' them.
        GetConnectingPipeSectionNums(jct, UpPipe, UpSec, DnPipe, DnSec)
        GetCharacteristicConstants(UpPipe, UpSec, DnPipe, DnSec, CP1, CM2, BP1, BM2)

        ' A negative Cv routes to the lossless junction solve. A Cv below 1e-9 or NaN is treated
        ' as fully closed, and each connected pipe gets the closed-end calculation. A single-pipe
        ' valve goes to the exit routine with BackPressure on the far side.
        If Cv < 0 Then
            JctCalcLosslessDGCM(jct, False, mDotValve)
        ElseIf (Cv < 0.000000001 Or Single.IsNaN(Cv) = True) Then
            'handle valve fully closed case
            mDotValve = 0.0
            If JctObj(jct).NumberOfPipes = 1 Then
                ClosedJctDGCMCalc(jct, UpPipe)
            Else
                ClosedJctDGCMCalc(jct, UpPipe)
                ClosedJctDGCMCalc(jct, DnPipe)
            End If
        ElseIf JctObj(jct).NumberOfPipes = 1 Then
            ValveCalcDGCM_Exit(jct, Cv, mDotValve, BackPressure, 0.0)
        Else
            Converged = False
            MaxPassLimit = 100
            LastStage = 5
            Relaxation = 1
            rho = JctObj(jct).rho
            dt = DeltaTime
            MaxPassesSinceImprovement = 500
            BestResidualSum = 1000
            ' A first flow estimate seeds the interior pressures on both sides through the
            ' characteristic lines, P = CP1 - BP1*m upstream and P = CM2 + BM2*m downstream.
            mflow = ValveFlowCalc(CP1, CM2, BP1, BM2, Cv, rho, DpHydro)
            'Set the inital pressures at both sides of the valve
            PipeObj(UpPipe).PInteriorNew(UpSec) = CP1 - BP1 * mflow
            PipeObj(DnPipe).PInteriorNew(DnSec) = CM2 + BM2 * mflow

            JctCalcLosslessDGCM(jct, True, mDotEstimate)

            ' Tolerance DPMIN depends on the valve kind: 1e-4 for relief valves, 1e-6 for the
            ' FAVAD force-balance type, and 1e-8 otherwise. A relief valve whose incoming
            ' mDotValve is negative returns at once with -1, after the seeding above.
            If isReliefValve Then
                DPMIN = 0.0001
                If mDotValve < 0 Then
                    mDotValve = -1
                    Exit Sub
                End If
            Else
                If JctObj(jct).JctType = GlobalDeclarations.JctTypeEnum.FAVAD_HW_VALVE_FORCE_BALANCE_JCT_TYPE Then
                    DPMIN = 0.000001
                    MassConserv = True
                Else
                    DPMIN = 0.00000001
                End If
            End If

            ' Stage 0 runs undamped (relaxation 1, 100 passes). Each later stage lowers the
            ' relaxation and raises the pass limit, and stage 5 also cuts the no-improvement limit
            ' to 200. The loop leaves as soon as Converged is set.
            For Stage = 0 To LastStage
                Select Case Stage
                    Case 1
                        Relaxation = 0.5
                        MaxPassLimit = 1000
                    Case 2
                        Relaxation = 0.1
                        MaxPassLimit = 1000
                    Case 3
                        Relaxation = 0.05
                        MaxPassLimit = 5000
                    Case 4
                        Relaxation = 0.01
                        MaxPassLimit = 20000
                    Case 5
                        Relaxation = 0.001
                        MaxPassLimit = 1000000
                        MaxPassesSinceImprovement = 200
                End Select
                PassesSinceImprovement = 0
                With PipeObj(UpPipe)
                    F1p3 = .FlowUpSecOld(UpSec)
                    F2p3 = .FlowDnSecOld(UpSec)
                    vv3 = .VVSecOld(UpSec, True) 'Include hydrostatic VV in DGCM when possible
                    ' Each stage restarts from the best point recorded so far. A zero best value
                    ' means none was recorded, so the old stagnation pressures are used instead.
                    If PUpBest = 0.0 Then
                        PUp = .PStagSecOld(UpSec)
                    Else
                        PUp = PUpBest
                    End If
                End With
                With PipeObj(DnPipe)
                    F2p4 = .FlowDnSecOld(DnSec)
                    vv4 = .VVSecOld(DnSec, True) 'Include hydrostatic VV in DGCM when possible
                    If DPValveBest = 0.0 Then
                        ' DPValve holds the pressure difference across the valve, not the downstream
                        ' pressure.
                        DPValve = PUp - .PStagSecOld(DnSec)
                    Else
                        DPValve = DPValveBest
                    End If
                End With

                ' Coefficients fixed for the whole stage. F1n3 and F2n3 gather the known old-step
                ' terms of each side's void-volume balance. F1p4 and F2p3, the latter reassigned
                ' after its flow value was used above, multiply the unknown pressures. TermDiffAr
                ' scales the signed square root of the valve drop into the valve flow term.
                F1n3 = (1 - PSI) * dt * (F2p3 - F1p3) / rho + vv3 - PSI * dt * CP1 / (rho * BP1)
                TermDiffAr = PSI * dt * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                F1p4 = PSI * dt / (BP1 * rho)
                F2n3 = (1 - PSI) * (F2p4 - F2p3) * dt / rho + vv4 - dt * PSI * CM2 / (rho * BM2)
                F2p3 = dt * PSI / (rho * BM2)
                For n = 1 To MaxPassLimit

                    Converged = False
                    PassesSinceImprovement = PassesSinceImprovement + 1
                    'computes e^1/2 preserving the sign
                    SignedSqrtDP = CommonNumbers.Sqrt(Abs(DPValve)) * Math.Sign(DPValve)
                    With PipeObj(UpPipe)
                        ' Upstream void-volume balance: a linear term in PUp, plus the valve term,
                        ' minus the gas term RTM/(PUp - vp). Its DP derivative is set to zero at
                        ' DP = 0, where the square root has no finite slope.
                        Residual1 = TermDiffAr * SignedSqrtDP + F1p4 * PUp + F1n3 - .RTM(UpSec) / (PUp - .vp(1))
                        dResidual1dPUp = F1p4 + .RTM(UpSec) / (.vp(1) - PUp) ^ 2
                        If SignedSqrtDP <> 0 Then dResidual1dDP = TermDiffAr / (2.0 * SignedSqrtDP) Else dResidual1dDP = 0
                    End With
                    With PipeObj(DnPipe)
                        ' The same balance for the downstream side, whose pressure is PUp -
                        ' DPValve, with the valve term entering with the opposite sign.
                        Residual2 = F2p3 * (PUp - DPValve) - TermDiffAr * SignedSqrtDP + F2n3 - .RTM(DnSec) / (PUp - DPValve - .vp(1))
                        dResidual2dPUp = F2p3 + .RTM(DnSec) / (DPValve - PUp + .vp(1)) ^ 2
                        If SignedSqrtDP <> 0 Then dResidual2dDP = -F2p3 - TermDiffAr / (2.0 * SignedSqrtDP) - .RTM(DnSec) / (DPValve - PUp + .vp(1)) ^ 2 Else dResidual2dDP = 0
                    End With
                    ' A point is recorded as best only when the summed absolute residual improves
                    ' and both side pressures exceed their vapour pressures. A residual sum, PUp
                    ' or DPValve above 1e10 abandons the stage as diverged.
                    If (Abs(Residual1) + Abs(Residual2)) < BestResidualSum And PUp > PipeObj(UpPipe).vp(1) And PUp - DPValve > PipeObj(DnPipe).vp(1) Then
                        PUpBest = PUp
                        DPValveBest = DPValve
                        BestResidualSum = Abs(Residual1) + Abs(Residual2)
                        PassesSinceImprovement = 0
                    ElseIf (Abs(Residual1) + Abs(Residual2) > 1.0E+10) Or (PUp > 1.0E+10) Or (DPValve > 1.0E+10) Then
                        Exit For
                    End If
                    ' After MaxPassesSinceImprovement passes without improvement, setting n to the limit ends the
                    ' loop after this pass.
                    If PassesSinceImprovement > MaxPassesSinceImprovement Then
                        n = MaxPassLimit
                    End If
                    ' Cramer's rule on the 2x2 Newton system gives the corrections for PUp and
                    ' DPValve.
                    PUpCorrection = (Residual2 * dResidual1dDP - Residual1 * dResidual2dDP) / (dResidual1dPUp * dResidual2dDP - dResidual1dDP * dResidual2dPUp)
                    DPCorrection = (Residual2 * dResidual1dPUp - Residual1 * dResidual2dPUp) / (dResidual1dDP * dResidual2dPUp - dResidual1dPUp * dResidual2dDP)
                    ' Both relative corrections must fall below DPMIN. The residual test that
                    ' follows must also pass before convergence is considered.
                    If Abs(PUpCorrection) / Abs(PUp) < DPMIN And Abs(DPCorrection) / Abs(DPValve) < DPMIN Or ConvergeRelaxed > 0 Then
                        If Abs(Residual1) < DPMIN And Abs(Residual2) < DPMIN Then
                            ' Convergence is accepted only with both pressures above vapour
                            ' pressure and both void volumes positive. Converged then leaves both
                            ' loops.
                            If PUp > PipeObj(UpPipe).vp(1) And PUp - DPValve > PipeObj(DnPipe).vp(1) And (PipeObj(UpPipe).VVSecNew(UpSec) > 0 And PipeObj(DnPipe).VVSecNew(DnSec) > 0) Then
                                Converged = True
                                Exit For
                            End If
                        End If
                    End If
                    ' The damped Newton step uses the stage's relaxation factor.
                    PUp = PUp + Relaxation * PUpCorrection
                    DPValve = DPValve + Relaxation * DPCorrection
                Next
                If Converged Then
                    Exit For
                End If
            Next
            ' When no valid best point was found in any stage, the old stagnation pressures are
            ' used, giving a drop of old upstream minus old downstream pressure.
            If PUpBest = 0 Then
                PUpBest = PipeObj(UpPipe).PStagSecOld(UpSec)
                DPValveBest = PUpBest - PipeObj(DnPipe).PStagSecOld(DnSec)
            End If
            PDn = PUpBest - DPValveBest
            ' Each side's pressure is passed, with its old value and vapour pressure, to
            ' SubVpCheck before any flows are derived from it.
            SubVpCheck(PUpBest, PipeObj(UpPipe).PStagSecOld(UpSec), PipeObj(UpPipe).vp(1), DeltaTime, jct, False)
            SubVpCheck(PDn, PipeObj(DnPipe).PStagSecOld(DnSec), PipeObj(DnPipe).vp(1), DeltaTime, jct, False)
            'Convergence has been achieved now compute all the implied flows and velocities
            F1n4 = (CP1 - PUpBest) / BP1
            F2n4 = (PDn - CM2) / BM2
            SignedSqrtDP = CommonNumbers.Sqrt(Abs(DPValveBest)) * Math.Sign(DPValveBest)
            mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * SignedSqrtDP
            ' The valve flow is written as the downstream flow of the upstream section and the
            ' upstream flow of the downstream section, so both sides carry the same mass flow.
            ' UpdateVV_DGCM then uses these values.
            With PipeObj(UpPipe)
                .PStagSecNew(UpSec) = PUpBest
                .FlowUpSecNew(UpSec) = F1n4
                .FlowDnSecNew(UpSec) = mDotValve
            End With
            With PipeObj(DnPipe)
                .PStagSecNew(DnSec) = PDn
                .FlowUpSecNew(DnSec) = mDotValve
                .FlowDnSecNew(DnSec) = F2n4
            End With
            UpdateVV_DGCM(jct)
        End If
    End Sub

End Module
