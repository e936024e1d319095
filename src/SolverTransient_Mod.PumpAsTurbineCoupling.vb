' Computes the flow through a pump running as a turbine at a junction during a transient step, in
' one of two modes, and decides when to switch from the first mode to the second. In coupled mode
' the speed is imposed by a control parameter and only the flow at that speed is solved. In
' decoupled mode the speed is unknown and is found by iterating a torque-driven speed update until
' it agrees with the speed used to compute flow and power. The routines share the pump's stored
' last flow, speed and power: each step reads the values left by an earlier call, so the decoupled
' solve starts from whatever the coupled path or the coupling check last stored. The coupling
' check reuses those stored values instead of solving again, and logs a message and a caution
' warning when it decides to decouple.
Partial Module SolverTransient_Mod

#Region "Variables"

#End Region

#Region "Module Controls"

    ''' <summary>
    ''' Section numbers and characteristic constants of the connecting pipes feed the flow solve at
    ''' the imposed speed.
    ''' </summary>
    Private Sub PumpAsTurbineCalcCoupled(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim TurbineSpeed As Single

        Dim TurbineFlow As Double
        Dim MA As Integer
        Dim SA As Long
        Dim MB As Integer
        Dim SB As Long
        Dim CA As Double
        Dim CB As Double
        Dim CAStar As Double
        Dim BStar As Double

        Call GetConnectingPipeSectionNums(jct, MA, SA, MB, SB)
        Call GetCharacteristicConstants(MA, SA, MB, SB, CA, CB, CAStar, BStar)

        With JctObj(jct).JPump

            TurbineSpeed = GetControlParameterValue(jct, CurrentTime, .SteadySpeed, -1, -1, False, False, False, 1, 0)
            TurbineFlow = PumpAsTurbineFlowCalcKnownSpeed(jct, CA, CB, CAStar, BStar, TurbineSpeed, CurrentTime)

            ' If TurbineFlow does not exceed this threshold, no flow update is made for this step. The
            ' DGCM model differs only in the last argument.
            If TurbineFlow > GetSpecialOutputFlags(0, True) And ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
                Call UpdateData_KnownFlow(jct, TurbineFlow, False, 0, 0, False, False)
            Else
                If TurbineFlow > GetSpecialOutputFlags(0, True) And ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    Call UpdateData_KnownFlow(jct, TurbineFlow, False, 0, 0, False, True)
                End If
            End If

            ' Pump flow is kept with the opposite sign to turbine flow, e.g. a turbine flow of 2.5
            ' stores -2.5. All three values are stored even when the flow was too small for the
            ' junction update above.
            JctObj(jct).JPump.LastPumpFlow = -TurbineFlow
            .LastTurbineFlow = TurbineFlow
            .LastTurbineSpeed = TurbineSpeed

        End With


    End Sub

    ''' <summary>
    ''' The speed is solved so that the trial speed equals the speed given by integrating the
    ''' average of old and new torque over DeltaTime.
    ''' </summary>
    Private Sub PumpAsTurbineCalcDecoupled(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim MA As Integer
        Dim SA As Long
        Dim MB As Integer
        Dim SB As Long

        Dim CA As Double
        Dim CB As Double
        Dim CAStar As Double
        Dim BStar As Double

        Dim NextSpeed As Double
        Dim ResidualSlope As Double
        Dim TrialSpeedPrev As Double
        Dim SpeedResidualPrev As Double
        Dim SpeedResidual As Double
        Dim TolVal As Double
        Dim SecantRelax As Double
        Dim SpeedNudge As Double

        Dim SpeedHigh As Double
        Dim SpeedLow As Double
        Dim TrialSpeed As Double
        Dim CorrectedSpeed As Double
        Dim TorqueNew As Double
        Dim TorqueLast As Double
        Dim PumpFlow As Double
        Dim J As Integer

        Dim Converged As Boolean
        Dim HavePrevPoint As Boolean
        Dim SpeedHighSet As Boolean
        Dim MAXITERS As Integer
        Dim Power2 As Double

        Call GetConnectingPipeSectionNums(jct, MA, SA, MB, SB)
        Call GetCharacteristicConstants(MA, SA, MB, SB, CA, CB, CAStar, BStar)

        ' The loop runs at most 1001 passes (0 to MAXITERS inclusive). The tolerance applies to
        ' the absolute speed residual.
        MAXITERS = 1000
        TolVal = 0.0001
        SpeedLow = 0
        Converged = False
        HavePrevPoint = False
        SpeedHighSet = False

        'Temp to keep going
        SecantRelax = 1.0#
        SpeedNudge = 0.00001

        With JctObj(jct).JPump

            ' Torque at the start of the step comes from the stored power divided by speed times
            ' WR. A zero speed gives zero torque, which avoids a division by zero.
            If .LastTurbineSpeed <> 0 Then
                TorqueLast = .LastTurbinePower / (.LastTurbineSpeed * .WR)
            Else
                TorqueLast = 0
            End If

            ' Predictor: an explicit step using only the old torque. It is clamped at zero, so the
            ' iteration never starts from a negative speed.
            TrialSpeed = .LastTurbineSpeed + TorqueLast * (DeltaTime * 32.17404 / (.WR * .InertiaSolver))
            If TrialSpeed < 0 Then
                TrialSpeed = 0
            End If

            For J = 0 To MAXITERS

                ' Flow depends on the trial speed, so it is recomputed on every pass.
                PumpFlow = PumpAsTurbineFlowCalcKnownSpeed(jct, CA, CB, CAStar, BStar, TrialSpeed, CurrentTime)

                If TrialSpeed > 0 Then
                    ' Power is evaluated with the flow split evenly over the parallel pumps. At
                    ' zero speed, torque and power are forced to zero to avoid dividing by zero.
                    Power2 = .CalcPowerSolverUnits(.CurrentConfig, PumpFlow / .NumberParallelPumps, True, TrialSpeed, False)
                    TorqueNew = Power2 / (TrialSpeed * .WR)
                Else
                    Power2 = 0
                    TorqueNew = 0
                End If

                ' Corrector: trapezoidal average of the old term (TorqueLast) and the new term
                ' (TorqueNew), hence the 2.0 in the divisor. Convergence means this value
                ' equals the trial speed.
                CorrectedSpeed = .LastTurbineSpeed + (TorqueNew + TorqueLast) * (DeltaTime * 32.17404 / (2.0# * .WR * .InertiaSolver))

                'evaluate error
                SpeedResidual = TrialSpeed - CorrectedSpeed

                'Check for convergence
                If (Math.Abs(SpeedResidual) < TolVal) Then
                    Converged = True
                    Exit For
                Else
                    ' The bounds narrow the bracket. A negative residual raises SpeedLow, which
                    ' starts at 0; a positive one lowers SpeedHigh, which has no value until the
                    ' first positive residual.
                    If (SpeedResidual < 0) Then
                        'The trial speed is too low
                        If TrialSpeed > SpeedLow Then
                            SpeedLow = TrialSpeed
                        End If
                    Else
                        'The trial speed is too high
                        If SpeedHighSet And TrialSpeed < SpeedHigh Or Not SpeedHighSet Then
                            SpeedHigh = TrialSpeed
                            SpeedHighSet = True
                        End If
                    End If
                End If

                ' The passes alternate. One pass stores the residual and nudges speed by
                ' SpeedNudge. The next takes a secant step using the slope between those two
                ' points.
                If HavePrevPoint Then
                    ' Example: a stored point of (100, residual 2) and a nudged point of
                    ' (100.00001, residual 1.99999) give a slope of 0.00001 / -0.00001 = -1.
                    ' NextSpeed is then 100.00001 - 1.99999 / -1 = 102.00000.
                    ResidualSlope = (SpeedResidualPrev - SpeedResidual) / (TrialSpeedPrev - TrialSpeed)
                    NextSpeed = TrialSpeed - SecantRelax * SpeedResidual / ResidualSlope
                    If SpeedHighSet Then
                        ' Once residuals of both signs have been seen, SpeedLow and SpeedHigh
                        ' bracket the root. A secant estimate outside that bracket is replaced by
                        ' the midpoint (bisection).
                        If NextSpeed < SpeedLow Or NextSpeed > SpeedHigh Then NextSpeed = (SpeedLow + SpeedHigh) / 2.0#
                    End If
                    HavePrevPoint = False
                Else
                    SpeedResidualPrev = SpeedResidual
                    TrialSpeedPrev = TrialSpeed
                    NextSpeed = TrialSpeed + SpeedNudge
                    HavePrevPoint = True
                End If

                ' On convergence the loop exits before this line, so TrialSpeed, PumpFlow and
                ' Power2 belong to the converged pass.
                TrialSpeed = NextSpeed

            Next

        End With

        ' On failure nothing is stored, and the pump keeps the previous step's speed, flow and
        ' power.
        If Not Converged Then
            TransientSolverError = SolverErrorEnum.PUMP_INERTIA_ERROR
            Exit Sub
        End If

        With JctObj(jct).JPump
            ' These stored values become the starting speed and TorqueLast for the next decoupled
            ' step.
            .LastTurbineFlow = PumpFlow
            .LastTurbineSpeed = TrialSpeed
            .LastTurbinePower = Power2
            .LastDP = CSng(CB - CA + DP_JctHydro(jct) + (BStar + CAStar) * PumpFlow)
            .LastOmega = CSng(TrialSpeed * .WR)
            .LastPower = CSng(Power2)
        End With

        ' Unlike the coupled path, this update has no flow threshold or cavitation-model check and
        ' always passes True as the last argument.
        Call UpdateData_KnownFlow(jct, PumpFlow, False, 0, 0, False, True)

    End Sub

    ''' <summary>
    ''' The decision rests on the last stored flow and speed, with no new flow solve.
    ''' </summary>
    Private Function isStillCoupled(ByRef jct As Integer, ByRef CurrentTime As Single) As Boolean

        'Checks to see if the pump as turbine is still able to power the generator such that the desired generator speed is met

        Dim isCoupled As Boolean
        Dim PumpFlow As Double
        Dim Speed As Double
        Dim Power As Double

        isCoupled = True

        With JctObj(jct).JPump

            PumpFlow = .LastTurbineFlow
            Speed = .LastTurbineSpeed
            ' A non-positive speed decouples at once; Power then keeps its default of zero, so the
            ' check below also fails.
            If Speed > 0 Then
                Power = .CalcPowerSolverUnits(.CurrentConfig, PumpFlow / .NumberParallelPumps, True, Speed, False)
            Else
                isCoupled = False
            End If

            If Power <= 0 Then isCoupled = False

            If isCoupled Then

                ' Refreshing the stored power means the first decoupled step derives its initial
                ' torque from the power at the latest flow and speed.
                .LastTurbinePower = Power
                .LastPower = CSng(Power)

            Else
                If Not isCoupled Then     ' It cannot say up with generator
                    'decouple from generator
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "decoupled from generator"), CurrentTime)
                    ' The warning array grows by one and keeps its existing entries. The new
                    ' warning is written at the index given by the incremented count.
                    NumStoredWarnings += 1
                    ReDim Preserve StoredWarnings(NumStoredWarnings)
                    With StoredWarnings(NumStoredWarnings)
                        .WarningLevel = warninglevelEnum.warninglevelCaution
                        .LangGroup = LangGroupEnum.langgroupJCT_STATUS
                        .MsgString = "Pump As Turbine " & JctObj(jct).NumberAndName(False, 1, True) & " decoupled from its generator at time " & CurrentTime & " seconds because the power dropped to zero"
                        .ObjType = objtypesEnum.objtypeJct
                        .ObjIndex = jct
                    End With
                End If
            End If

        End With

        isStillCoupled = isCoupled

    End Function

#End Region

End Module
