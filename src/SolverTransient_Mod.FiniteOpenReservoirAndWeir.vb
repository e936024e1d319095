Partial Module SolverTransient_Mod

    Private Sub ReservoirCalc_FiniteOpen(ByVal jct As Integer,
                             ByVal CurrentTime As Single)
        'This is a new version to be used with the TankVolumeData
        Dim NA As Double, SumB As Double

        Dim Phi As Double
        Dim C As Double, D As Double, Qcalc As Double
        Dim Tankh As Double, MaxTankh As Single, LastTankVolFt3 As Double, Tanka As Single, LastFlowRateOut As Double
        Dim TransientJctPres As Double
        Dim NewJctPres As Double
        Dim rho As Single
        Dim PCtrlJctPres As Double
        Dim MustBeAtUpperElev As Boolean
        Dim RegularCalcFlag As Boolean = True

        Dim ReservoirPipeEmptyFlag As Boolean

        Dim ChokedBranchID As Boolean = False

        With JctObj(jct).JTank
            'Get BC for the first loop
            Tankh = .LiquidHeightFt(LiqLevelEnum.LiqLevelHydro)
            LastFlowRateOut = .FlowRateOut

            Tanka = .TankAreaFt2
            LastTankVolFt3 = JctObj(jct).JTank.TankVolumeData.GetInterpolatedValueSolverUnits(Tankh, 1, AllowExtrapolation)

            MaxTankh = .TankHeightFt

            rho = JctObj(jct).rho

            PCtrlJctPres = GetControlParameterValue(jct, CurrentTime, .SurfacePressureSolver)
            JctObj(jct).JTank.LastPressure = PCtrlJctPres

        End With

        ' SumJct fills SumB and NA so that Q = P * SumB - NA and P = (NA + Q) / SumB at this
        ' junction.
        SumJct(jct, SumB, NA)    'Get pressure and flowrate for update eqn

        TransientJctPres = JctObj(jct).TransientJctPressure

        MustBeAtUpperElev = False
        ChokedBranchID = True

        ReservoirPipeEmptyFlag = EmptyPipeConnectedToJct(jct, MustBeAtUpperElev, ChokedBranchID)

        If ReservoirPipeEmptyFlag = True Then

            ChokedBranchID = False 'Argument not used in ReservoirCalc

            JctCalcEmptyPipe(jct, ChokedBranchID,)
            ' With an empty pipe the pressure comes from the moving boundary of the partial pipe,
            ' and Q follows from the junction relation.
            NewJctPres = PipeObj(JctObj(jct).PartialPipeIndex).PressureAtMovingBoundary
            'Now with NewJctPres, calculate Q
            Qcalc = NewJctPres * SumB - NA

            'Next update data for that junction
            UpdateData_KnownPressure(jct, NewJctPres, False, 0, 0, 0, False, 0, 0, 0, 0)

        Else
            'Regular reservoir calculations

            'Define alpha (L*dPhi/Dt)-- calculated in expanded form for easier debugging 
            If JctObj(jct).JTank.UseTankVolumeData = 0 Then
                ' For a constant area the level change per unit flow uses DeltaTime / (2 * Tanka),
                ' matching the trapezoidal update further down.
                Phi = G * DeltaTime / (2 * Tanka) * 0.0002158399718807119
            Else
                'Use TankVolumeData
                'Calculate phi (Change in phi = dphi=0.5*L*dt*(Q0+Q1)/A
                Dim LiquidVolumeFt3 As Double
                Dim NewTankh As Double
                ' The volume after a full step is estimated from the old outflow, and the matching
                ' level is read back from the volume table.
                LiquidVolumeFt3 = LastTankVolFt3 - DeltaTime * LastFlowRateOut
                NewTankh = JctObj(jct).JTank.TankVolumeData.GetInterpolatedXValueFromY(LiquidVolumeFt3, 1, AllowExtrapolation)

                ' With zero outflow Phi is set to 0 to avoid dividing by zero.
                If LastFlowRateOut = 0 Then
                    Phi = 0
                Else
                    Phi = G * (Tankh - NewTankh) * 0.0002158399718807119 / LastFlowRateOut
                End If
            End If

            'Calculate D, the first partial derivative of the function = 0
            D = NA / SumB - PCtrlJctPres - rho * G * Tankh * 0.0002158399718807119 + LastFlowRateOut * Phi

            'Calculate C, the partial in the direction opposite to flow
            C = -(Phi + 1 / SumB)

            'If vapor exists, then pressure is at vapor pressure,
            'Head can then be back calculated
            If VaporExistsAtJct(jct, 0) Then

                'Set Pressure = VaporPressure and calculate Q
                NewJctPres = JctObj(jct).VaporPressure

                ' With pressure held at vapor pressure, the tank relation is solved for Q directly
                ' instead of using D / C.
                If Phi = 0 Then
                    Qcalc = NewJctPres * SumB - NA
                Else
                    Qcalc = (NA / SumB - D - NewJctPres) / Phi
                End If
                BranchVaporCalculations(jct, Qcalc, LastFlowRateOut, NA, SumB, 0)

                'Regular calculations follow only once the vapor is gone
                RegularCalcFlag = Not VaporExistsAtJct(jct, 0, True)

            End If

            ' This stays True when no vapor was found, and turns False only if vapor is still
            ' present after BranchVaporCalculations.
            If RegularCalcFlag Then

                'Calculate Qcalc, the flowrate at the "new time"
                Qcalc = D / C

                'Calculate Phi(New) given Q(new)
                NewJctPres = (NA + Qcalc) / SumB

                'Reset phi for cavtry first
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    ' Under DGCM the computed pressure is applied without the vapor pressure check
                    ' below.
                    UpdateData_KnownPressure(jct, NewJctPres, False, 0, False, False, False, 0, 0, 0, 0)


                Else


                    'As in methods of characteristics check here whether head >  vapor pressure.
                    ' If yes, then there is no cavitation. If no
                    '(i.e. Head < vapor pressure) then there is cavitation.

                    If NewJctPres > JctObj(jct).VaporPressure Or ModelCavitation = False Then
                        UpdateData_KnownPressure(jct, NewJctPres, False, 0, 0, 0, False, 0, 0, 0, 0)

                    Else
                        'Do not actually give head to reservoir. Rather give the negative head (more negative
                        ' than backflow threshold, compute discriminant to check for cavitation
                        ' and then remove cavity. Cavity can be completely removed when discriminant = 0
                        ' However, it is removed if discriminant >65% of maximum value

                        'Set Pressure = VaporPressure and calculate Q
                        NewJctPres = JctObj(jct).VaporPressure
                        ' Same inversion as the vapor branch above, with pressure fixed at vapor
                        ' pressure.
                        If Phi = 0 Then
                            Qcalc = NewJctPres * SumB - NA
                        Else
                            Qcalc = (NA / SumB - D - NewJctPres) / Phi
                        End If

                        'Eliminate numerical cavitation
                        BranchVaporCalculations(jct, Qcalc, LastFlowRateOut, NA, SumB, 0)
                    End If
                End If

            End If

        End If

        'Update Tank Head

        'Used trapezoidal method to update the Tank Head
        If JctObj(jct).JTank.UseTankVolumeData = 0 Then
            ' Trapezoidal update using the mean of the old and new outflow. Example: DeltaTime
            ' 0.01, Qcalc 10, old 6, Tanka 2, rho 62.4 gives a drop of 0.005 * 16 / 124.8 =
            ' 0.000641.
            Tankh = Tankh - DeltaTime / 2 * (Qcalc + LastFlowRateOut) / (Tanka * rho)

        Else
            'Calculate phi (Change in phi = dphi=0.5*L*dt*(Q0+Q1)/A
            Dim LiquidVolumeFt3 As Double
            ' Same trapezoidal step in volume form, then converted back to a level through the
            ' table.
            LiquidVolumeFt3 = LastTankVolFt3 - DeltaTime / 2 * (Qcalc + LastFlowRateOut) / rho
            Tankh = JctObj(jct).JTank.TankVolumeData.GetInterpolatedXValueFromY(LiquidVolumeFt3, 1, AllowExtrapolation)
        End If

        'FINISH TANK UPDATE STUFF

        'Check for tank bottom. Must be done after UpdateData or
        'additional extrapolated pressure will not be removed from
        'the junction or pipes connected to the junction.
        If Tankh < 0 Then

            Tankh = 0
            With JctObj(jct).JTank

                ' The drain time is set only on the first step the level falls below zero, so
                ' later steps keep that first time.
                If .TankDrainedFlag = False Then
                    .TankDrainedFlag = True
                    .TankDrainedTime = CurrentTime
                End If
            End With

        End If

        ' A positive tank height caps the level at the top of the tank; a height of zero or less
        ' turns the cap off.
        If MaxTankh > 0 And Tankh > MaxTankh Then
            Tankh = MaxTankh
        End If

        With JctObj(jct).JTank
            .LiquidHeightFt(LiqLevelEnum.LiqLevelHydro) = Tankh            'Set new Tank h
            .LiquidElevationFt(LiqLevelEnum.LiqLevelHydro) = Tankh + .BottomTankElevationFt


            .FlowRateOut = Qcalc           'Set flowrate to ensure reporting quality

            If .UseTankVolumeData = 0 Then
                .LastLiquidVolumeFt3 = (.TankAreaFt2 * .LiquidHeightFt(LiqLevelEnum.LiqLevelHydro))
            Else
                .LastLiquidVolumeFt3 = .TankVolumeData.GetInterpolatedValueSolverUnits(.LiquidHeightFt(LiqLevelEnum.LiqLevelHydro), 1, True)
            End If
            ' Volume is floored at zero.
            If .LastLiquidVolumeFt3 < 0 Then .LastLiquidVolumeFt3 = 0

        End With
        ' This holds the pressure chosen above, which is vapor pressure when the cavitation
        ' branches ran.
        JctObj(jct).TransientJctPressure = NewJctPres
    End Sub

    Friend Sub WeirCalc(ByRef jct As Integer, ByRef CurrentTime As Single, ByVal DeltaTime As Single, ByVal AllowExtrapolation As Boolean)
        'Perform transient weir calculations
        Dim A As Double, C As Double, D As Double, F As Double, FDeriv As Double, H As Double, I As Double, J As Double, K As Double
        Dim L As Double, M As Double, N As Double
        Dim Pipe_A As Double, Pipe_B As Double, QP As Double, A2 As Double

        Dim DB As Double
        Dim PipeIndex As Integer
        Dim DClPres As Double
        Dim Iterations As Integer, MaxIterations As Integer, Tol As Double

        With JctObj(jct)

            PipeIndex = .PipeIndex(PipeEndEnum.PipeAtUpstreamEnd)
            With PipeObj(PipeIndex)
                Pipe_A = .BP(.NSections)
                Pipe_B = .CP(.NSections)
            End With
            J = .JWeir.LiquidUpHeightFt
            K = .JWeir.UpstreamTankMassAccRate
            N = .JWeir.WeirMassFlow

            'Establish tank area, either as a constant value or as a data array
            If .JWeir.UseUpstreamAreaData = 0 Then
                A = .JWeir.UpstreamAreaFt2

            Else '.UseAreaData = 1 then...

                A = .JWeir.UpstreamAreaData.GetInterpolatedValueSolverUnits(J, 1, AllowExtrapolation)

                ' A floor on the area keeps M and QP finite when the table gives zero or a
                ' negative value.
                If A <= 0.0 Then A = 0.0001
            End If

            M = G * DeltaTime * 0.0002158399718807119 / A
            L = 2 * .rho * G * 0.0002158399718807119 * J
            QP = DeltaTime / (2 * .rho * A)
            Iterations = 0

            MaxIterations = 100

            Tol = 0.0001

            DClPres = 0.0001
            ' A2 is the unknown upstream mass accumulation rate, and the iteration starts from the
            ' previous step's value K.
            A2 = K

            Do
                Iterations = Iterations + 1

                ' Trapezoidal level update. Example: J 5, K = A2 = 10, DeltaTime 0.01, rho 62.4, A
                ' 1 gives QP 8.01E-5 and H 5.0016.
                H = J + (K + A2) * QP     'Head at current iteration

                If H < 0.0 Then H = 0.0
                I = H - .JWeir.DistToNotchUpstreamFt


                If I > 0.0 Then 'Weir head is positive, i.e., above crest

                    'Below is clumsy but used to avoid creating a new WeirType so that
                    'the original work is also preserved.

                    'Begin calculate discharge and derivative


                    Select Case .JWeir.WeirType

                        Case WeirTypeEnum.RectangularSharp

                            Select Case .JWeir.WeirEquation
                                Case WeirEquationEnum.KindsvaterCarter

                                Case WeirEquationEnum.Francis


                                    F = .JWeir.DischargeCoeff * (.JWeir.NotchWidthFt - 0.1 * .JWeir.NumContractions * I) * I ^ 1.5
                                    F = .rho * F

                                    ' FDeriv is minus dF/dA2; the chain rule uses dI/dA2 = QP, so
                                    ' C below is the derivative of D.
                                    FDeriv = -1.5 * .JWeir.DischargeCoeff * .JWeir.NotchWidthFt * I ^ 0.5 * QP + 0.25 * .JWeir.DischargeCoeff * .JWeir.NumContractions * I ^ 1.5 * QP
                                    FDeriv = .rho * FDeriv


                            End Select


                        'NOTE: Need to use simplist of above two for the
                        'scenarios of weir to node or node to weir


                        Case WeirTypeEnum.VNotchSharp


                            ' V-notch discharge is Cd * 8/15 * sqrt(2g) * tan(angle / 2) * I^2.5,
                            ' with the angle converted from degrees.
                            F = .JWeir.DischargeCoeff * (8 / 15) * CommonNumbers.Sqrt(2 * G) * Math.Tan(.JWeir.VNotchAngle / 2 * Units_Mod.Convert_From_DegreesAngle("radians")) * I ^ 2.5

                            F = .rho * F

                            'Derivative
                            FDeriv = -2.5 * .JWeir.DischargeCoeff * (8 / 15) * CommonNumbers.Sqrt(2 * G) * Math.Tan(.JWeir.VNotchAngle / 2 * Units_Mod.Convert_From_DegreesAngle("radians")) * (I ^ 1.5) * (QP)

                            FDeriv = .rho * FDeriv

                        Case WeirTypeEnum.Cipolletti

                            F = .JWeir.DischargeCoeff * .JWeir.NotchWidthFt * I ^ 1.5
                            F = .rho * F

                            'Derivative
                            FDeriv = -1.5 * .JWeir.DischargeCoeff * .JWeir.NotchWidthFt * I ^ 0.5 * QP
                            FDeriv = .rho * FDeriv
                    End Select
                    'End calculate change in flow and derivative
                Else
                    'Head is at or below the crest: no flow over the weir
                    F = 0
                End If

                ''BEGIN N-R ITERATION SCHEME
                D = 2 * Pipe_B - 2 * Pipe_A * A2 - Pipe_A * N - Pipe_A * F - 2 * (.JWeir.SurfacePressureSolver) - L - A2 * M - K * M


                C = Pipe_A * FDeriv - 2 * Pipe_A - M

                ' The loop exits before A2 is updated, so H, F and A2 stay consistent with each
                ' other.
                If Math.Abs(D) < Tol Then Exit Do

                ' After 100 iterations the last iterate is kept and nothing signals the failure to
                ' converge.
                If Iterations >= MaxIterations Then Exit Do

                ' Newton step on D(A2) = 0.
                A2 = A2 - (D / C)   'Compute new trial pressure value
            Loop

            'END ITERATION SEQUENCE

            With JctObj(jct).JWeir
                .LiquidUpHeightFt = H
                .UpstreamTankMassAccRate = A2
                .WeirMassFlow = F
            End With

            'Set junction pressure
            JctObj(jct).TransientJctPressure = JctObj(jct).JWeir.SurfacePressureSolver + JctObj(jct).rho * G * 0.0002158399718807119 * H


            UpdateData_KnownPressure(jct, JctObj(jct).TransientJctPressure, False, PipeIndex, False, False, False, 0, 0, 0, 0)

            'Check to see if we're using a downstream tank
            If JctObj(jct).JWeir.UseDownstreamAreaData < 0 Then Return

            'Calculating the downstream flowrate, specifically of B and C discharge
            'Downstream Calculation

            PipeIndex = .PipeIndex(PipeEndEnum.PipeAtDownstreamEnd)
            With PipeObj(PipeIndex)
                ' These are the characteristic coefficients at the first section of the downstream
                ' pipe.
                DB = .BM(0)
                DClPres = .CM(0)
            End With


            J = .JWeir.LiquidDownHeightFt
            K = .JWeir.DownstreamTankMassAccRate
            N = .JWeir.WeirMassFlow

            'Establish tank area, either as a constant value or as a data array
            If .JWeir.UseDownstreamAreaData = 0 Then
                A = .JWeir.DownstreamAreaFt2

            Else '.UseAreaData = 1 then...

                A = .JWeir.DownstreamAreaData.GetInterpolatedValueSolverUnits(J, 1, AllowExtrapolation)

                If A <= 0.0 Then A = 0.0001
            End If

            ' Downstream, the weir flow F is already fixed, so A2 is linear and is solved in
            ' closed form, not by iteration.
            M = G * DeltaTime * 0.0002158399718807119 / (2 * A)
            L = .rho * G * 0.0002158399718807119 * J
            QP = DeltaTime / (2 * .rho * A)
            A2 = (DClPres - .JWeir.SurfacePressureSolver - L - M * K + DB * F) / (DB + M)

            With JctObj(jct).JWeir
                .LiquidDownHeightFt = J + (A2 + K) * QP
                ' A negative downstream level is floored at zero and the accumulation rate is
                ' reset.
                If .LiquidDownHeightFt < 0 Then
                    .LiquidDownHeightFt = 0
                    A2 = -K - J / QP

                End If
                .DownstreamTankMassAccRate = A2

            End With
            'Set downstream junction pressure

            Pipe_A = JctObj(jct).JWeir.SurfacePressureSolver + JctObj(jct).rho * G * 0.0002158399718807119 * JctObj(jct).JWeir.LiquidDownHeightFt

            ' Downstream pressure is the surface pressure plus the downstream liquid head.
            UpdateData_KnownPressure(jct, Pipe_A, False, PipeIndex, False, False, False, 0, 0, 0, 0)

        End With

    End Sub

End Module
