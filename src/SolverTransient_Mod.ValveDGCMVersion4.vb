' Solves one DGCM time step at a valve junction. It chooses a lossless, closed or open path from
' Cv. For an open valve with two pipes, it runs a damped Newton iteration on the SF and EF
' stagnation pressures until each side's vapor-volume balance agrees with the square-root valve
' flow law. The two-pipe solver makes up to six passes with smaller step factors and larger
' iteration limits, and keeps the best pressures that sit above vapor pressure; if every pass
' fails it falls back to NearZeroFlowHelper, a looser residual test or an error code. Single-pipe
' valves go to ValveCalcDGCM_Exit, which runs a one-unknown Newton search on the drop to
' BackPressure, guarded by a bisection bracket and at most one retry with the flow reversed. Both
' routines read the Old section state and, on success, write the New pressure and flows before
' calling UpdateVV_DGCM.
Option Strict Off
Option Explicit On

Imports System.Math


Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Cv selects the path: a negative Cv means lossless, a near-zero or NaN Cv means closed, and
    ''' any other value is solved as a valve. mDotValve returns the valve flow. DpHydro is
    ''' subtracted from every pressure drop (P1 - P2 - DpHydro) before the square root is taken.
    ''' isReliefValve loosens the tolerance and changes the final failure fallback.
    ''' </summary>
    Private Sub ValveCalcDGCM_Version4(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double,
                                       Optional ByVal BackPressure As Double = 0,
                                       Optional ByRef DpHydro As Double = 0, Optional ByVal isReliefValve As Boolean = False)

        ' Outside the DGCM model nothing is computed, so mDotValve keeps the value it was passed
        ' with.
        If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
        Else

            Dim pipeSF As Integer, pipeEF As Integer, secNumSF As Long, secNumEF As Long
            GetConnectingPipeSectionNums(jct, pipeSF, secNumSF, pipeEF, secNumEF)

            Dim Cs As Double, Cp As Double, Fs As Double, Fp As Double
            ' Cs and Fs belong to the SF side and Cp and Fp to the EF side. Later code turns a
            ' pressure into a flow with them: FlowUpNewSF = (Cs - P1)/Fs and FlowDnNewEF = (P2 -
            ' Cp)/Fp.
            GetCharacteristicConstants(pipeSF, secNumSF, pipeEF, secNumEF, Cs, Cp, Fs, Fp)

            If (Cv < 0) Then
                JctCalcLosslessDGCM(jct, False, mDotValve) 'lossless allows boundary pressures
            ElseIf (Cv < 0.000000001) Or Single.IsNaN(Cv) Then 'if CV is 0 or NaN, developed for case where valve closed
                mDotValve = 0
                ' A one-pipe junction has only the SF side to close; the two-pipe case closes both
                ' sides.
                If JctObj(jct).NumberOfPipes = 1 Then
                    ClosedJctDGCMCalc(jct, pipeSF)
                Else
                    ClosedJctDGCMCalc(jct, pipeSF)
                    ClosedJctDGCMCalc(jct, pipeEF)
                End If
            Else 'default procedure, if CV is reasonable

                ' When the path is closed, mDotValve is left unchanged and only the two sides are
                ' closed.
                If PathIsClosed(jct, pipeSF, pipeEF, secNumSF, secNumEF) Then
                    'don't update CV flow, which hasn't yet been updated - update VVs
                    ClosedJctDGCMCalc(jct, pipeSF)
                    ClosedJctDGCMCalc(jct, pipeEF)
                Else
                    If JctObj(jct).NumberOfPipes = 1 Then
                        ' A single pipe discharges against BackPressure and is handled by its own
                        ' one-unknown solver.
                        ValveCalcDGCM_Exit(jct, Cv, mDotValve, BackPressure)
                    Else
                        Dim Pstag1Dgcm As Double, Pstag2Dgcm As Double, Pstag1Best As Double, Pstag2Best As Double
                        Dim FlowSF As Double, FlowUpOldSF As Double, FlowDnEF As Double, VvSecOldSF As Double, VvSecOldEF As Double
                        Dim FlowUpNewSF As Double, FlowDnNewEF As Double
                        Dim DpAbs As Double, DpSign As Double, SqrtDp As Double
                        Dim ResSF As Double, dResSFdP1 As Double, dResSFdP2 As Double
                        Dim ResEF As Double, dResEFdP1 As Double, dResEFdP2 As Double
                        Dim DeltaP1 As Double, DeltaP2 As Double
                        Dim RHSSf As Double, ValveCoef As Double, SFCoef As Double, RHSEf As Double, EFCoef As Double
                        Dim NearZeroState As Double, CvGuessgcm As Double, mDotLossless As Double
                        Dim FlowSFNew As Double, PStagSFIter As Double, PstagEFIter As Double, secVvEFIter As Double
                        Dim OrificeStagStaticType As StagStaticTypeEnum
                        Dim IsUnderTolerance As Boolean = False
                        Dim Eps As Double
                        Dim iter As Double

                        Dim IsConverged As Boolean = False
                        ' Pass 0 runs with a full Newton step and 100 iterations; the Select Case
                        ' below changes both values for passes 1 to 5.
                        Dim iterLimit As Double = 100
                        ' Passes are numbered 0 to lastPass, so six passes are made in all.
                        Dim lastPass As Integer = 5
                        ' Every Newton step is multiplied by DeltaFactor, so 1.0 takes the full
                        ' step and 0.001 takes a thousandth of it.
                        Dim DeltaFactor As Double = 1.0
                        Dim Rho As Double = JctObj(jct).rho
                        Dim DeltaT As Double = DeltaTime
                        ' loops counts iterations since the best residual last improved; once it
                        ' exceeds LoopMax the current pass is forced to end.
                        Dim LoopMax As Double = 50
                        ' Only residual sums below this starting value can be recorded as best.
                        Dim BestResidual As Double = 1000

                        ' The first flow estimate seeds both interior pressures through the
                        ' characteristic lines: SF is set to Cs - Fs*Q and EF to Cp + Fp*Q. The
                        ' lossless call then yields mDotLossless, which NearZeroFlowHelper uses
                        ' later.
                        Dim ValveFlowEst As Double = ValveFlowCalc(Cs, Cp, Fs, Fp, Cv, Rho, DpHydro)
                        PipeObj(pipeSF).PInteriorNew(secNumSF) = Cs - Fs * ValveFlowEst
                        PipeObj(pipeEF).PInteriorNew(secNumEF) = Cp + Fp * ValveFlowEst
                        JctCalcLosslessDGCM(jct, True, mDotLossless)

                        ' The tolerance is 1e-4 for relief valves, 1e-6 for valve-type junctions
                        ' (which also set IsUnderTolerance) and 1e-8 otherwise.
                        If isReliefValve Then
                            Eps = 0.0001
                            ' Here mDotValve is still the caller's value, because the lossless
                            ' call wrote to mDotLossless. A negative incoming flow makes a relief
                            ' valve return -1 at once, with only the interior pressures set.
                            If mDotValve < 0 Then
                                mDotValve = -1
                                Return
                            End If
                        ElseIf JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeValve Then
                            Eps = 0.000001
                            IsUnderTolerance = True
                        Else
                            Eps = 0.00000001
                        End If

                        Dim passIndex As Integer

                        ' Each pass starts again from the Old flows and vapor volumes, and from
                        ' the best pressures found so far when there are any.
                        For passIndex = 0 To lastPass
                            Select Case passIndex
                                Case 1
                                    DeltaFactor = 0.5
                                    iterLimit = 1000
                                Case 2
                                    DeltaFactor = 0.1
                                    iterLimit = 1000
                                Case 3
                                    DeltaFactor = 0.05
                                    iterLimit = 5000
                                Case 4
                                    DeltaFactor = 0.01
                                    iterLimit = 20000
                                Case 5
                                    DeltaFactor = 0.001
                                    iterLimit = 1000000
                                    LoopMax = 200
                            End Select

                            ' loops is reset at the start of each pass.
                            Dim loops As Double = 0

                            With PipeObj(pipeSF)
                                FlowUpOldSF = .FlowUpSecOld(secNumSF)
                                FlowSF = .FlowDnSecOld(secNumSF)

                                VvSecOldSF = .VVSecOld(secNumSF, True)
                                ' A best value of 0 means nothing has been recorded yet, since the
                                ' Best variables start at 0; in that case the old stagnation
                                ' pressure seeds the guess.
                                If (Pstag1Best = 0) Then
                                    Pstag1Dgcm = .PStagSecOld(secNumSF)
                                Else
                                    Pstag1Dgcm = Pstag1Best
                                End If
                            End With

                            With PipeObj(pipeEF)
                                FlowDnEF = .FlowDnSecOld(secNumEF)
                                VvSecOldEF = .VVSecOld(secNumEF, True)
                                If (Pstag2Best = 0) Then
                                    Pstag2Dgcm = .PStagSecOld(secNumEF)
                                Else
                                    Pstag2Dgcm = Pstag2Best
                                End If
                            End With

                            'SF
                            RHSSf = (1 - PSI) * DeltaT * (FlowSF - FlowUpOldSF) / Rho + VvSecOldSF -
                                    PSI * DeltaT * Cs / (Rho * Fs)
                            ' ValveCoef*SqrtDp equals PSI*DeltaT*mDotValve/Rho, because
                            ' sqrt(62.375/Rho) = sqrt(Rho*62.375)/Rho. So ValveCoef*SqrtDp +
                            ' SFCoef*P1 + RHSSf is exactly the SF new vapor volume later computed
                            ' as VVSecNew.
                            ValveCoef = PSI * DeltaT * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / Rho)
                            SFCoef = PSI * DeltaT / (Fs * Rho)

                            'EF
                            RHSEf = (1 - PSI) * (FlowDnEF - FlowSF) * DeltaT / Rho + VvSecOldEF -
                                    DeltaT * PSI * Cp / (Rho * Fp)
                            ' In the same way, EFCoef*P2 - ValveCoef*SqrtDp + RHSEf is the EF new
                            ' vapor volume, with the valve flow leaving the SF section and
                            ' entering the EF section.
                            EFCoef = DeltaT * PSI / (Rho * Fp)

                            iter = 1

                            Do While iter <= iterLimit
