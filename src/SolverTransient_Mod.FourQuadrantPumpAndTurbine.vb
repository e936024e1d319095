' Solves pump and turbine junctions in the transient solver using four-quadrant characteristics.
' Each routine finds the new flow variable V and speed alpha by Newton iteration. One equation is
' a head balance against the connecting pipes' characteristic constants; unless speed is known,
' the other is a torque balance against the rotating parts. Head and torque tables are indexed by
' an angle theta derived from V and alpha and are linearized over one table segment, and an outer
' loop repeats until the converged angle lies in the segment used for linearization. Under the
' DGCM cavitation model, the pump routine also treats the flows at the two adjoining pipe sections
' as unknowns. Both routines start from a guess extrapolated from the last two steps and write the
' new V, alpha, BETA and H back to the junction; TurbineJctCalc prepares the gate-dependent tables
' before calling TurbineFourQuadIteration.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Solves one pump junction for the time step. cp and BP describe the upstream section and CM
    ''' and BM the downstream one, so upstream head is cp - BP*Q and downstream head is CM + BM*Q.
    ''' When IsSpeedKnown is True, KnownSpeedDecimal is used as the speed and the torque equation is
    ''' dropped. Both are ByRef: if the pump would turn backwards when that is not allowed, they are
    ''' set to True and 0 and the caller sees the change. On failure the method sets
    ''' SolveMod.TransientSolverError and returns early.
    ''' </summary>
    Private Sub PumpFourQuadIteration(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef cp As Double, ByRef CM As Double, ByRef BP As Double, ByRef BM As Double, Optional ByRef IsSpeedKnown As Boolean = False, Optional ByRef KnownSpeedDecimal As Double = 0.0)

        Dim dAlpha_dt_new As Double
        Dim theta As Double
        Dim TorqueIntercept As Double
        Dim TorqueSlope As Double
        Dim Lam As Double
        Dim Fy As Double
        Dim F As Double
        Dim Fx As Double
        Dim Lamv As Double
        Dim Tor As Double
        Dim LastTorqueMotor As Double
        Dim TorqueMotorWOmegadt As Double
        Dim StartupIter As Integer
        Dim dTorqueMotor_domega As Double
        Dim IterationConverged As Boolean
        Dim FlowUpSecNew As Double
        Dim FlowUpSecNewOld As Double
        Dim FlowDnSecNew As Double
        Dim FlowDnSecNewOld As Double
        Dim FlowPumpOld As Double
        Dim VVSecNewUp As Double
        Dim VVSecNewDn As Double
        Dim RTMUp As Double
        Dim RTMDn As Double
        Dim PSIValue As Single
        Dim F10 As Double
        Dim F20 As Double
        Dim m11 As Double
        Dim m13 As Double
        Dim m22 As Double
        Dim m23 As Double
        Dim m31 As Double
        Dim m32 As Double
        Dim m33 As Double
        Dim m34 As Double
        Dim m43 As Double
        Dim m44 As Double
        Dim VaporPressureUp As Double
        Dim VaporPressureDn As Double
        Dim Upipe As Integer
        Dim Dpipe As Integer
        Dim UPsec As Long
        Dim DPsec As Long
        Dim PHerrcontrol As Double
        Dim PHpcFact As Single
        Dim VPUp As Double
        Dim VPDn As Double
        Dim errorLoopCount As Integer
        Dim Sumerr10 As Double
        Dim PHerr As Double
        Dim itCount As Long
        Dim SegmentLoopCount As Long
        Dim dV_dt_new As Double
        Dim thetaDeg As Double
        Dim LinearizedThetaDeg As Double
        Dim jInt As Integer
        Dim NextJInt As Integer
        Dim HeadIntercept As Double
        Dim HeadSlope As Double
        Dim F1 As Double
        Dim IncrementAngle As Double
        Dim IncrementAngleRad As Double
        Dim StepTolerance As Single
        Dim XMAX As Double
        Dim MaxSegmentLoops As Integer
        Dim Hf_Pump As Single
        Dim HeadCurveValue As Double
        Dim dAlphaStep As Double
        Dim dVStep As Double
        Dim AlphaSqPlusVSq As Double
        Dim NextIndex As Integer
        Dim SpeedConverged As Boolean
        Dim FlowConverged As Boolean
        Dim MotorStartUpData As Boolean
        Dim NumPumpSolverLoops As Integer
        Dim CheckValveClosed As Boolean
        Dim dFlowUpSec As Double
        Dim dFlowDnSec As Double
        Dim dVelocity As Double
        Dim dAlphaSpeed As Double
        Dim JacobianDet As Double
        Dim ConvergedTests As Integer
        ' Under-relaxation factor on each Newton correction, where 1 means a full step. Only the
        ' DGCM path applies it, and each retry lowers it.
        Dim relax As Single = 1.0F

        ' Counts reruns with the speed pinned at zero, so the backwards-rotation rerun happens at
        ' most once.
        NumPumpSolverLoops = 0

