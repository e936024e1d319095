' Advances junction boundary conditions by one transient time step for several junction kinds: a
' translating check valve whose disk position and flow are solved together, a known-flow boundary,
' a closed dead end and a flow branch. It also holds the helpers that write a solved flow or
' pressure into the end sections of the connected pipes. The check valve routine runs Newton
' iteration on a disk force balance and a characteristic flow balance, falls back to bisection on
' position, and stores its position history and Cv on the junction for the next step. The boundary
' routines pick their path from the active cavitation model and hand vapor cavities to the
' vapor-volume and known-pressure updates. A pipe connected with a positive signed index meets the
' junction at its last section, and one with a negative index meets it at section 0.
#Region "Imports"

Imports System.Math
#End Region
Partial Module SolverTransient_Mod


#Region "Check Valve Functions"

    ''' <summary>
    ''' Solves the disk position and junction flow together for the new time step, then converts the
    ''' position to a Cv through the junction's Cv–length line and returns it in ValveCv. Junctions
    ''' of any other type return at once with ValveCv untouched. If iteration fails away from the
    ''' upper stop, it sets TransientSolverError and returns without updating the stored position
    ''' history.
    ''' </summary>
    Private Sub CalcTranslatingCheckValveCv(ByRef JctIndex As Integer, ByRef ValveCv As Double)
        If JctObj(JctIndex).JctType <> JctTypeEnum.CheckValveJct Then Return
        Dim PipeIndexUp, PipeIndexDn As Integer
        Dim SectionNumUp, SectionNumDn As Long
        GetConnectingPipeSectionNums(JctIndex, PipeIndexUp, SectionNumUp, PipeIndexDn, SectionNumDn)
        Dim AUp, ADn, CUp, CDn As Double
        GetCharacteristicConstants(PipeIndexUp, SectionNumUp, PipeIndexDn, SectionNumDn, AUp, ADn, CUp, CDn)
        Dim VolRatio As Double
        Dim loopCtr, LoopEnd As Integer
        Dim ValveCvWhenClosed As Double
        ' Degrees-to-radians factor for the orientation angle used in the weight term.
        Dim RadiansPerDegree As Double = 0.01745329277777778   'Pi / 180
        Dim OlderXPos As Double
        Dim PrevXPos, OldXPos As Double
        Dim WeightLbf, Mass, Area, StopPrescribedMTFL, SpringConstant, ZeroForceLengthFt, LowerMTFL As Double
        Dim KOrificeLoss As Double
        Dim LPipeUp, LPipeDn As Double
        Dim InertiaLenDn, InertiaLenUp, InertiaLenTotal As Double
        Dim SlugVelChange, SlugVelChangeL, KstoreUp, KstoreDn As Double
        Dim ValveAngle As Double
        Dim B, CC As Double
        Dim FlowNew, FlowOld As Double
        Dim DenomValve As Double
        Dim ConvergedFlowBalance As Boolean
        Dim ConvergedXposition As Boolean
        Dim R As Double
        Dim TimeStep As Double
        Dim Ftot, dFtot_dXp, F1, CVAr As Double
        Dim dFtot_dQ, dF1_dQ, dF1_dXp As Double
        Dim Verbose As Boolean
        Dim Tolerance1, Tolerance2, Tolerance3 As Double
        Dim FSolverMass As Double
        Dim FluidMass As Double
        Dim XPosStep As Double
        Dim currentPosition As Double
        Dim resultCvLenghtLine As Double
        Dim Density As Double = GetRhoAtJct(JctIndex, PipeIndexUp)
        With JctObj(JctIndex).JCheckValve
            'Establish variables at start of time
            OldXPos = .PrevXPos
            ' OlderXPos is the position one step before OldXPos; together they form the second
            ' difference used as the disk acceleration.
            OlderXPos = .OldXPos
            WeightLbf = .DiskWeightLbf
            Mass = .DiskMass
            Area = .DiskAreaFt2
            StopPrescribedMTFL = .FullCloseLengthFt
            SpringConstant = .SpringConstant
            ZeroForceLengthFt = .ZeroForceLengthFt
            LowerMTFL = 0.0
            ' StopPrescribedMTFL ends up holding MaxTravelLengthFt, which is the upper travel
            ' limit in every clamp and stop test below.
            StopPrescribedMTFL = .MaxTravelLengthFt
            ValveAngle = .ValveOrientationAngle
            FluidMass = .FluidMass

            FSolverMass = .CalcFluidMass
            ' Cv reported when the disk sits at the lower limit. DesignFactor enters through its
            ' square root, e.g. SteadyCV 100 with DesignFactor 4 gives 50.
            ValveCvWhenClosed = .SteadyCV / (JctObj(JctIndex).DesignFactor ^ 0.5)
            TimeStep = SectioningData.TimeStep
        End With
        ' With no displacement at the last step, the history is zeroed so the acceleration second
        ' difference starts from rest instead of using an older position.
        If OldXPos = 0 Then OlderXPos = 0
        ' KOrificeLoss equals 144·Area·R, so the pressure drop R·Q|Q|/Cv² in psi becomes a force
        ' on the disk in lbf; the 144 converts psi to lbf/ft².
        KOrificeLoss = 144 * Area / ((0.0022280100000000003 ^ 2) * Density * 62.375)   'water (62.375 lbm/ft3)
        R = 1 / (0.0022280100000000003 ^ 2 * Density * 62.375)
        ' With these, the flow balance reads F1 = R·Q|Q|/Cv² + B·Q + CC = 0, which links the
        ' upstream and downstream characteristics through the valve loss.
        B = CDn + CUp
        CC = ADn - AUp
        PrevXPos = JctObj(JctIndex).JCheckValve.PrevXPos
        ' Starting Newton exactly at the upper stop would let the clamp below pin it there, so the
        ' initial guess is pulled 0.1 ft below the stop.
        If NearRealNumbers(PrevXPos, StopPrescribedMTFL, 0.99999) Then
            PrevXPos = StopPrescribedMTFL - 0.1
        End If

        ' A zero seed would make dFtot_dQ and dF1_dXp zero, since both are proportional to Q, and
        ' the Jacobian would lose its flow coupling; a small nonzero seed avoids that.
        If PipeObj(PipeIndexUp).FlowDnSecOld(SectionNumUp) <> 0 Then
            FlowOld = PipeObj(PipeIndexUp).FlowDnSecOld(SectionNumUp)
        Else
            FlowOld = 0.00001
        End If


        Tolerance1 = 0.00001 : Tolerance2 = .000001 : Tolerance3 = .000001
        loopCtr = 0
        LoopEnd = 1000
        ' Newton iteration on two residuals: Ftot, the net disk force, and F1, the flow balance,
        ' with Cv = CVAr + currentPosition·X.
        Do
            loopCtr = loopCtr + 1

            With JctObj(JctIndex).JCheckValve
                ' The line constants are looked up at the current position, so they are refreshed
                ' on every pass.
                .GetCvLengthLineConstants(JctIndex, PrevXPos, CVAr, currentPosition)
            End With

            ' Force terms are the weight component along the orientation angle, the spring force
            ' about ZeroForceLengthFt, the orifice pressure force, and inertia. The effective mass
            ' grows with |ΔX| through FSolverMass, and the acceleration is the second difference
            ' over TimeStep², divided by 32.17404 to turn lbm·ft/s² into lbf.
            Ftot = WeightLbf * Sin(ValveAngle * RadiansPerDegree) + SpringConstant * (ZeroForceLengthFt - PrevXPos) - KOrificeLoss * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 2 - (Mass + FluidMass + FSolverMass * Density * Area * Abs(PrevXPos - OldXPos)) * (PrevXPos - 2 * OldXPos + OlderXPos) / (32.17404 * TimeStep ^ 2)
            dFtot_dQ = -1 * (2 * KOrificeLoss * FlowOld / (CVAr + currentPosition * PrevXPos) ^ 2)
            ' When the disk has not moved, the derivative of |X − OldXPos| is undefined, so the
            ' sign term of the other branch, which divides by that absolute value, is dropped.
            If NearRealNumbers(PrevXPos, OldXPos, 0.99999) Then
                dFtot_dXp = 2 * KOrificeLoss * currentPosition * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 3 - (Mass + FluidMass + FSolverMass * Area * Density * Abs(PrevXPos - OldXPos)) / (32.17404 * TimeStep ^ 2) - SpringConstant
            Else
                dFtot_dXp = 2 * KOrificeLoss * currentPosition * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 3 - (Mass + FluidMass + FSolverMass * Area * Density * Abs(PrevXPos - OldXPos)) / (32.17404 * TimeStep ^ 2) - FSolverMass * Area * Density * (PrevXPos - 2 * OldXPos + OlderXPos) * ((PrevXPos - OldXPos) / Abs(PrevXPos - OldXPos)) / (32.17404 * TimeStep ^ 2) - SpringConstant
            End If
            F1 = R * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 2 + B * FlowOld + CC
            dF1_dQ = B + 2 * R * FlowOld / (CVAr + currentPosition * PrevXPos) ^ 2
            dF1_dXp = -1 * (2 * R * currentPosition * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 3)

            ' Cramer's rule on the 2×2 Jacobian [dFtot/dX, dFtot/dQ; dF1/dX, dF1/dQ] gives the
            ' position correction; a singular Jacobian leaves the position unchanged for this
            ' pass.
            If dFtot_dXp * dF1_dQ - dF1_dXp * dFtot_dQ <> 0 Then
                XPosStep = (F1 * dFtot_dQ - Ftot * dF1_dQ) / (dFtot_dXp * dF1_dQ - dF1_dXp * dFtot_dQ)
            Else
                XPosStep = 0
            End If
            PrevXPos += XPosStep

            ' Keeps the iterate just inside the upper stop, e.g. a 0.5 ft limit caps X at 0.49995;
            ' the lower limit is 0.
            If PrevXPos > StopPrescribedMTFL * 0.9999 Then
                PrevXPos = StopPrescribedMTFL * 0.9999

            End If

            If PrevXPos < LowerMTFL Then
                PrevXPos = LowerMTFL
            End If

            ' Flow correction from the force row of the Newton system: dQ = (−Ftot −
            ' dFtot/dX·dX)/(dFtot/dQ).
            If (dFtot_dQ <> 0) Then
                FlowNew = -Ftot / dFtot_dQ - XPosStep * dFtot_dXp / dFtot_dQ
            Else
                FlowNew = 0.0
            End If
            ' Flow is kept in the direction set by the characteristic head difference: with AUp >
            ' ADn it must stay positive, otherwise negative. An update that would cross zero
            ' halves the magnitude instead, e.g. Q = 2 with correction −3 becomes 1 rather than
            ' −1.
            If (AUp - ADn > 0.0) Then

                If FlowOld + FlowNew > 0.0 Then
                    FlowOld = FlowOld + FlowNew
                Else
                    FlowOld = Abs(FlowOld) / 2.0
                End If
            ElseIf (FlowOld + FlowNew < 0.0) Then
                FlowOld = FlowOld + FlowNew
            Else
                FlowOld = -Abs(FlowOld) / 2.0
            End If


            ConvergedXposition = False

            ConvergedFlowBalance = False
            ' A normal exit needs both residuals within 1e-6; on the last allowed pass, a looser
            ' 1e-5 on their sum is accepted.
            If ((Abs(Ftot) <= Tolerance2) And (Abs(F1) <= Tolerance3)) Then
                ConvergedXposition = True
                ConvergedFlowBalance = True
            Else
                If loopCtr >= LoopEnd Then
                    If (Abs(Ftot) + Abs(F1)) <= Tolerance1 Then
                        ConvergedXposition = True
                        ConvergedFlowBalance = True
                    End If
                End If
            End If

            ' After 100 Newton passes, each further pass runs a bisection on position alone, with
            ' the flow taken from ValveFlowCalc at each trial Cv rather than from the Newton
            ' update.
            If loopCtr > 100 Then
                Dim XMax, XMin, XMid As Double
                Dim BisectionCtr As Integer

                ' Picks the bracket [X, upper stop] when X lies nearer the upper stop than XMin,
                ' otherwise [lower limit, X].
                If (Abs(PrevXPos - StopPrescribedMTFL) < Abs(PrevXPos - XMin)) Then
                    XMax = StopPrescribedMTFL
                    XMin = PrevXPos
                Else
                    XMax = PrevXPos
                    XMin = LowerMTFL

                End If
                For BisectionCtr = 0 To 1000
                    PrevXPos = XMin + (XMax - XMin) / 2.0


                    FlowNew = ValveFlowCalc(AUp, ADn, CUp, CDn, (CVAr + currentPosition * PrevXPos), Density, 0)

                    FlowOld = FlowNew
                    Ftot = WeightLbf * Sin(ValveAngle * RadiansPerDegree) + SpringConstant * (ZeroForceLengthFt - PrevXPos) - KOrificeLoss * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 2 - (Mass + FluidMass + FSolverMass * Density * Area * Abs(PrevXPos - OldXPos)) * (PrevXPos - 2 * OldXPos + OlderXPos) / (32.17404 * TimeStep ^ 2)
                    ' Stiff penalty forces push the trial position away from each limit. The first
                    ' matters only within about 1e-6 ft of the lower limit (a gap of 1e-6 gives
                    ' (1/1.01)^10 ≈ 0.905 lbf), and the second only within about 1e-4 ft of the
                    ' upper stop.
                    Ftot += (10.0 ^ -6.0 / (Math.Pow(10, -8) + PrevXPos - LowerMTFL)) ^ 10
                    Ftot -= (10.0 ^ -4.0 / (Math.Pow(10, -6) + StopPrescribedMTFL - PrevXPos)) ^ 10

                    F1 = R * (FlowOld * Abs(FlowOld)) / (CVAr + currentPosition * PrevXPos) ^ 2 + B * FlowOld + CC

                    ' Stops when the force balance is met or the bracket half-width drops below
                    ' 1e-14 ft; only Ftot is tested, and success here also ends the outer loop.
                    ' Results within 1e-5 ft of the lower limit, or near the stop, are snapped
                    ' onto it.
                    If Math.Abs(Ftot) < Tolerance2 Or (XMax - XMin) / 2.0 < 0.00000000000001 Then
                        ConvergedXposition = True
                        ConvergedFlowBalance = True
                        If PrevXPos - LowerMTFL < 0.00001 Then
                            PrevXPos = LowerMTFL
                        End If

                        If (NearRealNumbers(PrevXPos, StopPrescribedMTFL, 0.99999)) Then PrevXPos = StopPrescribedMTFL

                        Exit For
                    Else
                        ' The bisection takes Ftot to fall as X rises, so a positive net force
                        ' moves the lower bound up to the midpoint.
                        If Ftot > 0.0 Then
                            XMin = PrevXPos
                        Else
                            XMax = PrevXPos
                        End If
                    End If
                Next

            End If


        Loop While Not (ConvergedFlowBalance And ConvergedXposition) And (loopCtr <= LoopEnd)


        With JctObj(JctIndex).JCheckValve
            ' The loop ended by count rather than by convergence. A position above 99% of the stop
            ' is accepted as fully at the stop; anything else is reported as an iteration error,
            ' leaving the stored position and Cv from the previous step.
            If loopCtr > LoopEnd Then
                If PrevXPos > StopPrescribedMTFL * 0.99 Then
                    PrevXPos = StopPrescribedMTFL
                Else
                    TransientSolverError = SolverErrorEnum.CHKVLV_SWINGCHK_ITERATION_ERROR
                    Return
                End If
            End If
        End With

        ' Maps position to Cv: at the upper stop Cv is 0, at the lower limit it is
        ' ValveCvWhenClosed, and between them it comes from the Cv line at the final position.
        If PrevXPos >= StopPrescribedMTFL Then
            PrevXPos = StopPrescribedMTFL
            ValveCv = 0.0
        ElseIf PrevXPos <= LowerMTFL Then
            PrevXPos = LowerMTFL
            ValveCv = ValveCvWhenClosed
        Else
            With JctObj(JctIndex).JCheckValve
                .GetCvLengthLineConstants(JctIndex, PrevXPos, CVAr, currentPosition)
            End With
            ValveCv = currentPosition * PrevXPos + CVAr
        End If
        ' Shifts the position history: the start-of-step position becomes OldXPos and the solved
        ' one becomes PrevXPos, which the next call reads back as its OldXPos and OlderXPos.
        With JctObj(JctIndex).JCheckValve
            .LastCv = ValveCv
            .LastKv = Cv_To_Kv(ValveCv)
            .OldXPos = OldXPos
            .PrevXPos = PrevXPos
        End With
    End Sub
#End Region

#Region "Known Flow"
    ''' <summary>
    ''' Imposes a prescribed flow at a known-flow junction. The control value times
    ''' SlurryFlowMultiplier, plus an optional sine term, is applied through the path of the active
    ''' cavitation model. The result is saved in FlowSolver, which the next call reads as
    ''' ControlFlow.
    ''' </summary>
    Private Sub FlowKnownCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        Dim SectionNum As Long
        Dim flowchange As Double
        Dim StaticPressure As Double
        Dim PrevSolvedStaticPressure As Double
        Dim PrevSolvedFlow As Double
        Dim ResistanceBMod As Double
        Dim PressureQuadB As Double
        Dim PressureQuadC As Double
        Dim FlowValue As Double
        Dim ControlFlow As Double
        Dim PeriodicFlow As Double
        With JctObj(jct).JFlowKnown
            FlowValue = GetControlParameterValue(jct, CurrentTime, .SteadyFlow, .FlowType, -1, False, False, False, 1, 0) * .SlurryFlowMultiplier
            If .Periodic <> 0 Then
                ' Sine with Frequency·CurrentTime counting cycles. ChoppedSine rectifies it, so a
                ' value of −5 becomes +5 before scaling.
                PeriodicFlow = .AmplitudeSolver * Sin(6.2831854 * .Frequency * CurrentTime)
                If .ChoppedSine Then PeriodicFlow = Abs(PeriodicFlow)
                FlowValue += PeriodicFlow * .SlurryFlowMultiplier
            End If
            ControlFlow = .FlowSolver
        End With

        Dim PipeIndex As Integer
        ' With an empty pipe on the junction, the empty-pipe routine takes the flow and no
        ' cavitation model is applied.
        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, True, FlowValue)
        Else

            Select Case ActiveCavitationModel
                Case cavitationModelEnum.cavitationModelNone
                    UpdateData_KnownFlow(jct, FlowValue, False, 0, JctObj(jct).JFlowKnown.Resistance, False, False)
                ' In the DGCM path, the junction pressure is the root of a quadratic built from
                ' the single connected pipe's end-section characteristics, old flows and vapor
                ' volume terms, weighted by PSI and DeltaTime. ResistanceBMod =
                ' Resistance·FlowValue enters the characteristic for the opposite face.
                Case cavitationModelEnum.cavitationModelDGCM

                    PipeIndex = JctObj(jct).PipeIndex(1)
                    SectionNum = GetPipeSectionAtEnd(jct, PipeIndex, -1)
                    ResistanceBMod = JctObj(jct).JFlowKnown.Resistance * FlowValue
                    With PipeObj(PipeIndex)
                        Dim CP As Double
                        Dim BP, BM, CM As Double
                        GetCharacteristicConstants(PipeIndex, SectionNum, PipeIndex, SectionNum, CP, CM, BP, BM)
                        'Calc Left/- or Right/+ Requirement is set by At knownflow variable
                        If JctObj(jct).JFlowKnown.Position = 0 Then
                            ' Position 0 places the known flow on the upstream face and solves the
                            ' downstream face from MM; otherwise the roles swap and MP gives the
                            ' upstream face.
                            PressureQuadB = (-BM * DeltaTime * (-.FlowDnSecOld(SectionNum) + .FlowUpSecOld(SectionNum) + (.FlowDnSecOld(SectionNum) + FlowValue - .FlowUpSecOld(SectionNum)) * PSI) + BM * .rho * .VVSecNew(SectionNum) - DeltaTime * PSI * (CM + .vp(1))) / (DeltaTime * PSI)
                            PressureQuadC = (-BM * .rho * .RTM(SectionNum) + CM * DeltaTime * PSI * .vp(1) + BM * (DeltaTime * (-.FlowDnSecOld(SectionNum) + .FlowUpSecOld(SectionNum) + (.FlowDnSecOld(SectionNum) + FlowValue - .FlowUpSecOld(SectionNum)) * PSI) - .rho * .VVSecNew(SectionNum)) * .vp(1)) / (DeltaTime * PSI)
                            PrevSolvedStaticPressure = .PStagSecOld(SectionNum)
                            StaticPressure = PressureCalcDGCM(PressureQuadB, PressureQuadC, .vp(1))

                            SubVpCheck(StaticPressure, PrevSolvedStaticPressure, .vp(1), DeltaTime, jct, False)

                            .PStagSecNew(SectionNum) = StaticPressure
                            .FlowUpSecNew(SectionNum) = FlowValue
                            .FlowDnSecNew(SectionNum) = MM(.PStagSecNew(SectionNum), PipeIndex, SectionNum, False, ResistanceBMod)
                        Else
                            PressureQuadB = (BP * (.FlowDnSecOld(SectionNum) - .FlowUpSecOld(SectionNum) - CP * PSI / BP - .FlowDnSecOld(SectionNum) * PSI + .rho * .VVSecOld(SectionNum, True) / DeltaTime + PSI * (.FlowUpSecOld(SectionNum) + FlowValue - .vp(1) / BP))) / PSI
                            PressureQuadC = BP * (-(.rho * .RTM(SectionNum) / DeltaTime) + (.FlowUpSecOld(SectionNum) + .FlowDnSecOld(SectionNum) * (-1 + PSI) + CP * PSI / BP - (.FlowUpSecOld(SectionNum) + FlowValue) * PSI - .rho * .VVSecOld(SectionNum, True) / DeltaTime) * .vp(1)) / PSI
                            PrevSolvedStaticPressure = .PStagSecOld(SectionNum)
                            StaticPressure = PressureCalcDGCM(PressureQuadB, PressureQuadC, .vp(1))

                            SubVpCheck(StaticPressure, PrevSolvedStaticPressure, .vp(1), DeltaTime, jct, False)

                            .PStagSecNew(SectionNum) = StaticPressure
                            .FlowDnSecNew(SectionNum) = FlowValue
                            .FlowUpSecNew(SectionNum) = MP(.PStagSecNew(SectionNum), PipeIndex, SectionNum, False, ResistanceBMod)
                        End If
                    End With
                    ' The known-flow update is then applied on top of the section values written
                    ' above.
                    UpdateData_KnownFlow(jct, FlowValue, False, 0, JctObj(jct).JFlowKnown.Resistance, False, False)
                Case cavitationModelEnum.cavitationModelDVCM
                    ' In the DVCM path without a cavity, the known flow is applied first. A cavity
                    ' is opened only if that drives the junction pressure below vapor pressure;
                    ' the pressure is then held at vapor pressure and the cavity volume is fed by
                    ' the flow.
                    Dim vaporExistAtJct As Boolean = VaporExistsAtJct(jct, 0, False)
                    If (Not vaporExistAtJct) Then
                        UpdateData_KnownFlow(jct, FlowValue, True, 0, JctObj(jct).JFlowKnown.Resistance, False, False)
                        If JctObj(jct).TransientJctPressure < JctObj(jct).VaporPressure Then
                            StaticPressure = JctObj(jct).VaporPressure
                            UpdateData_KnownPressure(jct, StaticPressure, True, 0, True, False, False, 0, 0, 0, 0, Nothing)
                            UpdateFlowsAtKnownFlowJct(jct, FlowValue, 0)
                            ' Flows passed to the vapor-volume update are negated when Position is
                            ' not 0.
                            If JctObj(jct).JFlowKnown.Position = 0 Then
                                UpdateData_JctVaporVolumes(jct, ControlFlow, FlowValue, 0)
                            Else
                                UpdateData_JctVaporVolumes(jct, -ControlFlow, -FlowValue, 0)
                            End If
                        End If
                    Else
                        ' With a cavity already present, the pressure stays at vapor pressure and
                        ' the known flow goes straight onto the pipe ends.
                        StaticPressure = JctObj(jct).VaporPressure
                        UpdateData_KnownPressure(jct, StaticPressure, False, 0, True, False, False, 0, 0, 0, 0, Nothing)
                        UpdateFlowsAtKnownFlowJct(jct, FlowValue, 0)
                        If JctObj(jct).JFlowKnown.Position = 0 Then
                            UpdateData_JctVaporVolumes(jct, ControlFlow, FlowValue, 0)
                        Else
                            UpdateData_JctVaporVolumes(jct, -ControlFlow, -FlowValue, 0)
                        End If

                        ' After collapse, the known flow is reapplied with zero resistance. Any
                        ' pressure that still falls below vapor pressure is overwritten with vapor
                        ' pressure at every connected pipe end.
                        If Not VaporExistsAtJct(jct, 0, True) Then 'Vapor cavity has collapsed at this jct
                            UpdateData_KnownFlow(jct, FlowValue, True, 0, 0, False, False)
                            If JctObj(jct).TransientJctPressure < JctObj(jct).VaporPressure Then SetJctPressure(jct, StaticPressure)
                        End If
                    End If
            End Select
        End If

        ' Saved after every path, including the empty-pipe one, so the next step's ControlFlow is
        ' this step's flow.
        JctObj(jct).JFlowKnown.FlowSolver = FlowValue
    End Sub
#End Region

#Region "Closed End Calculations"
    ''' <summary>
    ''' Treats the junction as a closed end with zero flow into the connected pipe, choosing the
    ''' handling from the active cavitation model.
    ''' </summary>
    Private Sub DeadEndCalc(ByRef jct As Integer)
        Dim SectionNum As Long
        Dim PipeIndex As Integer
        Dim JctFlow As Double = 0.0
        Dim StaticPressure As Double
        ' PipeIndex and SectionNum locate the connected pipe end for the static pressure checks in
        ' the DVCM path; the DGCM path takes PipeIndex(1) instead.
        GetConnectingPipeSectionNums(jct, PipeIndex, SectionNum, 0, -1)
        Select Case ActiveCavitationModel
            Case cavitationModelEnum.cavitationModelNone
                UpdateData_KnownFlow(jct, JctFlow, False, 0, 0, False, False)
            Case cavitationModelEnum.cavitationModelDGCM
                PipeIndex = JctObj(jct).PipeIndex(1)
                ClosedJctDGCMCalc(jct, PipeIndex)
            Case cavitationModelEnum.cavitationModelDVCM
                ' A cavity forms only if the static pressure at the end section, after the
                ' zero-flow update, falls below vapor pressure. The pressure is then pinned there
                ' and the cavity volume is updated with zero flows.
                If (Not VaporExistsAtJct(jct, 0, False)) Then 'Check if there is an existing vapor cavity at this boundary at this time
                    UpdateData_KnownFlow(jct, JctFlow, False, 0, 0, False, False)
                    If GetStaticPressure(PipeIndex, SectionNum, JctObj(jct).VaporPressure, False) < JctObj(jct).VaporPressure Then
                        StaticPressure = JctObj(jct).VaporPressure
                        UpdateData_KnownPressure(jct, StaticPressure, True, 0, True, False, False, 0, 0, 0, 0, Nothing)
                        UpdateFlowsAtKnownFlowJct(jct, JctFlow, 0)
                        UpdateData_JctVaporVolumes(jct, 0, 0, 0)
                    End If
                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    StaticPressure = JctObj(jct).VaporPressure
                    UpdateData_KnownPressure(jct, StaticPressure, False, 0, True, False, False, 0, 0, 0, 0, Nothing)
                    UpdateFlowsAtKnownFlowJct(jct, JctFlow, 0)
                    UpdateData_JctVaporVolumes(jct, 0, 0, 0)


                    ' On collapse, the zero-flow condition is reapplied. If the static pressure is
                    ' still below vapor pressure, the stagnation pressure that corresponds to
                    ' vapor static pressure is written to every pipe end.
                    If Not VaporExistsAtJct(jct, 0, True) Then
                        UpdateData_KnownFlow(jct, JctFlow, False, 0, 0, False, False)
                        If GetStaticPressure(PipeIndex, SectionNum, JctObj(jct).VaporPressure, False) < JctObj(jct).VaporPressure Then
                            StaticPressure = GetStagnationPressure(JctObj(jct).VaporPressure, PipeIndex, SectionNum)
                            SetJctPressure(jct, StaticPressure)
                        End If
                    End If

                End If

        End Select
    End Sub

#End Region

#Region "JIT functions"

    ''' <summary>
    ''' Writes a junction flow into the end face of each connected pipe, or only of the given pipe
    ''' when Pipe is nonzero. A positive signed index gets the downstream face of the last section,
    ''' and a negative one the upstream face of section 0. Without cavitation, the other face of
    ''' that section gets the same flow.
    ''' </summary>
    Private Sub UpdateFlowsAtKnownFlowJct(ByRef jct As Integer, ByRef JctFlow As Double, Optional ByRef Pipe As Integer = 0)
        Dim pipeConnectionNum As Integer
        Dim Index As Integer
        Dim sectionNumEnd As Long
        Dim pipeIndex As Integer
        If Pipe = 0 Then
            Index = 1
            pipeConnectionNum = JctObj(jct).NumberOfPipes
        Else
            pipeIndex = Pipe
            ' A single pipe is handled by making the loop run from its connection index to itself.
            Index = JctObj(jct).GetPipeConnectIndexFromPipeIndex(pipeIndex)
            pipeConnectionNum = Index
        End If
        With JctObj(jct)
            For connectionNum As Integer = Index To pipeConnectionNum
                pipeIndex = .PipeIndexSigned(connectionNum)
                If pipeIndex > 0 Then
                    sectionNumEnd = PipeObj(pipeIndex).NSections
                    PipeObj(pipeIndex).FlowDnSecNew(sectionNumEnd) = JctFlow
                    If ModelCavitation = False Then
                        PipeObj(pipeIndex).FlowUpSecNew(sectionNumEnd) = JctFlow ' This is not an optional step but setting things up for the NEXT time step
                    End If
                Else
                    pipeIndex = Abs(pipeIndex)
                    sectionNumEnd = 0
                    PipeObj(pipeIndex).FlowUpSecNew(sectionNumEnd) = JctFlow
                    If ModelCavitation = False Then
                        PipeObj(pipeIndex).FlowDnSecNew(sectionNumEnd) = JctFlow ' This is not an optional step but setting things up for the NEXT time step
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' Writes one pressure to the junction-end section of every connected pipe, using the same
    ''' signed-index rule as UpdateFlowsAtKnownFlowJct.
    ''' </summary>
    Private Sub SetJctPressure(ByRef jct As Integer, ByRef JctPressure As Double)
        Dim sectionNumEnd As Long
        Dim pipeIndex As Integer

        For connectionNum As Integer = 1 To JctObj(jct).NumberOfPipes
            pipeIndex = JctObj(jct).PipeIndexSigned(connectionNum)
            If pipeIndex > 0 Then
                sectionNumEnd = PipeObj(pipeIndex).NSections
            Else
                pipeIndex = Abs(pipeIndex)
                sectionNumEnd = 0
            End If
            PipeObj(pipeIndex).PStagSecNew(sectionNumEnd) = JctPressure
        Next
    End Sub
    ''' <summary>
    ''' Solves a branch junction. The external flow comes from the control parameter for branch
    ''' junctions and is 0 for any other type, and the pressure comes from the summed pipe
    ''' characteristics. For branch junctions, the external flow is stored in BoundaryFlowSolver for
    ''' the next call.
    ''' </summary>
    Private Sub BranchCalc(ByRef jct As Integer, ByRef CurrentTime As Single)
        Dim BoundaryFlow, SteadyFlow, OldFlow As Double
        Dim A As Double
        Dim B As Double
        SteadyFlow = 0.0
        OldFlow = 0.0

        Select Case JctObj(jct).JctType
            Case JctTypeEnum.BranchJct
                With JctObj(jct).JBranch
                    SteadyFlow = GetControlParameterValue(jct, CurrentTime, .SteadyFlow, .BoundaryFlowType, -1, False, False, False, 1, 0)
                    ' At time 0 under DGCM there is no earlier solved flow, so the previous flow
                    ' is taken equal to the current one.
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM And CurrentTime = 0 Then
                        OldFlow = SteadyFlow
                    Else
                        OldFlow = .BoundaryFlowSolver
                    End If
                End With
        End Select

        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0)
        Else
            ' SumJct returns B and A, in that order, as sums over the connected pipes.
            SumJct(jct, B, A)

            Select Case ActiveCavitationModel
                Case cavitationModelEnum.cavitationModelNone, cavitationModelEnum.cavitationModelFillingDraining
                    ' The junction pressure is (A + SteadyFlow)/B, e.g. A = 10, SteadyFlow = 2 and
                    ' B = 0.5 give 24.
                    Dim StaticPressure As Double = (A + SteadyFlow) / B
                    UpdateData_KnownPressure(jct, StaticPressure, True, 0, False, False, False, 0, 0, 0, 0, Nothing)
                Case cavitationModelEnum.cavitationModelDGCM
                    ' Both cavitation models share one routine, which receives the current and
                    ' previous external flows.
                    BranchVaporCalculations(jct, SteadyFlow, OldFlow, A, B, 0)
                Case cavitationModelEnum.cavitationModelDVCM
                    BranchVaporCalculations(jct, SteadyFlow, OldFlow, A, B, 0)
            End Select
        End If

        Select Case JctObj(jct).JctType
            Case JctTypeEnum.BranchJct
                JctObj(jct).JBranch.BoundaryFlowSolver = SteadyFlow
        End Select

    End Sub


    ''' <summary>
    ''' Returns the loss coefficient for one pipe connection. Branch junctions give K_Out or K_In by
    ''' the sign of the old flow at the junction end, tee junctions give the tee loss routine's
    ''' value, and any other junction type gives 0.
    ''' </summary>
    Private Function GetKFromBranchOrTee(BranchPipeIndex As Integer, jct As Integer) As Single

        If JctObj(jct).JctType = JctTypeEnum.BranchJct Then
            With JctObj(jct)
                Dim JctEndSecNum As Long = GetPipeSectionAtEnd(jct, .PipeIndex(BranchPipeIndex), -1)
                ' For a pipe ending at the junction, positive downstream-face flow selects K_Out;
                ' for a pipe starting there, positive upstream-face flow selects K_In. Zero flow
                ' gives K_In in the first case and K_Out in the second.
                If .PipeIndexSigned(BranchPipeIndex) > 0 Then
                    If PipeObj(.PipeIndex(BranchPipeIndex)).FlowDnSecOld(JctEndSecNum) > 0 Then
                        Return .JBranch.K_Out(BranchPipeIndex)
                    Else
                        Return .JBranch.K_In(BranchPipeIndex)
                    End If
                Else
                    If PipeObj(.PipeIndex(BranchPipeIndex)).FlowUpSecOld(JctEndSecNum) > 0 Then
                        Return .JBranch.K_In(BranchPipeIndex)
                    Else
                        Return .JBranch.K_Out(BranchPipeIndex)
                    End If
                End If
            End With
        ElseIf JctObj(jct).JctType = JctTypeEnum.TeeJct Then
            With JctObj(jct)
                Return SolveMod.FindTeeLoss(jct, .PipeIndex(BranchPipeIndex), -1, False)
            End With
        Else
            Return 0.0
        End If

    End Function



#End Region

End Module
