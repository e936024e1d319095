Option Strict Off
Option Explicit On
Imports System.Math

Partial Module SolverTransient_Mod


    ''' <summary>
    ''' Solves for the pressure drop f across the valve in a branch leg, using Newton steps with a
    ''' bracketed fallback. The flow direction is held in sgn and may flip once per call. Results go
    ''' into the connecting section's new pressure and flows, and into mDotLeg.
    ''' </summary>
    Private Sub BranchLegFlowWithLoss(ByVal PipeIndex As Integer, ByVal Cv As Single, ByRef mDotLeg As Double, ByVal BranchPressure As Double, ByVal jct As Single)
        ''5/23/2018: fixed when this subroutine is used when flow is in the negative direction (flow is away from the junction) and when PStatic < Vp in the line.
        'This appears to work in most cases with the REALLY big exception being when Branch Pressure < pressure (or PStatic) of the area the branch is venting to.


        'Purpose:
        'To determine branch line flows when valve is in an upstream leg. 

        'Arguments:
        'Pipe Index, Int.
        'Orfice Cv Value, Sing. [GPM/Psi^.5]
        'Ouput, mDotLeg, a double variable that gets modified by the routine.
        'BranchPressure, a double that represents the static pressure (after velocity has been subtracted) 
        'at the point the branch line leg vents.

        'Globals used: PSI, DeltaTime

        'Modified 12/26/07: A fix to prevent 'chugging' in the solution, this routine now limits the maximum amount
        'of flow allowed through the orfice based on the orfice Cv and the pressure drop across the orfice during each iteration.

        'Modified 1/2/2015
        'Pinteriorstage calculation changed to consider whether the valve is located up or downstream of the connecting pipe


        Dim b As Double, c As Double, d As Double, e As Double, f As Double
        Dim sgn As Integer
        Dim Converged As Boolean, canceled As Boolean, Reversed As Boolean
        Dim Residual As Double, ResidualSlope As Double
        Dim mDotValve As Double
        Dim F1Max As Double, F1Min As Double
        Dim Correction As Double, BracketDivisor As Double
        Dim MaxIter As Integer
        Dim Iter As Double, RetryResidual As Double, MaxResid As Double
        Dim Density As Double, DeltaT As Double
        Dim CoefA As Double, CoefG As Double, CoefB As Double
        Dim ExitPressure As Double, EntryPressure As Double, ExitFlowNew As Double, EntryFlowNew As Double
        Dim c1d As Double, cnd As Double
        Dim SignedDrop As Double, ImpliedDrop As Double, SignedRootDrop As Double, Delta As Double
        Dim ResidOld As Double, fOld As Double
        Dim subVap As Boolean, subVap2 As Boolean, SwappedResiduals As Boolean

        Dim PipeSectionO As Long
        ' Only the DGCM model is handled here. Any other model leaves mDotLeg and the pipe state
        ' untouched.
        If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then Debug.Assert(False) : Exit Sub

        ' The sign of PipeSectionO selects the link side. The > 0 path uses only b and c and the
        ' other path uses only d and e, so the argument slot order in each call must match the
        ' path that reads it.
        PipeSectionO = GetPipeSectionAtEnd(jct, PipeIndex, -1)
        'Get characteristic constants
        If PipeSectionO = 0 Then
            GetCharacteristicConstants(0, 0, PipeIndex, PipeSectionO, b, d, c, e)
        Else
            GetCharacteristicConstants(PipeIndex, PipeSectionO, 0, 0, b, d, c, e)
        End If

        Converged = False
        MaxIter = 100
        MaxResid = 1.0E-10
        RetryResidual = 0.000001
        Density = PipeObj(PipeIndex).rho
        DeltaT = DeltaTime

        If PipeSectionO > 0 Then
            ' This first valve flow is only an estimate. It seeds PInteriorNew and sets the size
            ' of the upper search bound on each pass.
            mDotValve = ValveFlowCalc(b, BranchPressure, c, 0, Cv, Density, 0)

            PipeObj(PipeIndex).PInteriorNew(PipeSectionO) = b - c * mDotValve

            'As in other versions of Impulse associated with bracketed Newton Raphson search techniues, the assessment of whether or not the root
            'lies between these values relies on the sign of the difference of the function evaluated at each of these limits.  In taking the sign of
            'the difference compared to the BC pressure (which is used as one of the initial guesses and hence is also a solution) we will always
            'know beforehand what the sign of the residual at this BC pressure should be.  Thus by providing the static pressure as an extra arugment
            'to the sign function it avoids the possibility of getting an error as the residuals approach zero (If they pass through zero instead of 'touch' zero) 
            sgn = Sign(b - BranchPressure, True) 'dpValve = b - BranchPressure

        Else  'PipeSectionO <= 0
            mDotValve = ValveFlowCalc(BranchPressure, d, 0, e, Cv, Density, 0)

            PipeObj(PipeIndex).PInteriorNew(PipeSectionO) = d + e * mDotValve

            sgn = Sign(BranchPressure - d, True) 'dpValve = BranchPressure - d
        End If

' Re-entered at most once, with sgn flipped. The bounds, step fraction and coefficients are all
' rebuilt here from BranchPressure and mDotValve, so the second pass starts with a fresh bracket.
NewtonLoop:

        'Branch pressure search bounds:
        F1Min = 0 'using zero as the lower search limit

        'Using the maximum allowed flow (as determined by the valve Cv and the pressure drop across the valve) instead as the upper search limit.
        F1Max = 10 * ((mDotValve / (0.0022280100000000003 * Cv * Sqrt(Density * 62.375))) ^ 2)

        ' The fallback step is f = F1Min + Delta / 1.62, about 62% of the bracket width, not a
        ' plain midpoint. For example, F1Min 0 and F1Max 40 give f of about 24.7. The upper bound
        ' above is 10 times the drop that would carry mDotValve through this Cv, so a 4 unit drop
        ' gives F1Max = 40.
        BracketDivisor = 1.62 'this value higher then usual because of lumping of valve and pipe fitting losses.

        'begin search
        Converged = False
        ' These flags are reset on each pass, so after a reversal the vapor cap on F1Max can be
        ' applied again.
        SwappedResiduals = False
        subVap = False
        subVap2 = False


        ' CoefA, CoefG and CoefB stay fixed for the whole pass. Only f changes inside the loop.
        With PipeObj(PipeIndex)
            If PipeSectionO > 0 Then
                'Since we are linking through the starting node
                'we need to know the stagnation pressure at the connecting node 
                'This value is already continuous with the branch pressure estimates so work it in
                f = .PStagSecOld(PipeSectionO) - BranchPressure

                CoefA = (1 - PSI) * (.FlowDnSecOld(PipeSectionO) - .FlowUpSecOld(PipeSectionO)) * DeltaT / Density + PSI * DeltaT * (BranchPressure - b) / (c * Density) + .VVSecOld(PipeSectionO, True)
                CoefG = PSI * DeltaT * 0.0022280100000000003 * Cv * Sqrt(62.375 / Density) 'G Value
                CoefB = PSI * DeltaT / (Density * c)

            Else
                'Since we are linking through the end node
                'we need to know the stagnation pressure at the connecting node 
                'This value is already continuous with the branch pressure estimates so work it in
                f = BranchPressure - .PStagSecOld(PipeSectionO)

                CoefA = (1 - PSI) * (.FlowDnSecOld(PipeSectionO) - .FlowUpSecOld(PipeSectionO)) * DeltaT / Density + .VVSecOld(PipeSectionO, True) + DeltaT * PSI / Density * BranchPressure / e - DeltaT * PSI * d / (Density * e)
                CoefG = -DeltaT * PSI * 0.0022280100000000003 * Cv * Sqrt(62.375 / Density) 'G Value
                CoefB = -DeltaT * PSI / (Density * e)
            End If
        End With

        ' f is always a non-negative magnitude. The direction of the drop and of the flow comes
        ' only from sgn.
        For Iter = 1 To MaxIter
            'Calculate the new residual from the current pressure drop guess then use it to calculate the new branch line pressure
            SignedDrop = Abs(f) * sgn
            SignedRootDrop = Sqrt(Abs(f)) * sgn
            canceled = False
            subVap = False
            subVap2 = False

            With PipeObj(PipeIndex)
                If PipeSectionO > 0 Then
                    'Attempt to solve by guessing the flow at the connecting node
                    Residual = CoefG * SignedRootDrop + CoefB * SignedDrop + CoefA - .RTM(PipeSectionO) / (SignedDrop + BranchPressure - .vp(1))

                    ' At a zero drop the CoefG / (2 * SignedRootDrop) term has no finite value. The slope
                    ' is forced to 0 instead, which cancels the Newton step below and sends this
                    ' iteration to the bracket step.
                    If SignedRootDrop <> 0 Then
                        ResidualSlope = CoefB + CoefG / (2 * SignedRootDrop) + .RTM(PipeSectionO) / ((SignedDrop + BranchPressure - .vp(1)) ^ 2)
                    Else
                        ResidualSlope = 0
                    End If
                Else
                    'Attempt to solve by guessing the flow at the starting node
                    Residual = CoefG * SignedRootDrop + CoefB * SignedDrop + CoefA - .RTM(PipeSectionO) / (BranchPressure - SignedDrop - .vp(1))

                    If SignedRootDrop <> 0 Then
                        ResidualSlope = CoefB + CoefG / (2 * SignedRootDrop) - .RTM(PipeSectionO) / ((SignedDrop - BranchPressure + .vp(1)) ^ 2)
                    Else
                        ResidualSlope = 0
                    End If
                End If
            End With

            ' With a zero slope f is left unchanged, and canceled routes the step to the bracket.
            If ResidualSlope <> 0 Then
                Correction = Residual / ResidualSlope
            Else
                Correction = 0
                canceled = True
            End If

            f = f - Correction

            ' f is clamped at zero because the flow formula takes Sqrt(Abs(f)), and a negative
            ' drop has no meaning once the sign is held separately.
            If f < 0 Then f = 0

            ' subVap marks a trial whose pipe-side pressure is below vapor pressure. The
            ' convergence test rejects such a root even when the residual is tiny.
            If PipeSectionO > 0 Then
                If BranchPressure + f * sgn < PipeObj(PipeIndex).vp(1) Then subVap = True
            Else
                If BranchPressure - f * sgn < PipeObj(PipeIndex).vp(1) Then subVap = True
            End If

            ' For the first 9 iterations, and only until the vapor cap has set SwappedResiduals,
            ' the bounds are widened by 1% so a Newton step just past the bracket is still
            ' accepted. With F1Max = 40, f may reach 40.4. After that the bounds are strict.
            If Iter < 10 And Not SwappedResiduals Then
                'checks to see if root is outside the current bounds
                'modification to eliminate false roots but somehow preserve real roots; added 1.3.2015
                'apply 1% safety factors
                If f < F1Min * 0.99 Or f > F1Max * 1.01 Then canceled = True
            Else
                If f < F1Min Or f > F1Max Then canceled = True
            End If

            ' Both the residual and the step must be below 1e-10, and the pipe-side pressure must
            ' not be below vapor pressure.
            If Abs(Residual) < MaxResid And Abs(Correction) < MaxResid And Not subVap Then
                Converged = True
                GoTo Skip1
            End If

            'if Newton-Raphson search cannot converge then initiate Bisection scheme
            If canceled Then
                ' This is the bracket step. When the bracket is narrower than 1e-10 after more
                ' than 5 iterations, that also counts as converged. canceled stays True in that
                ' case, so the reversal check after Skip1 still runs.
                Delta = F1Max - F1Min
                f = F1Min + (Delta / BracketDivisor) 'here BracketDivisor represents the limiting value of the Newton search range (which is why this BracketDivisor value will always be positive)

                If Delta < MaxResid And Iter > 5 Then
                    Converged = True
                    GoTo Skip1
                End If

            End If

            ' This is the same flow formula used after the loop and inverted for F1Max. All three
            ' must stay consistent, or the bounds no longer match the flow they limit.
            mDotLeg = (0.0022280100000000003 * Cv * Sqrt(Density * 62.375) * Sqrt(Abs(f)) * sgn)

            ' The pipe-side pressure is recomputed from the trial leg flow. ImpliedDrop is the drop
            ' that pressure implies, and it decides which bound moves.
            With PipeObj(PipeIndex)
                If PipeSectionO > 0 Then
                    'Calculate the new branch line pressure
                    c1d = c * (.FlowDnSecOld(PipeSectionO) - .FlowUpSecOld(PipeSectionO) - b * PSI / c - .FlowDnSecOld(PipeSectionO) * PSI + Density * .VVSecOld(PipeSectionO, True) / DeltaTime + PSI * (.FlowUpSecOld(PipeSectionO) + mDotLeg - .vp(1) / c)) / PSI
                    cnd = c * (-(Density * .RTM(PipeSectionO) / DeltaTime) + (.FlowUpSecOld(PipeSectionO) + .FlowDnSecOld(PipeSectionO) * (-1 + PSI) + b * PSI / c - (.FlowUpSecOld(PipeSectionO) + mDotLeg) * PSI - Density * .VVSecOld(PipeSectionO, True) / DeltaTime) * .vp(1)) / PSI

                    ExitPressure = PressureCalcDGCM(c1d, cnd, .vp(1))

                    ImpliedDrop = ExitPressure - BranchPressure

                    SubVpCheck(ExitPressure, PipeObj(PipeIndex).PStagSecOld(PipeSectionO), .vp(1), DeltaT, jct, subVap2)

                Else
                    'Calculate the new branch line pressure
                    c1d = (-(DeltaT * (e * (-.FlowDnSecOld(PipeSectionO) + .FlowUpSecOld(PipeSectionO) + (.FlowDnSecOld(PipeSectionO) - .FlowUpSecOld(PipeSectionO) + mDotLeg) * PSI) + PSI * (d + .vp(1)))) + e * Density * .VVSecOld(PipeSectionO, True)) / (DeltaT * PSI)
                    cnd = (d * DeltaT * PSI * .vp(1) - e * (-(DeltaT * (-.FlowDnSecOld(PipeSectionO) + .FlowUpSecOld(PipeSectionO) + (.FlowDnSecOld(PipeSectionO) - .FlowUpSecOld(PipeSectionO) + mDotLeg) * PSI) * .vp(1)) + Density * (.RTM(PipeSectionO) + .vp(1) * .VVSecOld(PipeSectionO, True)))) / (DeltaT * PSI)

                    EntryPressure = PressureCalcDGCM(c1d, cnd, .vp(1))

                    ImpliedDrop = BranchPressure - EntryPressure
                    SubVpCheck(EntryPressure, PipeObj(PipeIndex).PStagSecOld(PipeSectionO), .vp(1), DeltaT, jct, subVap2)

                End If
            End With

            'bracket search region:  F1Min and F1Max bound the pressure drop across the valve
            If f > Abs(ImpliedDrop) Or Sign(ImpliedDrop, True) <> sgn Then

                ' If the trial drop is larger than the implied drop, or the implied drop points
                ' the other way, the trial is too large and becomes the new upper bound. Otherwise
                ' it becomes the new lower bound. The bounds only tighten within a pass.
                If f < F1Max Then F1Max = f

            Else

                If f > F1Min Then F1Min = f

            End If

            'if the flow through the valve is calculated as negative and the flow initially came up from beneath the branch line
            'then as the flow is decreased to zero, it will appear as though the flow is coming from downstream of the junction (and a normally opened valve flow path)
            'when in reality, as the flow through the valve is reduced to zero it should be replaced with flow coming from downstream of the valve.
            'Transient Solver does not currently permit such a flow switch over at a valve - thus if the flow through the valve is initially releasing to the 
            'line beneath and the calculateed flow begins to move up from below the branch thane cap the magnitude of this flow where it moves from releasing to cavitating

            If PipeSectionO > 0 Then

                ' When flow out of the pipe side pulls it below vapor pressure, F1Max is capped at
                ' the gap between BranchPressure and vapor pressure. For example, BranchPressure
                ' 50 and vp 2 give a cap of 48, so ExitPressure = 50 - f stays at or above 2. This
                ' is done once per pass, and it also switches the bound test to strict limits.
                If (subVap Or subVap2) And sgn < 0 And Not SwappedResiduals Then
                    F1Max = Abs(BranchPressure - PipeObj(PipeIndex).vp(1))
                    SwappedResiduals = True 'added 11.16.2012
                End If

            Else

                ' This is the same cap for the end-node link. Here EntryPressure = BranchPressure
                ' - f * sgn, so the cap applies when sgn is positive.
                If (subVap Or subVap2) And sgn > 0 And Not SwappedResiduals Then
                    F1Max = Abs(BranchPressure - PipeObj(PipeIndex).vp(1))
                    SwappedResiduals = True 'added 11.16.2012
                End If

            End If

        Next Iter

Skip1:

        ' If the last step fell back to the bracket and the residual is still above 1e-6, the
        ' search is retried once with the opposite flow direction. Reversed is a local variable
        ' that starts False on each call, so there is only one retry per call. On the second pass,
        ' if the new residual is larger than the first pass's absolute residual, the first pass's
        ' drop and direction are restored.
        If canceled Then
            If Abs(Residual) > RetryResidual Then
                If Not Reversed Then   '5/21/2018
                    'The entry point into this loop is when either the pressure is at or is already below Vapor pressure
                    'In those cases the function is always being set to vapor pressure
                    'The problem is that the solution that is sought is a flow magntitude that will drive the pressure up
                    'to vp from some unknown, lower value.  While sgn is set based on the assumption that flow is leaking to a
                    'closed valve irrespective of whether or not the pressure is below vp or not, that type of flow may not actually be possible.
                    'If the function is currently converging towards the wrong solution (because the first guess limits were set according
                    'to that (at least theoretically) invalid negative flow direction, then at least once, the flow should switch directions
                    'going the other way.
                    sgn = -sgn
                    ResidOld = Abs(Residual)
                    fOld = f
                    Reversed = True
                    GoTo NewtonLoop
                Else
                    If Abs(Residual) > ResidOld Then
                        f = fOld
                        sgn = -sgn
                    End If
                End If
            End If

        End If

        ' If all 100 iterations run without meeting a test, the code still reaches this point, and
        ' the last f is written out as the result.
        If PipeSectionO > 0 Then

            'Now calculate the new downstream pressure (at the connecting node)
            ExitPressure = BranchPressure + f * sgn

            ' The check runs before ExitFlowNew is formed, so the flow is computed from the
            ' checked pressure.
            SubVpCheck(ExitPressure, PipeObj(PipeIndex).PStagSecOld(PipeSectionO), PipeObj(PipeIndex).vp(1), DeltaTime, jct, False)

            'Calculate the New Flow at the Connecting Node
            ExitFlowNew = (b - ExitPressure) / c

            ' mDotLeg is recomputed from the final f, because the loop's last value can predate
            ' the final bracket step or a restored drop.
            mDotLeg = (0.0022280100000000003 * Cv * Sqrt(Density * 62.375) * Sqrt(Abs(f)) * sgn)


            With PipeObj(PipeIndex) 'since this is a constructed jct and cp pipe cross multiplication is assumed - and uses BC from the connecting pipe
                'Set branch pipe exit variables and flow and pressure values at the connecting node
                .PStagSecNew(PipeSectionO) = ExitPressure
                .FlowUpSecNew(PipeSectionO) = ExitFlowNew
                .FlowDnSecNew(PipeSectionO) = mDotLeg

                ' The section keeps the loop's sign convention, but the caller receives the
                ' negated value. The end-node path below returns mDotLeg without negation.
                mDotLeg = -mDotLeg   'flip sign back so it matches other leg flows (which are returned positive)
            End With
        Else
            EntryPressure = BranchPressure - f * sgn

            SubVpCheck(EntryPressure, PipeObj(PipeIndex).PStagSecOld(PipeSectionO), PipeObj(PipeIndex).vp(1), DeltaTime, jct, False)

            'Calculate the New Flow at the Connecting Node
            EntryFlowNew = (EntryPressure - d) / e

            mDotLeg = 0.0022280100000000003 * Cv * Sqrt(Density * 62.375) * Sqrt(Abs(f)) * sgn

            With PipeObj(PipeIndex)
                'Set branch pipe exit variables and flow and pressure values at the connecting node
                .PStagSecNew(PipeSectionO) = EntryPressure
                .FlowUpSecNew(PipeSectionO) = mDotLeg
                .FlowDnSecNew(PipeSectionO) = EntryFlowNew
            End With
        End If

    End Sub


    ''' <summary>
    ''' Given the valve flow, this solves the pressures and pipe flows on both sides of the
    ''' junction, then back-computes Cv. Cv_True is set only when a vapor-pressure check changed one
    ''' of the sides.
    ''' </summary>
    Private Sub ValveCalcKnownFLowDGCM(ByRef jct As Integer, ByRef JctFlow As Double, Optional ByRef FlowUpNew As Double = 0, Optional ByRef Pu As Double = 0, Optional ByRef FlowDownNew As Double = 0, Optional ByRef Pd As Double = 0, Optional ByRef Cv As Double = 0, Optional ByRef SubVpCorrected As Boolean = False, Optional ByRef Cv_True As Double = 0)
        Dim UpPipe As Integer, DnPipe As Integer
        Dim UpPipeSect As Long, DnPipeSect As Long
        Dim B As Double, D As Double, C As Double, E As Double, c1d As Double, cnd As Double, DummyVar As Double
        Dim PuUncorrected As Double, PdUncorrected As Double, PdWithHydro As Double
        Dim SubVapDn As Boolean, SubVapUp As Boolean

        ' Cv_True is zeroed first, so it reads 0 on every path that does not compute it, including
        ' the non-DGCM exit.
        Cv_True = 0
        If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then Exit Sub

        GetConnectingPipeSectionNums(jct, UpPipe, UpPipeSect, DnPipe, DnPipeSect)

        ' This exact-zero test must come first. The Cv formula divides by Abs(JctFlow), so zero
        ' flow is handled here as two closed pipe ends, with Cv = 0.
        If JctFlow = 0 Then
            ClosedJctDGCMCalc(jct, UpPipe)
            ClosedJctDGCMCalc(jct, DnPipe)

            With PipeObj(UpPipe)
                Pu = .PStagSecNew(UpPipeSect)
                SubVpCheck(Pu, .PStagSecOld(UpPipeSect), .vp(1), DeltaTime, jct, SubVapUp)

            End With

            With PipeObj(DnPipe)
                Pd = .PStagSecNew(DnPipeSect)
                SubVpCheck(Pd, .PStagSecOld(DnPipeSect), .vp(1), DeltaTime, jct, SubVapDn)

            End With

            Cv = 0
            SubVpCorrected = SubVapUp Or SubVapDn
            Exit Sub
        End If

        '5/9/2014
        'Since DGCMs are coded assuming cross multiplication at a junction
        'either cross multiplying to the connecting node or using the opposite nodes BC
        'directly in the continuity equation at the connecting junction must be the same
        'Since there is no way to know which way the code was written when conversions are being done
        'It must be assumed to use the BC (negative flow at the connecting node) and the nodes
        'which would be cross multiplied to must be converted to their negative values

        With PipeObj(UpPipe)
            'Up Pipe Calculations
            GetCharacteristicConstants(UpPipe, UpPipeSect, UpPipe, UpPipeSect, B, D, C, E)

            c1d = C * (.FlowDnSecOld(UpPipeSect) - .FlowUpSecOld(UpPipeSect) - (B * PSI / C) - (.FlowDnSecOld(UpPipeSect) * PSI) + (.rho * .VVSecOld(UpPipeSect, True) / DeltaTime) + (PSI * (.FlowUpSecOld(UpPipeSect) + JctFlow - (.vp(1) / C)))) / PSI
            cnd = C * (-(.rho * .RTM(UpPipeSect) / DeltaTime) + ((.FlowUpSecOld(UpPipeSect) + .FlowDnSecOld(UpPipeSect) * (-1 + PSI) + (B * PSI / C) - (.FlowUpSecOld(UpPipeSect) + JctFlow) * PSI - .rho * .VVSecOld(UpPipeSect, True) / DeltaTime) * .vp(1))) / PSI
            Pu = PressureCalcDGCM(c1d, cnd, .vp(1))

            PuUncorrected = Pu

            SubVpCheck(Pu, .PStagSecOld(UpPipeSect), .vp(1), DeltaTime, jct, SubVapUp)

            FlowUpNew = MP(Pu, UpPipe, UpPipeSect, False, DummyVar)


            .PStagSecNew(UpPipeSect) = Pu

            .FlowUpSecNew(UpPipeSect) = FlowUpNew
            .FlowDnSecNew(UpPipeSect) = JctFlow

        End With

        With PipeObj(DnPipe)
            'Down Pipe Calculations
            GetCharacteristicConstants(DnPipe, DnPipeSect, DnPipe, DnPipeSect, B, D, C, E)

            c1d = (-(DeltaTime * (E * (-.FlowDnSecOld(DnPipeSect) + .FlowUpSecOld(DnPipeSect) + ((.FlowDnSecOld(DnPipeSect) - .FlowUpSecOld(DnPipeSect) + JctFlow) * PSI)) + (PSI * (D + .vp(1))))) + (E * .rho * .VVSecOld(DnPipeSect, True))) / (DeltaTime * PSI)
            cnd = ((D * DeltaTime * PSI * .vp(1)) - (E * (-(DeltaTime * (-.FlowDnSecOld(DnPipeSect) + .FlowUpSecOld(DnPipeSect) + ((.FlowDnSecOld(DnPipeSect) - .FlowUpSecOld(DnPipeSect) + JctFlow) * PSI)) * .vp(1)) + (.rho * (.RTM(DnPipeSect) + .vp(1) * .VVSecOld(DnPipeSect, True)))))) / (DeltaTime * PSI)
            Pd = PressureCalcDGCM(c1d, cnd, .vp(1))

            PdUncorrected = Pd

            SubVpCheck(Pd, .PStagSecOld(DnPipeSect), .vp(1), DeltaTime, jct, SubVapDn)

            FlowDownNew = MM(Pd, DnPipe, DnPipeSect, False, DummyVar)

            .PStagSecNew(DnPipeSect) = Pd

            .FlowUpSecNew(DnPipeSect) = JctFlow
            .FlowDnSecNew(DnPipeSect) = FlowDownNew

        End With

        ' This runs only after both pipes' new pressures and flows have been written.
        UpdateVV_DGCM(jct)

        ' Cv uses this value, which is the downstream pressure shifted by DP_JctHydro and then
        ' checked against vapor pressure, not Pd itself.
        PdWithHydro = Pd + DP_JctHydro(jct)
        SubVpCheck(PdWithHydro, PipeObj(DnPipe).PStagSecOld(DnPipeSect), PipeObj(DnPipe).vp(1), DeltaTime, jct, SubVapDn)

        ' 4.964028560100001E-06 equals 0.00222801 squared, so this inverts the flow formula used
        ' for the branch legs. The result is negative when the flow runs against the pressure
        ' difference. For example, a positive JctFlow with Pu below PdWithHydro gives a
        ' negative Cv.
        Cv = Sqrt((JctFlow ^ 2) / Abs(Pu - PdWithHydro) / (JctObj(jct).rho * 62.375) / 4.964028560100001E-06) * ((Pu - PdWithHydro) / Abs(Pu - PdWithHydro)) * (JctFlow / Abs(JctFlow))

        ' Cv_True uses the pressures from before the vapor checks and before DP_JctHydro was
        ' added.
        If (SubVapUp) Or (SubVapDn) Then

            SubVpCorrected = True

            'Cv based on the pressure drop across the valve without the vapor pressure corrections
            Cv_True = Sqrt((JctFlow ^ 2) / Abs(PuUncorrected - PdUncorrected) / (JctObj(jct).rho * 62.375) / 4.964028560100001E-06) * ((PuUncorrected - PdUncorrected) / Abs(PuUncorrected - PdUncorrected)) * (JctFlow / Abs(JctFlow))
        Else
            SubVpCorrected = False
        End If

    End Sub

    ''' <summary>
    ''' A nonzero upPressure means the upstream pressure is given. Zero means DnPressure is given
    ''' instead, so an actual upstream pressure of exactly 0 takes the downstream path.
    ''' </summary>
    Private Sub ValveCalcKnownPressureDGCM(ByRef jct As Integer, Optional ByRef upPressure As Double = 0, Optional ByRef DnPressure As Double = 0, Optional ByRef upFlow As Double = 0, Optional ByRef ValveFlow As Double = 0, Optional ByRef DnFlow As Double = 0, Optional ByRef Cv As Double = 0, Optional ByRef PressureType As StagStaticTypeEnum = StagStaticTypeEnum.StagnationType)
        Dim UpPipe As Integer, DnPipe As Integer
        Dim UpPipeSect As Long, DnPipeSect As Long
        Dim B As Double, D As Double, C As Double, E As Double, c1d As Double, cnd As Double, DummyVar As Double
        Dim Pvalve As Double

        If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then Exit Sub

        GetConnectingPipeSectionNums(jct, UpPipe, UpPipeSect, DnPipe, DnPipeSect)

        'Settled on the following convention - unless Pressure assumption is chosen valve flow (ValFlow) is positive when flowing from the up pipe to the down pipe
        'If in reality the valve flow is negative the Pipe flows will reflect this by having the pipe with the highest pipe static (or stagnation) pressure listing
        'a higher flow rate along with possibly also having a negative flow rate
        'Doing this prevents the possibility of the two pipes to flow at the same direction



        If upPressure <> 0 Then 'if solving for the pressure loss across the valve

            With PipeObj(UpPipe)
                'If assuming that the pressure of the upstream pipelie is static and not stagnant then the equation shold look more like Pu = StatP + Ap * V^2
                GetCharacteristicConstants(UpPipe, UpPipeSect, UpPipe, UpPipeSect, B, D, C, E)

                ' For the static type, the pressure is converted to stagnation using the previous
                ' step's flow.
                If PressureType = StagStaticTypeEnum.StaticType Then Pvalve = upPressure + .AP * (.FlowUpSecOld(UpPipeSect) ^ 2) Else Pvalve = upPressure
                SubVpCheck(Pvalve, .PStagSecOld(UpPipeSect), .vp(1), DeltaTime, jct, False)  'If the branch line pressures are less than the vapor pressures then override BC and set to vp
                upFlow = MP(Pvalve, UpPipe, UpPipeSect, False, DummyVar)

                ' The valve flow comes from the up pipe's cavity-volume continuity at the fixed
                ' pressure. The down pipe is then solved with this flow as its inflow.
                ValveFlow = (.rho * .RTM(UpPipeSect) / (PSI * DeltaTime * (Pvalve - .vp(1)))) + upFlow - ((1 - PSI) * (.FlowDnSecOld(UpPipeSect) - .FlowUpSecOld(UpPipeSect)) / PSI) - (.VVSecOld(UpPipeSect, True) * .rho / (PSI * DeltaTime))

                .PStagSecNew(UpPipeSect) = Pvalve
                .FlowUpSecNew(UpPipeSect) = upFlow
                .FlowDnSecNew(UpPipeSect) = ValveFlow
            End With

            With PipeObj(DnPipe)
                'Down Pipe Calculations
                GetCharacteristicConstants(DnPipe, DnPipeSect, DnPipe, DnPipeSect, B, D, C, E)

                c1d = (-E * DeltaTime * (-.FlowDnSecOld(DnPipeSect) + .FlowUpSecOld(DnPipeSect) + ((.FlowDnSecOld(DnPipeSect) + ValveFlow - .FlowUpSecOld(DnPipeSect)) * PSI)) + (E * .rho * .VVSecOld(DnPipeSect, True)) - (DeltaTime * PSI * (D + .vp(1)))) / (DeltaTime * PSI)
                cnd = ((-E * .rho * .RTM(DnPipeSect)) + (D * DeltaTime * PSI * .vp(1)) + (E * ((DeltaTime * (-.FlowDnSecOld(DnPipeSect) + .FlowUpSecOld(DnPipeSect) + ((.FlowDnSecOld(DnPipeSect) + ValveFlow - .FlowUpSecOld(DnPipeSect)) * PSI))) - (.rho * .VVSecOld(DnPipeSect, True))) * .vp(1))) / (DeltaTime * PSI)
                DnPressure = PressureCalcDGCM(c1d, cnd, .vp(1))
                SubVpCheck(DnPressure, .PStagSecOld(DnPipeSect), .vp(1), DeltaTime, jct, False)  'If the branch line pressures are less than the vapor pressures then override BC and set to vp
                DnFlow = MM(DnPressure, DnPipe, DnPipeSect, False, DummyVar)

                .PStagSecNew(DnPipeSect) = DnPressure
                .FlowUpSecNew(DnPipeSect) = ValveFlow
                .FlowDnSecNew(DnPipeSect) = DnFlow
            End With
        Else 'calculate flow and set pressure at the upstream node
            With PipeObj(DnPipe)
                'Now calculate the valve given that the pressure will be know at the outlet (Downstream) node
                GetCharacteristicConstants(DnPipe, DnPipeSect, DnPipe, DnPipeSect, B, D, C, E)
                'Calculating the Down Pipe pressure based on user defined value and flow rate.
                If PressureType = StagStaticTypeEnum.StaticType Then Pvalve = DnPressure + .AP * (.FlowDnSecOld(DnPipeSect) ^ 2) Else Pvalve = DnPressure
                SubVpCheck(Pvalve, .PStagSecOld(DnPipeSect), .vp(1), DeltaTime, jct, False)  'If the branch line pressures are less than the vapor pressures then override BC and set to vp
                DnFlow = MM(Pvalve, DnPipe, DnPipeSect, False, DummyVar)

                ValveFlow = (.VVSecOld(DnPipeSect, True) * .rho / (PSI * DeltaTime)) + DnFlow + ((1 - PSI) * (.FlowDnSecOld(DnPipeSect) - .FlowUpSecOld(DnPipeSect)) / (PSI)) - (.rho * .RTM(DnPipeSect) / (PSI * DeltaTime * (Pvalve - .vp(1))))
                .PStagSecNew(DnPipeSect) = Pvalve
                .FlowUpSecNew(DnPipeSect) = ValveFlow
                .FlowDnSecNew(DnPipeSect) = DnFlow
            End With

            'Since flow is known the pressure at the upstream node can now be calculated and that boundary condition reset.

            With PipeObj(UpPipe)
                'Up Pipe Calculations
                GetCharacteristicConstants(UpPipe, UpPipeSect, UpPipe, UpPipeSect, B, D, C, E)

                c1d = (C * (.FlowDnSecOld(UpPipeSect) - .FlowUpSecOld(UpPipeSect) - (B * PSI / C) - (.FlowDnSecOld(UpPipeSect) * PSI) + ((.rho * .VVSecOld(UpPipeSect, True)) / DeltaTime) + (PSI * (.FlowUpSecOld(UpPipeSect) + ValveFlow - (.vp(1) / C))))) / PSI
                cnd = (C * (-((.rho * .RTM(UpPipeSect)) / DeltaTime) + ((.FlowUpSecOld(UpPipeSect) + (.FlowDnSecOld(UpPipeSect) * (-1 + PSI)) + (B * PSI / C) - ((.FlowUpSecOld(UpPipeSect) + ValveFlow) * PSI) - (.rho * .VVSecOld(UpPipeSect, True) / DeltaTime)) * .vp(1)))) / PSI
                upPressure = PressureCalcDGCM(c1d, cnd, .vp(1))

                SubVpCheck(upPressure, .PStagSecOld(UpPipeSect), .vp(1), DeltaTime, jct, False)

                upFlow = MP(upPressure, UpPipe, UpPipeSect, False, DummyVar)

                .PStagSecNew(UpPipeSect) = upPressure

                .FlowUpSecNew(UpPipeSect) = upFlow
                .FlowDnSecNew(UpPipeSect) = ValveFlow

            End With


        End If

        UpdateVV_DGCM(jct)

        ' Unlike the known-flow case, this Cv is always unsigned.
        Cv = Sqrt(ValveFlow ^ 2 / Abs(upPressure - DnPressure) / (JctObj(jct).rho * 62.375) / 4.964028560100001E-06)

    End Sub

    ''' <summary>
    ''' Solves for the junction pressure between 0 and SolveMod.MaxPressureLimit. Discharge flow
    ''' follows the Cv flow formula, driven by the difference from BackPressure. A junction with no
    ''' down pipe is passed to ValveCalcDGCM_Exit.
    ''' </summary>
    Private Sub DischargeCalcDGCM(ByRef jct As Long, ByRef BackPressure As Single, ByRef ExitFlowOld As Double, ByRef ExitFlowNew As Double, ByRef Cv As Double, ByRef JctPressure As Double)

        Dim B As Double, D As Double, C As Double, E As Double
        Dim fx As Double, PressureGuess As Double
        Dim UpPipeIndex As Integer, DnPipeIndex As Integer, UpSectionNum As Long, DnSectionNum As Long
        Dim residual As Double, MYSLOPE As Double
        Dim FlowUpOld As Double, FlowDnOld As Double, RTMUp As Double, pv As Double, VVOld As Double, Density As Double
        Dim PressureDrop As Double, DropSign As Double
        Dim fMaxIter As Integer
        Dim MaxResid As Double

        GetConnectingPipeSectionNums(jct, UpPipeIndex, UpSectionNum, DnPipeIndex, DnSectionNum)

        GetCharacteristicConstants(UpPipeIndex, UpSectionNum, DnPipeIndex, DnSectionNum, B, D, C, E)
        If DnPipeIndex = 0 Then ' Branching from a pipe consistutes a discharge
            ValveCalcDGCM_Exit(jct, Cv, ExitFlowNew, BackPressure, 0)
            JctPressure = PipeObj(UpPipeIndex).PStagSecNew(UpSectionNum)
            Exit Sub
        End If

        Density = JctObj(jct).rho


        With PipeObj(UpPipeIndex)
            FlowUpOld = .FlowUpSecOld(UpSectionNum)
            RTMUp = .RTM(UpSectionNum)
            pv = .vp(1)
            VVOld = .VVSecOld(UpSectionNum, True)
            ' The previous step's stagnation pressure is the starting guess.
            PressureGuess = .PStagSecOld(UpSectionNum)
        End With
        With PipeObj(DnPipeIndex)
            FlowDnOld = .FlowDnSecOld(DnSectionNum)
        End With

        'initial guess for bracketed Newton Raphson solver
        'limits of the Newton Raphson solver, 0 and SolveMod.MaxPressureLimit
        Dim solver As CommonRootFinders.NewtonBracketed
        Dim errorCode As CommonRootFinders.RootFinderErrorEnum
        fMaxIter = 1000
        MaxResid = 0.000001

        solver = New CommonRootFinders.NewtonBracketed(0, SolveMod.MaxPressureLimit, PressureGuess, fMaxIter, MaxResid)

        Do
            fx = solver.GetNextEvaluation(False)


            Try
                PressureDrop = Abs(fx - BackPressure)    'fx is the jct pressure

                ' DropSign is the sign of fx - BackPressure, as +1 or -1, so the discharge flow
                ' reverses when the back pressure is higher. For example, fx 60 and BackPressure
                ' 20 give PressureDrop 40 and DropSign 1.
                DropSign = PressureDrop / (fx - BackPressure)

                'discharge flow
                ExitFlowNew = 0.0022280100000000003 * Cv * Sqrt(Density * 62.375) * Sqrt(PressureDrop) * DropSign

                'residual:
                residual = VVOld + DeltaTime / Density * (PSI * (ExitFlowNew + ((fx - D) / E) - ((B - fx) / C)) + (1 - PSI) * (ExitFlowOld + FlowDnOld - FlowUpOld)) - (RTMUp / (fx - pv))

                'slope of residual
                MYSLOPE = RTMUp / ((fx - pv) ^ 2) + (PSI * DeltaTime / Density * ((1 / E) + (1 / C) + (0.0022280100000000003 * Cv * Sqrt(Density * 62.375) / (2 * Sqrt(PressureDrop)))))

                solver.AddEvaluation(fx, residual, MYSLOPE)
            Catch ex As Exception
                ' An evaluation that throws is reported as errored instead of ending the search.
                solver.AddErroredEvaluation(fx)
            End Try


        Loop While Not solver.IterationComplete(errorCode)

        ' On a solver error, JctPressure and ExitFlowNew still carry the last evaluation's values.
        If errorCode <> CommonRootFinders.RootFinderErrorEnum.none Then
            Debug.Assert(False)
            TransientSolverError = SolverErrorEnum.DGCM_SPRAY_ERROR
        End If

        JctPressure = fx

    End Sub

    ''' <summary>
    ''' The path counts as closed when the four new flows at the two connecting sections sum, in
    ''' magnitude, to less than 1e-8. For example, 0, 0, 5e-9 and 4e-9 sum to 9e-9, which is closed.
    ''' The new flows must already be written before this is called.
    ''' </summary>
    Private Function PathIsClosed(ByRef jct As Long, ByRef Up_Pipe As Integer, ByRef Down_Pipe As Integer, ByRef nSecUp As Long, ByRef nSecDown As Long) As Boolean

        Dim FlowMagnitudeSum As Double

        With PipeObj(Up_Pipe)
            'TEST IF SUPPLY JUNCTION BWETWEEN UP AND DOWN PIPES IS CLOSED
            FlowMagnitudeSum = Abs(.FlowUpSecNew(nSecUp)) + Abs(.FlowDnSecNew(nSecUp))
        End With

        With PipeObj(Down_Pipe)
            FlowMagnitudeSum = FlowMagnitudeSum + Abs(.FlowUpSecNew(nSecDown)) + Abs(.FlowDnSecNew(nSecDown))
        End With

        If FlowMagnitudeSum < 0.00000001 Then PathIsClosed = True Else PathIsClosed = False

    End Function

End Module