100:
                                ' GoTo 100 comes back to this point, so the flag is cleared on
                                ' every re-entry as well as on each normal iteration.
                                IsConverged = False
                                loops += 1

                                'Calculate next guess for SFEF
                                DpAbs = Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)
                                ' The square-root law is used when the estimated flow is larger
                                ' than the flow for a drop of 1e-4 (sqrt(0.0001) = 0.01), during
                                ' the first two loops, or once the helper is engaged. ValveFlowEst
                                ' does not change inside the passes, so after the first two loops
                                ' this choice stays the same until NearZeroState changes.
                                If Abs(ValveFlowEst) > 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(Rho * 62.375) * CommonNumbers.Sqrt(0.0001) Or (loops < 3) Or (NearZeroState <> 0) Then
                                    If DpAbs <> 0 Then
                                        ' DpSign is +1 or -1, so SqrtDp keeps the direction of the
                                        ' drop: a drop of -4 gives SqrtDp = -2.
                                        DpSign = (Pstag1Dgcm - Pstag2Dgcm - DpHydro) / Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)
                                        SqrtDp = CommonNumbers.Sqrt(DpAbs) * DpSign
                                    Else
                                        ' SqrtDp divides the derivatives below, so a zero drop
                                        ' uses 1e-12 to keep them finite.
                                        SqrtDp = 0.000000000001
                                    End If
                                Else
                                    ' The helper can set NearZeroState and mDotValve. A negative
                                    ' state ends the sub at once, with no pipe New values written
                                    ' here.
                                    NearZeroFlowHelper(jct, Pstag1Dgcm, Pstag2Dgcm, Cv, mDotLossless, NearZeroState, mDotValve)
                                    If NearZeroState < 0 Then
                                        Exit Sub
                                    Else
                                        DpAbs = Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)
                                        DpSign = (Pstag1Dgcm - Pstag2Dgcm - DpHydro) / DpAbs
                                        SqrtDp = CommonNumbers.Sqrt(DpAbs) * DpSign
                                    End If
                                End If

                                'Calculate variables for jacobian to be inverted
                                With PipeObj(pipeSF)
                                    ' The residual is zero when the predicted new vapor volume
                                    ' times (P1 - vp(1)) equals the section's RTM.
                                    ResSF = (ValveCoef * SqrtDp + Pstag1Dgcm * SFCoef + RHSSf) * (Pstag1Dgcm - .vp(1)) - .RTM(secNumSF)
                                    ' This is the analytic derivative of V*(P1 - vp) with respect
                                    ' to P1: V + (P1 - vp)*(SFCoef + ValveCoef/(2*SqrtDp)). P1
                                    ' enters both through the pipe term and through SqrtDp.
                                    dResSFdP1 = RHSSf - (.vp(1) - Pstag1Dgcm) * (SFCoef + ValveCoef / (2 * SqrtDp)) + ValveCoef * SqrtDp + SFCoef * Pstag1Dgcm
                                    ' P2 enters ResSF only through SqrtDp, whose derivative with
                                    ' respect to P2 is -1/(2*SqrtDp).
                                    dResSFdP2 = ValveCoef * (.vp(1) - Pstag1Dgcm) / (2 * SqrtDp)
                                End With
                                With PipeObj(pipeEF)
                                    ' This is the EF balance. The valve term is subtracted because
                                    ' valve flow enters this section.
                                    ResEF = (EFCoef * Pstag2Dgcm - ValveCoef * SqrtDp + RHSEf) * (Pstag2Dgcm - .vp(1)) - .RTM(secNumEF)
                                    dResEFdP2 = RHSEf + (Pstag2Dgcm - .vp(1)) * (EFCoef + ValveCoef / (2 * SqrtDp)) - ValveCoef * SqrtDp + EFCoef * Pstag2Dgcm
                                    dResEFdP1 = -ValveCoef * (Pstag2Dgcm - .vp(1)) / (2 * SqrtDp)
                                End With

                                'record best answers for states to pass out of subroutine
                                If (Abs(ResSF) + Abs(ResEF)) < BestResidual And Pstag1Dgcm > PipeObj(pipeSF).vp(1) And Pstag2Dgcm > PipeObj(pipeEF).vp(1) Then
                                    Pstag1Best = Pstag1Dgcm
                                    Pstag2Best = Pstag2Dgcm
                                    BestResidual = Abs(ResSF) + Abs(ResEF)
                                    loops = 0
                                End If

                                ' Setting iter to iterLimit makes the end-of-pass check below fire on
                                ' this loop.
                                If loops > LoopMax Then
                                    iter = iterLimit
                                ElseIf NearZeroState <> 0 And loops > 2 Then
                                    ' Once the helper is engaged, a pass is cut off after a few
                                    ' loops.
                                    iter = iterLimit
                                End If

                                ' Solve 2x2 system
                                DeltaP1 = (ResEF * dResSFdP2 - ResSF * dResEFdP2) / (dResSFdP1 * dResEFdP2 - dResSFdP2 * dResEFdP1)
                                ' The two lines solve J*[dP1, dP2] = -[ResSF, ResEF] by Cramer's
                                ' rule. The denominators are the Jacobian determinant and its
                                ' negative.
                                DeltaP2 = (ResEF * dResSFdP1 - ResSF * dResEFdP1) / (dResSFdP2 * dResEFdP1 - dResSFdP1 * dResEFdP2)
                                ' Convergence needs both relative steps under Eps and then both
                                ' absolute residuals under Eps. With the helper engaged (NearZeroState >
                                ' 0), only the residual test applies.
                                If ((Abs(DeltaP1) / Abs(Pstag1Dgcm) < Eps) And (Abs(DeltaP2) / Abs(Pstag2Dgcm) < Eps)) Or NearZeroState > 0 Then
                                    ' Once accepted, the new flows follow from the characteristic
                                    ' lines. For example, with Cs = 100, Fs = 2 and P1 = 90,
                                    ' FlowUpNewSF = 5.
                                    If Abs(ResSF) < Eps And Abs(ResEF) < Eps Then
                                        FlowUpNewSF = (Cs - Pstag1Dgcm) / Fs
                                        FlowDnNewEF = (Pstag2Dgcm - Cp) / Fp
                                        ' When NearZeroState is 1, the flow set by NearZeroFlowHelper is
                                        ' kept as it stands.
                                        If NearZeroState <> 1 Then mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(Rho * 62.375) * SqrtDp
                                        ' These are the same vapor-volume expressions used in the
                                        ' residuals: a PSI-weighted new flow imbalance plus a (1 -
                                        ' PSI)-weighted old imbalance, times DeltaTime/Rho.
                                        PipeObj(pipeSF).VVSecNew(secNumSF) = VvSecOldSF + (PSI * (mDotValve - FlowUpNewSF) + (1 - PSI) * (FlowSF - FlowUpOldSF)) * DeltaTime / Rho
                                        PipeObj(pipeEF).VVSecNew(secNumEF) = VvSecOldEF + (PSI * (FlowDnNewEF - mDotValve) + (1 - PSI) * (FlowDnEF - FlowSF)) * DeltaTime / Rho

                                        ' A solution counts as converged only when both pressures
                                        ' are above vapor and both new vapor volumes are positive.
                                        If Pstag1Dgcm > PipeObj(pipeSF).vp(1) And Pstag2Dgcm > PipeObj(pipeEF).vp(1) And (PipeObj(pipeSF).VVSecNew(secNumSF) > 0 And PipeObj(pipeEF).VVSecNew(secNumEF) > 0) Then
                                            IsConverged = True
                                            Exit Do
                                        End If

                                        ' Otherwise, if iterations remain, one repair is tried on
                                        ' the side that broke the rule, and the loop body restarts
                                        ' through GoTo 100. This skips the damped update and the
                                        ' end-of-pass check.
                                        If iter < iterLimit Then
                                            ' This branch handles an EF pressure below vapor while
                                            ' the characteristic estimate still gives positive
                                            ' flow.
                                            If Pstag2Dgcm < PipeObj(pipeEF).vp(1) And ValveFlowCalc(Cs, Cp, Fs, Fp, Cv, Rho, DpHydro) > 0 Then
                                                With PipeObj(pipeEF)
                                                    SubVpCheck(Pstag2Dgcm, .PStagSecOld(secNumEF), .vp(1), DeltaT, jct, False)

                                                    ' Try estimated flow and downstream pressure and if necessary modify estimates until
                                                    ' outlet pressure reaches vapor
                                                    Dim SearchStage As Integer = 0

                                                    ' find P2 that holds system at vapor
                                                    For i As Integer = 1 To 1000
                                                        ' Each trial resets the ByRef outputs before calling
                                                        ' ValveCalcKnownPressureDGCM with a fixed P2. The
                                                        ' call returns the Cv implied by that pressure, and
                                                        ' P1 is read back from the SF section.
                                                        FlowSFNew = 0 ' set flow to zero to force bypass of estimate
                                                        PStagSFIter = 0
                                                        PstagEFIter = 0
                                                        secVvEFIter = 0
                                                        OrificeStagStaticType = StagStaticTypeEnum.StagnationType
                                                        ValveCalcKnownPressureDGCM(jct, FlowSFNew, Pstag2Dgcm, PStagSFIter, PstagEFIter,
                                                                                   secVvEFIter, CvGuessgcm, OrificeStagStaticType)
                                                        Pstag1Dgcm = PipeObj(pipeSF).PStagSecNew(secNumSF)
                                                        'Use division to prevent machine sensitivity in convergence.
                                                        Select Case SearchStage
                                                            ' Stage 0 raises P2 in steps of 0.01 while the
                                                            ' implied Cv is below Cv. Stage 1 then lowers it in
                                                            ' steps of 0.001 while the implied Cv is above Cv.
                                                            ' Stage 2 raises it in steps of 0.0001. The search
                                                            ' stops when the relative error is under 0.5%: with
                                                            ' Cv = 10, an implied 9.97 (0.3%) is accepted.
                                                            Case 0
                                                                If CvGuessgcm < Cv Then
                                                                    Pstag2Dgcm = Pstag2Dgcm + 1 / 100
                                                                Else
                                                                    SearchStage = 1
                                                                    Pstag2Dgcm = Pstag2Dgcm - 1 / 1000
                                                                End If
                                                            Case 1
                                                                If CvGuessgcm > Cv Then
                                                                    Pstag2Dgcm = Pstag2Dgcm - 1 / 1000
                                                                Else
                                                                    ' The relative error is divided by Cv, so the 0.5%
                                                                    ' band widens with larger valves.
                                                                    If (Abs(CvGuessgcm - Cv) / Cv) < 0.005 Then
                                                                        Exit For
                                                                    Else
                                                                        SearchStage = 2
                                                                        Pstag2Dgcm = Pstag2Dgcm + 1 / 10000
                                                                    End If
                                                                End If
                                                            Case 2
                                                                If CvGuessgcm < Cv Then
                                                                    Pstag2Dgcm = Pstag2Dgcm + 1 / 10000
                                                                Else
                                                                    If (Abs(CvGuessgcm - Cv) / Cv) < 0.005 Then
                                                                        Exit For
                                                                    Else
                                                                        ' If stage 2 overshoots outside the band, P2 steps
                                                                        ' back by 0.00005, one last solve is made, and the
                                                                        ' search ends.
                                                                        Pstag2Dgcm = Pstag2Dgcm - 1 / 20000
                                                                        secVvEFIter = 0
                                                                        PstagEFIter = 0
                                                                        PStagSFIter = 0
                                                                        FlowSFNew = 0
                                                                        OrificeStagStaticType = StagStaticTypeEnum.StagnationType
                                                                        ValveCalcKnownPressureDGCM(jct,
                                                                                                   secVvEFIter, Pstag2Dgcm, PstagEFIter, PStagSFIter, FlowSFNew, CvGuessgcm, OrificeStagStaticType)
                                                                        Pstag1Dgcm = PipeObj(pipeSF).PStagSecNew(secNumSF)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                        End Select
                                                    Next
                                                End With
                                                ' END of if valve is open from P2 side
                                            ElseIf Pstag1Dgcm < PipeObj(pipeSF).vp(1) Then
                                                ' This mirrors the EF search: it fixes P1 on the SF
                                                ' side and reads P2 back from the EF section after
                                                ' each solve.
                                                With PipeObj(pipeSF)
                                                    SubVpCheck(Pstag1Dgcm, .PStagSecOld(secNumSF), .vp(1), DeltaT, jct, False)

                                                    ' Try estimated flow and upstream pressure and if necessary modify estimates until
                                                    ' inlet pressure reaches vapor
                                                    Dim SearchStage As Integer = 0

                                                    ' find P1 that holds system at vapor
                                                    For i As Integer = 1 To 1000
                                                        FlowSFNew = 0 ' set flow to zero to force bypass of estimate
                                                        PStagSFIter = 0
                                                        PstagEFIter = 0
                                                        secVvEFIter = 0
                                                        OrificeStagStaticType = StagStaticTypeEnum.StagnationType
                                                        ValveCalcKnownPressureDGCM(jct, Pstag1Dgcm, FlowSFNew, PStagSFIter, PstagEFIter,
                                                                                   secVvEFIter, CvGuessgcm, OrificeStagStaticType)
                                                        Pstag2Dgcm = PipeObj(pipeEF).PStagSecNew(secNumEF)
                                                        'Use division to prevent machine sensitivity in convergence.
                                                        Select Case SearchStage
                                                            ' It uses the same stage steps and the same 0.5%
                                                            ' acceptance band as the EF search.
                                                            Case 0
                                                                If CvGuessgcm < Cv Then
                                                                    Pstag1Dgcm = Pstag1Dgcm + 1 / 100
                                                                Else
                                                                    SearchStage = 1
                                                                    Pstag1Dgcm = Pstag1Dgcm - 1 / 1000
                                                                End If
                                                            Case 1
                                                                If CvGuessgcm > Cv Then
                                                                    Pstag1Dgcm = Pstag1Dgcm - 1 / 1000
                                                                Else
                                                                    If (Abs(CvGuessgcm - Cv) / Cv) < 0.005 Then
                                                                        Exit For
                                                                    Else
                                                                        SearchStage = 2
                                                                        Pstag1Dgcm = Pstag1Dgcm + 1 / 10000
                                                                    End If
                                                                End If
                                                            Case 2
                                                                If CvGuessgcm < Cv Then
                                                                    Pstag1Dgcm = Pstag1Dgcm + 1 / 10000
                                                                Else
                                                                    If (Abs(CvGuessgcm - Cv) / Cv) < 0.005 Then
                                                                        Exit For
                                                                    Else
                                                                        ' If stage 2 overshoots, P1 steps back by half a
                                                                        ' stage-2 step, one last solve is made, and the
                                                                        ' search ends.
                                                                        Pstag1Dgcm = Pstag1Dgcm - 1 / 20000
                                                                        secVvEFIter = 0
                                                                        PstagEFIter = 0
                                                                        PStagSFIter = 0
                                                                        FlowSFNew = 0
                                                                        OrificeStagStaticType = StagStaticTypeEnum.StagnationType
                                                                        ValveCalcKnownPressureDGCM(jct,
                                                                                                   Pstag1Dgcm, secVvEFIter, PstagEFIter, PStagSFIter, FlowSFNew, CvGuessgcm,
                                                                                                   OrificeStagStaticType)
                                                                        Pstag2Dgcm = PipeObj(pipeEF).PStagSecNew(secNumEF)
                                                                        Exit For
                                                                    End If
                                                                End If
                                                        End Select
                                                    Next
                                                End With
                                            ElseIf PipeObj(pipeSF).VVSecNew(secNumSF) < 0 Then
                                                ' A negative SF vapor volume smaller than half of
                                                ' Eps is accepted as converged; a larger one is
                                                ' passed to NegVvCorrection.
                                                With PipeObj(pipeSF)
                                                    If Abs(.VVSecNew(secNumSF)) < 0.5 * Eps Then
                                                        IsConverged = True
                                                        Exit Do
                                                    End If
                                                    NegVvCorrection(.VVSecNew(secNumSF), pipeSF, secNumSF, Pstag1Dgcm, FlowUpNewSF,
                                                                    mDotValve, pipeEF, secNumEF)
                                                End With
                                            ElseIf PipeObj(pipeEF).VVSecNew(secNumEF) < 0 Then
                                                ' This is the same test and correction for a
                                                ' negative EF vapor volume.
                                                With PipeObj(pipeEF)
                                                    If Abs(.VVSecNew(secNumEF)) < 0.5 * Eps Then
                                                        IsConverged = True
                                                        Exit Do
                                                    End If
                                                    NegVvCorrection(.VVSecNew(secNumEF), pipeSF, secNumSF, Pstag2Dgcm,
                                                                    mDotValve, FlowDnNewEF, pipeEF, secNumEF)
                                                End With
                                            End If
                                            ' iter stays at or below iterLimit here, because this
                                            ' path runs only when iter < iterLimit.
                                            iter = iter + 1
                                            GoTo 100
                                        End If
                                    End If
                                End If

                                ' This is the damped Newton update; DeltaFactor shrinks from pass
                                ' to pass to calm oscillation.
                                Pstag1Dgcm = Pstag1Dgcm + DeltaP1 * DeltaFactor
                                Pstag2Dgcm = Pstag2Dgcm + DeltaP2 * DeltaFactor

                                ' In earlier passes iter then passes iterLimit and the Do ends, so
                                ' the next pass starts. Only the last pass falls back or fails
                                ' here.
                                If iter = iterLimit Then
                                    If passIndex >= lastPass Then
                                        ' For valve-type junctions, the last pass ends as
                                        ' converged whatever ResSF is.
                                        If IsUnderTolerance Then
                                            If Abs(ResSF) < Eps Then
                                                IsConverged = True
                                                Exit Do
                                            Else
                                                IsConverged = True
                                                Exit Do
                                            End If
                                        End If

                                        'Fall back to the best recorded answers
                                        Pstag1Dgcm = Pstag1Best
                                        ' The best pressures replace the last iterate, and the
                                        ' residuals are recomputed there so the tests below judge
                                        ' the best point.
                                        Pstag2Dgcm = Pstag2Best

                                        SqrtDp = CommonNumbers.Sqrt(Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)) * ((Pstag1Dgcm - Pstag2Dgcm - DpHydro) / Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro))
                                        ResSF = (ValveCoef * SqrtDp + Pstag1Dgcm * SFCoef + RHSSf) * (Pstag1Dgcm - PipeObj(pipeSF).vp(1)) - PipeObj(pipeSF).RTM(secNumSF)
                                        ResEF = (EFCoef * Pstag2Dgcm - ValveCoef * SqrtDp + RHSEf) * (Pstag2Dgcm - PipeObj(pipeEF).vp(1)) - PipeObj(pipeEF).RTM(secNumEF)

                                        ' On the first fallback with no helper engaged, run
                                        ' NearZeroFlowHelper and repeat the body with its state.
                                        ' After that, NearZeroState is nonzero and this branch is
                                        ' skipped.
                                        If NearZeroState = 0 Then
                                            ' iter still equals iterLimit, so unless the repeated
                                            ' body converges first, it comes back to this check
                                            ' after one more damped step.
                                            NearZeroFlowHelper(jct, Pstag1Dgcm, Pstag2Dgcm, Cv, mDotLossless, NearZeroState, mDotValve)
                                            GoTo 100
                                        End If

                                        ' The looser test is sqrt(Eps), since 10^(log10(Eps)/2) =
                                        ' Eps^0.5. For Eps = 1e-8 the limit is 1e-4; for a relief
                                        ' valve with Eps = 1e-4 it is 1e-2.
                                        If Abs(ResSF) < 10 ^ (CommonNumbers.log10(Eps) / 2) And Abs(ResEF) < 10 ^ (CommonNumbers.log10(Eps) / 2) Then
                                            IsConverged = True
                                            Exit Do
                                        End If

                                        ' A helper state of 1 gets one more helper call, and its
                                        ' result is accepted.
                                        If NearZeroState = 1 Then
                                            NearZeroFlowHelper(jct, Pstag1Dgcm, Pstag2Dgcm, Cv, mDotLossless, NearZeroState, mDotValve)
                                            IsConverged = True
                                            Exit Do
                                        End If

                                        ' A debug assertion marks this outcome. Each branch below
                                        ' then leaves through Exit Sub without writing the pipe
                                        ' New values.
                                        Debug.Assert(False)

                                        If IsUnderTolerance Then
                                            TransientSolverError = SolverErrorEnum.DGCM_GENCOMP_ITERATION_ERROR
                                        ElseIf isReliefValve Then
                                            ' A relief valve keeps the first flow estimate and
                                            ' recomputes both pressures from it through PP and PM.
                                            mDotValve = ValveFlowEst
                                            Pstag1Dgcm = PP(mDotValve, pipeSF, secNumSF)
                                            Pstag2Dgcm = PM(mDotValve, pipeEF, secNumEF)
                                        Else
                                            TransientSolverError = SolverErrorEnum.DGCM_VALVE_ITERATION_ERROR
                                        End If
                                        Exit Sub
                                    End If
                                End If
                                ' The Exit Do and Exit Sub paths above all set IsConverged first.
                                ' So after the last pass, the code after the Next runs only for a
                                ' converged result.
                                iter = iter + 1
                            Loop
                            If IsConverged Then
                                Exit For
                            End If
                        Next

                        With PipeObj(pipeSF)
                            ' Both final pressures go through SubVpCheck before the flow is
                            ' derived from them.
                            SubVpCheck(Pstag1Dgcm, .PStagSecOld(secNumSF), .vp(1), DeltaTime, jct, False)
                        End With

                        With PipeObj(pipeEF)
                            SubVpCheck(Pstag2Dgcm, .PStagSecOld(secNumEF), .vp(1), DeltaTime, jct, False)
                        End With

                        DpAbs = Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)

                        ' A drop no larger than 1e-14 is handled as a lossless junction, which
                        ' sets mDotValve itself, and the sub returns before the writes below.
                        If DpAbs > 0.00000000000001 Then
                            DpSign = (Pstag1Dgcm - Pstag2Dgcm - DpHydro) / Abs(Pstag1Dgcm - Pstag2Dgcm - DpHydro)
                            SqrtDp = CommonNumbers.Sqrt(DpAbs) * DpSign
                        Else
                            JctCalcLosslessDGCM(jct, True, mDotValve)
                            Return
                        End If

                        FlowUpNewSF = (Cs - Pstag1Dgcm) / Fs
                        FlowDnNewEF = (Pstag2Dgcm - Cp) / Fp
                        ' The square-root law means four times the drop gives twice the flow. The
                        ' sign of SqrtDp carries the direction.
                        mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * SqrtDp

                        ' The valve flow is stored as the SF downstream flow and as the EF
                        ' upstream flow, so the two sections carry the same mass across the valve.
                        With PipeObj(pipeSF)
                            .PStagSecNew(secNumSF) = Pstag1Dgcm
                            .FlowUpSecNew(secNumSF) = FlowUpNewSF
                            .FlowDnSecNew(secNumSF) = mDotValve
                        End With
                        With PipeObj(pipeEF)
                            .PStagSecNew(secNumEF) = Pstag2Dgcm
                            .FlowUpSecNew(secNumEF) = mDotValve
                            .FlowDnSecNew(secNumEF) = FlowDnNewEF
                        End With

                        ' UpdateVV_DGCM runs after all New pressures and flows are stored, because
                        ' it works from those values.
                        UpdateVV_DGCM(jct)

                        ' start debugging code
                        If Not EXE_Mode Then

                            ' When not in EXE_Mode, one tab-separated line is appended per call to
                            ' a per-junction text file. It holds the iteration, the pass, both
                            ' pressures and the best residual.
                            Dim TestFileName As String = "S:\DGCM_Testing\ValveTest_J" & CStr(JctObj(jct).Number) & ".txt"
                            Dim TestFileTextLine As String = CStr(iter) & vbTab &
                                    CStr(passIndex) & vbTab &
                                    CStr(Pstag1Dgcm) & vbTab &
                                    CStr(Pstag2Dgcm) & vbTab &
                                    CStr(BestResidual) & vbCrLf
                            FileIO.FileSystem.WriteAllText(TestFileName, TestFileTextLine, True)

                        End If
                        ' end debugging code

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Solves a one-pipe valve that discharges against BackPressure. The unknown is the drop
    ''' magnitude DeltaPValve, with FlowSign giving the direction, so the section pressure is PBack
    ''' + DeltaPValve*FlowSign. dPHydro is used only in the first flow estimate.
    ''' </summary>
    Private Sub ValveCalcDGCM_Exit(ByVal jct As Integer, ByVal Cv As Single, ByRef mDotValve As Double,
                                   ByVal BackPressure As Double, Optional ByVal dPHydro As Double = 0)

        If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
        Else
            ' Only one-pipe junctions are solved here; any other count just asserts.
            If (JctObj(jct).NumberOfPipes <> 1) Then
                Debug.Assert(False)
            Else
                Dim pipeSF As Integer, pipeEF As Integer, secNumSF As Long, secNumEF As Long
                GetConnectingPipeSectionNums(jct, pipeSF, secNumSF, pipeEF, secNumEF)

                Dim Cs As Double, Cp As Double, Fs As Double, Fp As Double
                GetCharacteristicConstants(pipeSF, secNumSF, pipeEF, secNumEF, Cs, Cp, Fs, Fp)

                Dim IsConverged As Boolean = False
                ' Tol must be met by both the residual and the Newton step. ResidualTol decides
                ' whether to retry with the flow reversed.
                Dim MaxIterations As Integer = 100
                Dim Tol As Double = 0.00000001
                Dim ResidualTol As Double = 0.00001
                Dim Rho As Double = JctObj(jct).rho
                Dim DeltaT As Double = DeltaTime
                Dim PBack As Double = BackPressure

                Dim PLow As Double, PHigh As Double, Ratio As Double, BracketWidth As Double
                Dim DeltaPValve As Double, RHS As Double, ValveCoef As Double, PipeCoef As Double
                Dim DeltaPSigned As Double, SqrtDeltaP As Double, Residual As Double, Derivative As Double, NewtonStep As Double
                Dim PStagNew As Double, DeltaPCalc As Double, A1 As Double, A0 As Double
                Dim BestResidual As Double, BestDeltaP As Double, FlowUpNewSF As Double
                Dim NeedBisection As Boolean, IsBelowVapor As Boolean, VaporBracketSet As Boolean
                Dim IsReversed As Boolean = False

                ' Here a Cv below 1e-6 counts as closed, which is a wider band than the 1e-9 used
                ' for two-pipe valves.
                If (Cv < 0) Then
                    JctCalcLosslessDGCM(jct, False, mDotValve)
                ElseIf Cv < 0.000001 Then
                    mDotValve = 0
                    ClosedJctDGCMCalc(jct, pipeSF)
                Else
                    ' BackPressure takes the place of Cp, with Fp set to 0, so the estimate treats
                    ' the far side as a fixed pressure.
                    Dim ValveFlowEst As Double = ValveFlowCalc(Cs, BackPressure, Fs, 0, Cv, Rho, dPHydro)
                    PipeObj(pipeSF).PInteriorNew(secNumSF) = Cs - Fs * ValveFlowEst
                    JctCalcLosslessDGCM(jct, False, 1)
                    Dim FlowUpNew As Double = PipeObj(pipeSF).FlowUpSecNew(secNumSF)
                    ' The first guess of direction comes from comparing Cs with the back pressure.
                    Dim FlowSign As Integer = CommonNumbers.Sign(Cs - PBack, True)

                    ' The outer Do runs at most twice: once with the first direction, and once
                    ' with it reversed.
                    Do
                        PLow = 0
                        ' PHigh is ten times the drop that would carry ValveFlowEst under the
                        ' square-root law, (Q/(0.00222801*Cv*sqrt(Rho*62.375)))^2. An estimate
                        ' whose drop is 1 gives PHigh = 10. The floor of 2 keeps the bracket open
                        ' when the flow is small.
                        PHigh = 10 * (ValveFlowEst / (0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375))) ^ 2
                        If PHigh < 2 Then PHigh = 2
                        ' A bisection step puts the new guess at PLow + width/1.62, about 62% of
                        ' the way across the bracket.
                        Ratio = 1.62
                        IsConverged = False
                        VaporBracketSet = False
                        IsBelowVapor = False

                        With PipeObj(pipeSF)
                            ' The old stagnation pressure gives the starting drop.
                            DeltaPValve = .PStagSecOld(secNumSF) - PBack
                            ' RHS plus ValveCoef*SqrtDeltaP plus PipeCoef*DeltaPSigned is the
                            ' section's new vapor volume, because FlowUpNew = (Cs - P)/Fs with P =
                            ' PBack + DeltaPSigned.
                            RHS = (1 - PSI) * (.FlowDnSecOld(secNumSF) - .FlowUpSecOld(secNumSF)) * DeltaT / Rho + PSI * DeltaT * (PBack - Cs) / (Fs * Rho) + .VVSecOld(secNumSF, True)
                            ValveCoef = PSI * DeltaT * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / Rho)
                            PipeCoef = PSI * DeltaT / (Rho * Fs)
                        End With

                        For iter As Double = 1 To MaxIterations
                            DeltaPSigned = Abs(DeltaPValve) * FlowSign
                            SqrtDeltaP = CommonNumbers.Sqrt(Abs(DeltaPValve)) * FlowSign
                            NeedBisection = False
                            IsBelowVapor = False

                            With PipeObj(pipeSF)
                                ' The residual is zero when the vapor volume equals RTM/(P -
                                ' vp(1)), the same balance as in the two-pipe solver written in
                                ' divided form. Its derivative adds RTM/(P - vp)^2.
                                Residual = ValveCoef * SqrtDeltaP + PipeCoef * DeltaPSigned + RHS - .RTM(secNumSF) / (DeltaPSigned + PBack - .vp(1))
                                ' A zero drop would divide by zero, so the derivative is set to 0,
                                ' which forces a bisection step.
                                If SqrtDeltaP <> 0 Then
                                    Derivative = PipeCoef + ValveCoef / (2 * SqrtDeltaP) + .RTM(secNumSF) / (DeltaPSigned + PBack - .vp(1)) ^ 2
                                Else
                                    Derivative = 0
                                End If
                            End With

                            If Derivative <> 0 Then
                                NewtonStep = Residual / Derivative
                            Else
                                NewtonStep = 0
                                NeedBisection = True
                            End If

                            DeltaPValve -= NewtonStep
                            ' DeltaPValve holds a magnitude, so a Newton step past zero is clamped
                            ' to 0.
                            If DeltaPValve < 0 Then DeltaPValve = 0
                            If PBack + DeltaPValve * FlowSign < PipeObj(pipeSF).vp(1) Then IsBelowVapor = True

                            ' During the first nine iterations a Newton guess may sit 1% outside
                            ' the bracket before bisection takes over.
                            If iter < 10 Then
                                If DeltaPValve < PLow * 0.99 Or DeltaPValve > PHigh * 1.01 Then NeedBisection = True
                            Else
                                If DeltaPValve < PLow Or DeltaPValve > PHigh Then NeedBisection = True
                            End If

                            If NeedBisection Then
                                BracketWidth = PHigh - PLow
                                DeltaPValve = PLow + BracketWidth / Ratio
                                ' Once the bracket is narrower than Tol, the current guess is
                                ' accepted.
                                If BracketWidth < Tol Then
                                    IsConverged = True
                                    Exit For
                                End If
                            End If

                            ' The flow uses the current guessed drop, so the pressure computed
                            ' next shows whether that guess is consistent.
                            mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(Rho * 62.375) * CommonNumbers.Sqrt(Abs(DeltaPValve)) * FlowSign

                            With PipeObj(pipeSF)
                                ' A1 and A0 combine the old section flows, the vapor volume, RTM,
                                ' vp(1) and the trial mDotValve. PressureCalcDGCM turns them into
                                ' the section pressure implied by that flow.
                                A1 = Fs * (.FlowDnSecOld(secNumSF) - .FlowUpSecOld(secNumSF) - Cs * PSI / Fs - .FlowDnSecOld(secNumSF) * PSI + Rho * .VVSecOld(secNumSF, True) / DeltaTime + PSI * (.FlowUpSecOld(secNumSF) + mDotValve - .vp(1) / Fs)) / PSI
                                A0 = Fs * (-(Rho * .RTM(secNumSF) / DeltaTime) + (.FlowUpSecOld(secNumSF) + .FlowDnSecOld(secNumSF) * (-1 + PSI) + Cs * PSI / Fs - (.FlowUpSecOld(secNumSF) + mDotValve) * PSI - Rho * .VVSecOld(secNumSF, True) / DeltaTime) * .vp(1)) / PSI
                                PStagNew = PressureCalcDGCM(A1, A0, .vp(1))
                                DeltaPCalc = PStagNew - PBack
                                SubVpCheck(PStagNew, PipeObj(pipeSF).PStagSecOld(secNumSF), .vp(1), DeltaT, jct, IsBelowVapor)
                            End With

                            ' If the guessed drop is larger than the implied drop, or the implied
                            ' drop points the other way, the guess becomes the new upper bound;
                            ' otherwise it becomes the new lower bound.
                            If DeltaPValve > Abs(DeltaPCalc) Or CommonNumbers.Sign(DeltaPCalc, True) <> FlowSign Then
                                If DeltaPValve < PHigh Then PHigh = DeltaPValve
                            Else
                                If DeltaPValve > PLow Then PLow = DeltaPValve
                            End If

                            ' For reverse flow, the pressure reaches vp(1) at a drop of PBack -
                            ' vp(1). The first time the section falls below vapor, the upper bound
                            ' is capped at that drop.
                            If IsBelowVapor And FlowSign < 0 And Not VaporBracketSet Then
                                PHigh = Abs(PBack - PipeObj(pipeSF).vp(1))
                                VaporBracketSet = True
                            End If

                            ' The residual is recomputed at the bracketed guess, so the
                            ' convergence test judges the value that will be used.
                            DeltaPSigned = Abs(DeltaPValve) * FlowSign
                            SqrtDeltaP = CommonNumbers.Sqrt(Abs(DeltaPValve)) * FlowSign

                            With PipeObj(pipeSF)
                                Residual = ValveCoef * SqrtDeltaP + PipeCoef * DeltaPSigned + RHS - .RTM(secNumSF) / (DeltaPSigned + PBack - .vp(1))
                                If SqrtDeltaP <> 0 Then
                                    Derivative = PipeCoef + ValveCoef / (2 * SqrtDeltaP) + .RTM(secNumSF) / (DeltaPSigned + PBack - .vp(1)) ^ 2
                                    NewtonStep = Residual / Derivative
                                Else
                                    Derivative = 0
                                    NewtonStep = 0
                                End If
                            End With

                            If Abs(Residual) < Tol And Abs(NewtonStep) < Tol Then
                                IsConverged = True
                                Exit For
                            End If
                        Next

                        ' The retry happens only when the last iteration needed bisection and the
                        ' residual is still above ResidualTol.
                        If Not NeedBisection Then Exit Do
                        If Not (Abs(Residual) > ResidualTol) Then Exit Do

                        ' On the reversed try, the first try's drop and direction are restored if
                        ' the reversed residual is worse.
                        If IsReversed Then
                            If Abs(Residual) > BestResidual Then
                                DeltaPValve = BestDeltaP
                                FlowSign = -FlowSign
                            End If
                            Exit Do
                        End If

                        'Retry with the flow direction reversed
                        FlowSign = -FlowSign
                        ' The first try is recorded so the reversed try can be compared with it.
                        BestResidual = Abs(Residual)
                        BestDeltaP = DeltaPValve
                        IsReversed = True
                    Loop

                    ' The final pressure, flow and section values come from the accepted drop and
                    ' direction.
                    PStagNew = PBack + DeltaPValve * FlowSign
                    SubVpCheck(PStagNew, PipeObj(pipeSF).PStagSecOld(secNumSF), PipeObj(pipeSF).vp(1), DeltaTime, jct, False)
                    FlowUpNewSF = (Cs - PStagNew) / Fs
                    mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * CommonNumbers.Sqrt(Abs(DeltaPValve)) * FlowSign

                    With PipeObj(pipeSF)
                        .PStagSecNew(secNumSF) = PStagNew
                        .FlowUpSecNew(secNumSF) = FlowUpNewSF
                        .FlowDnSecNew(secNumSF) = mDotValve
                    End With

                    ' UpdateVV_DGCM runs only after the section's New pressure and flows are
                    ' stored.
                    UpdateVV_DGCM(jct)
                End If
            End If
        End If

    End Sub

End Module
