Partial Module SolverTransient_Mod

#Region "Variables"

#End Region

#Region "Module Controls"

    Private Sub PumpAsTurbineCalcCoupled(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim DPS As Single

        Dim FVS As Double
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

            DPS = GetControlParameterValue(jct, CurrentTime, .SteadySpeed, -1, -1, False, False, False, 1, 0)
            FVS = PumpAsTurbineFlowCalcKnownSpeed(jct, CA, CB, CAStar, BStar, DPS, CurrentTime)

            ' If FVS does not exceed this threshold, no flow update is made for this step. The
            ' DGCM model differs only in the last argument.
            If FVS > GetSpecialOutputFlags(0, True) And ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
                Call UpdateData_KnownFlow(jct, FVS, False, 0, 0, False, False)
            Else
                If FVS > GetSpecialOutputFlags(0, True) And ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    Call UpdateData_KnownFlow(jct, FVS, False, 0, 0, False, True)
                End If
            End If

            ' Stored negated, so the pump sign convention sees turbine flow as reverse flow.
            JctObj(jct).JPump.LastPumpFlow = -FVS
            .LastTurbineFlow = FVS
            .LastTurbineSpeed = DPS

        End With


    End Sub

    Private Sub PumpAsTurbineCalcDecoupled(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim MA As Integer
        Dim SA As Long
        Dim MB As Integer
        Dim SB As Long

        Dim CA As Double
        Dim CB As Double
        Dim CAStar As Double
        Dim BStar As Double

        Dim RotaryMomentum As Double
        Dim RotaryMomentum1 As Double
        Dim RotaryMomentum2 As Double
        Dim pppLast As Double
        Dim ppp As Double
        Dim TolVal As Double
        Dim DPdivDS As Double
        Dim RelaxConst As Double

        Dim NUMSPEEDS As Double
        Dim REVSPEED As Double
        Dim TurbineSpeed1 As Double
        Dim TurbineSpeed2 As Double
        Dim TurbineSpeed0 As Double
        Dim TurbineSpeed3 As Double
        Dim PumpFlow As Double
        Dim Power1 As Double
        Dim J As Integer

        Dim Converged As Boolean
        Dim SpeedChange As Boolean
        Dim FlowSpeedSwitch As Boolean
        Dim MAXITERS As Integer
        Dim Power2 As Double

        Call GetConnectingPipeSectionNums(jct, MA, SA, MB, SB)
        Call GetCharacteristicConstants(MA, SA, MB, SB, CA, CB, CAStar, BStar)

        MAXITERS = 1000
        TolVal = 0.0001
        REVSPEED = 0
        Converged = False
        SpeedChange = False
        FlowSpeedSwitch = False

        'Temp to keep going
        DPdivDS = 1.0#
        RelaxConst = 0.00001

        With JctObj(jct).JPump

            ' Guards the division when the previous speed is zero.
            If .LastTurbineSpeed <> 0 Then
                Power1 = .LastTurbinePower / (.LastTurbineSpeed * .WR)
            Else
                Power1 = 0
            End If

            TurbineSpeed3 = Power1
            ' Predictor: an explicit step using only the previous step's power/(speed*WR) term. It
            ' gives the first trial speed for the iteration.
            TurbineSpeed1 = .LastTurbineSpeed + TurbineSpeed3 * (DeltaTime * 32.17404 / (.WR * .InertiaSolver))
            ' Speed is clamped at zero, so the turbine never spins in reverse here.
            If TurbineSpeed1 < 0 Then
                TurbineSpeed1 = 0
            End If

            ' 0 To MAXITERS gives up to 1001 passes.
            For J = 0 To MAXITERS

                PumpFlow = PumpAsTurbineFlowCalcKnownSpeed(jct, CA, CB, CAStar, BStar, TurbineSpeed1, CurrentTime)

                ' Zero speed would divide by zero, so power and its term are taken as zero.
                If TurbineSpeed1 > 0 Then
                    Power2 = .CalcPowerSolverUnits(.CurrentConfig, PumpFlow / .NumberParallelPumps, True, TurbineSpeed1, False)
                    TurbineSpeed0 = Power2 / (TurbineSpeed1 * .WR)
                Else
                    Power2 = 0
                    TurbineSpeed0 = 0
                End If

                ' Corrector: trapezoidal average of the old term (TurbineSpeed3) and the new term
                ' (TurbineSpeed0), hence the 2.0 in the divisor. Convergence means this value
                ' equals the trial speed.
                TurbineSpeed2 = .LastTurbineSpeed + (TurbineSpeed0 + TurbineSpeed3) * (DeltaTime * 32.17404 / (2.0# * .WR * .InertiaSolver))

                'evaluate error
                ppp = TurbineSpeed1 - TurbineSpeed2

                'Check for convergence
                If (Math.Abs(ppp) < TolVal) Then
                    Converged = True
                    Exit For
                Else
                    If (ppp < 0) Then
                        'Howver we do it the revspeed is too high
                        If TurbineSpeed1 > REVSPEED Then
                            REVSPEED = TurbineSpeed1
                        End If
                    Else
                        'NumSpeed is too high
                        If FlowSpeedSwitch And TurbineSpeed1 < NUMSPEEDS Or Not FlowSpeedSwitch Then
                            NUMSPEEDS = TurbineSpeed1
                            FlowSpeedSwitch = True
                        End If
                    End If
                End If

                ' The passes alternate. One pass stores the residual and nudges speed by
                ' RelaxConst. The next takes a secant step using the slope between those two
                ' points.
                If SpeedChange Then
                    RotaryMomentum1 = (pppLast - ppp) / (RotaryMomentum2 - TurbineSpeed1)
                    RotaryMomentum = TurbineSpeed1 - DPdivDS * ppp / RotaryMomentum1
                    If FlowSpeedSwitch Then
                        ' Once residuals of both signs have been seen, REVSPEED and NUMSPEEDS
                        ' bracket the root. A secant estimate outside that bracket is replaced by
                        ' the midpoint (bisection).
                        If RotaryMomentum < REVSPEED Or RotaryMomentum > NUMSPEEDS Then RotaryMomentum = (REVSPEED + NUMSPEEDS) / 2.0#
                    End If
                    SpeedChange = False
                Else
                    pppLast = ppp
                    RotaryMomentum2 = TurbineSpeed1
                    RotaryMomentum = TurbineSpeed1 + RelaxConst
                    SpeedChange = True
                End If

                TurbineSpeed1 = RotaryMomentum

            Next

        End With

        ' On failure the Last* values keep the previous step's state and no flow update is made.
        If Not Converged Then
            TransientSolverError = SolverErrorEnum.PUMP_INERTIA_ERROR
            Exit Sub
        End If

        With JctObj(jct).JPump
            .LastTurbineFlow = PumpFlow
            .LastTurbineSpeed = TurbineSpeed1
            .LastTurbinePower = Power2
            .LastDP = CSng(CB - CA + DP_JctHydro(jct) + (BStar + CAStar) * PumpFlow)
            .LastOmega = CSng(TurbineSpeed1 * .WR)
            .LastPower = CSng(Power2)
        End With

        Call UpdateData_KnownFlow(jct, PumpFlow, False, 0, 0, False, True)

    End Sub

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
            ' Power stays at its default of zero when speed is not positive, so the check below
            ' also decouples.
            If Speed > 0 Then
                Power = .CalcPowerSolverUnits(.CurrentConfig, PumpFlow / .NumberParallelPumps, True, Speed, False)
            Else
                isCoupled = False
            End If

            If CBool(Power <= 0) Then isCoupled = False

            If isCoupled Then

                ' Stored power is refreshed only while still coupled.
                .LastTurbinePower = Power
                .LastPower = CSng(Power)

            Else
                If Not isCoupled Then     ' It cannot say up with generator
                    'decouple from generator
                    JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "decoupled from generator"), CurrentTime)
                    NumStoredWarnings += 1
                    ' Each warning grows the array by one and is written at the new count.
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
