Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Solves one time step at a pump junction by Newton iteration on the head balance and the
    ''' torque balance, giving new flow (dV_dt_new) and new speed (dAlpha_dt_new). With the DGCM
    ''' cavitation model it also solves the two adjacent cavity-volume equations at the same time.
    ''' On failure it sets SolveMod.TransientSolverError and exits before any state is stored.
    ''' IsSpeedKnown and KnownSpeedDecimal are ByRef and can be changed for the caller (see the
    ''' backward-rotation rerun).
    ''' </summary>
    Private Sub PumpFourQuadIteration(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef cp As Double, ByRef CM As Double, ByRef BP As Double, ByRef BM As Double, Optional ByRef IsSpeedKnown As Boolean = False, Optional ByRef KnownSpeedDecimal As Double = 0.0)

        Dim dAlpha_dt_new As Double
        Dim theta As Double
        Dim Beta As Double
        Dim AlphaK As Double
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
        Dim STOP_Renamed As Boolean
        Dim FlowUpSecNew As Double
        Dim FlowUpSecNewOld As Double
        Dim FlowDnSecNew As Double
        Dim FlowDnSecNewOld As Double
        Dim FlowPumpOld As Double
        Dim VVSecNewUp As Double
        Dim VVSecNewDn As Double
        Dim RTMafter As Double
        Dim RTNafter As Double
        Dim PSIValue As Single
        Dim F10 As Double
        Dim F20 As Double
        Dim m11 As Double
        Dim m12v0 As Double
        Dim m22 As Double
        Dim m21v As Double
        Dim dQ21v0 As Double
        Dim dQ20A As Double
        Dim Cxy As Double
        Dim Cyx As Double
        Dim Cyy As Double
        Dim dQ207v As Double
        Dim PHmefter As Double
        Dim PHnefter As Double
        Dim PipeSectionUp As Integer
        Dim PipeSectionDn As Integer
        Dim PipeSectionJ As Long
        Dim stepv As Long
        Dim PHerrcontrol As Double
        Dim PHpcFact As Single
        Dim VPUp As Double
        Dim VPDn As Double
        Dim errorLoopCount As Integer
        Dim Sumerr10 As Double
        Dim PHerr As Double
        Dim itCount As Long
        Dim AnotherCounter As Long
        Dim dV_dt_new As Double
        Dim Q As Double
        Dim G As Double
        Dim jInt As Integer
        Dim NextJInt As Integer
        Dim cx As Double
        Dim TK As Double
        Dim F1 As Double
        Dim IncrementAngle As Double
        Dim IncrementAngleRad As Double
        Dim x1 As Single
        Dim XMAX As Double
        Dim icm As Integer
        Dim Hf_Pump As Single
        Dim QVK As Double
        Dim QLast As Double
        Dim incTorqueSpeed As Double
        Dim Fourder As Double
        Dim NextIndex As Integer
        Dim SpeedConverged As Boolean
        Dim it2 As Boolean
        Dim MotorStartUpData As Boolean
        Dim NumPumpSolverLoops As Integer
        Dim stopFCT As Boolean
        Dim dFlowUpSec As Double
        Dim dFlowDnSec As Double
        Dim dVelocity As Double
        Dim dAlphaSpeed As Double
        Dim dX As Double
        Dim itv As Integer
        Dim relax As Single = 1.0F

        NumPumpSolverLoops = 0

' Re-entry point for two retries. A DGCM pass that does not converge comes back here with heavier
' relaxation. A solution that turns backwards comes back here with speed fixed at zero.
' errorLoopCount and NumPumpSolverLoops are not reset here, so each retry is limited.
loop1:
        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            GetConnectingPipeSectionNums(jct, PipeSectionUp, PipeSectionJ, PipeSectionDn, stepv)
            PSIValue = ComponentData.TransientControl.PSI
            PHerrcontrol = 1.0E-7
            PHpcFact = 1
            PHerr = 1.0E-5
            With PipeObj(PipeSectionUp)
                RTMafter = .RTM(PipeSectionJ)
                VVSecNewUp = .VVSecNew(PipeSectionJ)
                PHmefter = .vp(1)
                FlowUpSecNewOld = .FlowUpSecNew(PipeSectionJ)
                FlowUpSecNew = FlowUpSecNewOld
            End With
            With PipeObj(PipeSectionDn)
                RTNafter = .RTM(stepv)
                VVSecNewDn = .VVSecNew(stepv)
                PHnefter = .vp(1)
                FlowDnSecNewOld = .FlowDnSecNew(stepv)
                FlowDnSecNew = FlowDnSecNewOld
                FlowPumpOld = .FlowUpSecNew(stepv)
            End With
        End If

        x1 = 0.001
        XMAX = 1000
        icm = 1000
        ' Relaxation schedule by retry number: full steps first, then 0.5 with 2000 passes, then
        ' 0.1 with 10000 passes.
        Select Case errorLoopCount
            Case 1
                relax = 0.5
                XMAX = 2000
            Case 2
                relax = 0.1
                XMAX = 10000
        End Select

        itCount = 0
        AnotherCounter = 0
        QLast = 0
        incTorqueSpeed = 0
        SpeedConverged = False
        it2 = False

        With JctObj(jct).JPump

            If IsSpeedKnown Then
                dAlpha_dt_new = KnownSpeedDecimal
                SpeedConverged = True
            Else
                IsSpeedKnown = False
            End If

            IncrementAngle = .AngleIncr
            ' Degrees to radians. For example, 5 degrees becomes 0.0873 rad.
            IncrementAngleRad = IncrementAngle / (180.0# / 3.1415927)

            Hf_Pump = SolveMod.DP_JctHydro(jct)

            'get fc_da's for motor startup
            MotorStartUpData = False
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
            stopFCT = False
            ' A fully closed integral check valve keeps pump flow at zero for the whole step.
            If .IntegralCheckValveClosed = True Then
                dV_dt_new = 0.0#
                stopFCT = True
            End If

            'initial guess for new angular speed
            If IsSpeedKnown = False Then
                dAlpha_dt_new = 2.0# * .alpha - .AlphaOld
            End If

            Do
                AnotherCounter = AnotherCounter + 1

                itCount = 0
                STOP_Renamed = False

                Do
                    itCount = itCount + 1
                    itv = 0

                    ' At zero flow and zero speed the angle is undefined, so it is set to zero.
                    If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                        Q = 0.0#
                        theta = 0.0#
                    ElseIf .FourQuadDataAngleType = FourQuadAngleType.JCT_THETA Then
                        theta = 3.1415927 + CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                    ElseIf .FourQuadDataAngleType = FourQuadAngleType.PUMP_THETA Then
                        theta = CommonNumbers.ATAN2(dAlpha_dt_new, dV_dt_new)
                        ' Negative angles are moved up by one full turn.
                        If theta < 0.0# Then theta = theta + 2.0# * 3.1415927
                    End If

                    Q = 180.0# / 3.1415927 * theta
                    ' Segment index is 1-based. For example, Q = 37 degrees with a 5-degree
                    ' increment gives Int(7.4)+1 = 8, the segment from FH(8) to FH(9). Past the
                    ' last point, NextIndex wraps to 1 to close the circle.
                    jInt = VB.Int(Q / IncrementAngle) + 1
                    G = Q
                    NextIndex = jInt + 1
                    If jInt >= .NumAngleIncr + 1 Then NextIndex = 1
                    ' Linear fit over the segment. TK is the slope per radian, and cx is the
                    ' intercept extended back to theta = 0, since FH(NextIndex) sits at jInt
                    ' increments.
                    TK = (.FH(NextIndex) - .FH(jInt)) / IncrementAngleRad
                    cx = .FH(NextIndex) - jInt * TK * IncrementAngleRad
                    If IsSpeedKnown = False Then
                        AlphaK = (.FB(NextIndex) - .FB(jInt)) / IncrementAngleRad
                        Beta = .FB(NextIndex) - jInt * AlphaK * IncrementAngleRad
                    End If

                    QVK = PumpQuadValue(jct, Q, IncrementAngle, 1, 0)
                    QVK = QVK * .TransientPumpCH
                    If IsSpeedKnown = False Then
                        Tor = Beta + AlphaK * theta
                    End If

                    Fourder = dAlpha_dt_new ^ 2.0# + dV_dt_new ^ 2.0#

                    'set dynamic variables for appropriate solver
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ' Cavity-volume residuals for the pipe ends on each side of the pump.
                        ' PSIValue weights new-step against old-step flow differences. For
                        ' example, PSI = 1 uses only new flows.
                        F10 = VVSecNewUp + (PSIValue * (dV_dt_new * .MR * .NumberParallelPumps - FlowUpSecNew) + (1 - PSIValue) * (FlowPumpOld - FlowUpSecNewOld)) * DeltaTime / .rho - RTMafter / (cp - BP * FlowUpSecNew - PHmefter)
                        F20 = VVSecNewDn + (PSIValue * (FlowDnSecNew - dV_dt_new * .MR * .NumberParallelPumps) + (1 - PSIValue) * (FlowDnSecNewOld - FlowPumpOld)) * DeltaTime / .rho - RTNafter / (CM + BM * FlowDnSecNew - PHnefter)
                        ' Head balance residual. The pump head term is the normalized curve value
                        ' times (alpha^2 + V^2), scaled by PR and the number of series pumps.
                        F1 = cp - CM - Hf_Pump - (BP * FlowUpSecNew + BM * FlowDnSecNew) + .PR * Fourder * QVK * .NumberSeriesPumps * PHpcFact
                        m11 = -BP * RTMafter / System.Math.Pow(PHmefter - cp + BP * FlowUpSecNew, 2) - PSIValue * DeltaTime / .rho
                        m12v0 = PSIValue * DeltaTime * .MR * .NumberParallelPumps / .rho
                        m22 = BM * RTNafter / System.Math.Pow(CM - PHnefter + BM * FlowDnSecNew, 2) + PSIValue * DeltaTime / .rho
                        m21v = -PSIValue * DeltaTime * .MR * .NumberParallelPumps / .rho
                        dQ21v0 = -BP
                        dQ20A = -BM
                    Else
                        F1 = cp - CM - Hf_Pump - .MR * dV_dt_new * .NumberParallelPumps * (BP + BM) + .PR * Fourder * QVK * .NumberSeriesPumps
                    End If

                    If IsSpeedKnown = False Then

                        ' Torque residual. .BETA is the previous step's hydraulic torque, so new
                        ' and old torque are summed. CTorque times the speed change is the inertia
                        ' term.
                        Lam = Fourder * Tor + .BETA - .CTorque * (.alpha - dAlpha_dt_new)

                        If MotorStartUpData = True Then
                            'get torque motor for speed and speed derivative
                            If StartupIter = 0 Then
                                Select Case .StartupSpeedType
                                    Case 0 'speed
                                        ' The curve abscissa depends on StartupSpeedType: speed
                                        ' times nr, raw speed, or speed times nr over synchronous
                                        ' speed. The derivative is multiplied by the same factor
                                        ' (chain rule).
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

                            ' Motor torque is also summed over the new and previous step. The
                            ' previous value comes from .LastTorqueMotor.
                            Lam -= (TorqueMotorWOmegadt + LastTorqueMotor) / .TR
                        End If

                    End If

                    'values used in Jacobian
                    Select Case .FourQuadDataAngleType
                        Case FourQuadAngleType.JCT_THETA
                            F = -.MR * .NumberParallelPumps * (BP + BM) + 2.0# * .PR * dV_dt_new * QVK * .NumberSeriesPumps + .PR * TK * dAlpha_dt_new * .NumberSeriesPumps
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                                Cxy = 2.0# * .PR * dV_dt_new * QVK * .NumberSeriesPumps + .PR * TK * dAlpha_dt_new * .NumberSeriesPumps
                                Cxy = PHpcFact * Cxy
                                If IsSpeedKnown = False Then
                                    Cyx = (2.0# * .PR * dAlpha_dt_new * QVK - .PR * TK * dV_dt_new) * .NumberSeriesPumps
                                    Cyx = PHpcFact * Cyx
                                    Cyy = 2.0# * dV_dt_new * Tor + AlphaK * dAlpha_dt_new
                                    dQ207v = 2.0# * dAlpha_dt_new * Tor - AlphaK * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                End If
                            End If
                            If IsSpeedKnown = False Then
                                Fy = (2.0# * .PR * dAlpha_dt_new * QVK - .PR * TK * dV_dt_new) * .NumberSeriesPumps
                                Fx = 2.0# * dAlpha_dt_new * Tor - AlphaK * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                Lamv = 2.0# * dV_dt_new * Tor + AlphaK * dAlpha_dt_new
                            End If
                        ' The terms differ in sign from JCT_THETA because here theta is
                        ' ATAN2(alpha, V) rather than ATAN2(V, alpha), which reverses the sign of
                        ' dtheta/dV and dtheta/dalpha.
                        Case FourQuadAngleType.PUMP_THETA
                            F = -.MR * .NumberParallelPumps * (BP + BM) + 2.0# * .PR * dV_dt_new * QVK * .NumberSeriesPumps - .PR * TK * dAlpha_dt_new * .NumberSeriesPumps
                            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                                Cxy = 2.0# * .PR * dV_dt_new * QVK * .NumberSeriesPumps - .PR * TK * dAlpha_dt_new * .NumberSeriesPumps
                                Cxy = PHpcFact * Cxy
                                If IsSpeedKnown = False Then
                                    Cyx = (2.0# * .PR * dAlpha_dt_new * QVK + .PR * TK * dV_dt_new) * .NumberSeriesPumps
                                    Cyx = PHpcFact * Cyx
                                    Cyy = 2.0# * dV_dt_new * Tor - AlphaK * dAlpha_dt_new
                                    dQ207v = 2.0# * dAlpha_dt_new * Tor + dV_dt_new * AlphaK + .CTorque - dTorqueMotor_domega / .TR
                                End If
                            End If
                            If IsSpeedKnown = False Then
                                Fy = (2.0# * .PR * dAlpha_dt_new * QVK + .PR * TK * dV_dt_new) * .NumberSeriesPumps
                                Fx = 2.0# * dAlpha_dt_new * Tor + AlphaK * dV_dt_new + .CTorque - dTorqueMotor_domega / .TR
                                Lamv = 2.0# * dV_dt_new * Tor - AlphaK * dAlpha_dt_new
                            End If
                    End Select

                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then

                        If IsSpeedKnown = False Then
                            ' Determinant of the 4x4 Newton system for upstream flow, downstream
                            ' flow, velocity and speed. If it is zero no step exists, so an error
                            ' is reported and nothing is stored.
                            dX = -Cxy * dQ207v * m22 * m11 + Cyx * Cyy * m22 * m11 + dQ20A * dQ207v * m21v * m11 + dQ21v0 * dQ207v * m22 * m12v0
                            If dX = 0 Then
                                Debug.Assert(False)
                                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                                Exit Sub
                            End If
                            dFlowUpSec = (-Cxy * dQ207v * m22 * F10 + Cyx * m22 * (Cyy * F10 - Lam * m12v0) + dQ207v * (dQ20A * m21v * F10 - dQ20A * F20 * m12v0 + F1 * m22 * m12v0)) / dX
                            dFlowDnSec = ((-Cxy * dQ207v * F20 + Cyx * Cyy * F20 - Cyx * Lam * m21v + F1 * dQ207v * m21v) * m11 + dQ21v0 * dQ207v * (-m21v * F10 + F20 * m12v0)) / dX
                            dVelocity = (dQ21v0 * dQ207v * m22 * F10 + (dQ20A * dQ207v * F20 + Cyx * Lam * m22 - F1 * dQ207v * m22) * m11) / dX
                            dAlphaSpeed = ((-dQ20A * Cyy * F20 - Cxy * Lam * m22 + F1 * Cyy * m22 + dQ20A * Lam * m21v) * m11 + dQ21v0 * m22 * (-Cyy * F10 + Lam * m12v0)) / dX
                            dAlpha_dt_new = dAlpha_dt_new - dAlphaSpeed * relax
                        Else
                            ' With speed fixed, the speed row and column drop out, leaving a 3x3
                            ' system.
                            dX = -Cxy * m22 * m11 + dQ20A * m21v * m11 + dQ21v0 * m22 * m12v0
                            If dX = 0 Then
                                Debug.Assert(False)
                                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                                Exit Sub
                            End If
                            dFlowUpSec = (-Cxy * m22 * F10 + dQ20A * m21v * F10 - dQ20A * F20 * m12v0 + F1 * m22 * m12v0) / dX
                            dFlowDnSec = (-dQ21v0 * m21v * F10 - Cxy * F20 * m11 + F1 * m21v * m11 + dQ21v0 * F20 * m12v0) / dX
                            dVelocity = (dQ21v0 * m22 * F10 + dQ20A * F20 * m11 - F1 * m22 * m11) / dX
                            dAlphaSpeed = 0.0#
                        End If

                        FlowUpSecNew = FlowUpSecNew - dFlowUpSec * relax
                        FlowDnSecNew = FlowDnSecNew - dFlowDnSec * relax
                        ' Flow stays pinned at zero while the check valve is closed, whatever the
                        ' Newton step says.
                        If .IntegralCheckValveClosed = True Then
                            dV_dt_new = 0
                            dVelocity = 0
                        Else
                            dV_dt_new = dV_dt_new - dVelocity * relax
                        End If

                        Sumerr10 = System.Math.Abs(F10) + System.Math.Abs(F20) + System.Math.Abs(F1)

                        ' The residuals are diverging. Pushing itCount past XMAX ends the inner
                        ' loop at once so the relaxed retry starts.
                        If Sumerr10 > 1.0E+10 Then
                            itCount = CLng(XMAX + 1)
                        End If

                        'Determine if the dynamic variables are converged on
                        If System.Math.Abs(dFlowUpSec) < PHerrcontrol Then itv = 1
                        If FlowUpSecNew = 0 Or System.Math.Abs(dFlowUpSec) / System.Math.Abs(FlowUpSecNew) < PHerrcontrol Then itv += 1
                        If System.Math.Abs(dFlowDnSec) < PHerrcontrol Then itv += 1
                        If FlowDnSecNew = 0 Or System.Math.Abs(dFlowDnSec) / System.Math.Abs(FlowDnSecNew) < PHerrcontrol Then itv += 1
                        If System.Math.Abs(dVelocity) < PHerrcontrol Then itv += 1
                        If dV_dt_new = 0 Or System.Math.Abs(dVelocity) / System.Math.Abs(dV_dt_new) < PHerrcontrol Then itv += 1
                        If System.Math.Abs(dAlphaSpeed) < PHerrcontrol Then itv += 1
                        If dAlpha_dt_new = 0 Or System.Math.Abs(dAlphaSpeed) / System.Math.Abs(dAlpha_dt_new) < PHerrcontrol Then itv += 1
                        If Sumerr10 <= PHerrcontrol Then itv += 1

                        If itv = 9 Then
                            VPUp = cp - BP * FlowUpSecNew
                            VPDn = CM + BM * FlowDnSecNew
                            ' Negative pressure head on either side is rejected only at full
                            ' relaxation. Iteration then runs to XMAX, which forces the relaxed
                            ' retry. Under relaxation the result is accepted and handed to the
                            ' lossless calculation below.
                            If (VPUp < 0 Or VPDn < 0) And relax = 1 Then
                                itv = 0
                            End If
                        End If
                    Else
                        ' Closed integral check valve: only the torque equation is solved, with a
                        ' Newton step in speed alone.
                        If stopFCT Then
                            If Fx <> 0.0# And IsSpeedKnown = False Then
                                QLast = -Lam / Fx
                                dAlpha_dt_new = dAlpha_dt_new + QLast
                            Else
                                QLast = 0.0#
                            End If
                        ElseIf IsSpeedKnown = False Then
                            ' Cramer's rule on the 2x2 head and torque system. QLast is the speed
                            ' step and incTorqueSpeed is the flow step. A zero determinant gives a
                            ' zero speed step.
                            If Fy * Lamv - Fx * F <> 0.0# Then
                                QLast = (Lam * F - F1 * Lamv) / (Fy * Lamv - Fx * F)
                            Else
                                QLast = 0
                            End If
                            If F <> 0.0# Then
                                incTorqueSpeed = -F1 / F - QLast * Fy / F
                            Else
                                incTorqueSpeed = 0.0#
                            End If
                            dAlpha_dt_new = dAlpha_dt_new + QLast
                        Else
                            incTorqueSpeed = -F1 / F
                        End If
                        dV_dt_new = dV_dt_new + incTorqueSpeed
                        If .IntegralCheckValveClosed Then
                            dV_dt_new = 0.0#
                            incTorqueSpeed = 0.0#
                        End If
                    End If

                    it2 = False
                    ' A step converges if it is at most 0.001 absolute, or at most 0.001 relative
                    ' when the value exceeds 1 in magnitude.
                    If System.Math.Abs(incTorqueSpeed) <= x1 Then
                        it2 = True
                    ElseIf System.Math.Abs(dV_dt_new) > 1.0# Then
                        If System.Math.Abs(incTorqueSpeed / dV_dt_new) <= x1 Then it2 = True
                    End If

                    If IsSpeedKnown = False Then
                        SpeedConverged = False
                        If System.Math.Abs(QLast) <= x1 Then
                            SpeedConverged = True
                        ElseIf System.Math.Abs(dAlpha_dt_new) > 1.0# Then
                            If System.Math.Abs(QLast / dAlpha_dt_new) <= x1 Then SpeedConverged = True
                        End If
                    End If

                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ' The DGCM path decides convergence only from itv. it2 and SpeedConverged
                        ' are not used there.
                        If itv = 9 Then STOP_Renamed = True
                    Else
                        If it2 And SpeedConverged Then STOP_Renamed = True
                    End If

                Loop Until STOP_Renamed = True Or itCount > XMAX

                ' DGCM gets up to two relaxed retries. After that a result is still accepted if
                ' the summed residual is below PHerr (1e-5). Any other non-convergence is an
                ' error.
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

                If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                    Q = 0.0#
                    theta = 0.0#
                ElseIf .FourQuadDataAngleType = FourQuadAngleType.JCT_THETA Then
                    theta = 3.1415927 + CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                ElseIf .FourQuadDataAngleType = FourQuadAngleType.PUMP_THETA Then
                    theta = CommonNumbers.ATAN2(dAlpha_dt_new, dV_dt_new)

                    If theta < 0.0# Then
                        theta = theta + 2.0# * 3.1415927
                    End If
                End If

                Q = 180.0# / 3.1415927 * theta

                NextJInt = VB.Int(Q / IncrementAngle) + 1

                ' The outer loop repeats until the final angle lies in the table segment used for
                ' the last linearization. A move into an adjacent segment by less than 0.001
                ' degrees is accepted, which prevents endless switching at a segment boundary.
                If System.Math.Abs(NextJInt - jInt) = 1 And System.Math.Abs(Q - G) < 0.001 Then
                    jInt = NextJInt
                End If
            Loop Until NextJInt = jInt Or AnotherCounter > icm

            If AnotherCounter > icm Then
                'Program encountered a problem - Store error and notify user.
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                Exit Sub
            End If

            ' If backward rotation is not allowed, the whole solve is repeated once with speed
            ' fixed at zero. NumPumpSolverLoops stops a second rerun. IsSpeedKnown stays True for
            ' the caller afterwards.
            If dAlpha_dt_new < 0.0# And .BackwardsRotationAllowed = False And NumPumpSolverLoops = 0 Then
                KnownSpeedDecimal = 0.0#
                IsSpeedKnown = True
                NumPumpSolverLoops = NumPumpSolverLoops + 1
                GoTo loop1
            End If

            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                ' If both sides have positive pressure head, the solved flows are written to the
                ' pipe ends. Pump flow is V times MR times the parallel count. Otherwise the
                ' junction is recomputed losslessly and V is taken back from the pipe flow.
                If VPUp > 0 And VPDn > 0 Then
                    PipeObj(PipeSectionUp).FlowUpSecNew(PipeSectionJ) = FlowUpSecNew
                    PipeObj(PipeSectionDn).FlowDnSecNew(stepv) = FlowDnSecNew
                    PipeObj(PipeSectionUp).FlowDnSecNew(PipeSectionJ) = dV_dt_new * .MR * .NumberParallelPumps
                    PipeObj(PipeSectionDn).FlowUpSecNew(stepv) = dV_dt_new * .MR * .NumberParallelPumps
                Else 'Calculate Losslessy
                    JctCalcLosslessDGCM(jct, True, 1.0#)
                    dV_dt_new = PipeObj(PipeSectionDn).FlowUpSecNew(stepv) / (.MR * .NumberParallelPumps)
                End If
            End If

            'store old values prior to updates (end of timestep)
            If UpdateLastStepVals Then
                .AlphaOld = .alpha
                .alpha = dAlpha_dt_new
                .VOld = .V
                .V = dV_dt_new

                If IsSpeedKnown = False Then
                    ' Stores this step's hydraulic torque for use as .BETA in the next step's
                    ' torque residual. It is zero when speed was fixed.
                    .BETA = PumpQuadValue(jct, Q, IncrementAngle, 2, 0) * (.alpha ^ 2.0# + .V ^ 2.0#)
                Else
                    .BETA = 0
                End If
                .H = PumpQuadValue(jct, Q, IncrementAngle, 1, 0) * (.alpha ^ 2.0# + .V ^ 2.0#)
                .H = .H * .TransientPumpCH * .NumberSeriesPumps

                .ThetaDegrees = Q
                .ThetaRad = Q / (180.0# / 3.1415927)

                If MotorStartUpData Then
                    ' Kept so the next step can sum motor torque over both steps.
                    .LastTorqueMotor = TorqueMotorWOmegadt
                Else
                    .LastTorqueMotor = 0.0#
                End If
            End If

        End With

    End Sub


    Private Sub TurbineJctCalc(JctIndex As Integer, CurrentTime As Single)
        Dim HeadData() As Double
        Dim TorqueData() As Double
        Dim SpeedIsKnown As Boolean
        Dim GatesClosed As Boolean


        With JctObj(JctIndex).JTurbine
            ' The control value is worked as a fraction of the initial opening and converted back
            ' to percent.
            .GateOpenPercent = SolveMod.GetControlParameterValue(JctIndex, CurrentTime, .InitialGateOpenPercent / 100, -1, -1, False, False, False, 1, 0) * 100

            ' Openings at or below zero count as fully closed. Values above 100 are capped below.
            GatesClosed = (.GateOpenPercent <= 0.0#)

            ' Speed is held fixed only at the initial condition.
            SpeedIsKnown = (CurrentTime = 0.0#) 'known at initial condition

            If .GateOpenPercent > 100.0# Then
                .GateOpenPercent = 100.0#
            End If

            ' Fills HeadData and TorqueData with the four-quadrant curves interpolated at the
            ' current gate opening.
            .GetInterpolatedFourQuadData(.GateOpenPercent, HeadData, TorqueData)

            TurbineFourQuadIteration(JctIndex, CurrentTime, HeadData, TorqueData, SpeedIsKnown, GatesClosed)
        End With
    End Sub



    ''' <summary>
    ''' Newton iteration for turbine flow and speed from the un-normalized four-quadrant curves.
    ''' Head and torque are linearized over one table segment at a time. On failure it sets
    ''' TransientSolverError and exits without storing state.
    ''' </summary>
    Private Sub TurbineFourQuadIteration(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef HeadData() As Double, ByRef TorqueData() As Double, Optional SpeedIsKnown As Boolean = False, Optional GatesAreClosed As Boolean = False)
        'iterative solution for turbine characteristics un-normalized 4Q eqs
        Dim GP As Double
        Dim GM As Double
        Dim BeP As Double
        Dim BeM As Double
        Dim Q As Double
        Dim TA As Double
        Dim r As Integer
        Dim jInt As Integer
        Dim NextJInt As Integer
        Dim G As Double
        Dim dAlpha_dt_new As Double
        Dim dV_dt_new As Double
        Dim AngularSpeedK As Double
        Dim ClipK As Double
        Dim TorqueK As Double
        Dim BetaK As Double
        Dim BetaValue As Double
        Dim GValue As Double
        Dim Fourder As Double
        Dim Hsolve As Double
        Dim dHdV As Double
        Dim Tsolve As Double
        Dim f1 As Double
        Dim K1 As Double
        Dim K2 As Double
        Dim db0 As Double
        Dim dQ21 As Double
        Dim z As Double
        Dim itCount As Long
        Dim AnotherCounter As Long
        Dim itConv1 As Boolean
        Dim itConv2 As Boolean
        Dim jct1 As Integer
        Dim jct2 As Integer
        Dim QNew01 As Integer
        Dim QNew02 As Integer
        Dim x1 As Single
        Dim XMAX As Double
        Dim icm As Integer
        Dim RotationIncrement As Double
        Dim RotationIncrementRad As Double
        Dim IOnly As Single


        GetConnectingPipeSectionNums(jct, jct1, QNew01, jct2, QNew02)
        GetCharacteristicConstants(jct1, QNew01, jct2, QNew02, GP, GM, BeP, BeM)

        x1 = 0.000001
        XMAX = 1000
        icm = 1000
        itCount = 0
        AnotherCounter = 0
        db0 = 0
        dQ21 = 0
        itConv2 = False
        itConv1 = False


        With JctObj(jct).JTurbine
            ' The table spans 90 degrees. For example, 18 data points give 5-degree segments.
            RotationIncrement = 90.0# / .WH.NumDataPoints
            RotationIncrementRad = RotationIncrement / (180.0# / 3.1415927)

            IOnly = SolveMod.DP_JctHydro(jct)

            dV_dt_new = 2.0# * .V - .VOld
            dAlpha_dt_new = 2.0# * .Alpha - .AlphaOld


            Do
                AnotherCounter = AnotherCounter + 1
                itCount = 0

                Do
                    itCount = itCount + 1
                    If GatesAreClosed = False Then
                        'get Q=FH(theta-thetao) and TA=FB(theta-thetao) for use in 4Q eqn.
                        If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                            Q = 0.0#
                            TA = 0.0#
                        Else
                            TA = CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                        End If

                        Q = 180.0# / 3.1415927 * TA

                        jInt = VB.Int(Q / RotationIncrement) + 1
                        G = Q
                        NextJInt = jInt + 1

                        ' Angles past the table use the last segment, extended.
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
                        ' Closed gates force zero flow and use the first segment, so only speed is
                        ' solved.
                        dV_dt_new = 0.0#
                        Q = 0.0#
                        TA = 0.0#
                        jInt = 1
                        NextJInt = 2
                    End If

                    AngularSpeedK = (HeadData(NextJInt) - HeadData(jInt)) / RotationIncrementRad
                    ClipK = HeadData(NextJInt) - jInt * AngularSpeedK * RotationIncrementRad
                    TorqueK = (TorqueData(NextJInt) - TorqueData(jInt)) / RotationIncrementRad
                    BetaK = TorqueData(NextJInt) - jInt * TorqueK * RotationIncrementRad

                    BetaValue = ClipK + AngularSpeedK * TA
                    GValue = BetaK + TorqueK * TA

                    Fourder = dAlpha_dt_new ^ 2.0# + dV_dt_new ^ 2.0#

                    ' Head residual and its derivative with respect to V. The turbine head term is
                    ' PR times (alpha^2 + V^2) times the curve value.
                    Hsolve = .PR * Fourder * BetaValue - (GP - GM - IOnly - .MR * dV_dt_new * (BeP + BeM))
                    dHdV = .MR * (BeP + BeM) + 2.0# * .PR * dV_dt_new * BetaValue + .PR * AngularSpeedK * dAlpha_dt_new

                    If SpeedIsKnown = False Then
                        ' Torque residual against the previous step's torque .BETA. K1 =
                        ' dT/dalpha, K2 = dT/dV, f1 = dH/dalpha.
                        Tsolve = .CTorque * (dAlpha_dt_new - .Alpha) - .BETA - Fourder * GValue
                        f1 = -.PR * AngularSpeedK * dV_dt_new + 2.0# * .PR * dAlpha_dt_new * BetaValue
                        K1 = -2.0# * dAlpha_dt_new * GValue + TorqueK * dV_dt_new + .CTorque
                        K2 = -2.0# * dV_dt_new * GValue - TorqueK * dAlpha_dt_new

                        If f1 * K2 - K1 * dHdV <> 0.0# Then
                            ' Cramer's rule for the speed step. A zero determinant gives no speed
                            ' step.
                            db0 = (Tsolve * dHdV - Hsolve * K2) / (f1 * K2 - K1 * dHdV)
                        Else
                            db0 = 0.0#
                        End If

                        dAlpha_dt_new = dAlpha_dt_new + db0
                        ' Speed is clamped at zero, so the turbine never turns backwards here.
                        If dAlpha_dt_new < 0.0# Then
                            dAlpha_dt_new = 0.0#
                        End If

                        itConv2 = False
                        ' The tolerance here is 1e-6, far tighter than the pump's 1e-3.
                        If Math.Abs(db0) <= x1 Then
                            itConv2 = True
                        ElseIf Math.Abs(dAlpha_dt_new) > 1.0# Then
                            If Math.Abs(db0 / dAlpha_dt_new) <= x1 Then
                                itConv2 = True
                            End If
                        End If
                    Else
                        ' With speed known, db0 stays zero, so only the head equation moves V.
                        itConv2 = True
                    End If

                    If GatesAreClosed = False Then
                        If dHdV <> 0 Then
                            dQ21 = -Hsolve / dHdV - db0 * f1 / dHdV
                        Else
                            dQ21 = 0.0#
                        End If

                        dV_dt_new = dV_dt_new + dQ21

                        itConv1 = False
                        If Math.Abs(dQ21) <= x1 Then
                            itConv1 = True
                        ElseIf Math.Abs(dV_dt_new) > 1.0# Then
                            If Math.Abs(dQ21 / dV_dt_new) <= x1 Then itConv1 = True
                        End If
                    Else
                        dQ21 = 0.0#
                        dV_dt_new = 0.0#
                        itConv1 = True
                    End If

                Loop Until (itConv2 = True And itConv1 = True) Or itCount > XMAX

                If itCount > XMAX Then
                    Debug.Assert(False)
                    SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                    Exit Sub
                End If

                If dV_dt_new = 0.0# And dAlpha_dt_new = 0.0# Then
                    Q = 0.0#
                    TA = 0.0#
                Else
                    TA = CommonNumbers.ATAN2(dV_dt_new, dAlpha_dt_new)
                End If

                Q = 180.0# / 3.1415927 * TA

                r = VB.Int(Q / RotationIncrement) + 1
                If r < 1 Then r = 1

                ' Same segment consistency check as the pump: a one-segment move by under 0.001
                ' degrees is accepted.
                If Math.Abs(r - jInt) = 1 And Math.Abs(Q - G) < 0.001 Then
                    jInt = r
                End If
            Loop Until r = jInt Or AnotherCounter > icm

            If AnotherCounter > icm Then
                'Program encountered a problem - Store error and notify user.
                SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.PUMP_FOUR_QUAD_ITERATION_ERROR
                Exit Sub
            End If


            'Store new calculated values at JCT

            'store old values prior to updates (end of timestep)
            .AlphaOld = .Alpha
            .Alpha = dAlpha_dt_new

            .VOld = .V
            .V = dV_dt_new

            ' Torque slope is recomputed on the final segment so the stored .BETA matches the
            ' final angle.
            TorqueK = (TorqueData(NextJInt) - TorqueData(jInt)) / RotationIncrementRad
            BetaK = TorqueData(NextJInt) - jInt * TorqueK * RotationIncrementRad
            GValue = BetaK + TorqueK * TA
            .BETA = GValue * (.Alpha ^ 2.0# + .V ^ 2.0#)

            .H = TurbineQuadValue(jct, TA, RotationIncrementRad, 1, HeadData, TorqueData, 0) * (.Alpha ^ 2.0# + .V ^ 2.0#)

            .ThetaDegrees = Q
            .ThetaRad = Q / (180.0# / 3.1415927)

            'Store new calculated flow at the JCT
            z = .MR * .V
            ' Turbine flow is passed on as a known flow at the junction and kept for the next
            ' step.
            UpdateData_KnownFlow(jct, z, False, 0, 0, False, True)

            .LastTurbineFlow = z
            .LastTurbineSpeed = .Alpha

        End With

    End Sub

End Module
