' Solves a two-pipe valve junction for one time step under the DGCM cavitation model, in two
' alternative routines that share the same closed, check-valve and single-pipe branches and the
' same write-back. Each reads the characteristic constants and previous-step section values of the
' two connecting pipes. It then seeks the upstream stagnation pressure and valve pressure drop
' that zero an upstream and a downstream residual, stepping both together with a Newton step
' solved by Cramer's rule. ValveCalcDGCM_Version2b carries the flow direction in n1, wraps the
' Newton steps in a shrinking flow bracket fed by known-flow and known-pressure solves, and can
' retry once in the reverse direction; ValveCalcDGCM_Version3 instead reruns damped Newton passes
' from the best point seen. Both finish by passing the pressures through SubVpCheck, deriving the
' pipe-end flows, storing pressures and flows on both sections and calling UpdateVV_DGCM.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Math

Partial Module SolverTransient_Mod

#Region " Local Variables "

#End Region

    ''' <summary>
    ''' BackPressure reaches only the single-pipe exit solve, and DpHydro is an extra drop between
    ''' the two sides, so the downstream pressure is PStagDn = PStagUp − DpValve·n1 − DpHydro.
    ''' </summary>
    Private Sub ValveCalcDGCM_Version2b(jct As Integer, Cv As Single, ByRef mDotValve As Double, Optional BackPressure As Double = 0, Optional ByRef DpHydro As Double = 0, Optional isReliefValve As Boolean = False)

        Dim PipeNum1, PipeNum2 As Integer, NodeVal1, NodeVal2 As Long
        Dim UpVolumeConst, ValveVolumeCoef, UpPressureCoef, DnVolumeConst, DnPressureCoef, ResUp, dResUp_dDp As Double
        Dim ResDn, dResDn_dP, dResDn_dDp, dResUp_dP As Double
        Dim SignedDp As Double
        Dim EndLoop1, ValveQuit, KnownPressureSolved As Boolean
        Dim FlowValveGuess, BracketWidth, GoldenRatio, IterationLimit, Iteration As Double
        Dim n1 As Integer
        Dim rho, VVOld, VV2, PStag1 As Double
        Dim CP1, CM2, BP1, BM2 As Double
        Dim PVapor, DeltaTime1 As Double
        Dim FUpOld, FDownOld, PStagUp, DValveOld, FlowValveOld, PStagDn, TrialCv, TrialCvTrue As Double
        Dim PStagStep, DpValveStep, EndCriteria1 As Double
        Dim DpValve, SignedRootDp, FValve, PressureElev, ResidualOld As Double
        Dim deviationFactor As Object
        Dim PressureFlag, AreaRatioFlag, BreakFlag As Boolean
        Dim FlowValveMin, FlowValveMax, FlowValveEst, SavedPStagUp, SavedPStagDn, SavedDpValve As Double
        Dim MassFlowValveMin, MassFlowValveMax, MassFlowValveEst As Double
        Dim FlowUpNew, FlowDnNew As Double
        Dim StagType As StagStaticTypeEnum

        ' Only the DGCM model is handled; with any other active model the routine asserts in debug
        ' builds and returns without touching mDotValve.
        If Not ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If

        ' Fetches the section indices of side 1 and side 2 and the characteristic constants that
        ' tie each side's new pressure to its flow, as used at the end: FlowUpNew = (CP1 −
        ' PStagUp)/BP1 and FlowDnNew = (PStagDn − CM2)/BM2.
        Call GetConnectingPipeSectionNums(jct, PipeNum1, NodeVal1, PipeNum2, NodeVal2)
        Call GetCharacteristicConstants(PipeNum1, NodeVal1, PipeNum2, NodeVal2, CP1, CM2, BP1, BM2)

        If Cv < 0.0F Then
            'this means its a check valve and at check valves we get false as argument if there is no reversed flow- so no check valve resistence is taken into account
            Call JctCalcLosslessDGCM(jct, False, mDotValve)
        ElseIf Cv < 0.000000001 Or Single.IsNaN(Cv) Then
            ' Cv below 1e-9, or NaN, counts as closed: zero flow, and each connected pipe is
            ' solved as a closed end.
            mDotValve = 0.0#
            If JctObj(jct).NumberOfPipes = 1 Then
                Call ClosedJctDGCMCalc(jct, PipeNum1)
            Else
                Call ClosedJctDGCMCalc(jct, PipeNum1)
                Call ClosedJctDGCMCalc(jct, PipeNum2)
            End If
        Else
            If JctObj(jct).NumberOfPipes = 1 Then
                ' With a single connected pipe the valve is solved as an exit to BackPressure, and
                ' none of the iteration below runs.
                Call ValveCalcDGCM_Exit(jct, Cv, mDotValve, BackPressure, 0)
            Else

                ' The lossless solve supplies FlowValveOld, which later sizes the flow bracket and
                ' is compared in sign with FValve when deciding whether to retry in the opposite
                ' direction.
                Call JctCalcLosslessDGCM(jct, True, FlowValveOld)

                ' FValve is a first estimate of the valve flow; its sign becomes the starting
                ' direction n1, and the interior pressures derived from it are stored before
                ' iterating.
                FValve = ValveFlowCalc(CP1, CM2, BP1, BM2, Cv, JctObj(jct).rho, DpHydro)
                PipeObj(PipeNum1).PInteriorNew(NodeVal1) = PP(FValve, PipeNum1, NodeVal1)
                PipeObj(PipeNum2).PInteriorNew(NodeVal2) = PM(FValve, PipeNum2, NodeVal2)

                ' EndCriteria1 bounds the relative Newton steps and the absolute residuals;
                ' deviationFactor is the residual sum above which the opposite flow direction is
                ' tried.
                EndCriteria1 = 0.00000001
                deviationFactor = 0.00001
                n1 = CommonNumbers.Sign(FValve, True)
                EndLoop1 = False

                ' Each pass solves for one direction n1, and at most two passes run: an
                ' unconverged first pass can flip n1 and set EndLoop1, and the second pass then
                ' always leaves the loop, possibly restoring the first result.
                Do
                    ValveQuit = False
                    KnownPressureSolved = False
                    BreakFlag = False

                    IterationLimit = 1000
                    rho = JctObj(jct).rho
                    DeltaTime1 = DeltaTime

                    ' Every pass restarts from the previous step's values, so a reversed pass does
                    ' not inherit the first pass's iterate.
                    With PipeObj(PipeNum1)
                        FUpOld = .FlowUpSecOld(NodeVal1)
                        FDownOld = .FlowDnSecOld(NodeVal1)
                        VVOld = .VVSecOld(NodeVal1, True)
                        PStagUp = .PStagSecOld(NodeVal1)
                    End With

                    With PipeObj(PipeNum2)
                        DValveOld = .FlowDnSecOld(NodeVal2)
                        VV2 = .VVSecOld(NodeVal2, True)
                        ' The starting drop is a magnitude because the direction is held
                        ' separately in n1.
                        DpValve = Abs(PStagUp - (.PStagSecOld(NodeVal2) + DpHydro))
                    End With

                    ' Substituting FlowUpNew = (CP1 − P)/BP1, UpVolumeConst + UpPressureCoef·P +
                    ' ValveVolumeCoef·SignedRootDp equals VVOld + Δt[(1−PSI)(FDownOld − FUpOld) +
                    ' PSI(mDotValve − FlowUpNew)]/rho; since sqrt(62.375/rho) =
                    ' sqrt(62.375·rho)/rho, the valve term is exactly PSI·Δt·mDotValve/rho for the
                    ' flow formula used at the end.
                    UpVolumeConst = (1.0F - PSI) * DeltaTime1 * (FDownOld - FUpOld) / rho + VVOld - PSI * DeltaTime1 * CP1 / (rho * BP1)
                    ValveVolumeCoef = PSI * DeltaTime1 * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                    UpPressureCoef = PSI * DeltaTime1 / (BP1 * rho)
                    ' Downstream the same substitution with FlowDnNew = (P − CM2)/BM2 gives VV2 +
                    ' Δt[(1−PSI)(DValveOld − FDownOld) + PSI(FlowDnNew − mDotValve)]/rho, with
                    ' pipe 1's old downstream flow standing for the old valve flow into pipe 2.
                    DnVolumeConst = (1.0F - PSI) * (DValveOld - FDownOld) * DeltaTime1 / rho + VV2 - DeltaTime1 * PSI * CM2 / (rho * BM2)
                    DnPressureCoef = DeltaTime1 * PSI / (rho * BM2)

                    ' Initalise iterations
                    FlowValveMin = 0.0#
                    ' The bracket is [0, max(10, 10*|FlowValveOld|)]. With FlowValveOld = 3 it is
                    ' [0, 30], and dividing by GoldenRatio = 1.62 puts the first guess at about 18.5 in
                    ' direction n1.
                    FlowValveMax = Abs(FlowValveOld * 10)
                    If FlowValveMax < 10 Then FlowValveMax = 10
                    BracketWidth = FlowValveMax - FlowValveMin
                    GoldenRatio = 1.62
                    FlowValveGuess = (FlowValveMin + (BracketWidth / GoldenRatio)) * n1
                    ' Each iteration takes one Newton step in PStagUp and DpValve, then uses the
                    ' flow implied by the new drop to narrow [FlowValveMin, FlowValveMax].
                    For Iteration = 1 To IterationLimit
                        ' The drop is kept non-negative, so both signed values take their sign
                        ' from n1 alone: DpValve = 9 with n1 = −1 gives −3 and −9.
                        SignedRootDp = CommonNumbers.Sqrt(Abs(DpValve)) * n1
                        SignedDp = DpValve * n1
                        AreaRatioFlag = False

                        With PipeObj(PipeNum1)
                            ' ResUp and ResDn are the upstream and downstream
                            ' residuals. The other terms are the coefficients of a 2x2 linear
                            ' system in the pressure and drop corrections.
                            ResUp = ValveVolumeCoef * SignedRootDp + UpPressureCoef * PStagUp + UpVolumeConst - .RTM(NodeVal1) / (PStagUp - .vp(1))
                            ' The .RTM term over the margin P − vp(1) grows without bound as the
                            ' pressure nears vp(1), and RTM/(P − vp(1))² is its derivative;
                            ' dResUp_dDp is the valve term's derivative, using n1² = 1.
                            dResUp_dP = UpPressureCoef + .RTM(NodeVal1) / (.vp(1) - PStagUp) ^ 2
                            ' A zero drop would divide by zero, so the derivative is set to 0,
                            ' which then suppresses the Newton step.
                            If SignedRootDp <> 0 Then
                                dResUp_dDp = ValveVolumeCoef / (2.0# * SignedRootDp)
                            Else
                                dResUp_dDp = 0.0#
                            End If
                        End With

                        With PipeObj(PipeNum2)
                            ' The downstream pressure is PStagUp − (SignedDp + DpHydro), so this
                            ' residual depends on both unknowns and couples them.
                            ResDn = DnPressureCoef * (PStagUp - (SignedDp + DpHydro)) - ValveVolumeCoef * SignedRootDp + DnVolumeConst - .RTM(NodeVal2) / (PStagUp - (SignedDp + DpHydro) - .vp(1))
                            dResDn_dP = DnPressureCoef + .RTM(NodeVal2) / (SignedDp + DpHydro - PStagUp + .vp(1)) ^ 2
                            If SignedRootDp <> 0 Then
                                dResDn_dDp = -DnPressureCoef - ValveVolumeCoef / (2.0# * SignedRootDp) - .RTM(NodeVal2) / (SignedDp + DpHydro - PStagUp + .vp(1)) ^ 2
                            Else
                                dResDn_dDp = 0.0#
                            End If
                        End With

                        ' When either drop derivative is zero the step is zero, and the zero-step
                        ' branch further down probes a small flow instead.
                        If dResUp_dDp <> 0 And dResDn_dDp <> 0 Then
                            ' This is Cramer's rule for dResUp_dP*x + dResUp_dDp*y =
                            ' -ResUp and dResDn_dP*x + dResDn_dDp*y = -ResDn.
                            PStagStep = (ResDn * dResUp_dDp - ResUp * dResDn_dDp) / (dResUp_dP * dResDn_dDp - dResUp_dDp * dResDn_dP)
                            DpValveStep = (ResDn * dResUp_dP - ResUp * dResDn_dP) / (dResUp_dDp * dResDn_dP - dResUp_dP * dResDn_dDp)
                        Else
                            PStagStep = 0.0#
                            DpValveStep = 0.0#
                        End If

                        ' Convergence needs both relative steps below EndCriteria1 (or an
                        ' essentially zero, non-growing drop), small residuals, and both side
                        ' pressures above their vp(1); a converged point below vp(1) instead
                        ' forces a known-pressure solve and a bracket step.
                        If Abs(PStagStep) / Abs(PStagUp) < EndCriteria1 And _
                            (Abs(DpValveStep) / Abs(DpValve) < EndCriteria1 Or (DpValve < 0.000000001 And DpValveStep < EndCriteria1)) Then

                            If Abs(ResUp) < EndCriteria1 And Abs(ResDn) < EndCriteria1 Then
                                If PStagUp > PipeObj(PipeNum1).vp(1) And PStagUp - DpValve * n1 - DpHydro > PipeObj(PipeNum2).vp(1) Then
                                    ValveQuit = True
                                    Exit For
                                ElseIf Iteration < IterationLimit Then
                                    PressureFlag = True
                                    AreaRatioFlag = True
                                End If
                            End If
                        End If

                        ' Iterate next variable estimates
                        PStagUp = PStagUp + PStagStep
                        DpValve = DpValve + DpValveStep
                        ' A negative drop is clamped to zero because reversal is handled only by
                        ' flipping n1 between passes.
                        If DpValve < 0.0# Then DpValve = 0.0#

                        ' PressureFlag marks an iterate below vapor pressure on either side and
                        ' triggers the known-pressure solve further down.
                        If PStagUp < PipeObj(PipeNum1).vp(1) Or (PStagUp - DpValve * n1 - DpHydro) < PipeObj(PipeNum2).vp(1) Then
                            PressureFlag = True
                        End If

                        ' A zero Newton step first probes the known-flow solve with a flow of
                        ' 0.001 in direction n1 and sets BreakFlag; if a later step is still zero,
                        ' a bracket step is forced instead.
                        If DpValveStep = 0.0# And PStagStep = 0.0# Then
                            If BreakFlag Then
                                AreaRatioFlag = True
                            Else
                                FlowValveEst = 0.001
                                MassFlowValveEst = FlowValveEst * n1
                                MassFlowValveMin = 0.0#
                                MassFlowValveMax = 0.0#
                                Call ValveCalcKnownFLowDGCM(jct, MassFlowValveEst, MassFlowValveMin, PStag1, MassFlowValveMax, PStagDn, TrialCv, PressureFlag, TrialCvTrue)
                                BreakFlag = True
                            End If
                        Else
                            ' Otherwise the drop just reached becomes a flow magnitude through the
                            ' valve formula and goes, signed, to the known-flow solve, whose
                            ' TrialCv decides below which bracket end moves.
                            FlowValveEst = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * CommonNumbers.Sqrt(Abs(DpValve))
                            MassFlowValveMax = FlowValveEst * n1
                            MassFlowValveMin = 0.0#
                            MassFlowValveEst = 0.0#
                            Call ValveCalcKnownFLowDGCM(jct, MassFlowValveMax, MassFlowValveMin, PStag1, MassFlowValveEst, PStagDn, TrialCv, PressureFlag, TrialCvTrue)

                            ' An estimate outside the bracket forces a bracket step; in the first
                            ' nine iterations a 1% margin is allowed, so with [0, 30] an estimate
                            ' up to 30.3 is still accepted.
                            If Iteration < 10 Then
                                If FlowValveEst < (FlowValveMin * 0.99) Or FlowValveEst > (FlowValveMax * 1.01) Then AreaRatioFlag = True
                            Else
                                If FlowValveEst < FlowValveMin Or FlowValveEst > FlowValveMax Then AreaRatioFlag = True
                            End If
                        End If

                        ' The next flow is placed BracketWidth/1.62 above the lower bound, so [0, 30] gives
                        ' 18.5. The drop is then recomputed by inverting the valve relation, so
                        ' the next Newton step starts from a drop consistent with that flow.
                        If AreaRatioFlag Then
                            BracketWidth = FlowValveMax - FlowValveMin
                            FlowValveEst = FlowValveMin + (BracketWidth / GoldenRatio)
                            MassFlowValveEst = FlowValveEst * n1
                            MassFlowValveMin = 0.0#
                            MassFlowValveMax = 0.0#
                            Call ValveCalcKnownFLowDGCM(jct, MassFlowValveEst, MassFlowValveMin, PStag1, MassFlowValveMax, PStagDn, TrialCv, PressureFlag, TrialCvTrue)
                            DpValve = (FlowValveEst / (0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375))) ^ 2
                            ' PStag1, which only the known-flow calls set in this routine, becomes
                            ' the new upstream pressure.
                            PStagUp = PStag1
                        End If

                        ' KnownPressureSolved limits the known-pressure solve to once per pass.
                        If PressureFlag Then
                            TrialCv = TrialCvTrue
                            If KnownPressureSolved = False Then
                                ' For n1 > 0 the vapor pressure of pipe 2 is passed and for n1 < 0
                                ' that of pipe 1, each in a different argument position; both
                                ' calls pass FlowValveGuess fifth, and the test after them reads
                                ' it.
                                If n1 > 0 Then
                                    PVapor = PipeObj(PipeNum2).vp(1)
                                    MassFlowValveMax = 0.0#
                                    MassFlowValveMin = 0.0#
                                    MassFlowValveEst = 0.0#
                                    PressureElev = 0.0#
                                    StagType = StagStaticTypeEnum.StagnationType
                                    Call ValveCalcKnownPressureDGCM(jct, MassFlowValveMax, PVapor, MassFlowValveMin, FlowValveGuess, MassFlowValveEst, PressureElev, StagType)
                                Else
                                    PVapor = PipeObj(PipeNum1).vp(1)
                                    PressureElev = 0.0#
                                    MassFlowValveEst = 0.0#
                                    MassFlowValveMin = 0.0#
                                    MassFlowValveMax = 0.0#
                                    StagType = StagStaticTypeEnum.StagnationType
                                    Call ValveCalcKnownPressureDGCM(jct, PVapor, PressureElev, MassFlowValveEst, FlowValveGuess, MassFlowValveMin, MassFlowValveMax, StagType)
                                End If

                                ' The known-pressure flow is used only if it lies strictly inside
                                ' the bracket and has direction n1. Zeroing TrialCv then makes
                                ' it raise the lower bound, since Cv is positive in this branch.
                                If (FlowValveMin < Abs(FlowValveGuess) And Abs(FlowValveGuess) < FlowValveMax) And CommonNumbers.Sign(FlowValveGuess, True) = n1 Then
                                    TrialCv = 0.0#
                                    FlowValveEst = Abs(FlowValveGuess)
                                End If

                                KnownPressureSolved = True
                            End If
                        End If

                        ' A TrialCv in [0, Cv) raises the lower bound. Otherwise the upper
                        ' bound drops, but only when the estimate is above the lower bound, so the
                        ' bracket never inverts.
                        If TrialCv < Cv And TrialCv >= 0.0# And FlowValveEst < FlowValveMax Then
                            FlowValveMin = FlowValveEst
                        ElseIf FlowValveEst > FlowValveMin Then
                            FlowValveMax = FlowValveEst
                        End If

                        BracketWidth = FlowValveMax - FlowValveMin

                        ' Check for convergence limit
                        If BracketWidth < 0.00000001 And AreaRatioFlag Then
                            ValveQuit = True
                            Exit For
                        End If

                        ' If we reached the max number of iterations, quit
                        If Iteration > IterationLimit Then
                            Debug.Assert(False)
                        End If
                    Next

                    ' If the last iteration took no bracket step, PStagDn follows from the Newton
                    ' values; otherwise PStagDn is whatever the last known-flow call left, and
                    ' small residuals end the loop.
                    If Not AreaRatioFlag Then
                        PStagDn = PStagUp - DpValve * n1 - DpHydro
                        Exit Do
                    ElseIf Not (Abs(ResUp) > EndCriteria1 Or Abs(ResDn) > EndCriteria1) Then
                        Exit Do
                    ElseIf EndLoop1 Then
                        ' On the reversed pass, the saved first-pass result is restored when the
                        ' new residual sum is larger or the pressure difference disagrees in sign
                        ' with n1; n1 then returns to the sign of FValve, the first pass's
                        ' direction.
                        If ResidualOld < Abs(ResUp) + Abs(ResDn) Or CommonNumbers.Sign(PStagUp - PStagDn, True) <> CommonNumbers.Sign(n1, True) Then
                            PStagUp = SavedPStagUp
                            PStagDn = SavedPStagDn
                            DpValve = SavedDpValve
                            n1 = CommonNumbers.Sign(FValve, True)
                        End If
                        Exit Do
                    ElseIf CommonNumbers.Sign(FValve, True) <> CommonNumbers.Sign(FlowValveOld, True) Or (Abs(ResUp) + Abs(ResDn)) > deviationFactor Then
                        n1 = -n1
                        ResidualOld = Abs(ResUp) + Abs(ResDn)
                        SavedPStagUp = PStagUp
                        SavedPStagDn = PStagDn
                        SavedDpValve = DpValve
                        EndLoop1 = True
                    Else
                        Exit Do
                    End If
                Loop

                ' Both final pressures pass through SubVpCheck with their pipe's old pressure and
                ' vapor pressure before any flow is derived from them.
                Call SubVpCheck(PStagUp, PipeObj(PipeNum1).PStagSecOld(NodeVal1), PipeObj(PipeNum1).vp(1), DeltaTime, jct, False)
                Call SubVpCheck(PStagDn, PipeObj(PipeNum2).PStagSecOld(NodeVal2), PipeObj(PipeNum2).vp(1), DeltaTime, jct, False)

                FlowUpNew = (CP1 - PStagUp) / BP1
                FlowDnNew = (PStagDn - CM2) / BM2

                SignedRootDp = CommonNumbers.Sqrt(Abs(DpValve)) * n1
                ' The flow grows with the square root of the drop: DpValve = 4 gives SignedRootDp =
                ' 2*n1, so four times the drop doubles the flow.
                mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * SignedRootDp

                ' The valve flow is stored as pipe 1's downstream flow and pipe 2's upstream flow,
                ' so both sides of the valve carry the same mDotValve.
                With PipeObj(PipeNum1)
                    .PStagSecNew(NodeVal1) = PStagUp
                    .FlowUpSecNew(NodeVal1) = FlowUpNew
                    .FlowDnSecNew(NodeVal1) = mDotValve
                End With

                With PipeObj(PipeNum2)
                    .PStagSecNew(NodeVal2) = PStagDn
                    .FlowUpSecNew(NodeVal2) = mDotValve
                    .FlowDnSecNew(NodeVal2) = FlowDnNew
                End With

                'set velocities
                Call UpdateVV_DGCM(jct)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same inputs and outputs as ValveCalcDGCM_Version2b, but the two-pipe case uses damped Newton
    ''' passes with no direction variable: the sign of DpValve sets the direction, and the result is
    ''' the best valid point found, not the last iterate.
    ''' </summary>
    Private Sub ValveCalcDGCM_Version3(jct As Integer, Cv As Single, ByRef mDotValve As Double, Optional BackPressure As Double = 0, Optional ByRef DpHydro As Double = 0, Optional isReliefValve As Boolean = False)

        Dim PipeNum1, PipeNum2 As Integer, NodeVal1, NodeVal2 As Long
        Dim UpVolumeConst, ValveVolumeCoef, UpPressureCoef, DnVolumeConst, DnPressureCoef, ResUp, dResUp_dDp As Double
        Dim ResDn, dResDn_dP, dResDn_dDp, dResUp_dP As Double
        Dim ValveQuit As Boolean
        Dim i, StallCount, MaxIterations, DampingFactor, EndCriteria1 As Double
        Dim Pass, LastPass As Integer
        Dim rho, VVOld, VV2 As Double
        Dim CP1, CM2, BP1, BM2 As Double
        Dim DeltaTime1 As Double
        Dim FUpOld, FDownOld, PStagUp, DValveOld, FlowValveOld, PStagDn As Double
        Dim BestPStagUp, BestDpValve As Double
        Dim PStagStep, DpValveStep As Double
        Dim DpValve, SignedRootDp, FlowUpNew, FlowDnNew As Double

        If Not ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If

        Call GetConnectingPipeSectionNums(jct, PipeNum1, NodeVal1, PipeNum2, NodeVal2)
        Call GetCharacteristicConstants(PipeNum1, NodeVal1, PipeNum2, NodeVal2, CP1, CM2, BP1, BM2)

        If Cv < 0.0F Then
            'this means its a check valve and at check valves we get false as argument if there is no reversed flow- so no check valve resistence is taken into account
            Call JctCalcLosslessDGCM(jct, False, mDotValve)
        ElseIf Cv < 0.000000001 Or Single.IsNaN(Cv) Then
            mDotValve = 0.0#
            If JctObj(jct).NumberOfPipes = 1 Then
                Call ClosedJctDGCMCalc(jct, PipeNum1)
            Else
                Call ClosedJctDGCMCalc(jct, PipeNum1)
                Call ClosedJctDGCMCalc(jct, PipeNum2)
            End If
        Else
            If JctObj(jct).NumberOfPipes = 1 Then
                Call ValveCalcDGCM_Exit(jct, Cv, mDotValve, BackPressure, 0)
            Else

                ' Pass 0 runs with these settings (full steps, 100 iterations, stall limit 500);
                ' the Select below changes them only for passes 1 to 5.
                ValveQuit = False
                MaxIterations = 100.0
                LastPass = 5
                DampingFactor = 1.0F

                rho = JctObj(jct).rho
                DeltaTime1 = DeltaTime

                ' StallLimit caps how many iterations may pass without a better point. BestResidualSum
                ' is the best residual sum so far, starting at 1000.
                Dim StallLimit As Double = 500
                Dim BestResidualSum As Double = 1000

                ' The first flow estimate only sets the interior pressures from the
                ' characteristics, P = CP1 − BP1·F upstream and P = CM2 + BM2·F downstream.
                Dim FValve2 As Double = ValveFlowCalc(CP1, CM2, BP1, BM2, Cv, rho, DpHydro)

                PipeObj(PipeNum1).PInteriorNew(NodeVal1) = CP1 - BP1 * FValve2
                PipeObj(PipeNum2).PInteriorNew(NodeVal2) = CM2 + BM2 * FValve2

                JctCalcLosslessDGCM(jct, True, FlowValveOld)

                ' A relief valve gets a looser tolerance and, if mDotValve arrives negative,
                ' returns −1 at once, before any section pressures or flows are written.
                If isReliefValve Then
                    EndCriteria1 = 0.0001
                    If mDotValve < 0 Then
                        mDotValve = -1.0
                        Exit Sub
                    End If
                ElseIf JctObj(jct).JctType = JctTypeEnum.JctTypeValve2 Then
                    EndCriteria1 = 0.000001
                Else
                    EndCriteria1 = 0.00000001
                End If

                ' Six passes with shrinking damping and growing iteration limits: a Newton step of
                ' 2000 moves PStagUp by 1000 in pass 1 but by 2 in pass 5.
                For Pass = 0 To LastPass

                    Select Case Pass
                        Case Is = 1
                            DampingFactor = 0.5
                            MaxIterations = 1000
                        Case Is = 2
                            DampingFactor = 0.1
                            MaxIterations = 1000
                        Case Is = 3
                            DampingFactor = 0.05
                            MaxIterations = 5000
                        Case Is = 4
                            DampingFactor = 0.01
                            MaxIterations = 20000
                        Case Is = 5
                            DampingFactor = 0.001
                            MaxIterations = 1000000
                            StallLimit = 200
                    End Select

                    StallCount = 0

                    With PipeObj(PipeNum1)
                        'Get boundary conditions for previous timestep
                        FUpOld = .FlowUpSecOld(NodeVal1)
                        FDownOld = .FlowDnSecOld(NodeVal1)
                        VVOld = .VVSecOld(NodeVal1, True)

                        ' BestPStagUp = 0, its default, means no valid point yet, so the old
                        ' step's values are the start; otherwise each pass restarts from the best
                        ' point, and the starting drop may be negative.
                        If BestPStagUp = 0 Then
                            PStagUp = .PStagSecOld(NodeVal1)
                        Else
                            PStagUp = BestPStagUp
                        End If
                    End With

                    With PipeObj(PipeNum2)
                        'Get boundary conditions for previous timestep
                        DValveOld = .FlowDnSecOld(NodeVal2)
                        VV2 = .VVSecOld(NodeVal2, True)

                        If BestDpValve = 0 Then
                            DpValve = PStagUp - .PStagSecOld(NodeVal2)
                        Else
                            DpValve = BestDpValve
                        End If
                    End With

                    ' These coefficients match ValveCalcDGCM_Version2b; they are rebuilt each
                    ' pass, although nothing they depend on changes between passes.
                    UpVolumeConst = (1.0F - PSI) * DeltaTime1 * (FDownOld - FUpOld) / rho + VVOld - PSI * DeltaTime1 * CP1 / (rho * BP1)
                    ValveVolumeCoef = PSI * DeltaTime1 * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                    UpPressureCoef = PSI * DeltaTime1 / (BP1 * rho)
                    DnVolumeConst = (1.0F - PSI) * (DValveOld - FDownOld) * DeltaTime1 / rho + VV2 - DeltaTime1 * PSI * CM2 / (rho * BM2)
                    DnPressureCoef = DeltaTime1 * PSI / (rho * BM2)

                    For i = 1 To MaxIterations

                        ValveQuit = False
                        StallCount += 1
                        ' DpValve = −9 gives SignedRootDp = −3, meaning reverse flow.
                        SignedRootDp = CommonNumbers.Sqrt(Abs(DpValve)) * Math.Sign(DpValve)

                        With PipeObj(PipeNum1)
                            ' Each residual is multiplied by its pressure margin above vp(1), so
                            ' ResUp = (balance)·(P − vp(1)) − RTM has no division that blows up
                            ' near vapor pressure.
                            ResUp = (ValveVolumeCoef * SignedRootDp + UpPressureCoef * PStagUp + UpVolumeConst) * (PStagUp - .vp(1)) - .RTM(NodeVal1)
                            dResUp_dP = UpVolumeConst + ValveVolumeCoef * SignedRootDp + UpPressureCoef * PStagUp - UpPressureCoef * (.vp(1) - PStagUp)
                            If SignedRootDp <> 0 Then
                                dResUp_dDp = -ValveVolumeCoef * (.vp(1) - PStagUp) / (2.0# * SignedRootDp)
                            Else
                                dResUp_dDp = 0.0#
                            End If
                        End With

                        With PipeObj(PipeNum2)
                            ' The downstream pressure here is PStagUp − DpValve; DpHydro enters
                            ' neither this routine's residuals nor its final pressures.
                            ResDn = (DnPressureCoef * (PStagUp - DpValve) - ValveVolumeCoef * SignedRootDp + DnVolumeConst) * (PStagUp - DpValve - .vp(1)) - .RTM(NodeVal2)
                            dResDn_dP = DnVolumeConst - ValveVolumeCoef * SignedRootDp - DnPressureCoef * (DpValve - PStagUp - .vp(1)) - DnPressureCoef * (DpValve - PStagUp)
                            If SignedRootDp <> 0 Then
                                dResDn_dDp = ValveVolumeCoef * SignedRootDp - DnVolumeConst + (DnPressureCoef + ValveVolumeCoef / (2.0# * SignedRootDp)) * (DpValve - PStagUp + .vp(1)) + DnPressureCoef * (DpValve - PStagUp)
                            Else
                                dResDn_dDp = 0.0#
                            End If
                        End With

                        ' A point becomes the best only if its residual sum beats the best so far
                        ' and both side pressures are above vp(1); a residual sum, PStagUp or
                        ' DpValve above 1e10 ends the pass as diverged.
                        If Abs(ResUp) + Abs(ResDn) < BestResidualSum And PStagUp > PipeObj(PipeNum1).vp(1) And PStagUp - DpValve > PipeObj(PipeNum2).vp(1) Then
                            BestPStagUp = PStagUp
                            BestDpValve = DpValve
                            BestResidualSum = Abs(ResUp) + Abs(ResDn)
                            StallCount = 0
                        ElseIf Abs(ResUp) + Abs(ResDn) > 10000000000.0 Or PStagUp > 10000000000.0 Or DpValve > 10000000000.0 Then
                            Exit For
                        End If

                        ' Setting i to MaxIterations ends the loop after this iteration's update, once StallLimit
                        ' iterations pass with no improvement.
                        If StallCount > StallLimit Then i = MaxIterations

                        If dResUp_dDp <> 0 And dResDn_dDp <> 0 Then
                            PStagStep = (ResDn * dResUp_dDp - ResUp * dResDn_dDp) / (dResUp_dP * dResDn_dDp - dResUp_dDp * dResDn_dP)
                            DpValveStep = (ResDn * dResUp_dP - ResUp * dResDn_dP) / (dResUp_dDp * dResDn_dP - dResUp_dP * dResDn_dDp)
                        Else
                            PStagStep = 0.0#
                            DpValveStep = 0.0#
                        End If

                        ' A drop of exactly zero makes the relative test infinite or NaN, so it
                        ' never passes; convergence also needs small residuals, both pressures
                        ' above vp(1), and positive VVSecNew on both sections.
                        If Abs(PStagStep) / Abs(PStagUp) < EndCriteria1 And Abs(DpValveStep) / Abs(DpValve) < EndCriteria1 Then
                            If Abs(ResUp) < EndCriteria1 And Abs(ResDn) < EndCriteria1 Then
                                If PStagUp > PipeObj(PipeNum1).vp(1) And PStagUp - DpValve > PipeObj(PipeNum2).vp(1) And (PipeObj(PipeNum1).VVSecNew(NodeVal1) > 0 And PipeObj(PipeNum2).VVSecNew(NodeVal2) > 0) Then
                                    ValveQuit = True
                                    Exit For
                                End If
                            End If
                        End If

                        PStagUp = PStagUp + PStagStep * DampingFactor
                        DpValve = DpValve + DpValveStep * DampingFactor

                    Next i

                    ' Convergence ends all passes; otherwise the next pass restarts from the best
                    ' point with smaller damping.
                    If ValveQuit Then Exit For
                Next

                ' If no pass found a valid point, the old step's pressures become the result.
                If BestPStagUp = 0 Then
                    BestPStagUp = PipeObj(PipeNum1).PStagSecOld(NodeVal1)
                    BestDpValve = BestPStagUp - PipeObj(PipeNum2).PStagSecOld(NodeVal2)
                End If
                ' Results come from the best recorded point, so a final pass that wandered or
                ' diverged does not spoil them.
                PStagDn = BestPStagUp - BestDpValve

                Call SubVpCheck(BestPStagUp, PipeObj(PipeNum1).PStagSecOld(NodeVal1), PipeObj(PipeNum1).vp(1), DeltaTime, jct, False)
                Call SubVpCheck(PStagDn, PipeObj(PipeNum2).PStagSecOld(NodeVal2), PipeObj(PipeNum2).vp(1), DeltaTime, jct, False)

                FlowUpNew = (CP1 - BestPStagUp) / BP1
                FlowDnNew = (PStagDn - CM2) / BM2

                SignedRootDp = CommonNumbers.Sqrt(Abs(BestDpValve)) * Math.Sign(BestDpValve)
                mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * SignedRootDp

                ' The same valve flow is stored on both sides, as in the routine above.
                With PipeObj(PipeNum1)
                    .PStagSecNew(NodeVal1) = BestPStagUp
                    .FlowUpSecNew(NodeVal1) = FlowUpNew
                    .FlowDnSecNew(NodeVal1) = mDotValve
                End With

                With PipeObj(PipeNum2)
                    .PStagSecNew(NodeVal2) = PStagDn
                    .FlowUpSecNew(NodeVal2) = mDotValve
                    .FlowDnSecNew(NodeVal2) = FlowDnNew
                End With

                'set velocities
                Call UpdateVV_DGCM(jct)
            End If
        End If

    End Sub

End Module
