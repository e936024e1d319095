Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Math

Partial Module SolverTransient_Mod

#Region " Local Variables "

#End Region

    Private Sub ValveCalcDGCM_Version2b(jct As Integer, Cv As Single, ByRef mDotValve As Double, Optional BackPressure As Double = 0, Optional ByRef DpHydro As Double = 0, Optional isReliefValve As Boolean = False)

        Dim PipeNum1, PipeNum2 As Integer, NodeVal1, NodeVal2 As Long
        Dim Denominator1, Denominator2, Denominator3, Denominator4, Denominator5, Denominator6, Denominator7 As Double
        Dim Denominator8, Denominator9, Denominator10, Denominator11 As Double
        Dim m As Double
        Dim EndLoop1, ValveQuit, PinExitClosed As Boolean
        Dim FlowValveGuess, i2, i2Inc, IterationLimit, IterationLimit1 As Double
        Dim n1 As Integer
        Dim rho, VVOld, VV2, PStag1 As Double
        Dim momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2 As Double
        Dim FluidSpeedOfSound, DeltaTime1 As Double
        Dim FUpOld, FDownOld, PStagOld, DValveOld, FlowValveOld, StagParamDns, AreaRatio, AreaRatio1 As Double
        Dim PStagOldRatio, Ds21, EndCriteria1 As Double
        Dim DpValve, DpValve1, FValve, PressureElev, ResidualOld As Double
        Dim deviationFactor As Object
        Dim PressureFlag, AreaRatioFlag, BreakFlag As Boolean
        Dim FlowValveMin, FlowValveMax, FlowValveEst, FlowValveEst1, FlowValveEst2, FlowValveEst3 As Double
        Dim MassFlowValveMin, MassFlowValveMax, MassFlowValveEst As Double
        Dim FlowUpNew, FlowDnNew As Double
        Dim StagType As StagStaticTypeEnum

        ' Only the DGCM cavitation model is handled here. Any other model asserts in debug builds
        ' and returns with no pipe state written and mDotValve unchanged.
        If Not ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If

        Call GetConnectingPipeSectionNums(jct, PipeNum1, NodeVal1, PipeNum2, NodeVal2)
        Call GetCharacteristicConstants(PipeNum1, NodeVal1, PipeNum2, NodeVal2, momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2)

        ' The Single.IsNaN test is needed because every comparison with NaN is false, so a NaN Cv
        ' would otherwise fall through to the open-valve branch.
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

                ' FlowValveOld is the lossless junction flow. It sizes the flow bracket below and
                ' is compared in sign with FValve to decide whether to retry in the other
                ' direction.
                Call JctCalcLosslessDGCM(jct, True, FlowValveOld)

                FValve = ValveFlowCalc(momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2, Cv, JctObj(jct).rho, DpHydro)
                PipeObj(PipeNum1).PInteriorNew(NodeVal1) = PP(FValve, PipeNum1, NodeVal1)
                PipeObj(PipeNum2).PInteriorNew(NodeVal2) = PM(FValve, PipeNum2, NodeVal2)

                EndCriteria1 = 0.00000001
                deviationFactor = 0.00001
                ' n1 carries the flow direction taken from FValve. DpValve is kept non-negative,
                ' and n1 supplies its sign wherever a signed drop or flow is needed.
                n1 = CommonNumbers.Sign(FValve, True)
                EndLoop1 = False

                ' This loop runs at most twice. A pass with a large residual flips n1, saves its
                ' result and sets EndLoop1, and the next pass always exits through the EndLoop1
                ' branch.
                Do
                    ValveQuit = False
                    PinExitClosed = False
                    BreakFlag = False

                    ' All state is reloaded from the old time step on each pass, so the second
                    ' pass starts fresh with the flipped direction and not from the first pass's
                    ' iterates.
                    IterationLimit = 1000
                    rho = JctObj(jct).rho
                    DeltaTime1 = DeltaTime

                    With PipeObj(PipeNum1)
                        FUpOld = .FlowUpSecOld(NodeVal1)
                        FDownOld = .FlowDnSecOld(NodeVal1)
                        VVOld = .VVSecOld(NodeVal1, True)
                        PStagOld = .PStagSecOld(NodeVal1)
                    End With

                    With PipeObj(PipeNum2)
                        DValveOld = .FlowDnSecOld(NodeVal2)
                        VV2 = .VVSecOld(NodeVal2, True)
                        DpValve = Abs(PStagOld - (.PStagSecOld(NodeVal2) + DpHydro))
                    End With

                    ' These coefficients depend only on old-step values, PSI, Cv and rho, so they
                    ' are constant over the inner iterations. PSI weights the new step and 1 - PSI
                    ' weights the old flows.
                    Denominator1 = (1.0F - PSI) * DeltaTime1 * (FDownOld - FUpOld) / rho + VVOld - PSI * DeltaTime1 * momentumConstant1 / (rho * velocityConstant1)
                    Denominator2 = PSI * DeltaTime1 * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                    Denominator3 = PSI * DeltaTime1 / (velocityConstant1 * rho)
                    Denominator4 = (1.0F - PSI) * (DValveOld - FDownOld) * DeltaTime1 / rho + VV2 - DeltaTime1 * PSI * momentumConstant2 / (rho * velocityConstant2)
                    Denominator5 = DeltaTime1 * PSI / (rho * velocityConstant2)

                    ' Initalise iterations
                    FlowValveMin = 0.0#
                    ' The bracket is [0, max(10, 10*|FlowValveOld|)]. With FlowValveOld = 3 it is
                    ' [0, 30], and dividing by i2Inc = 1.62 puts the first guess at about 18.5 in
                    ' direction n1.
                    FlowValveMax = Abs(FlowValveOld * 10)
                    If FlowValveMax < 10 Then FlowValveMax = 10
                    i2 = FlowValveMax - FlowValveMin
                    i2Inc = 1.62
                    FlowValveGuess = (FlowValveMin + (i2 / i2Inc)) * n1
                    For IterationLimit1 = 1 To IterationLimit
                        DpValve1 = CommonNumbers.Sqrt(Abs(DpValve)) * n1
                        m = DpValve * n1
                        AreaRatioFlag = False

                        With PipeObj(PipeNum1)
                            ' Denominator6 and Denominator8 are the upstream and downstream
                            ' residuals. The other terms are the coefficients of a 2x2 linear
                            ' system in the pressure and drop corrections.
                            Denominator6 = Denominator2 * DpValve1 + Denominator3 * PStagOld + Denominator1 - .RTM(NodeVal1) / (PStagOld - .vp(1))
                            Denominator11 = Denominator3 + .RTM(NodeVal1) / (.vp(1) - PStagOld) ^ 2
                            ' A zero drop would divide by zero. The coefficient is set to 0
                            ' instead, which makes both corrections zero and sends control to the
                            ' small-flow probe at the zero-step branch.
                            If DpValve1 <> 0 Then
                                Denominator7 = Denominator2 / (2.0# * DpValve1)
                            Else
                                Denominator7 = 0.0#
                            End If
                        End With

                        With PipeObj(PipeNum2)
                            Denominator8 = Denominator5 * (PStagOld - (m + DpHydro)) - Denominator2 * DpValve1 + Denominator4 - .RTM(NodeVal2) / (PStagOld - (m + DpHydro) - .vp(1))
                            Denominator9 = Denominator5 + .RTM(NodeVal2) / (m + DpHydro - PStagOld + .vp(1)) ^ 2
                            If DpValve1 <> 0 Then
                                Denominator10 = -Denominator5 - Denominator2 / (2.0# * DpValve1) - .RTM(NodeVal2) / (m + DpHydro - PStagOld + .vp(1)) ^ 2
                            Else
                                Denominator10 = 0.0#
                            End If
                        End With

                        If Denominator7 <> 0 And Denominator10 <> 0 Then
                            ' This is Cramer's rule for Denominator11*x + Denominator7*y =
                            ' -Denominator6 and Denominator9*x + Denominator10*y = -Denominator8.
                            PStagOldRatio = (Denominator8 * Denominator7 - Denominator6 * Denominator10) / (Denominator11 * Denominator10 - Denominator7 * Denominator9)
                            Ds21 = (Denominator8 * Denominator11 - Denominator6 * Denominator9) / (Denominator7 * Denominator9 - Denominator11 * Denominator10)
                        Else
                            PStagOldRatio = 0.0#
                            Ds21 = 0.0#
                        End If

                        ' The relative change in both unknowns must fall below 1e-8. The second
                        ' clause lets a drop at or near zero pass, where the division by |DpValve|
                        ' is not usable.
                        If Abs(PStagOldRatio) / Abs(PStagOld) < EndCriteria1 And _
                            (Abs(Ds21) / Abs(DpValve) < EndCriteria1 Or (DpValve < 0.000000001 And Ds21 < EndCriteria1)) Then

                            If Abs(Denominator6) < EndCriteria1 And Abs(Denominator8) < EndCriteria1 Then
                                ' A converged point is accepted only if the pressures on both
                                ' sides stay above vp(1). Otherwise, except on the last iteration,
                                ' it is sent to the bracketing path.
                                If PStagOld > PipeObj(PipeNum1).vp(1) And PStagOld - DpValve * n1 - DpHydro > PipeObj(PipeNum2).vp(1) Then
                                    ValveQuit = True
                                    Exit For
                                ElseIf IterationLimit1 < IterationLimit Then
                                    PressureFlag = True
                                    AreaRatioFlag = True
                                End If
                            End If
                        End If

                        ' Iterate next variable estimates
                        PStagOld = PStagOld + PStagOldRatio
                        DpValve = DpValve + Ds21
                        ' The drop is clamped at zero because its direction lives in n1, not in
                        ' its sign.
                        If DpValve < 0.0# Then DpValve = 0.0#

                        If PStagOld < PipeObj(PipeNum1).vp(1) Or (PStagOld - DpValve * n1 - DpHydro) < PipeObj(PipeNum2).vp(1) Then
                            PressureFlag = True
                        End If

                        ' On the first zero step, a small trial flow of 0.001 is probed. A second
                        ' zero step in the same pass switches to the bracketing path through
                        ' BreakFlag.
                        If Ds21 = 0.0# And PStagOldRatio = 0.0# Then
                            If BreakFlag Then
                                AreaRatioFlag = True
                            Else
                                FlowValveEst = 0.001
                                MassFlowValveEst = FlowValveEst * n1
                                MassFlowValveMin = 0.0#
                                MassFlowValveMax = 0.0#
                                Call ValveCalcKnownFLowDGCM(jct, MassFlowValveEst, MassFlowValveMin, PStag1, MassFlowValveMax, StagParamDns, AreaRatio, PressureFlag, AreaRatio1)
                                BreakFlag = True
                            End If
                        Else
                            ' This turns the current drop into a flow with the same valve relation
                            ' used for mDotValve. That flow is then checked against the bracket.
                            FlowValveEst = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * CommonNumbers.Sqrt(Abs(DpValve))
                            MassFlowValveMax = FlowValveEst * n1
                            MassFlowValveMin = 0.0#
                            MassFlowValveEst = 0.0#
                            Call ValveCalcKnownFLowDGCM(jct, MassFlowValveMax, MassFlowValveMin, PStag1, MassFlowValveEst, StagParamDns, AreaRatio, PressureFlag, AreaRatio1)

                            ' During the first 9 iterations the estimate may fall 1% outside the
                            ' bracket before bracketing is forced. After that, any excursion
                            ' forces it.
                            If IterationLimit1 < 10 Then
                                If FlowValveEst < (FlowValveMin * 0.99) Or FlowValveEst > (FlowValveMax * 1.01) Then AreaRatioFlag = True
                            Else
                                If FlowValveEst < FlowValveMin Or FlowValveEst > FlowValveMax Then AreaRatioFlag = True
                            End If
                        End If

                        ' The next flow is placed i2/1.62 above the lower bound, so [0, 30] gives
                        ' 18.5. The drop is then recomputed by inverting the valve relation, so
                        ' the next Newton step starts from a drop consistent with that flow.
                        If AreaRatioFlag Then
                            i2 = FlowValveMax - FlowValveMin
                            FlowValveEst = FlowValveMin + (i2 / i2Inc)
                            MassFlowValveEst = FlowValveEst * n1
                            MassFlowValveMin = 0.0#
                            MassFlowValveMax = 0.0#
                            Call ValveCalcKnownFLowDGCM(jct, MassFlowValveEst, MassFlowValveMin, PStag1, MassFlowValveMax, StagParamDns, AreaRatio, PressureFlag, AreaRatio1)
                            DpValve = (FlowValveEst / (0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375))) ^ 2
                            PStagOld = PStag1
                        End If

                        ' PinExitClosed limits the known-pressure solve to once per pass.
                        If PressureFlag Then
                            AreaRatio = AreaRatio1
                            If PinExitClosed = False Then
                                If n1 > 0 Then
                                    FluidSpeedOfSound = PipeObj(PipeNum2).vp(1)
                                    MassFlowValveMax = 0.0#
                                    MassFlowValveMin = 0.0#
                                    MassFlowValveEst = 0.0#
                                    PressureElev = 0.0#
                                    StagType = StagStaticTypeEnum.StagnationType
                                    Call ValveCalcKnownPressureDGCM(jct, MassFlowValveMax, FluidSpeedOfSound, MassFlowValveMin, FlowValveGuess, MassFlowValveEst, PressureElev, StagType)
                                Else
                                    FluidSpeedOfSound = PipeObj(PipeNum1).vp(1)
                                    PressureElev = 0.0#
                                    MassFlowValveEst = 0.0#
                                    MassFlowValveMin = 0.0#
                                    MassFlowValveMax = 0.0#
                                    StagType = StagStaticTypeEnum.StagnationType
                                    Call ValveCalcKnownPressureDGCM(jct, FluidSpeedOfSound, PressureElev, MassFlowValveEst, FlowValveGuess, MassFlowValveMin, MassFlowValveMax, StagType)
                                End If

                                ' The known-pressure flow is used only if it lies strictly inside
                                ' the bracket and has direction n1. Zeroing AreaRatio then makes
                                ' it raise the lower bound, since Cv is positive in this branch.
                                If (FlowValveMin < Abs(FlowValveGuess) And Abs(FlowValveGuess) < FlowValveMax) And CommonNumbers.Sign(FlowValveGuess, True) = n1 Then
                                    AreaRatio = 0.0#
                                    FlowValveEst = Abs(FlowValveGuess)
                                End If

                                PinExitClosed = True
                            End If
                        End If

                        ' An AreaRatio in [0, Cv) raises the lower bound. Otherwise the upper
                        ' bound drops, but only when the estimate is above the lower bound, so the
                        ' bracket never inverts.
                        If AreaRatio < Cv And AreaRatio >= 0.0# And FlowValveEst < FlowValveMax Then
                            FlowValveMin = FlowValveEst
                        ElseIf FlowValveEst > FlowValveMin Then
                            FlowValveMax = FlowValveEst
                        End If

                        i2 = FlowValveMax - FlowValveMin

                        ' Check for convergence limit
                        If i2 < 0.00000001 And AreaRatioFlag Then
                            ValveQuit = True
                            Exit For
                        End If

                        ' If we reached the max number of iterations, quit
                        If IterationLimit1 > IterationLimit Then
                            Debug.Assert(False)
                        End If
                    Next

                    If Not AreaRatioFlag Then
                        ' The downstream pressure follows from the upstream pressure, the signed
                        ' drop and DpHydro.
                        StagParamDns = PStagOld - DpValve * n1 - DpHydro
                        Exit Do
                    ElseIf Not (Abs(Denominator6) > EndCriteria1 Or Abs(Denominator8) > EndCriteria1) Then
                        Exit Do
                    ElseIf EndLoop1 Then
                        ' The second pass is kept only if its residual is no worse and the
                        ' pressure order agrees with n1. Otherwise the first pass's saved values
                        ' and its direction are restored.
                        If ResidualOld < Abs(Denominator6) + Abs(Denominator8) Or CommonNumbers.Sign(PStagOld - StagParamDns, True) <> CommonNumbers.Sign(n1, True) Then
                            PStagOld = FlowValveEst1
                            StagParamDns = FlowValveEst2
                            DpValve = FlowValveEst3
                            n1 = CommonNumbers.Sign(FValve, True)
                        End If
                        Exit Do
                    ElseIf CommonNumbers.Sign(FValve, True) <> CommonNumbers.Sign(FlowValveOld, True) Or (Abs(Denominator6) + Abs(Denominator8)) > deviationFactor Then
                        n1 = -n1
                        ResidualOld = Abs(Denominator6) + Abs(Denominator8)
                        FlowValveEst1 = PStagOld
                        FlowValveEst2 = StagParamDns
                        FlowValveEst3 = DpValve
                        EndLoop1 = True
                    Else
                        Exit Do
                    End If
                Loop

                Call SubVpCheck(PStagOld, PipeObj(PipeNum1).PStagSecOld(NodeVal1), PipeObj(PipeNum1).vp(1), DeltaTime, jct, False)
                Call SubVpCheck(StagParamDns, PipeObj(PipeNum2).PStagSecOld(NodeVal2), PipeObj(PipeNum2).vp(1), DeltaTime, jct, False)

                ' These lines invert the characteristic lines to get flow from pressure. Upstream
                ' uses (C - P)/B and downstream uses (P - C)/B.
                FlowUpNew = (momentumConstant1 - PStagOld) / velocityConstant1
                FlowDnNew = (StagParamDns - momentumConstant2) / velocityConstant2

                DpValve1 = CommonNumbers.Sqrt(Abs(DpValve)) * n1
                ' The flow grows with the square root of the drop: DpValve = 4 gives DpValve1 =
                ' 2*n1, so four times the drop doubles the flow.
                mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * DpValve1

                ' The same mDotValve is written as pipe 1's downstream flow and pipe 2's upstream
                ' flow, so mass balances across the valve. These are set before UpdateVV_DGCM is
                ' called.
                With PipeObj(PipeNum1)
                    .PStagSecNew(NodeVal1) = PStagOld
                    .FlowUpSecNew(NodeVal1) = FlowUpNew
                    .FlowDnSecNew(NodeVal1) = mDotValve
                End With

                With PipeObj(PipeNum2)
                    .PStagSecNew(NodeVal2) = StagParamDns
                    .FlowUpSecNew(NodeVal2) = mDotValve
                    .FlowDnSecNew(NodeVal2) = FlowDnNew
                End With

                'set velocities
                Call UpdateVV_DGCM(jct)
            End If
        End If

    End Sub

    Private Sub ValveCalcDGCM_Version3(jct As Integer, Cv As Single, ByRef mDotValve As Double, Optional BackPressure As Double = 0, Optional ByRef DpHydro As Double = 0, Optional isReliefValve As Boolean = False)

        Dim PipeNum1, PipeNum2 As Integer, NodeVal1, NodeVal2 As Long
        Dim Denominator1, Denominator2, Denominator3, Denominator4, Denominator5, Denominator6, Denominator7 As Double
        Dim Denominator8, Denominator9, Denominator10, Denominator11 As Double
        Dim ValveQuit As Boolean
        Dim i, iq7, tol, deviationFactor, EndCriteria1 As Double
        Dim IterationLimit, IterationLimit1 As Integer
        Dim rho, VVOld, VV2 As Double
        Dim momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2 As Double
        Dim DeltaTime1 As Double
        Dim FUpOld, FDownOld, PStagOld, DValveOld, FlowValveOld, StagParamDns As Double
        Dim ValvePressureIn, ValvePressureOut As Double
        Dim PStagOldRatio, Ds21 As Double
        Dim DpValve, DisAreaRatioSqrd, FlowUpNew, FlowDnNew As Double

        If Not ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            Debug.Assert(False)
            Exit Sub
        End If

        Call GetConnectingPipeSectionNums(jct, PipeNum1, NodeVal1, PipeNum2, NodeVal2)
        Call GetCharacteristicConstants(PipeNum1, NodeVal1, PipeNum2, NodeVal2, momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2)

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

                ValveQuit = False
                tol = 100.0
                IterationLimit1 = 5
                deviationFactor = 1.0F

                rho = JctObj(jct).rho
                DeltaTime1 = DeltaTime

                ' i1 caps how many iterations may pass without a better point. ValvePressureOutMax
                ' is the best residual sum so far, starting at 1000.
                Dim i1 As Double = 500
                Dim ValvePressureOutMax As Double = 1000

                Dim FValve2 As Double = ValveFlowCalc(momentumConstant1, momentumConstant2, velocityConstant1, velocityConstant2, Cv, rho, DpHydro)

                PipeObj(PipeNum1).PInteriorNew(NodeVal1) = momentumConstant1 - velocityConstant1 * FValve2
                PipeObj(PipeNum2).PInteriorNew(NodeVal2) = momentumConstant2 + velocityConstant2 * FValve2

                JctCalcLosslessDGCM(jct, True, FlowValveOld)

                ' A relief valve whose incoming mDotValve is negative returns -1 without writing
                ' pipe state. Relief valves use the loosest tolerance, 1e-4.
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

                ' There are six passes, from 0 to 5, each with stronger damping and a higher
                ' iteration cap. Pass 0 uses factor 1 for 100 iterations, and pass 5 uses 0.001
                ' for up to 1e6 iterations with a stall limit of 200.
                For IterationLimit = 0 To IterationLimit1

                    Select Case IterationLimit
                        Case Is = 1
                            deviationFactor = 0.5
                            tol = 1000
                        Case Is = 2
                            deviationFactor = 0.1
                            tol = 1000
                        Case Is = 3
                            deviationFactor = 0.05
                            tol = 5000
                        Case Is = 4
                            deviationFactor = 0.01
                            tol = 20000
                        Case Is = 5
                            deviationFactor = 0.001
                            tol = 1000000
                            i1 = 200
                    End Select

                    iq7 = 0

                    With PipeObj(PipeNum1)
                        'Get boundary conditions for previous timestep
                        FUpOld = .FlowUpSecOld(NodeVal1)
                        FDownOld = .FlowDnSecOld(NodeVal1)
                        VVOld = .VVSecOld(NodeVal1, True)

                        ' Each pass restarts from the best point found so far. Zero means no point
                        ' has been accepted yet, so the old-step value is used.
                        If ValvePressureIn = 0 Then
                            PStagOld = .PStagSecOld(NodeVal1)
                        Else
                            PStagOld = ValvePressureIn
                        End If
                    End With

                    With PipeObj(PipeNum2)
                        'Get boundary conditions for previous timestep
                        DValveOld = .FlowDnSecOld(NodeVal2)
                        VV2 = .VVSecOld(NodeVal2, True)

                        If ValvePressureOut = 0 Then
                            DpValve = PStagOld - .PStagSecOld(NodeVal2)
                        Else
                            DpValve = ValvePressureOut
                        End If
                    End With

                    Denominator1 = (1.0F - PSI) * DeltaTime1 * (FDownOld - FUpOld) / rho + VVOld - PSI * DeltaTime1 * momentumConstant1 / (rho * velocityConstant1)
                    Denominator2 = PSI * DeltaTime1 * 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(62.375 / rho)
                    Denominator3 = PSI * DeltaTime1 / (velocityConstant1 * rho)
                    Denominator4 = (1.0F - PSI) * (DValveOld - FDownOld) * DeltaTime1 / rho + VV2 - DeltaTime1 * PSI * momentumConstant2 / (rho * velocityConstant2)
                    Denominator5 = DeltaTime1 * PSI / (rho * velocityConstant2)

                    For i = 1 To tol

                        ValveQuit = False
                        iq7 += 1
                        ' This is the signed square root of the drop, so DpValve = -9 gives -3.
                        DisAreaRatioSqrd = CommonNumbers.Sqrt(Abs(DpValve)) * Math.Sign(DpValve)

                        With PipeObj(PipeNum1)
                            ' The residuals are multiplied through by the distance to vp(1), so no
                            ' division by that distance occurs.
                            Denominator6 = (Denominator2 * DisAreaRatioSqrd + Denominator3 * PStagOld + Denominator1) * (PStagOld - .vp(1)) - .RTM(NodeVal1)
                            Denominator11 = Denominator1 + Denominator2 * DisAreaRatioSqrd + Denominator3 * PStagOld - Denominator3 * (.vp(1) - PStagOld)
                            If DisAreaRatioSqrd <> 0 Then
                                Denominator7 = -Denominator2 * (.vp(1) - PStagOld) / (2.0# * DisAreaRatioSqrd)
                            Else
                                Denominator7 = 0.0#
                            End If
                        End With

                        With PipeObj(PipeNum2)
                            Denominator8 = (Denominator5 * (PStagOld - DpValve) - Denominator2 * DisAreaRatioSqrd + Denominator4) * (PStagOld - DpValve - .vp(1)) - .RTM(NodeVal2)
                            Denominator9 = Denominator4 - Denominator2 * DisAreaRatioSqrd - Denominator5 * (DpValve - PStagOld - .vp(1)) - Denominator5 * (DpValve - PStagOld)
                            If DisAreaRatioSqrd <> 0 Then
                                Denominator10 = Denominator2 * DisAreaRatioSqrd - Denominator4 + (Denominator5 + Denominator2 / (2.0# * DisAreaRatioSqrd)) * (DpValve - PStagOld + .vp(1)) + Denominator5 * (DpValve - PStagOld)
                            Else
                                Denominator10 = 0.0#
                            End If
                        End With

                        ' A point is stored only if it lowers the best residual sum and keeps both
                        ' sides above vp(1). Storing one resets the stall counter.
                        If Abs(Denominator6) + Abs(Denominator8) < ValvePressureOutMax And PStagOld > PipeObj(PipeNum1).vp(1) And PStagOld - DpValve > PipeObj(PipeNum2).vp(1) Then
                            ValvePressureIn = PStagOld
                            ValvePressureOut = DpValve
                            ValvePressureOutMax = Abs(Denominator6) + Abs(Denominator8)
                            iq7 = 0
                        ElseIf Abs(Denominator6) + Abs(Denominator8) > 10000000000.0 Or PStagOld > 10000000000.0 Or DpValve > 10000000000.0 Then
                            Exit For
                        End If

                        ' Setting i to tol ends the loop after this iteration's update, once i1
                        ' iterations pass with no improvement.
                        If iq7 > i1 Then i = tol

                        If Denominator7 <> 0 And Denominator10 <> 0 Then
                            PStagOldRatio = (Denominator8 * Denominator7 - Denominator6 * Denominator10) / (Denominator11 * Denominator10 - Denominator7 * Denominator9)
                            Ds21 = (Denominator8 * Denominator11 - Denominator6 * Denominator9) / (Denominator7 * Denominator9 - Denominator11 * Denominator10)
                        Else
                            PStagOldRatio = 0.0#
                            Ds21 = 0.0#
                        End If

                        If Abs(PStagOldRatio) / Abs(PStagOld) < EndCriteria1 And Abs(Ds21) / Abs(DpValve) < EndCriteria1 Then
                            If Abs(Denominator6) < EndCriteria1 And Abs(Denominator8) < EndCriteria1 Then
                                ' Full convergence also needs positive new velocities on both
                                ' sides. Only this exit stops the outer passes.
                                If PStagOld > PipeObj(PipeNum1).vp(1) And PStagOld - DpValve > PipeObj(PipeNum2).vp(1) And (PipeObj(PipeNum1).VVSecNew(NodeVal1) > 0 And PipeObj(PipeNum2).VVSecNew(NodeVal2) > 0) Then
                                    ValveQuit = True
                                    Exit For
                                End If
                            End If
                        End If

                        ' This is a damped Newton step, using the factor of the current pass.
                        PStagOld = PStagOld + PStagOldRatio * deviationFactor
                        DpValve = DpValve + Ds21 * deviationFactor

                    Next i

                    If ValveQuit Then Exit For
                Next

                ' The outputs use the best stored point, not the last iterate. Unlike the routine
                ' above, DpHydro is not applied here.
                If ValvePressureIn = 0 Then
                    ValvePressureIn = PipeObj(PipeNum1).PStagSecOld(NodeVal1)
                    ValvePressureOut = ValvePressureIn - PipeObj(PipeNum2).PStagSecOld(NodeVal2)
                End If
                StagParamDns = ValvePressureIn - ValvePressureOut

                Call SubVpCheck(ValvePressureIn, PipeObj(PipeNum1).PStagSecOld(NodeVal1), PipeObj(PipeNum1).vp(1), DeltaTime, jct, False)
                Call SubVpCheck(StagParamDns, PipeObj(PipeNum2).PStagSecOld(NodeVal2), PipeObj(PipeNum2).vp(1), DeltaTime, jct, False)

                FlowUpNew = (momentumConstant1 - ValvePressureIn) / velocityConstant1
                FlowDnNew = (StagParamDns - momentumConstant2) / velocityConstant2

                DisAreaRatioSqrd = CommonNumbers.Sqrt(Abs(ValvePressureOut)) * Math.Sign(ValvePressureOut)
                mDotValve = 0.0022280100000000003 * Cv * CommonNumbers.Sqrt(JctObj(jct).rho * 62.375) * DisAreaRatioSqrd

                With PipeObj(PipeNum1)
                    .PStagSecNew(NodeVal1) = ValvePressureIn
                    .FlowUpSecNew(NodeVal1) = FlowUpNew
                    .FlowDnSecNew(NodeVal1) = mDotValve
                End With

                With PipeObj(PipeNum2)
                    .PStagSecNew(NodeVal2) = StagParamDns
                    .FlowUpSecNew(NodeVal2) = mDotValve
                    .FlowDnSecNew(NodeVal2) = FlowDnNew
                End With

                'set velocities
                Call UpdateVV_DGCM(jct)
            End If
        End If

    End Sub

End Module
