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
        ' Flow imbalances under 1e-6 are treated as zero. The argument is ByRef, so the caller's
        ' value is zeroed too.
        If Abs(OldFlowImbalance) < 0.000001 Then
            OldFlowImbalance = 0.0
        End If
        ' PSI is the time weighting and must be non-zero. Example: VolOld=2, rho=60,
        ' DeltaTime=0.01, PSI=0.5 gives 24000 + 1*OldFlowImbalance. With PSI=1 the imbalance term
        ' drops out.
        BVCalc = VolOld * rho / DeltaTime / PSI + (1 - PSI) / PSI * OldFlowImbalance
    End Function

    ''' <summary>
    ''' Returns NSections when the junction slot's signed index is positive and 0 otherwise. Returns
    ''' -1 when the pipe is not found at this junction, so callers must check for it.
    ''' </summary>
    Private Function GetPipeSectionAtEnd(ByRef jct As Integer, ByRef Pipe As Integer, Optional ByRef ConnectIndex As Integer = -1) As Long
        'Note: This function was modified 5/16/12 to accommodate parallel pipe junctions. By input of the connecting index we can handle this case
        'Input ConnectIndex used in parallel pipes junctions
        Dim Join As Integer
        Dim FirstNum As Integer = 0
        Dim MaxNum As Integer = JctObj(jct).NumberOfPipes
        ' ConnectIndex limits the search to that one slot only if it is in range and holds this
        ' pipe. Otherwise every slot is scanned and the first match wins.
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
        ' The pipe is not connected to this junction. Debug builds stop here; release builds
        ' return -1.
        Debug.Assert(False)
        GetPipeSectionAtEnd = -1
    End Function

    ''' <summary>
    ''' Iterates the valve mass flow against the flow-vs-DP curve in TransientData1. The incoming
    ''' mDotValve is the starting guess. mDotValve and Cv are returned through ByRef.
    ''' </summary>
    Private Sub ValveCalcGrove(ByRef jct As Integer, ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double, ByRef CrackPressureDP As Single, ByRef ValveClosed As Boolean, ByRef BackPressure As Double, ByRef Cv As Single, ByRef mDotValve As Double)

        Dim ThresholdHead As Double
        Dim MaxFlowDP As Single, MinFlowDP As Single, DPStep As Single
        Dim PC As Double
        Dim Step_Renamed As Single
        Dim MinStep As Single
        Dim NIterations As Long
        Dim MaxIterations As Long
        Dim Error_Renamed As Double, Error1 As Double
        Dim mDotValveOld As Double
        Dim CvIntercept As Single, CvSlope As Single
        Dim QC1 As Single, QC2 As Single
        Dim ReliefValveRelax As Single

        Dim I3 As Integer
        Dim I4 As Integer
        Dim N3 As Long
        Dim N4 As Long

        ' The relaxation factor must lie in (0,1]. Anything else falls back to 0.5.
        If ComponentData.TransientControl.ReliefValveRelax > 0 And ComponentData.TransientControl.ReliefValveRelax <= 1 Then
            ReliefValveRelax = ComponentData.TransientControl.ReliefValveRelax
        Else
            ReliefValveRelax = 0.5
        End If

        Step_Renamed = 1
        MinStep = 0.00001
        NIterations = 0
        MaxIterations = 1000
        DPStep = 0.01
        GetConnectingPipeSectionNums(jct, I3, N3, I4, N4)
        ' Below crack pressure, or when forced closed, the valve passes no flow and reports Cv =
        ' 0.
        If cp1 - CM2 < CrackPressureDP Or ValveClosed = True Then
            mDotValve = 0
            Cv = 0
            UpdateData_KnownFlow(jct, mDotValve, False, 0, 0, False, False)
        Else
            With JctObj(jct).TransientData1
                MinFlowDP = .FirstValidSolverXValue(1)
                MaxFlowDP = .LastValidSolverXValue(1)
            End With
            ' Starting at -1 gives the first step something to compare against.
            Error_Renamed = -1.0#

            ' Stops when the relative change in Error falls below 1e-5, or after 1001 passes.
            Do Until Step_Renamed < MinStep Or NIterations > MaxIterations
                NIterations = NIterations + 1
                mDotValveOld = mDotValve

                ' Available head after the pipe resistance terms. It is clamped to the first valid
                ' curve point so the lookup stays within the data.
                ThresholdHead = cp1 - BP1 * mDotValve - CM2 - BM2 * mDotValve
                If ThresholdHead < MinFlowDP Then
                    ThresholdHead = MinFlowDP
                End If
                PC = ThresholdHead + DPStep
                ' When the head is so large that adding 0.01 leaves it unchanged in double
                ' precision, the step becomes 0.1% of the head. DPStep keeps that value for later
                ' passes.
                If ThresholdHead = PC Then
                    DPStep = ThresholdHead * 0.001
                    PC = ThresholdHead + DPStep
                End If
                ' Takes the second point below instead, so it does not pass the last valid curve
                ' point.
                If ThresholdHead < MaxFlowDP And PC > MaxFlowDP Then
                    PC = ThresholdHead - DPStep
                End If

                QC1 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(ThresholdHead, 1, False, 0, False, False, False)
                QC2 = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(PC, 1, False, 0, False, False, False)
                ' The two curve points give the local slope and intercept used to linearise the
                ' flow.
                CommonNumbers.GetStraightLineEqn(CSng(ThresholdHead), QC1, CSng(PC), QC2, CvSlope, CvIntercept)
                ' The same rho^1.5 factor is applied in reverse when Cv is computed after the
                ' loop. Keep the two consistent.
                CvIntercept = CvIntercept * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657
                CvSlope = CvSlope * JctObj(jct).rho ^ 1.5 * 0.0022280100000000003 / 7.897784499465657

                Error1 = Error_Renamed
                Error_Renamed = cp1 - CM2 - BP1 * mDotValve - BM2 * mDotValve
                If CvSlope = 0 Then
                    mDotValve = (cp1 - CM2 - (mDotValve / CvIntercept) ^ 2) / (BP1 + BM2)
                ElseIf Error_Renamed > 0 Then
                    mDotValve = (cp1 - CM2 - (mDotValve / Error_Renamed ^ 0.5 - CvIntercept) / CvSlope) / (BP1 + BM2)
                Else
                    mDotValve = 0
                End If
                ' Under-relaxation. Example: old 10, new 20, relax 0.5 gives 15.
                mDotValve = mDotValveOld + ReliefValveRelax * (mDotValve - mDotValveOld)

                ' Relative change in Error, or absolute change when Error is exactly zero.
                If Error_Renamed <> 0 Then
                    Step_Renamed = Abs((Error_Renamed - Error1) / Error_Renamed)
                Else
                    Step_Renamed = Abs(Error_Renamed - Error1)
                End If
            Loop

            ' Failure is flagged only when the pass limit was hit and the step is still above 10x
            ' MinStep. In that case junction data are not updated.
            If NIterations > MaxIterations And Step_Renamed > MinStep * 10 Then
                Debug.Assert(False)
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.VALVE_ITERATION_ERROR
            Else
                UpdateData_KnownFlow(jct, mDotValve, False, 0, 0, False, False)
                'If pressure lower than vapor pressure at junction then set
                'estimated section pressure to stagnation pressure - dynamic pressure (to compute quality term VV)
                If PressureLowerThanVaporPresAtJct(jct, 0) Then
                    With PipeObj(I3)
                        .PStagSecNew(N3) = GetStagnationPressure(.vp(1), I3, N3)
                    End With
                    ' I4 = 0 means only one pipe is connected, so BackPressure is used as the
                    ' downstream side.
                    If I4 <> 0 Then
                        With PipeObj(I4)
                            .PStagSecNew(N4) = GetStagnationPressure(.vp(1), I4, N4)
                        End With
                    End If
                End If

                'Compute the pressure difference across the valve and the resulting Cv
                If mDotValve > 0 Then
                    If I4 <> 0 Then
                        ThresholdHead = PipeObj(I3).PStagSecNew(N3) - PipeObj(I4).PStagSecNew(N4)
                    Else
                        ThresholdHead = PipeObj(I3).PStagSecNew(N3) - BackPressure
                    End If
                    Cv = mDotValve * 7.897784499465657 / (0.0022280100000000003 * JctObj(jct).rho ^ 1.5 * ThresholdHead ^ 0.5)
                Else
                    Cv = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Dumps the pipes and tee/wye resistances of junction 6 only. Clipboard calls need an STA
    ''' thread and replace the user's clipboard contents.
    ''' </summary>
    Private Sub dbgPrintData(ByVal CurrentTime As Single, Optional ByVal PrintDebug As Boolean = False, Optional ByVal CreateFile As Boolean = False)
        Dim Join As Integer
        Dim inode As Integer
        Dim Final As Long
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
            inode = JctObj(JctIndx).PipeIndex(Join)
            ' A positive signed index uses the last section and its neighbour NSections-1.
            ' Otherwise section 0 and its neighbour 1 are used.
            If JctObj(JctIndx).PipeIndexSigned(Join) > 0 Then
                'Connects at Up end of the pipe
                nsect = PipeObj(inode).NSections
                Final = nsect - 1
            Else
                'Connects at Down Node of the pipe
                nsect = 0
                Final = 1
            End If
            With PipeObj(inode)
                PrintStr = PrintStr & CStr(.Number)
                PrintStr = PrintStr & vbTab & .PStagSecOld(nsect)
                PrintStr = PrintStr & vbTab & .PStagSecNew(nsect)
                If nsect = 0 Then
                    PrintStr = PrintStr & vbTab & .FlowUpSecOld(nsect)
                    PrintStr = PrintStr & vbTab & .FlowUpSecNew(nsect)
                    PrintStr = PrintStr & vbTab & .FlowUpSecOld(Final)
                    PrintStr = PrintStr & vbTab & .FlowUpSecNew(Final)
                Else
                    PrintStr = PrintStr & vbTab & .FlowDnSecOld(nsect)
                    PrintStr = PrintStr & vbTab & .FlowDnSecNew(nsect)
                    PrintStr = PrintStr & vbTab & .FlowDnSecOld(Final)
                    PrintStr = PrintStr & vbTab & .FlowDnSecNew(Final)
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
            ' One resistance is written per connected pipe, but the header labels only R1 to R3.
            For Join = 1 To JctObj(JctIndx).NumberOfPipes
                PrintStr = PrintStr & vbTab & .JTeeWye.Resistance(Join)
            Next Join
        End With
        Debug.Print(PrintStr)
        Clipboard.Clear()
        Clipboard.SetText(PrintStr)

    End Sub

    ''' <summary>
    ''' All DGCM valve calls are forwarded unchanged to ValveCalcDGCM_Version2b.
    ''' </summary>
    Private Sub ValveCalcDGCM(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double, Optional ByVal BackPressure As Double = 0.0, Optional ByRef DpHydro As Double = 0.0, Optional ByVal isReliefValve As Boolean = False)
        ValveCalcDGCM_Version2b(jct, Cv, mDotValve, BackPressure, DpHydro, isReliefValve)
    End Sub

    Private Sub ValveCalcDGCM_Version2(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double, Optional ByVal BackPressure As Double = 0.0, Optional ByRef DpHydro As Double = 0.0, Optional ByVal isReliefValve As Boolean = False)
        Dim I3, I4 As Integer
        Dim N3, N4 As Long
        Dim cim3, dF30, cim4, dF40 As Double
        Dim rho As Double
        Dim etimeDay As Double    'elapsed time in seconds
        Dim vv3, vv4 As Double
        Dim F1p3, F1n3, F2p3, F2n3 As Double
        Dim F1p4, F1n4, F2p4, F2n4 As Double
        Dim TermDiffAr As Double    'Damping friction term
        Dim Ap2, Ap3 As Double
        Dim DP43 As Double
        Dim VelHeadSolver As Double    'velocity head in solver units
        Dim DPMIN As Double
        Dim MaxPassLimit As Double
        Dim MinStepED As Integer
        Dim OmPoint As Integer
        Dim n As Double
        Dim B1 As Double         'Coeffecient B1 in the matrix equation AY=B
        Dim C14 As Double        'Coeffecient A14 in the matrix equation AY=B
        Dim CmpDiffPipeUp As Double
        Dim B2 As Double
        Dim C23 As Double
        Dim CmpAr As Double
        Dim CZ, DZ As Double
        Dim OmPoint4 As Double
        Dim Rerunflag As Boolean
        Dim MassConserv As Boolean
        Dim ConvergeRelaxed As Double
        Dim mDotEstimate As Double
        Dim mflow As Double
        Dim P3save, P4save As Double
        Dim InitObjFunct As Double
        Dim NIterations As Double
        Dim MaxETDay As Double

        ' Valid only under the DGCM cavitation model. Otherwise it returns with mDotValve
        ' untouched.
        If ActiveCavitationModel <> GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If
        GetConnectingPipeSectionNums(jct, I3, N3, I4, N4)
        GetCharacteristicConstants(I3, N3, I4, N4, cim3, cim4, dF30, dF40)

        ' A negative Cv means the junction is handled as lossless.
        If Cv < 0 Then
            JctCalcLosslessDGCM(jct, False, mDotValve)
        ElseIf (Cv < 0.000000001 Or Single.IsNaN(Cv) = True) Then
            'handle valve fully closed case
            mDotValve = 0.0
            If JctObj(jct).NumberOfPipes = 1 Then
                ClosedJctDGCMCalc(jct, I3)
            Else
                ClosedJctDGCMCalc(jct, I3)
                ClosedJctDGCMCalc(jct, I4)
            End If
        ElseIf JctObj(jct).NumberOfPipes = 1 Then
            ValveCalcDGCM_Exit(jct, Cv, mDotValve, BackPressure, 0.0)
        Else
            Rerunflag = False
            MaxPassLimit = 100
            MinStepED = 5
            OmPoint4 = 1
            rho = JctObj(jct).rho
            etimeDay = DeltaTime
            MaxETDay = 500
            InitObjFunct = 1000
            mflow = ValveFlowCalc(cim3, cim4, dF30, dF40, Cv, rho, DpHydro)
            'Set the inital pressures at both sides of the valve
            PipeObj(I3).PInteriorNew(N3) = cim3 - dF30 * mflow
            PipeObj(I4).PInteriorNew(N4) = cim4 + dF40 * mflow

            JctCalcLosslessDGCM(jct, True, mDotEstimate)

            ' For relief valves, a negative incoming flow returns -1 as a signal and skips the
            ' solve.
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

            ' Six stages, each with a smaller relaxation factor and more passes. Stage 0 uses
            ' relaxation 1 and 100 passes; stage 5 also cuts the no-improvement limit to 200.
            For OmPoint = 0 To MinStepED
                Select Case OmPoint
                    Case 1
                        OmPoint4 = 0.5
                        MaxPassLimit = 1000
                    Case 2
                        OmPoint4 = 0.1
                        MaxPassLimit = 1000
                    Case 3
                        OmPoint4 = 0.05
                        MaxPassLimit = 5000
                    Case 4
                        OmPoint4 = 0.01
                        MaxPassLimit = 20000
                    Case 5
                        OmPoint4 = 0.001
                        MaxPassLimit = 1000000
                        MaxETDay = 200
                End Select
                NIterations = 0
                With PipeObj(I3)
                    F1p3 = .FlowUpSecOld(N3)
                    F2p3 = .FlowDnSecOld(N3)
                    vv3 = .VVSecOld(N3, True) 'Include hydrostatic VV in DGCM when possible
                    ' Each stage restarts from the best saved point. A saved value of zero means
                    ' none exists yet, so old section pressures are used.
                    If P3save = 0.0 Then
                        Ap2 = .PStagSecOld(N3)
                    Else
                        Ap2 = P3save
                    End If
                End With
                With PipeObj(I4)
                    F2p4 = .FlowDnSecOld(N4)
                    vv4 = .VVSecOld(N4, True) 'Include hydrostatic VV in DGCM when possible
                    If P4save = 0.0 Then
                        ' Ap3 holds the pressure difference across the valve, not the downstream
                        ' pressure.
                        Ap3 = Ap2 - .PStagSecOld(N4)
                    Else
                        Ap3 = P4save
                    End If
                End With

                F1n3 = (1 - PSI) * etimeDay * (F2p3 - F1p3) / rho + vv3 - PSI * etimeDay * cim3 / (rho * dF30)
                TermDiffAr = PSI * etimeDay * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                F1p4 = PSI * etimeDay / (dF30 * rho)
                ' This must run before the next line, because F2p3 still holds the old downstream
                ' flow here and is then overwritten by a coefficient.
                F2n3 = (1 - PSI) * (F2p4 - F2p3) * etimeDay / rho + vv4 - etimeDay * PSI * cim4 / (rho * dF40)
                F2p3 = etimeDay * PSI / (rho * dF40)
                For n = 1 To MaxPassLimit

                    Rerunflag = False
                    NIterations = NIterations + 1
                    'computes e^1/2 preserving the sign
                    VelHeadSolver = CommonNumbers.Sqrt(Abs(Ap3)) * Math.Sign(Ap3)
                    With PipeObj(I3)
                        B1 = TermDiffAr * VelHeadSolver + F1p4 * Ap2 + F1n3 - .RTM(N3) / (Ap2 - .vp(1))
                        C14 = F1p4 + .RTM(N3) / (.vp(1) - Ap2) ^ 2
                        If VelHeadSolver <> 0 Then CmpDiffPipeUp = TermDiffAr / (2.0 * VelHeadSolver) Else CmpDiffPipeUp = 0
                    End With
                    With PipeObj(I4)
                        B2 = F2p3 * (Ap2 - Ap3) - TermDiffAr * VelHeadSolver + F2n3 - .RTM(N4) / (Ap2 - Ap3 - .vp(1))
                        C23 = F2p3 + .RTM(N4) / (Ap3 - Ap2 + .vp(1)) ^ 2
                        If VelHeadSolver <> 0 Then CmpAr = -F2p3 - TermDiffAr / (2.0 * VelHeadSolver) - .RTM(N4) / (Ap3 - Ap2 + .vp(1)) ^ 2 Else CmpAr = 0
                    End With
                    ' The best point is saved only when the residual sum drops and both sides stay
                    ' above vapour pressure. Each improvement resets the pass count.
                    If (Abs(B1) + Abs(B2)) < InitObjFunct And Ap2 > PipeObj(I3).vp(1) And Ap2 - Ap3 > PipeObj(I4).vp(1) Then
                        P3save = Ap2
                        P4save = Ap3
                        InitObjFunct = Abs(B1) + Abs(B2)
                        NIterations = 0
                    ElseIf (Abs(B1) + Abs(B2) > 1.0E+10) Or (Ap2 > 1.0E+10) Or (Ap3 > 1.0E+10) Then
                        Exit For
                    End If
                    ' After MaxETDay passes without improvement, setting n to the limit ends the
                    ' loop after this pass.
                    If NIterations > MaxETDay Then
                        n = MaxPassLimit
                    End If
                    ' Cramer's rule on the 2x2 Newton system gives the corrections for Ap2 and
                    ' Ap3.
                    CZ = (B2 * CmpDiffPipeUp - B1 * CmpAr) / (C14 * CmpAr - CmpDiffPipeUp * C23)
                    DZ = (B2 * C14 - B1 * C23) / (CmpDiffPipeUp * C23 - C14 * CmpAr)
                    ' And binds tighter than Or, so ConvergeRelaxed > 0 alone is enough to reach
                    ' the residual test.
                    If Abs(CZ) / Abs(Ap2) < DPMIN And Abs(DZ) / Abs(Ap3) < DPMIN Or ConvergeRelaxed > 0 Then
                        If Abs(B1) < DPMIN And Abs(B2) < DPMIN Then
                            ' Convergence is accepted only with both pressures above vapour
                            ' pressure and both void volumes positive. Rerunflag then leaves both
                            ' loops.
                            If Ap2 > PipeObj(I3).vp(1) And Ap2 - Ap3 > PipeObj(I4).vp(1) And (PipeObj(I3).VVSecNew(N3) > 0 And PipeObj(I4).VVSecNew(N4) > 0) Then
                                Rerunflag = True
                                Exit For
                            End If
                        End If
                    End If
                    Ap2 = Ap2 + OmPoint4 * CZ
                    Ap3 = Ap3 + OmPoint4 * DZ
                Next
                If Rerunflag Then
                    Exit For
                End If
            Next
            ' Results come from the best saved point, not from the last iterate.
            If P3save = 0 Then
                P3save = PipeObj(I3).PStagSecOld(N3)
                P4save = P3save - PipeObj(I4).PStagSecOld(N4)
            End If
            DP43 = P3save - P4save
            SubVpCheck(P3save, PipeObj(I3).PStagSecOld(N3), PipeObj(I3).vp(1), DeltaTime, jct, False)
            SubVpCheck(DP43, PipeObj(I4).PStagSecOld(N4), PipeObj(I4).vp(1), DeltaTime, jct, False)
            'Convergence has been achieved now compute all the implied flows and velocities
            F1n4 = (cim3 - P3save) / dF30
            F2n4 = (DP43 - cim4) / dF40
            VelHeadSolver = CommonNumbers.Sqrt(Abs(P4save)) * Math.Sign(P4save)
            ' A signed square root, so a negative drop gives reverse flow.
            mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * VelHeadSolver
            With PipeObj(I3)
                .PStagSecNew(N3) = P3save
                .FlowUpSecNew(N3) = F1n4
                .FlowDnSecNew(N3) = mDotValve
            End With
            With PipeObj(I4)
                .PStagSecNew(N4) = DP43
                .FlowUpSecNew(N4) = mDotValve
                .FlowDnSecNew(N4) = F2n4
            End With
            ' Void volumes are updated only after the new pressures and flows are stored.
            UpdateVV_DGCM(jct)
        End If
    End Sub

End Module