' Re-entry point for the retries below. errorLoopCount, relax and NumPumpSolverLoops are not reset
' here, so a retry keeps its escalated settings. Section values are read again from the pipes,
' which are not written until the end.
loop1:
        ' Under DGCM, the flows at the two adjoining sections become unknowns beside V and alpha,
        ' so their stored values, VVSecNew and RTM are loaded as the starting point. The pump flow
        ' stored at the downstream pipe's inlet serves as the old pump flow in the PSI-weighted
        ' balances.
        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            GetConnectingPipeSectionNums(jct, Upipe, UPsec, Dpipe, DPsec)
            PSIValue = ComponentData.TransientControl.PSI
            ' PHerrcontrol bounds all nine convergence tests. PHerr is a looser residual bound
            ' that still accepts a DGCM result once every retry has run out. A PHpcFact of 1
            ' leaves the DGCM head terms unscaled.
            PHerrcontrol = 1.0E-7
            PHpcFact = 1
            PHerr = 1.0E-5
            With PipeObj(Upipe)
                RTMUp = .RTM(UPsec)
                VVSecNewUp = .VVSecNew(UPsec)
                VaporPressureUp = .vp(1)
                FlowUpSecNewOld = .FlowUpSecNew(UPsec)
                FlowUpSecNew = FlowUpSecNewOld
            End With
            With PipeObj(Dpipe)
                RTMDn = .RTM(DPsec)
                VVSecNewDn = .VVSecNew(DPsec)
                VaporPressureDn = .vp(1)
                FlowDnSecNewOld = .FlowDnSecNew(DPsec)
                FlowDnSecNew = FlowDnSecNewOld
                FlowPumpOld = .FlowUpSecNew(DPsec)
            End With
        End If

        StepTolerance = 0.001
        XMAX = 1000
        MaxSegmentLoops = 1000
        ' errorLoopCount is 0 on the first pass. Each DGCM retry takes smaller steps (relax 0.5,
        ' then 0.1) and allows more iterations (2000, then 10000).
        Select Case errorLoopCount
            Case 1
                relax = 0.5
                XMAX = 2000
            Case 2
                relax = 0.1
                XMAX = 10000
        End Select

        itCount = 0
        SegmentLoopCount = 0
        dAlphaStep = 0
        dVStep = 0
        SpeedConverged = False
        FlowConverged = False

        With JctObj(jct).JPump

            ' A known speed fixes alpha for the whole solve. SpeedConverged starts True, so only
            ' flow has to converge in the non-DGCM test.
            If IsSpeedKnown Then
                dAlpha_dt_new = KnownSpeedDecimal
                SpeedConverged = True
            Else
                IsSpeedKnown = False
            End If

            IncrementAngle = .AngleIncr
            ' Converts the table spacing to radians, because the slopes below are per radian and
            ' theta is in radians.
            IncrementAngleRad = IncrementAngle / (180.0# / 3.1415927)

            ' Hydraulic pressure drop of the junction, subtracted in the head balance F1.
            Hf_Pump = SolveMod.DP_JctHydro(jct)

            'get fc_da's for motor startup
            MotorStartUpData = False
            ' Only transient models 3 and 6 add motor torque, and only during startup.
            ' LastTorqueMotor is the motor torque saved at the end of the previous step. Its sum
            ' with the current motor torque, divided by TR, is later subtracted from Lam.
            Select Case .TransientModel
                Case 3, 6
                    If .PumpOperation = GlobalDeclarations.PumpOperationEnum.PumpOperationStartup Then
                        MotorStartUpData = True
                        LastTorqueMotor = .LastTorqueMotor
                        TorqueMotorWOmegadt = LastTorqueMotor
                    Else
                        LastTorqueMotor = 0.0#
                        TorqueMotorWOmegadt = 0.0#
                    End If
            End Select
            If MotorStartUpData Then
                Select Case .TransientModel
                    Case 6
                        StartupIter = 0
                    Case 3
                        StartupIter = 0
                End Select
            End If

            'initial estimate for new dV/dt
            dV_dt_new = 2 * .V - .VOld

            'Determine if a 4Q integral CV is completely closed.  If so, set V=0.
            CheckValveClosed = False
            ' With a closed integral check valve, V is held at zero. Outside DGCM, only the torque
            ' equation is then solved.
            If .IntegralCheckValveClosed = True Then
                dV_dt_new = 0.0#
                CheckValveClosed = True
            End If

            'initial guess for new angular speed
            If IsSpeedKnown = False Then
                ' Linear extrapolation from the last two steps: alpha 0.9 now and 0.95 before
                ' gives a first guess of 0.85. V gets the same rule above.
                dAlpha_dt_new = 2.0# * .alpha - .AlphaOld
            End If

            ' Outer loop: each pass runs the Newton iteration, then checks whether the converged
            ' angle still falls in the segment used for linearization. It stops after at most
            ' MaxSegmentLoops passes.
            Do
                SegmentLoopCount = SegmentLoopCount + 1

                itCount = 0
                IterationConverged = False

                ' Inner Newton loop. Theta, the segment and the linear fits are recomputed from
                ' the current V and alpha on every iteration, so the segment can change between
                ' iterations.
                Do
                    itCount = itCount + 1
                    ConvergedTests = 0

                    ' With V and alpha both zero the angle is undefined, so theta 0 selects the
                    ' first segment.
                    If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                        thetaDeg = 0.0#
                        theta = 0.0#
                    ElseIf .FourQuadDataAngleType = FourQuadAngleType.JCT_THETA Then
                        ' The two table conventions measure the angle differently. JCT_THETA adds
                        ' pi to ATAN2(V, alpha); PUMP_THETA uses ATAN2(alpha, V) and lifts
                        ' negative results by a full turn so the angle is nonnegative. The signs
                        ' of the slope terms in the derivatives below follow this choice.
                        theta = 3.1415927 + CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                    ElseIf .FourQuadDataAngleType = FourQuadAngleType.PUMP_THETA Then
                        theta = CommonNumbers.ATAN2(dAlpha_dt_new, dV_dt_new)
                        If theta < 0.0# Then theta = theta + 2.0# * 3.1415927
                    End If

                    thetaDeg = 180.0# / 3.1415927 * theta
                    ' Segment index is 1-based. For example, thetaDeg = 37 degrees with a 5-degree
                    ' increment gives Int(7.4)+1 = 8, the segment from FH(8) to FH(9). Past the
                    ' last point, NextIndex wraps to 1 to close the circle.
                    jInt = VB.Int(thetaDeg / IncrementAngle) + 1
                    LinearizedThetaDeg = thetaDeg
                    NextIndex = jInt + 1
                    If jInt >= .NumAngleIncr + 1 Then NextIndex = 1
                    ' Linear fit over the segment. HeadSlope is the slope per radian, and HeadIntercept is the
                    ' intercept extended back to theta = 0, since FH(NextIndex) sits at jInt
                    ' increments.
                    HeadSlope = (.FH(NextIndex) - .FH(jInt)) / IncrementAngleRad
                    HeadIntercept = .FH(NextIndex) - jInt * HeadSlope * IncrementAngleRad
                    ' Torque slope and intercept are needed only when speed is unknown. Tor is the
                    ' linear torque value at theta, while the head value comes from PumpQuadValue
                    ' instead.
                    If IsSpeedKnown = False Then
                        TorqueSlope = (.FB(NextIndex) - .FB(jInt)) / IncrementAngleRad
                        TorqueIntercept = .FB(NextIndex) - jInt * TorqueSlope * IncrementAngleRad
                    End If

                    ' PumpQuadValue with argument 1 gives the head value used in F1 and in the
                    ' stored H; argument 2 is used for BETA at the end of the step. HeadSlope from
                    ' the linear fit enters only the derivatives.
                    HeadCurveValue = PumpQuadValue(jct, thetaDeg, IncrementAngle, 1, 0)
                    HeadCurveValue = HeadCurveValue * .TransientPumpCH
                    If IsSpeedKnown = False Then
                        Tor = TorqueIntercept + TorqueSlope * theta
                    End If

                    ' alpha^2 + V^2 turns a normalized table value back into head or torque: alpha
                    ' 1 and V 0.5 give 1.25.
                    AlphaSqPlusVSq = dAlpha_dt_new ^ 2.0# + dV_dt_new ^ 2.0#

                    'set dynamic variables for appropriate solver
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ' F10 and F20 are the upstream and downstream section residuals. Each
                        ' takes VVSecNew plus the PSI-weighted net flow change times DeltaTime
                        ' over rho and subtracts RTM divided by the section head above vapor
                        ' pressure. New flows carry weight PSI and stored flows 1 - PSI; pump flow
                        ' is V times MR times the number of parallel pumps.
                        F10 = VVSecNewUp + (PSIValue * (dV_dt_new * .MR * .NumberParallelPumps - FlowUpSecNew) + (1 - PSIValue) * (FlowPumpOld - FlowUpSecNewOld)) * DeltaTime / .rho - RTMUp / (cp - BP * FlowUpSecNew - VaporPressureUp)
                        F20 = VVSecNewDn + (PSIValue * (FlowDnSecNew - dV_dt_new * .MR * .NumberParallelPumps) + (1 - PSIValue) * (FlowDnSecNewOld - FlowPumpOld)) * DeltaTime / .rho - RTMDn / (CM + BM * FlowDnSecNew - VaporPressureDn)
                        ' The section flows are separate unknowns here, so unlike the non-DGCM F1
                        ' there is no MR*V*(BP+BM) term. That dependence enters through m31 and
                        ' m32 instead.
                        F1 = cp - CM - Hf_Pump - (BP * FlowUpSecNew + BM * FlowDnSecNew) + .PR * AlphaSqPlusVSq * HeadCurveValue * .NumberSeriesPumps * PHpcFact
                        ' Jacobian rows are F10, F20, F1 and Lam; columns are upstream flow,
                        ' downstream flow, V and alpha. m11 is dF10/dQup, m13 is dF10/dV, m22 is
                        ' dF20/dQdn and m23 is dF20/dV. Entries with no variable are zero, which
                        ' the closed-form solve below relies on.
                        m11 = -BP * RTMUp / System.Math.Pow(VaporPressureUp - cp + BP * FlowUpSecNew, 2) - PSIValue * DeltaTime / .rho
                        m13 = PSIValue * DeltaTime * .MR * .NumberParallelPumps / .rho
                        m22 = BM * RTMDn / System.Math.Pow(CM - VaporPressureDn + BM * FlowDnSecNew, 2) + PSIValue * DeltaTime / .rho
                        m23 = -PSIValue * DeltaTime * .MR * .NumberParallelPumps / .rho
                        m31 = -BP
                        m32 = -BM
                    Else
                        ' Without DGCM, both section flows equal the pump flow, so the two
                        ' characteristic lines combine into MR*V*(parallel count)*(BP+BM). F1 is
                        ' zero when pump head closes the gap between cp - CM and the junction
                        ' loss.
                        F1 = cp - CM - Hf_Pump - .MR * dV_dt_new * .NumberParallelPumps * (BP + BM) + .PR * AlphaSqPlusVSq * HeadCurveValue * .NumberSeriesPumps
                    End If

                    If IsSpeedKnown = False Then

                        ' Lam is the torque residual: current torque (alpha^2 + V^2)*Tor plus
                        ' BETA, the torque saved at the end of the last step, minus CTorque times
                        ' the speed change. It is zero when the sum of old and new torque balances
                        ' the inertia term.
                        Lam = AlphaSqPlusVSq * Tor + .BETA - .CTorque * (.alpha - dAlpha_dt_new)

                        If MotorStartUpData = True Then
                            'get torque motor for speed and speed derivative
                            If StartupIter = 0 Then
                                ' StartupSpeedType selects how the motor torque table is indexed:
                                ' alpha times nr, alpha itself, or alpha times nr as a fraction of
                                ' SynchronousMotorSpeedRPM. Each derivative carries the same
                                ' factor by the chain rule, so dTorqueMotor_domega is per unit of
                                ' alpha.
                                Select Case .StartupSpeedType
                                    Case 0 'speed
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData0.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr), 1, True, .StartIndex, False) * .NumberSeriesPumps * .nr
                                    Case 1 'foot/sec
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(CSng(dAlpha_dt_new), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData0.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(dAlpha_dt_new), 1, True, .StartIndex, False) * .NumberSeriesPumps
                                    Case 2 '% of motor
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr / .SynchronousMotorSpeedRPM), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData0.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr / .SynchronousMotorSpeedRPM), 1, True, .StartIndex, False) * .NumberSeriesPumps * .nr / .SynchronousMotorSpeedRPM
                                End Select
                            Else 'StartupIter=1
                                Select Case .StartupSpeedType
                                    Case 0 'speed
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData1.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr), 1, True, .StartIndex, False) * .NumberSeriesPumps * .nr
                                    Case 1 'foot/sec
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CSng(dAlpha_dt_new), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData1.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(dAlpha_dt_new), 1, True, .StartIndex, False) * .NumberSeriesPumps
                                    Case 2 '% of motor
                                        TorqueMotorWOmegadt = JctObj(jct).TransientData1.GetInterpolatedValueSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr / .SynchronousMotorSpeedRPM), 1, False, 0, False, False, False) * .NumberSeriesPumps
                                        dTorqueMotor_domega = JctObj(jct).TransientData1.GetContinuousDerivativeInterpolatedDataSolverUnits(CSng(CSng(dAlpha_dt_new) * .nr / .SynchronousMotorSpeedRPM), 1, True, .StartIndex, False) * .NumberSeriesPumps * .nr / .SynchronousMotorSpeedRPM
                                End Select
                            End If

                            ' Subtracts the sum of the current and previous motor torque divided
                            ' by TR. The derivative dTorqueMotor_domega / TR then appears in Fx
                            ' and m44.
                            Lam -= (TorqueMotorWOmegadt + LastTorqueMotor) / .TR
                        End If

                    End If

                    'values used in Jacobian
                    Select Case .FourQuadDataAngleType
                        ' F is dF1/dV, Fy is dF1/dalpha, Fx is dLam/dalpha and Lamv is dLam/dV.
                        ' The HeadSlope and TorqueSlope terms come from the chain rule through
                        ' theta, which is why their signs differ between JCT_THETA and PUMP_THETA.
                        Case FourQuadAngleType.JCT_THETA
                            ' In the slope term, (alpha^2 + V^2) times dtheta/dV cancels to alpha,
                            ' which leaves PR*HeadSlope*alpha.
                            F = -.MR * .NumberParallelPumps * (BP + BM) + 2.0# * .PR * dV_dt_new * HeadCurveValue * .NumberSeriesPumps + .PR * HeadSlope * dAlpha_dt_new * .NumberSeriesPumps
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                                ' m33 and m34 are F and Fy without the (BP+BM) term, since that
                                ' term lives in m31 and m32. m43 and m44 match Lamv and Fx.
                                m33 = 2.0# * .PR * dV_dt_new * HeadCurveValue * .NumberSeriesPumps + .PR * HeadSlope * dAlpha_dt_new * .NumberSeriesPumps
                                m33 = PHpcFact * m33
                                If IsSpeedKnown = False Then
                                    m34 = (2.0# * .PR * dAlpha_dt_new * HeadCurveValue - .PR * HeadSlope * dV_dt_new) * .NumberSeriesPumps
                                    m34 = PHpcFact * m34
                                    m43 = 2.0# * dV_dt_new * Tor + TorqueSlope * dAlpha_dt_new
                                    m44 = 2.0# * dAlpha_dt_new * Tor - TorqueSlope * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                End If
                            End If
                            If IsSpeedKnown = False Then
                                Fy = (2.0# * .PR * dAlpha_dt_new * HeadCurveValue - .PR * HeadSlope * dV_dt_new) * .NumberSeriesPumps
                                Fx = 2.0# * dAlpha_dt_new * Tor - TorqueSlope * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                Lamv = 2.0# * dV_dt_new * Tor + TorqueSlope * dAlpha_dt_new
                            End If
                        Case FourQuadAngleType.PUMP_THETA
                            F = -.MR * .NumberParallelPumps * (BP + BM) + 2.0# * .PR * dV_dt_new * HeadCurveValue * .NumberSeriesPumps - .PR * HeadSlope * dAlpha_dt_new * .NumberSeriesPumps
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                                m33 = 2.0# * .PR * dV_dt_new * HeadCurveValue * .NumberSeriesPumps - .PR * HeadSlope * dAlpha_dt_new * .NumberSeriesPumps
                                m33 = PHpcFact * m33
                                If IsSpeedKnown = False Then
                                    m34 = (2.0# * .PR * dAlpha_dt_new * HeadCurveValue + .PR * HeadSlope * dV_dt_new) * .NumberSeriesPumps
                                    m34 = PHpcFact * m34
                                    m43 = 2.0# * dV_dt_new * Tor - TorqueSlope * dAlpha_dt_new
                                    m44 = 2.0# * dAlpha_dt_new * Tor + dV_dt_new * TorqueSlope + .CTorque - dTorqueMotor_domega / .TR
                                End If
                            End If
                            If IsSpeedKnown = False Then
                                Fy = (2.0# * .PR * dAlpha_dt_new * HeadCurveValue + .PR * HeadSlope * dV_dt_new) * .NumberSeriesPumps
                                Fx = 2.0# * dAlpha_dt_new * Tor + TorqueSlope * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                Lamv = 2.0# * dV_dt_new * Tor - TorqueSlope * dAlpha_dt_new
                            End If
                    End Select

                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then

                        If IsSpeedKnown = False Then
                            ' Solves the sparse 4x4 Newton system in closed form by Cramer's rule.
                            ' JacobianDet is the determinant, and the four numerators give the
                            ' corrections to upstream flow, downstream flow, V and alpha. A zero
                            ' determinant aborts the junction with an error.
                            JacobianDet = -m33 * m44 * m22 * m11 + m34 * m43 * m22 * m11 + m32 * m44 * m23 * m11 + m31 * m44 * m22 * m13
                            If JacobianDet = 0 Then
                                Debug.Assert(False)
                                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                                Exit Sub
                            End If
                            dFlowUpSec = (-m33 * m44 * m22 * F10 + m34 * m22 * (m43 * F10 - Lam * m13) + m44 * (m32 * m23 * F10 - m32 * F20 * m13 + F1 * m22 * m13)) / JacobianDet
                            dFlowDnSec = ((-m33 * m44 * F20 + m34 * m43 * F20 - m34 * Lam * m23 + F1 * m44 * m23) * m11 + m31 * m44 * (-m23 * F10 + F20 * m13)) / JacobianDet
                            dVelocity = (m31 * m44 * m22 * F10 + (m32 * m44 * F20 + m34 * Lam * m22 - F1 * m44 * m22) * m11) / JacobianDet
                            dAlphaSpeed = ((-m32 * m43 * F20 - m33 * Lam * m22 + F1 * m43 * m22 + m32 * Lam * m23) * m11 + m31 * m22 * (-m43 * F10 + Lam * m13)) / JacobianDet
                            dAlpha_dt_new = dAlpha_dt_new - dAlphaSpeed * relax
                        Else
                            ' With speed known, the torque row and the alpha column drop out,
                            ' leaving a 3x3 system. dAlphaSpeed is zero, so the alpha tests below
                            ' pass.
                            JacobianDet = -m33 * m22 * m11 + m32 * m23 * m11 + m31 * m22 * m13
                            If JacobianDet = 0 Then
                                Debug.Assert(False)
                                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                                Exit Sub
                            End If
                            dFlowUpSec = (-m33 * m22 * F10 + m32 * m23 * F10 - m32 * F20 * m13 + F1 * m22 * m13) / JacobianDet
                            dFlowDnSec = (-m31 * m23 * F10 - m33 * F20 * m11 + F1 * m23 * m11 + m31 * F20 * m13) / JacobianDet
                            dVelocity = (m31 * m22 * F10 + m32 * F20 * m11 - F1 * m22 * m11) / JacobianDet
                            dAlphaSpeed = 0.0#
                        End If

                        ' Newton update subtracts the correction times relax: with relax 0.5, half
                        ' the correction is applied. A closed integral check valve overrides V
                        ' back to zero.
                        FlowUpSecNew = FlowUpSecNew - dFlowUpSec * relax
                        FlowDnSecNew = FlowDnSecNew - dFlowDnSec * relax
                        If .IntegralCheckValveClosed = True Then
                            dV_dt_new = 0
                            dVelocity = 0
                        Else
                            dV_dt_new = dV_dt_new - dVelocity * relax
                        End If

                        ' Sums the absolute residuals. Above 1e10 the iteration is treated as
                        ' diverged, and itCount is pushed past XMAX to end the loop and reach the
                        ' retry logic.
                        Sumerr10 = System.Math.Abs(F10) + System.Math.Abs(F20) + System.Math.Abs(F1)

                        If Sumerr10 > 1.0E+10 Then
                            itCount = CLng(XMAX + 1)
                        End If

                        'Determine if the dynamic variables are converged on
                        If System.Math.Abs(dFlowUpSec) < PHerrcontrol Then ConvergedTests = 1
                        ' There are nine tests: the absolute and the relative size of each of the
                        ' four corrections, then the residual sum. A variable that is exactly zero
                        ' passes its relative test, and convergence needs all nine.
                        If FlowUpSecNew = 0 Or System.Math.Abs(dFlowUpSec) / System.Math.Abs(FlowUpSecNew) < PHerrcontrol Then ConvergedTests += 1
                        If System.Math.Abs(dFlowDnSec) < PHerrcontrol Then ConvergedTests += 1
                        If FlowDnSecNew = 0 Or System.Math.Abs(dFlowDnSec) / System.Math.Abs(FlowDnSecNew) < PHerrcontrol Then ConvergedTests += 1
                        If System.Math.Abs(dVelocity) < PHerrcontrol Then ConvergedTests += 1
                        If dV_dt_new = 0 Or System.Math.Abs(dVelocity) / System.Math.Abs(dV_dt_new) < PHerrcontrol Then ConvergedTests += 1
                        If System.Math.Abs(dAlphaSpeed) < PHerrcontrol Then ConvergedTests += 1
                        If dAlpha_dt_new = 0 Or System.Math.Abs(dAlphaSpeed) / System.Math.Abs(dAlpha_dt_new) < PHerrcontrol Then ConvergedTests += 1
                        If Sumerr10 <= PHerrcontrol Then ConvergedTests += 1

                        ' While relax is 1, a solution with negative head at either section is
                        ' rejected and iteration continues; if it then reaches XMAX, the relaxed
                        ' retries follow. VPUp and VPDn are set only here, and they decide the
                        ' write-back after the loop.
                        If ConvergedTests = 9 Then
                            VPUp = cp - BP * FlowUpSecNew
                            VPDn = CM + BM * FlowDnSecNew
                            If (VPUp < 0 Or VPDn < 0) And relax = 1 Then
                                ConvergedTests = 0
                            End If
                        End If
                    Else
                        ' For a closed check valve outside DGCM, V stays zero, so a one-variable
                        ' Newton step on the torque equation moves alpha alone.
                        If CheckValveClosed Then
                            If Fx <> 0.0# And IsSpeedKnown = False Then
                                dAlphaStep = -Lam / Fx
                                dAlpha_dt_new = dAlpha_dt_new + dAlphaStep
                            Else
                                dAlphaStep = 0.0#
                            End If
                        ElseIf IsSpeedKnown = False Then
                            ' Cramer's rule on the 2x2 head and torque system. dAlphaStep is the speed
                            ' step and dVStep is the flow step. A zero determinant gives a
                            ' zero speed step.
                            If Fy * Lamv - Fx * F <> 0.0# Then
                                dAlphaStep = (Lam * F - F1 * Lamv) / (Fy * Lamv - Fx * F)
                            Else
                                dAlphaStep = 0
                            End If
                            If F <> 0.0# Then
                                ' Back-substitutes the speed step into F1 + F*dV + Fy*dalpha = 0
                                ' to get the flow step.
                                dVStep = -F1 / F - dAlphaStep * Fy / F
                            Else
                                dVStep = 0.0#
                            End If
                            dAlpha_dt_new = dAlpha_dt_new + dAlphaStep
                        Else
                            ' With speed known, a one-variable Newton step on the head equation
                            ' alone.
                            dVStep = -F1 / F
                        End If
                        dV_dt_new = dV_dt_new + dVStep
                        If .IntegralCheckValveClosed Then
                            dV_dt_new = 0.0#
                            dVStep = 0.0#
                        End If
                    End If

                    FlowConverged = False
                    ' A step passes if its size is within StepTolerance, or, for values above 1 in
                    ' magnitude, within StepTolerance relative to the value: V = 50 accepts a step
                    ' up to 0.05.
                    If System.Math.Abs(dVStep) <= StepTolerance Then
                        FlowConverged = True
                    ElseIf System.Math.Abs(dV_dt_new) > 1.0# Then
                        If System.Math.Abs(dVStep / dV_dt_new) <= StepTolerance Then FlowConverged = True
                    End If

                    If IsSpeedKnown = False Then
                        SpeedConverged = False
                        If System.Math.Abs(dAlphaStep) <= StepTolerance Then
                            SpeedConverged = True
                        ElseIf System.Math.Abs(dAlpha_dt_new) > 1.0# Then
                            If System.Math.Abs(dAlphaStep / dAlpha_dt_new) <= StepTolerance Then SpeedConverged = True
                        End If
                    End If

                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ' The DGCM path decides convergence only from ConvergedTests. FlowConverged and SpeedConverged
                        ' are not used there.
                        If ConvergedTests = 9 Then IterationConverged = True
                    Else
                        If FlowConverged And SpeedConverged Then IterationConverged = True
                    End If

                Loop Until IterationConverged = True Or itCount > XMAX

                ' Out of iterations: DGCM retries up to twice with heavier relaxation, then
                ' accepts the result if the residual sum is below PHerr. Any other case records
                ' the error and returns before the junction or pipes are written.
                If itCount > XMAX Then
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM And errorLoopCount < 2 Then
                        errorLoopCount = errorLoopCount + 1
                        GoTo loop1
                    ElseIf ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM And Sumerr10 < PHerr Then
                    Else
                        Debug.Assert(False)
                        SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                        Exit Sub
                    End If
                End If

                ' Recomputes the angle from the converged V and alpha, using the same conventions
                ' as inside the loop.
                If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                    thetaDeg = 0.0#
                    theta = 0.0#
                ElseIf .FourQuadDataAngleType = FourQuadAngleType.JCT_THETA Then
                    theta = 3.1415927 + CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                ElseIf .FourQuadDataAngleType = FourQuadAngleType.PUMP_THETA Then
                    theta = CommonNumbers.ATAN2(dAlpha_dt_new, dV_dt_new)

                    If theta < 0.0# Then
                        theta = theta + 2.0# * 3.1415927
                    End If
                End If

                thetaDeg = 180.0# / 3.1415927 * theta

                NextJInt = VB.Int(thetaDeg / IncrementAngle) + 1

                ' A move of one segment with the angle changed by less than 0.001 degrees is a
                ' solution on the shared boundary and is accepted. With a 5-degree increment,
                ' linearizing at 39.9996 in segment 8 and ending at 40.0003 in segment 9 counts as
                ' converged.
                If System.Math.Abs(NextJInt - jInt) = 1 And System.Math.Abs(thetaDeg - LinearizedThetaDeg) < 0.001 Then
                    jInt = NextJInt
                End If
            Loop Until NextJInt = jInt Or SegmentLoopCount > MaxSegmentLoops

            If SegmentLoopCount > MaxSegmentLoops Then
                'Program encountered a problem - Store error and notify user.
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                Exit Sub
            End If

            ' If the pump would turn backwards when that is not allowed, the whole solve is rerun
            ' with speed pinned at zero. This happens only once, since NumPumpSolverLoops is then
            ' 1.
            If dAlpha_dt_new < 0.0# And .BackwardsRotationAllowed = False And NumPumpSolverLoops = 0 Then
                KnownSpeedDecimal = 0.0#
                IsSpeedKnown = True
                NumPumpSolverLoops = NumPumpSolverLoops + 1
                GoTo loop1
            End If

            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                ' If both section heads are positive, the solved flows go to the far section ends,
                ' and the pump flow (V times MR times parallel count) goes to both pipe ends at
                ' the pump. Otherwise JctCalcLosslessDGCM solves the junction, and V is recovered
                ' from the downstream pipe's inlet flow.
                If VPUp > 0 And VPDn > 0 Then
                    PipeObj(Upipe).FlowUpSecNew(UPsec) = FlowUpSecNew
                    PipeObj(Dpipe).FlowDnSecNew(DPsec) = FlowDnSecNew
                    PipeObj(Upipe).FlowDnSecNew(UPsec) = dV_dt_new * .MR * .NumberParallelPumps
                    PipeObj(Dpipe).FlowUpSecNew(DPsec) = dV_dt_new * .MR * .NumberParallelPumps
                Else 'Calculate Losslessy
                    JctCalcLosslessDGCM(jct, True, 1.0#)
                    dV_dt_new = PipeObj(Dpipe).FlowUpSecNew(DPsec) / (.MR * .NumberParallelPumps)
                End If
            End If

            'store old values prior to updates (end of timestep)
            If UpdateLastStepVals Then
                ' The solution becomes junction state only when UpdateLastStepVals is set. The
                ' shifted old values feed the next step's extrapolated guess.
                .AlphaOld = .alpha
                .alpha = dAlpha_dt_new
                .VOld = .V
                .V = dV_dt_new

                If IsSpeedKnown = False Then
                    ' BETA is the torque at the new state and is carried into the next step's Lam.
                    ' With speed known there is no torque balance, so it is zero.
                    .BETA = PumpQuadValue(jct, thetaDeg, IncrementAngle, 2, 0) * (.alpha ^ 2.0# + .V ^ 2.0#)
                Else
                    .BETA = 0
                End If
                ' Stored head is the table value times alpha^2 + V^2, scaled by TransientPumpCH
                ' and the series count, as in F1.
                .H = PumpQuadValue(jct, thetaDeg, IncrementAngle, 1, 0) * (.alpha ^ 2.0# + .V ^ 2.0#)
                .H = .H * .TransientPumpCH * .NumberSeriesPumps

                .ThetaDegrees = thetaDeg
                .ThetaRad = thetaDeg / (180.0# / 3.1415927)

                ' This step's motor torque becomes LastTorqueMotor for the next step's torque sum.
                If MotorStartUpData Then
                    .LastTorqueMotor = TorqueMotorWOmegadt
                Else
                    .LastTorqueMotor = 0.0#
                End If
            End If

        End With

    End Sub


    ''' <summary>
    ''' Sets the turbine gate opening for the current time, then solves the junction. The control
    ''' value is a fraction, called with InitialGateOpenPercent/100, and is converted to percent. At
    ''' or below zero the gates count as closed, and above 100 the opening is limited to 100. Speed
    ''' is treated as known only at time zero.
    ''' </summary>
    Private Sub TurbineJctCalc(JctIndex As Integer, CurrentTime As Single)
        Dim HeadData() As Double
        Dim TorqueData() As Double
        Dim SpeedIsKnown As Boolean
        Dim GatesClosed As Boolean


        With JctObj(JctIndex).JTurbine
            .GateOpenPercent = SolveMod.GetControlParameterValue(JctIndex, CurrentTime, .InitialGateOpenPercent / 100, -1, -1, False, False, False, 1, 0) * 100

            GatesClosed = (.GateOpenPercent <= 0.0#)

            SpeedIsKnown = (CurrentTime = 0.0#) 'known at initial condition

            If .GateOpenPercent > 100.0# Then
                .GateOpenPercent = 100.0#
            End If

            ' Head and torque tables for the current opening come from GetInterpolatedFourQuadData
            ' and are passed to the iteration by reference.
            .GetInterpolatedFourQuadData(.GateOpenPercent, HeadData, TorqueData)

            TurbineFourQuadIteration(JctIndex, CurrentTime, HeadData, TorqueData, SpeedIsKnown, GatesClosed)
        End With
    End Sub



    ''' <summary>
    ''' Turbine counterpart of the pump iteration, without cavitation coupling. It applies Newton
    ''' steps to the head residual Hsolve and, unless speed is known, the torque residual Tsolve,
    ''' inside a segment loop over the gate-dependent tables. On success it always stores the new
    ''' state and hands the flow to UpdateData_KnownFlow.
    ''' </summary>
    Private Sub TurbineFourQuadIteration(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef HeadData() As Double, ByRef TorqueData() As Double, Optional SpeedIsKnown As Boolean = False, Optional GatesAreClosed As Boolean = False)
        'iterative solution for turbine characteristics un-normalized 4Q eqs
        Dim GP As Double
        Dim GM As Double
        Dim BeP As Double
        Dim BeM As Double
        Dim thetaDeg As Double
        Dim theta As Double
        Dim FinalJInt As Integer
        Dim jInt As Integer
        Dim NextJInt As Integer
        Dim LinearizedThetaDeg As Double
        Dim dAlpha_dt_new As Double
        Dim dV_dt_new As Double
        Dim HeadSlope As Double
        Dim HeadIntercept As Double
        Dim TorqueSlope As Double
        Dim TorqueIntercept As Double
        Dim HeadValue As Double
        Dim TorqueValue As Double
        Dim AlphaSqPlusVSq As Double
        Dim Hsolve As Double
        Dim dHdV As Double
        Dim Tsolve As Double
        Dim f1 As Double
        Dim K1 As Double
        Dim K2 As Double
        Dim dAlphaStep As Double
        Dim dVStep As Double
        Dim TurbineFlow As Double
        Dim itCount As Long
        Dim SegmentLoopCount As Long
        Dim itConv1 As Boolean
        Dim itConv2 As Boolean
        Dim Upipe As Integer
        Dim Dpipe As Integer
        Dim UPsec As Integer
        Dim DPsec As Integer
        Dim StepTolerance As Single
        Dim XMAX As Double
        Dim MaxSegmentLoops As Integer
        Dim RotationIncrement As Double
        Dim RotationIncrementRad As Double
        Dim JctHydroDP As Single


        GetConnectingPipeSectionNums(jct, Upipe, UPsec, Dpipe, DPsec)
        ' GP and BeP describe the upstream section and GM and BeM the downstream one, in the same
        ' roles as cp, BP, CM and BM in the pump routine.
        GetCharacteristicConstants(Upipe, UPsec, Dpipe, DPsec, GP, GM, BeP, BeM)

        ' The step tolerance is tighter than the pump routine's 0.001, and no relaxation is
        ' applied here.
        StepTolerance = 0.000001
        XMAX = 1000
        MaxSegmentLoops = 1000
        itCount = 0
        SegmentLoopCount = 0
        dAlphaStep = 0
        dVStep = 0
        itConv2 = False
        itConv1 = False


        With JctObj(jct).JTurbine
            ' Table points are spaced 90/NumDataPoints degrees apart, so 45 points give 2 degrees.
            RotationIncrement = 90.0# / .WH.NumDataPoints
            RotationIncrementRad = RotationIncrement / (180.0# / 3.1415927)

            JctHydroDP = SolveMod.DP_JctHydro(jct)

            ' Starting guesses are extrapolated linearly from the last two steps, as in the pump
            ' routine.
            dV_dt_new = 2.0# * .V - .VOld
            dAlpha_dt_new = 2.0# * .Alpha - .AlphaOld


            Do
                SegmentLoopCount = SegmentLoopCount + 1
                itCount = 0

                Do
                    itCount = itCount + 1
                    If GatesAreClosed = False Then
                        'get the angle theta (thetaDeg in degrees) for use in 4Q eqn.
                        If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                            thetaDeg = 0.0#
                            theta = 0.0#
                        Else
                            ' theta is ATAN2(V, alpha) with no shift, and the tables are indexed
                            ' from this angle directly.
                            theta = CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                        End If

                        thetaDeg = 180.0# / 3.1415927 * theta

                        jInt = VB.Int(thetaDeg / RotationIncrement) + 1
                        LinearizedThetaDeg = thetaDeg
                        NextJInt = jInt + 1

                        ' Angles past the table use the last segment, extended linearly.
                        If NextJInt > .WH.NumDataPoints Then
                            NextJInt = .WH.NumDataPoints
                            jInt = NextJInt - 1
                        End If
                        ' Angles below the table use the first segment, extended.
                        If jInt < 1 Then
                            jInt = 1
                            NextJInt = 2
                        End If
                    Else
                        ' Closed gates force zero flow and evaluate the tables on the first
                        ' segment at theta 0, so only speed can still change.
                        dV_dt_new = 0.0#
                        thetaDeg = 0.0#
                        theta = 0.0#
                        jInt = 1
                        NextJInt = 2
                    End If

                    ' Linear fits per radian over the chosen segment. Unlike in the pump routine,
                    ' both the head and torque values used during iteration come from these fits.
                    HeadSlope = (HeadData(NextJInt) - HeadData(jInt)) / RotationIncrementRad
                    HeadIntercept = HeadData(NextJInt) - jInt * HeadSlope * RotationIncrementRad
                    TorqueSlope = (TorqueData(NextJInt) - TorqueData(jInt)) / RotationIncrementRad
                    TorqueIntercept = TorqueData(NextJInt) - jInt * TorqueSlope * RotationIncrementRad

                    HeadValue = HeadIntercept + HeadSlope * theta
                    TorqueValue = TorqueIntercept + TorqueSlope * theta

                    AlphaSqPlusVSq = dAlpha_dt_new ^ 2.0# + dV_dt_new ^ 2.0#

                    ' Hsolve is zero when the turbine head term matches GP - GM minus the junction
                    ' drop and the characteristic term MR*V*(BeP+BeM). dHdV is its derivative in
                    ' V.
                    Hsolve = .PR * AlphaSqPlusVSq * HeadValue - (GP - GM - JctHydroDP - .MR * dV_dt_new * (BeP + BeM))
                    dHdV = .MR * (BeP + BeM) + 2.0# * .PR * dV_dt_new * HeadValue + .PR * HeadSlope * dAlpha_dt_new

                    If SpeedIsKnown = False Then
                        ' Tsolve is the torque balance, with partial derivatives K1 in alpha and
                        ' K2 in V; f1 is dHsolve/dalpha. The speed step comes from Cramer's rule
                        ' on the 2x2 system, and the flow step from back-substitution below.
                        Tsolve = .CTorque * (dAlpha_dt_new - .Alpha) - .BETA - AlphaSqPlusVSq * TorqueValue
                        f1 = -.PR * HeadSlope * dV_dt_new + 2.0# * .PR * dAlpha_dt_new * HeadValue
                        K1 = -2.0# * dAlpha_dt_new * TorqueValue + TorqueSlope * dV_dt_new + .CTorque
                        K2 = -2.0# * dV_dt_new * TorqueValue - TorqueSlope * dAlpha_dt_new

                        If f1 * K2 - K1 * dHdV <> 0.0# Then
                            dAlphaStep = (Tsolve * dHdV - Hsolve * K2) / (f1 * K2 - K1 * dHdV)
                        Else
                            dAlphaStep = 0.0#
                        End If

                        dAlpha_dt_new = dAlpha_dt_new + dAlphaStep
                        ' Speed is held at zero or above, so in this solve the turbine never turns
                        ' backwards.
                        If dAlpha_dt_new < 0.0# Then
                            dAlpha_dt_new = 0.0#
                        End If

                        itConv2 = False
                        If Math.Abs(dAlphaStep) <= StepTolerance Then
                            itConv2 = True
                        ElseIf Math.Abs(dAlpha_dt_new) > 1.0# Then
                            If Math.Abs(dAlphaStep / dAlpha_dt_new) <= StepTolerance Then
                                itConv2 = True
                            End If
                        End If
                    Else
                        ' With speed known, dAlphaStep stays zero, so only the head equation moves V.
                        itConv2 = True
                    End If

                    If GatesAreClosed = False Then
                        If dHdV <> 0 Then
                            ' Back-substitutes into Hsolve + dHdV*dV + f1*dalpha = 0. A zero dHdV
                            ' leaves V unchanged.
                            dVStep = -Hsolve / dHdV - dAlphaStep * f1 / dHdV
                        Else
                            dVStep = 0.0#
                        End If

                        dV_dt_new = dV_dt_new + dVStep

                        itConv1 = False
                        If Math.Abs(dVStep) <= StepTolerance Then
                            itConv1 = True
                        ElseIf Math.Abs(dV_dt_new) > 1.0# Then
                            If Math.Abs(dVStep / dV_dt_new) <= StepTolerance Then itConv1 = True
                        End If
                    Else
                        dVStep = 0.0#
                        dV_dt_new = 0.0#
                        itConv1 = True
                    End If

                Loop Until (itConv2 = True And itConv1 = True) Or itCount > XMAX

                ' Exceeding XMAX records the error and returns before any junction value is
                ' written.
                If itCount > XMAX Then
                    Debug.Assert(False)
                    SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                    Exit Sub
                End If

                If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                    thetaDeg = 0.0#
                    theta = 0.0#
                Else
                    theta = CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                End If

                thetaDeg = 180.0# / 3.1415927 * theta

                ' Finds the segment of the converged angle, clamped below at 1 as in the segment
                ' selection. A change of one segment within 0.001 degrees is accepted as a
                ' boundary solution.
                FinalJInt = VB.Int(thetaDeg / RotationIncrement) + 1
                If FinalJInt < 1 Then FinalJInt = 1

                If Math.Abs(FinalJInt - jInt) = 1 And Math.Abs(thetaDeg - LinearizedThetaDeg) < 0.001 Then
                    jInt = FinalJInt
                End If
            Loop Until FinalJInt = jInt Or SegmentLoopCount > MaxSegmentLoops

            If SegmentLoopCount > MaxSegmentLoops Then
                'Program encountered a problem - Store error and notify user.
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                Exit Sub
            End If


            'Store new calculated values at JCT

            'store old values prior to updates (end of timestep)
            .AlphaOld = .Alpha
            ' Turbine state is updated here without the UpdateLastStepVals check used in the pump
            ' routine.
            .Alpha = dAlpha_dt_new

            .VOld = .V
            .V = dV_dt_new

            ' BETA is recomputed from the final linear torque fit and carried into the next step's
            ' Tsolve.
            TorqueSlope = (TorqueData(NextJInt) - TorqueData(jInt)) / RotationIncrementRad
            TorqueIntercept = TorqueData(NextJInt) - jInt * TorqueSlope * RotationIncrementRad
            TorqueValue = TorqueIntercept + TorqueSlope * theta
            .BETA = TorqueValue * (.Alpha ^ 2.0# + .V ^ 2.0#)

            ' H is TurbineQuadValue at theta in radians, times alpha^2 + V^2, with no series or CH
            ' scaling here.
            .H = TurbineQuadValue(jct, theta, RotationIncrementRad, 1, HeadData, TorqueData, 0) * (.Alpha ^ 2.0# + .V ^ 2.0#)

            .ThetaDegrees = thetaDeg
            .ThetaRad = thetaDeg / (180.0# / 3.1415927)

            'Store new calculated flow at the JCT
            TurbineFlow = .MR * .V
            ' Junction flow is V times MR, with no parallel count. It is handed to
            ' UpdateData_KnownFlow and kept with the speed as LastTurbineFlow and
            ' LastTurbineSpeed.
            UpdateData_KnownFlow(jct, TurbineFlow, False, 0, 0, False, True)

            .LastTurbineFlow = TurbineFlow
            .LastTurbineSpeed = .Alpha

        End With

    End Sub

End Module
