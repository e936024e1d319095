Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

#Region " Pumps "

    Friend Sub PumpCalcStandardCurveWithInertia(ByVal jct As Integer, ByVal CurrentTime As Single)

        Dim PipeNumSupply, PipeNumReturn As Integer
        Dim SecNumSupply, SecNumReturn As Long

        GetConnectingPipeSectionNums(jct, PipeNumSupply, SecNumSupply, PipeNumReturn, SecNumReturn)

        Dim SupplyB, SupplyA, ReturnB, ReturnA As Double
        GetCharacteristicConstants(PipeNumSupply, SecNumSupply, PipeNumReturn, SecNumReturn, SupplyA, ReturnA, SupplyB, ReturnB)

        Dim ppump, Tolerance As Double
        Dim PumpPower, LastNetTorque, PumpTorque, NetTorque As Double
        Dim Iter As Integer

        ' The relaxation factor damps the secant step only during startup or trip, and only if it
        ' lies in (0, 1]; otherwise the full step is taken.
        Dim RelaxFactor As Double = If(JctObj(jct).JPump.PumpOperation = PumpOperationEnum.PumpOperationStartup _
            And ComponentData.TransientControl.PumpStartRelax > 0 _
            And ComponentData.TransientControl.PumpStartRelax <= 1, ComponentData.TransientControl.PumpStartRelax, _
            If(JctObj(jct).JPump.PumpOperation = PumpOperationEnum.PumpOperationTripped _
                And ComponentData.TransientControl.PumpTripRelax > 0 _
                And ComponentData.TransientControl.PumpTripRelax <= 1, ComponentData.TransientControl.PumpTripRelax, 1))

        Tolerance = 0.0001 'Following Program C Procedure to not be problematic for non pump qcalc in dummy / osccalc
        Dim PumpFlow As Double = 0
        Dim BelowMinFlow As Boolean = False
        Dim IFD As Single = 0
        Dim SpeedHighSet As Boolean = False
        Dim LoadTorque As Double
        Dim SpeedNudge As Double = 0.00001
        Dim SpeedLow As Double
        Dim SpeedHigh As Double
        Dim TrialSpeedPrev As Double
        Dim SpeedResidualPrev As Double
        Dim HavePrevPoint As Boolean = False
        Dim Converged As Boolean = False

        Dim MaxIters As Integer = 1000
        Dim SpeedResidual As Double
        Dim TrialSpeed As Double
        Dim ResidualSlope As Double
        Dim NewSpeed As Double

        With JctObj(jct).JPump
            If .SubmergedPump <> SubmergedPumpEnum.No Then

                ' A submerged pump draws from a fixed pressure, so the supply side has no
                ' flow-dependent term.
                SupplyB = 0
                PipeNumSupply = 0

                With JctObj(jct).JPump

                    If ComponentData.SystemData.VariableGExists And .SubmergedPumpSurfaceType = SubmergedPumpSurfaceTypeEnum.Head Then

                        'Put by Pump elevation
                        'Corrected 3/18/22 .SubmergedPressureSolver was not used
                        'PostCorrection 3/18/22 Add ambient pressure to solve for ppump 0
                        SupplyA = (.SubmergedPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                    Else
                        SupplyA = JctObj(jct).JPump.SubmergedPressureSolver
                    End If

                End With

            End If

            PumpPower = 0
            If .LastSpeed <> 0.0# Then
                ' Load torque is last power over last speed; at zero speed it is taken as zero so
                ' the division is skipped.
                PumpPower = .LastPower / (.LastSpeed * .WR)
            End If
            ' Net torque at the end of the previous step, used as the first end of the trapezoid
            ' below.
            LastNetTorque = .LastTorqueMotor - PumpPower
            'DeltaTime is in seconds (sec)
            'WR is in pound-square feet (ft lb sec-2)
            'TorqueUnit is in pound force foot (ft lbf)
            'The resultant omega is in radians per second (rad sec-1)

            TrialSpeed = .LastSpeed + LastNetTorque * (DeltaTime * 32.17404 / (.WR * .InertiaSolver))
            ' Speed is never allowed below zero, here or in the iteration.
            If TrialSpeed < 0 Then TrialSpeed = 0
        End With


        ' At most 1001 passes; if none meets the tolerance the error is set and no pump state or
        ' flow is updated this step.
        For Iter = 0 To MaxIters

            BelowMinFlow = False
            IFD = 0

            PumpFlow = PumpFlowCalcKnownSpeed(jct, SupplyA, ReturnA, SupplyB, ReturnB, TrialSpeed, CurrentTime, BelowMinFlow, IFD)

            'Determine the pump performance and net head gain
            With JctObj(jct).JPump
                Select Case .PumpOperation
                    Case PumpOperationEnum.PumpOperationStartup

                        Select Case .StartupSpeedType
                            Case StartupSpeedTypeEnum.Run
                                BelowMinFlow = False
                                ' Each startup speed type looks up the torque table with a
                                ' differently scaled speed.
                                PumpTorque = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(TrialSpeed * .nr, DependentDataTypeEnum.PumpTorque, False, 0, BelowMinFlow, False, False)
                            Case StartupSpeedTypeEnum.Pump
                                BelowMinFlow = False
                                PumpTorque = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(TrialSpeed, DependentDataTypeEnum.PumpTorque, False, 0, BelowMinFlow, False, False)
                            Case StartupSpeedTypeEnum.Synchronous
                                BelowMinFlow = False
                                PumpTorque = JctObj(jct).TransientData0.GetInterpolatedValueSolverUnits(TrialSpeed * .nr / .SynchronousMotorSpeedRPM, DependentDataTypeEnum.PumpTorque, False, 0, BelowMinFlow, False, False)
                        End Select

                    ' A tripped pump has no drive torque, so only the load slows it.
                    Case PumpOperationEnum.PumpOperationTripped
                        PumpTorque = 0
                End Select

                If TrialSpeed > 0.0# Then
                    ' Power is evaluated for one pump, using its share of the total flow.
                    PumpPower = .CalcPowerSolverUnits(.CurrentConfig, PumpFlow / .NumberParallelPumps, True, TrialSpeed, False)
                    LoadTorque = PumpPower / (TrialSpeed * .WR)
                Else
                    PumpPower = 0.0
                    LoadTorque = 0.0
                End If

                NetTorque = PumpTorque - LoadTorque

            End With

            'DeltaTime is in seconds (sec)
            'WR is in pound-square feet (ft lb sec-2)
            'TorqueUnit is in pound force foot (ft lbf)

            With JctObj(jct).JPump

                ' Trapezoidal rule: the previous step's net torque and the current trial's are
                ' averaged, hence the factor 2. If both equal T, NewSpeed equals the explicit predictor
                ' above.
                NewSpeed = .LastSpeed + (NetTorque + LastNetTorque) * (DeltaTime * 32.17404 / (2.0# * .WR * .InertiaSolver))

                If NewSpeed < 0.0# Then NewSpeed = 0.0#
            End With
            ' The residual is zero when the trial speed matches the speed its own average torque
            ' gives.
            SpeedResidual = TrialSpeed - NewSpeed
            If Math.Abs(SpeedResidual) < Tolerance Then
                Converged = True
                Exit For
            End If

            If SpeedResidual < 0 Then 'Flow too low and accelerating ' set lower FDLO
                If TrialSpeed > SpeedLow Then
                    SpeedLow = TrialSpeed
                End If
            Else
                'pump decelerating due too high flow 'set flow higher than NewSpeed
                If SpeedHighSet And TrialSpeed < SpeedHigh Or Not SpeedHighSet Then
                    SpeedHigh = TrialSpeed
                    SpeedHighSet = True
                End If
            End If


            ' Odd passes take a secant step from the last two residuals; even passes only nudge
            ' the speed by SpeedNudge to get a second point, so each secant step costs two flow
            ' solutions.
            If HavePrevPoint Then
                ResidualSlope = (SpeedResidualPrev - SpeedResidual) / (TrialSpeedPrev - TrialSpeed)
                NewSpeed = TrialSpeed - RelaxFactor * SpeedResidual / ResidualSlope
                If SpeedHighSet Then
                    ' Once a speed with a positive residual has been seen, a secant step falling
                    ' outside the lower and upper speeds seen so far is replaced by their
                    ' midpoint.
                    If NewSpeed < SpeedLow Or NewSpeed > SpeedHigh Then NewSpeed = (SpeedLow + SpeedHigh) / 2
                End If
                HavePrevPoint = False
            Else
                SpeedResidualPrev = SpeedResidual 'first pass
                TrialSpeedPrev = TrialSpeed
                NewSpeed = TrialSpeed + SpeedNudge
                HavePrevPoint = True
            End If
            TrialSpeed = NewSpeed

        Next
        If Not Converged Then
            TransientSolverError = SolverErrorEnum.PUMP_INERTIA_ERROR
        Else

            With JctObj(jct).JPump

                If .IntegralCheckValve Then
                    If Not .IntegralCheckValveClosed Then
                        ' Closing zeroes the flow in this same step.
                        If PumpFlow < .CloseFlowrateSolver Then
                            PumpFlow = 0
                            .IntegralCheckValveClosed = True
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                        End If
                    Else
                        PumpFlow = 0
                        ' Pressure the pump would deliver at zero flow; the valve reopens when
                        ' this exceeds the downstream pressure by DeltaPressureSolver. Flow stays
                        ' zero until the next step.
                        ppump = SupplyA - SupplyB * PumpFlow + PumpPressureRiseCalcKnownSpeedAndFlow(jct, TrialSpeed, PumpFlow) - DP_JctHydro(jct)

                        If (ppump - PipeObj(PipeNumReturn).PStagSecNew(SecNumReturn)) > .DeltaPressureSolver Then
                            .IntegralCheckValveClosed = False
                            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                        End If
                    End If
                End If


                ' Without this flag the previous-step values stay untouched, so repeated solves
                ' within a step start from the same state.
                If UpdateLastStepVals Then
                    .LastPumpFlow = PumpFlow
                    .LastDP = CSng(ReturnA - SupplyA + DP_JctHydro(jct) + (SupplyB + ReturnB) * PumpFlow)
                    .LastOmega = TrialSpeed * .WR
                    .LastSpeed = TrialSpeed
                    ' Drive torque and power stored here give next step's LastNetTorque.
                    .LastTorqueMotor = PumpTorque
                    .LastPower = PumpPower
                    .SpeedSolver = .LastSpeed
                End If

                BelowMinFlow = False
                IFD = 0
                ' Called after the check valve logic so a closed valve reports zero flow.
                UpdateData_KnownFlow(jct, PumpFlow, BelowMinFlow, 0, IFD, False, False)

                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    PumpVaporCalculations(jct, TrialSpeed, PipeNumSupply, PipeNumReturn, SupplyA, ReturnA, SupplyB, ReturnB, CurrentTime)
                End If

            End With

        End If

    End Sub
    Private Function PumpPressureRiseCalcKnownSpeedAndFlow(ByVal jct As Integer, ByVal alf As Single, ByVal mdotpump As Double) As Double

        'Compute the change in pressure (pressure difference) across a pump
        'Unless there is REVERSE PUMPING, the flow direction is from the 1st supply pipe section, or pressure B end
        'mdotpump is positive for properly dynamic positive flowrate for a damped pump or approaching zero flowrate for an undamped "check valve" pump
        'Note that a positive pump flow is stipulated by assigning an initial pump solution that establishes positive flow in the inertia and check valve algorithms

        Dim k() As Single

        'Specify other local variables as single precision.
        ReDim k(4)

        'Corrected 06/04/2008: moved minflowrate constraint to Flowrate Calc

        Dim rho As Single = JctObj(jct).rho

        'DesignFactor speed factor added to better handle damping.  Note that the speed factor at 0 damping is set to 1.

        If alf > 0 Then
            ' Zero or negative speed gives no pressure rise; negative flow is clamped so the curve
            ' is never evaluated backwards.
            If mdotpump < 0.0# Then mdotpump = 0.0#

            Dim JP As Pump

            JP = JctObj(jct).JPump
            ' Any other fit type returns 0.
            Select Case JP.PumpConfig(JP.CurrentConfig).CurveFitType


                Case 1
                    Dim cnt As Integer = JP.PumpConfig(JP.CurrentConfig).NumCurveFitConsts - 1
                    Dim i As Integer

                    PumpPressureRiseCalcKnownSpeedAndFlow = 0
                    ' Term i scales as speed^(2-i) times flow^i, so the curve follows the affinity
                    ' laws. k holds five entries, so at most five fit constants.
                    For i = 0 To cnt
                        'Calculate the K array values for absolute values of alf without direction.
                        k(i) = CSng(alf ^ (2 - i) * 1.0 / JP.TransientPumpCQ ^ i * (JP.ConstantFullSpeed(i) / JP.TransientPumpCQ) * JctObj(jct).DesignFactor * JP.TransientPumpCH)

                        PumpPressureRiseCalcKnownSpeedAndFlow = PumpPressureRiseCalcKnownSpeedAndFlow + k(i) * mdotpump ^ i
                    Next

                Case 2 'Constant Speed Curve
                    Dim ReducedFlow As Single
                    Dim PipeNum As Integer
                    Dim p As Single


                    If JP.PressureType = 0 Then
                        PipeNum = JctObj(jct).PipeIndex(1)
                        ' p is set and used only when PressureType is 0.
                        p = PipeObj(PipeNum).HToP
                    End If


                    ' Flow is reduced to a single-pump, full-speed value before the table lookup;
                    ' the head found is then scaled by speed squared.
                    ReducedFlow = mdotpump / alf / JP.TransientPumpCQ / JP.NumberParallelPumps
                    If JP.FlowType = 0 Then ReducedFlow = ReducedFlow / rho
                    If ReducedFlow < 0 Then ReducedFlow = 0
                    PumpPressureRiseCalcKnownSpeedAndFlow = alf ^ 2 * JctObj(jct).DesignFactor * JP.TransientPumpCH * ComponentData.RawDataManager(JP.PumpCurveSetIndex).GetInterpolatedValueSolverUnits(ReducedFlow, DependentDataTypeEnum.Head, True, 0, False, False, False)
                    If JP.PressureType = 0 Then
                        PumpPressureRiseCalcKnownSpeedAndFlow = PumpPressureRiseCalcKnownSpeedAndFlow * p
                    End If
                    Exit Function
            End Select

        Else
            PumpPressureRiseCalcKnownSpeedAndFlow = 0.0#
        End If

    End Function

    Private Sub UpdateData_KnownReliefValveCv(ByVal jct As Integer, ByVal Cv As Double, ByRef FlowExit As Double, ByVal cp1 As Double, ByVal CM2 As Double, ByVal BP1 As Double, ByVal BM2 As Double, Optional ByVal BackPressure As Double = 0)

        'Revised 7/3/2008 to account for lack of .LastFlow in the check valve array
        'Revised 10/24/08 to consider both the supply and return sides of the reliefvalve
        'Revised 7/1/2010 to consider the case of a valve tripped to 0 while the system is still in a negative flow direction
        Dim Cv_sgpm As Double
        Dim PipeNumSupply, PipeNumReturn, SecNumSupply, SecNumReturn As Integer
        Select Case JctObj(jct).JReliefValve.ValveType
            Case 1, 2
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

                    If JctObj(jct).JReliefValve.ValveType = 1 Then
                        ValveCalcDGCM(jct, Cv, FlowExit, 0, DP_JctHydro(jct), True)
                    ElseIf JctObj(jct).JReliefValve.ValveType = 2 Then
                        ' Type 2 discharges against the return characteristic; type 1 discharges
                        ' against zero back pressure.
                        BackPressure = CM2
                        ValveCalcDGCM(jct, Cv, FlowExit, BackPressure, DP_JctHydro(jct), True)
                    End If

                Else


                    FlowExit = ValveFlowCalc(cp1, CM2, BP1, BM2, CSng(Cv), JctObj(jct).rho, DP_JctHydro(jct))

                    UpdateData_KnownFlow(jct, FlowExit, False, 0, 0, False, False)

                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                        GetConnectingPipeSectionNums(jct, PipeNumSupply, SecNumSupply, PipeNumReturn, SecNumReturn)
                        ValveVaporCalculations(jct, CSng(Cv), PipeNumSupply, PipeNumReturn, cp1, CM2, BP1, BM2)
                    End If

                End If

            Case 3
                ' A relief valve with zero Cv acts as a lossless junction: pipe flow passes
                ' through and nothing leaves.
                If Cv = 0 Then
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        JctCalcLosslessDGCM(jct, False, 1.0#)
                    Else
                        Dim FlowThrough As Double
                        FlowThrough = InteriorPipeFlow(cp1, CM2, BP1, BM2, 0)
                        UpdateData_KnownFlow(jct, FlowThrough, False, 0, 0, False, False)
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                            GetConnectingPipeSectionNums(jct, PipeNumSupply, SecNumSupply, PipeNumReturn, SecNumReturn)

                            ' -1 is passed in place of Cv for this closed case.
                            ValveVaporCalculations(jct, -1, PipeNumSupply, PipeNumReturn, cp1, CM2, BP1, BM2)
                        End If

                    End If
                    FlowExit = 0.0#
                Else
                    Dim Cvgpm As Single
                    Dim HeadExit As Double
                    ' The last step's valve flow seeds the discharge solve.
                    Dim Flow As Double = JctObj(jct).JReliefValve.LastValveFlow
                    Dim BackPressureFt As Single

                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        BackPressureFt = BackPressure
                        DischargeCalcDGCM(jct, BackPressureFt, Flow, FlowExit, Cv, HeadExit)
                        BackPressure = BackPressureFt
                    Else
                        Cv_sgpm = Cv * 0.00018279880617578758
                        Cvgpm = CSng(Cv_sgpm)
                        BackPressureFt = BackPressure
                        DischargeCalc(jct, Cvgpm, Flow, BackPressureFt, FlowExit, HeadExit)
                        BackPressure = BackPressureFt
                        Cv_sgpm = Cvgpm
                    End If

                    ' Flow leaving through the valve is passed as negative.
                    UpdateData_KnownPressure(jct, HeadExit, True, 0, False, False, True, 0, 0, 0, -1.0# * FlowExit, Nothing)

                End If
        End Select

    End Sub


#End Region


End Module
