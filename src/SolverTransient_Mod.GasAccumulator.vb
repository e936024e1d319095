' Advances a gas accumulator or surge tank junction by one transient time step. It reads the
' tank's stored gas volume, gas pressure, PV^n constant and outflow from the junction object. It
' then reduces the pipe characteristics at the junction (SumJct) and any lumped connecting pipe or
' orifice to linear pressure–flow relations, and hands these to GasAccumulatorIteration with the
' PV^n constant and polytropic exponent to get a new outflow. Relief venting, cavitation, vapor at
' the junction and gas volume limits override that result where they apply. The junction pressure
' goes to the pipe ends through UpdateData_KnownPressure, and the new gas volume, outflow, gas
' pressure, liquid height and junction pressure are written back for the next step to read.
Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

#Region "GasAccumulatorCalc - Calculates the Transient Condition for a Gas Accumulator Junction in a Piping System"
	''' <summary>
	''' jct indexes JctObj; CurrentTime is only used to stamp the relief event messages.
	''' </summary>
	Private Sub GasAccumulatorCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

		' Multiplies every rho*G*height product below before it is added to or taken from a
		' pressure.
		Const PressureConversion As Double = 0.0002158399718807119

		Dim Sum_Num As Double
		Dim Sum_Denom As Double
		Dim AddConstant As Double
		Dim AddFactor As Double
		Dim NewConstant As Double
		Dim NewFactor As Double
		Dim FrictionCombo As Double
		Dim CD1 As Single
		Dim CD2 As Single
		Dim OA As Single
		Dim PipeD1 As Single
		Dim PipeL1 As Single
		Dim ElevChange As Single
		Dim PipeA1 As Single
		Dim F1 As Single
		Dim CP As Double
		Dim BP As Double
		Dim CM As Double
		Dim BM As Double
		Dim SumFlowCa As Double
		Dim SumFlow As Double
		Dim PVN As Single
		Dim polytropic As Single

		Dim LiquidHeight As Double
		Dim NewLiquidHeight As Double
		Dim LiquidVolFt3 As Double
		Dim NewLiquidVolFt3 As Double
		Dim FlowRateOut As Double
		Dim FlowRateOutNew As Double
		Dim PGas As Double
		Dim GAVolFt3 As Double
		Dim GAVolFt3New As Double
		Dim TankArea As Single
		Dim TankHeight As Single
		Dim JctP As Double
		Dim OldJctP As Double
		Dim VC0 As Double
		Dim FlowTest As Boolean
		Dim IterationConverged As Boolean
		Dim ZeroGasVolume As Single

		Dim j As Integer
		Dim NR As Integer
		Dim PipeIndexSigned As Integer
		Dim Pipe As Pipe_Cls

		' Used both to turn outflow times DeltaTime into a gas volume change (divide by rho) and
		' in the liquid head terms.
		Dim rho As Single = JctObj(jct).rho
		Dim TankJctType As Integer

        Dim Accumulator As GasAccumulator
        Dim SurgeTank As SurgeTank

        TankJctType = JctObj(jct).JctType
        ' Copies tank state into locals. Only the surge tank derives its gas volume and PVN from
        ' the current level here; the accumulator uses its stored GasVolumeFt3 and PV_N.
        Select Case TankJctType
            Case ComponentData.JunctionTypeEnum.JctTypeGasAccumulator 'Gas Accumulator
                Accumulator = JctObj(jct).JGasAccumulator
                GAVolFt3 = Accumulator.GasVolumeFt3
                PGas = Accumulator.PressureGas
                polytropic = Accumulator.Polytropic
                PVN = Accumulator.PV_N
                FlowRateOut = Accumulator.FlowRateOut
                TankArea = 10 ^ 31
                If Accumulator.TankGeometry = GasAccumulator.tankGeometryType.unspecified Then
                    LiquidHeight = ElevChange
                Else
                    LiquidHeight = Accumulator.LiquidHeightFt
                    TankHeight = Accumulator.tankTotalLengthFt
                End If
                If Accumulator.TankGeometry <> GasAccumulator.tankGeometryType.unspecified Then
                    ' LiquidVolFt3 holds the tank volume not taken by gas; the geometry tables map
                    ' it to a liquid height.
                    LiquidVolFt3 = Accumulator.TankTotalVolumeFt3 - GAVolFt3
                End If
                PipeD1 = Accumulator.PipeDiameterFt
                PipeA1 = Accumulator.PipeAreaFt2
                PipeL1 = Accumulator.PipeLengthFt
                ElevChange = Accumulator.ElevChangeFt
                F1 = Accumulator.FrictionFactor
                CD1 = Accumulator.Cd_In
                CD2 = Accumulator.Cd_Out
                OA = Accumulator.OrificeAreaFt2
            Case ComponentData.JunctionTypeEnum.JctTypeSurgeTank 'Surge tank type
                SurgeTank = JctObj(jct).JSurgeTank
                PGas = SurgeTank.PressureGas
                polytropic = SurgeTank.Polytropic
                FlowRateOut = SurgeTank.FlowRateOut
                LiquidHeight = SurgeTank.LiquidHeightFt
                TankHeight = SurgeTank.HeightTankFt
                PipeD1 = SurgeTank.PipeDiameterFt
                PipeA1 = SurgeTank.PipeAreaFt2
                PipeL1 = SurgeTank.PipeLengthFt
                ElevChange = SurgeTank.ElevChangeFt
                F1 = SurgeTank.FrictionFactor
                CD1 = SurgeTank.Cd_In
                CD2 = SurgeTank.Cd_Out
                OA = SurgeTank.OrificeAreaFt2
                ' A value of 0 means a prism of area AreaTankFt2, so gas volume is empty height
                ' times area: height 10 ft, level 6 ft and area 3 ft2 give 12 ft3. Otherwise the
                ' table gives accumulated volume against height, and gas volume is the full-height
                ' volume minus the liquid-height volume.
                If SurgeTank.UseTankAccumulatedVolData = 0 Then
                    TankArea = SurgeTank.AreaTankFt2
                    GAVolFt3 = (TankHeight - LiquidHeight) * TankArea
                Else
                    LiquidVolFt3 = SurgeTank.TankAccVolData.GetInterpolatedValueSolverUnits(LiquidHeight, 1,
                    	AllowExtrapolation)
                    GAVolFt3 = SurgeTank.TankAccVolData.GetInterpolatedValueSolverUnits(TankHeight, 1,
                    	AllowExtrapolation) - LiquidVolFt3
                    ' Keeps the gas volume positive so the power law on the next line and the gas
                    ' law solve get a nonzero volume.
                    If GAVolFt3 <= 0 Then GAVolFt3 = 0.0001
                End If
                ' For a surge tank PVN is rebuilt every step from the current pressure and volume.
                PVN = PGas * GAVolFt3 ^ polytropic
        End Select

        ZeroGasVolume = 0
	If JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator Then
		If Accumulator.Acc_ReliefExists And Accumulator.GAIsVenting Then
        ' Explicit one-step prediction of a vented tank running dry; a negative outflow shrinks
        ' the gas volume. With volume 0.5, FlowRateOut -100, DeltaTime 0.01 and rho 2, the sum is
        ' 0, so the tank counts as fully vented.
        If GAVolFt3 + FlowRateOut * DeltaTime / rho <= 0 Then
            GAVolFt3 = ZeroGasVolume
            Accumulator.GACompletelyVented = True 'Has stopped venting tank.
            FlowRateOutNew = 0
            If Accumulator.TankGeometry = GasAccumulator.tankGeometryType.unspecified Then
                ' With no gas left, junction pressure is gas pressure plus the liquid column; with
                ' a known geometry the full tank height is that column.
                JctP = PGas + rho * G * ElevChange * PressureConversion
            Else
                JctP = PGas + rho * G * (TankHeight + ElevChange) * PressureConversion
            End If

            Call UpdateData_KnownPressure(jct, JctP, False, 0, FlowTest)

            ' The state is stored and the routine returns before any pipe balance. GAIsVenting is
            ' cleared, so this check stays off unless the relief test later sets it again.
            Accumulator.GasVolumeFt3 = GAVolFt3New
            Accumulator.FlowRateOut = FlowRateOutNew
            Accumulator.PressureGas = PGas
            Accumulator.GAIsVenting = False
            JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "relieved all gas"), CurrentTime)

            Return
        End If
		End If
	End If

		' SumJct supplies SumFlow and SumFlowCa. The pipes then tie tank outflow Q to junction
		' pressure as Q = JctP*SumFlow - SumFlowCa, as used further down.
		Call SumJct(jct, SumFlow, SumFlowCa)
		' The last step's pressure, passed to LumpedPipeWithOrifice.
		OldJctP = JctObj(jct).TransientJctPressure

	' VC0 is gas pressure plus the liquid head. An accumulator without tank geometry carries no
	' head term.
	Select Case JctObj(jct).JctType
		Case ComponentData.JunctionTypeEnum.JctTypeGasAccumulator
			If JctObj(jct).JGasAccumulator.TankGeometry = GasAccumulator.tankGeometryType.unspecified Then
				VC0 = PGas
			Else
				VC0 = PGas + rho * G * LiquidHeight * PressureConversion
			End If

		Case ComponentData.JunctionTypeEnum.JctTypeSurgeTank
			VC0 = PGas + rho * G * LiquidHeight * PressureConversion
	End Select

		' -1 marks a missing pipe or orifice area. With both missing, Sum_Num and Sum_Denom stay
		' zero, so gas pressure equals junction pressure in the relation below.
		If PipeA1 <> -1 OrElse OA <> -1 Then
				Call LumpedPipeWithOrifice(FlowRateOut, VC0, OldJctP, CD1, CD2, OA, PipeD1, PipeL1, ElevChange, PipeA1, F1,
				                           rho, -1, Sum_Num, Sum_Denom, FrictionCombo)
		End If

		If JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeSurgeTank Then
			If JctObj(jct).JSurgeTank.UseTankAccumulatedVolData = 0 Then
				' For a prism tank the level head joins the linear relation: the constant part
				' uses the old outflow, and the factor multiplying the new outflow uses DeltaTime
				' over 2*TankArea. The current level head is subtracted.
				Sum_Num = Sum_Num + G * DeltaTime * FlowRateOut / (2 * TankArea) * PressureConversion - LiquidHeight * G * rho * PressureConversion
				Sum_Denom = Sum_Denom + G * DeltaTime / (2 * TankArea) * PressureConversion
			Else
				' For a table tank the new level is predicted with the old outflow and the inverse
				' table lookup. The head change is then expressed per unit outflow by dividing by
				' FlowRateOut, which is skipped at zero outflow.
				NewLiquidVolFt3 = LiquidVolFt3 - DeltaTime * FlowRateOut / rho
				NewLiquidHeight = JctObj(jct).JSurgeTank.TankAccVolData.GetInterpolatedXValueFromY(NewLiquidVolFt3, 1, _
				  AllowExtrapolation)
				Sum_Num = Sum_Num + G * (LiquidHeight - NewLiquidHeight) * PressureConversion - LiquidHeight * G * rho * PressureConversion
				If FlowRateOut <> 0 Then
					Sum_Denom = Sum_Denom + G * (LiquidHeight - NewLiquidHeight) / (FlowRateOut * rho) * PressureConversion
				End If
			End If
		ElseIf JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator AndAlso JctObj(jct).JGasAccumulator.TankGeometry <> GasAccumulator.tankGeometryType.unspecified Then
			Dim GasAcc As GasAccumulator = JctObj(jct).JGasAccumulator
			' Same level linearization for an accumulator with tank geometry. The circular shapes
			' look up liquidHeightVsSubmergedVolume with extrapolation always on; variable
			' geometry inverts TankVariableGeometryData.
			NewLiquidVolFt3 = LiquidVolFt3 - DeltaTime * FlowRateOut / rho
			Select Case GasAcc.TankGeometry
				Case GasAccumulator.tankGeometryType.scalarGeometry_horizontalCircle, GasAccumulator.tankGeometryType.scalarGeometry_verticalCircle
					NewLiquidHeight = GasAcc.liquidHeightVsSubmergedVolume.GetInterpolatedValueSolverUnits(NewLiquidVolFt3, 1,
						True)
				Case GasAccumulator.tankGeometryType.variableGeometry
					NewLiquidHeight = GasAcc.TankVariableGeometryData.GetInterpolatedXValueFromY(NewLiquidVolFt3, 1, AllowExtrapolation)
			End Select
		Sum_Num += G * (LiquidHeight - NewLiquidHeight) * PressureConversion - LiquidHeight * G * rho * PressureConversion
        If FlowRateOut <> 0 Then Sum_Denom = Sum_Denom + G * (LiquidHeight - NewLiquidHeight) / (FlowRateOut * rho) * PressureConversion
        End If

		' With a partially empty pipe, junction pressure comes from the pipe's moving boundary and
		' not from the gas law. Outflow follows from the pipe relation, gas pressure from the
		' lumped relation, and volume from a trapezoidal step clamped at zero.
		If EmptyPipeConnectedToJct(jct, False, True) Then
			Call JctCalcEmptyPipe(jct, False, 0)
			JctP = PipeObj(JctObj(jct).PartialPipeIndex).PressureAtMovingBoundary
            FlowRateOutNew = JctP * SumFlow - SumFlowCa
			PGas = JctP + Sum_Num + Sum_Denom * FlowRateOutNew
			GAVolFt3New = GAVolFt3 + DeltaTime / 2 * (FlowRateOutNew + FlowRateOut) / rho
            If GAVolFt3New < ZeroGasVolume Then GAVolFt3New = ZeroGasVolume
        Else
            If GAVolFt3 <> ZeroGasVolume Then
                    ' Combining JctP = (SumFlowCa + Q)/SumFlow with PGas = JctP + Sum_Num +
                    ' Sum_Denom*Q gives PGas = AddConstant + AddFactor*Q. With SumFlowCa 10,
                    ' SumFlow 2 and both sums zero, Q = 4 gives PGas 7. When the gas volume is
                    ' already zero, none of these are set.
                    AddConstant = SumFlowCa / SumFlow + Sum_Num
                    AddFactor = 1 / SumFlow + Sum_Denom
                    ' New gas volume as a linear function of new outflow, using the trapezoidal
                    ' average of old and new outflow.
                    NewConstant = GAVolFt3 + FlowRateOut * DeltaTime / (2 * rho)
                    NewFactor = DeltaTime / (2 * rho)
            End If
            If GAVolFt3 <> ZeroGasVolume Then
                    If JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator Then
                        Dim gajunc As GasAccumulator = JctObj(jct).JGasAccumulator
                        ' When vapor is at the junction and the gas volume sits at its maximum,
                        ' tank-total or minimum limit within the 0.99999 NearRealNumbers test, the
                        ' volume is held there and BranchVaporCalculations handles the junction.
                        ' Outflow is zero, the junction keeps last step's pressure, and gas
                        ' pressure is that pressure less the liquid head, floored at vapor
                        ' pressure.
                        If VaporExistsAtJct(jct, 0, False) AndAlso (CommonStrings.UnitsExist(gajunc.MaxMinGasVolumeUnits) Or _
                                                   gajunc.TankGeometry <> GasAccumulator.tankGeometryType.unspecified) Then
                            If gajunc.MaxVolume > 0 And NearRealNumbers(GAVolFt3, gajunc.MaxVolumeFt3, 0.99999) Then
                                GAVolFt3New = gajunc.MaxVolumeFt3
                                Call BranchVaporCalculations(jct, 0, FlowRateOut, SumFlowCa, SumFlow, 0)
                            ElseIf gajunc.TankGeometry <> GasAccumulator.tankGeometryType.unspecified AndAlso _
                                    NearRealNumbers(GAVolFt3, gajunc.TankTotalVolumeFt3, 0.99999) Then
                                GAVolFt3New = gajunc.TankTotalVolumeFt3
                                Call BranchVaporCalculations(jct, 0, FlowRateOut, SumFlowCa, SumFlow, 0)
                            ElseIf gajunc.MinVolume > 0 And NearRealNumbers(GAVolFt3, gajunc.MinVolumeFt3, 0.99999) Then
                                GAVolFt3New = gajunc.MinVolumeFt3
                                Call BranchVaporCalculations(jct, 0, FlowRateOut, SumFlowCa, SumFlow, 0)
                            Else
                                GAVolFt3New = GAVolFt3
                            End If
                            JctP = JctObj(jct).TransientJctPressure
                            FlowRateOutNew = 0

                            If gajunc.TankGeometry = GasAccumulator.tankGeometryType.unspecified Then
                                PGas = JctP - rho * G * ElevChange * PressureConversion
                            Else
                                NewLiquidVolFt3 = gajunc.TankTotalVolumeFt3 - GAVolFt3New
                                Select Case gajunc.TankGeometry
                                Case GasAccumulator.tankGeometryType.scalarGeometry_horizontalCircle, _
                                     GasAccumulator.tankGeometryType.scalarGeometry_verticalCircle
                                     NewLiquidHeight = gajunc.liquidHeightVsSubmergedVolume.GetInterpolatedValueSolverUnits( _
                                      NewLiquidVolFt3, 1, True)
                                Case GasAccumulator.tankGeometryType.variableGeometry
                                    NewLiquidHeight = gajunc.TankVariableGeometryData.GetInterpolatedXValueFromY(NewLiquidVolFt3, 1, AllowExtrapolation)
                                End Select
                                PGas = JctP - rho * G * (NewLiquidHeight + ElevChange) * PressureConversion
                            End If
                            If PGas < JctObj(jct).VaporPressure Then PGas = JctObj(jct).VaporPressure
                            ' If vapor is still found, control jumps to the write-back. This skips
                            ' the gas law solve, the relief test, UpdateData_KnownPressure and the
                            ' volume limits.
                            If VaporExistsAtJct(jct, 0, True) Then
                                GoTo GoToNewEnergyLevelReentryPoint
                            End If
                        End If
				    End If
				' The iteration is given the old outflow as its starting value.
				FlowRateOutNew = FlowRateOut

				IterationConverged = GasAccumulatorIteration(AddConstant, AddFactor, NewConstant, NewFactor, PVN, polytropic, _
                                FlowRateOutNew)
		        ' On failure the error is flagged and nothing is written back, so the junction
		        ' keeps its previous state.
		        If Not IterationConverged Then
				    TransientSolverError = SolverErrorEnum.ACCUMULATOR_ITERATION_ERROR
				    Return
				End If

            ' Junction pressure from the pipe relation at the solved outflow.
            JctP = (SumFlowCa + FlowRateOutNew) / SumFlow
				    FlowTest = False

                    ' Pressure is clamped at vapor pressure and outflow is recomputed from the
                    ' pipe relation. FlowTest passes this to UpdateData_KnownPressure.
                    If ModelCavitation Then
                        If JctP < JctObj(jct).VaporPressure Then
                            JctP = JctObj(jct).VaporPressure
                            FlowRateOutNew = JctP * SumFlow - SumFlowCa
                            FlowTest = True
                        End If
                    End If

				    ' Trapezoidal volume step, clamped at zero.
				    GAVolFt3New = GAVolFt3 + DeltaTime / 2 * (FlowRateOutNew + FlowRateOut) / rho
				    If GAVolFt3New < ZeroGasVolume Then GAVolFt3New = ZeroGasVolume
                ' Gas pressure from the linear relation, using the outflow after any cavitation
                ' clamp.
                PGas = AddConstant + AddFactor * FlowRateOutNew
            End If

        'Now perform your testing for relief valve exceedence (before proceeding further) ========================================
        'As of 11/2003, this pertains to Gas Accumulators Only ====================================================================
		If JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator Then
		    With JctObj(jct)
			If .JGasAccumulator.Acc_ReliefExists Then
				' Relief acts when gas pressure exceeds Max_Pressure_Acc_Solver or no gas remains.
				' The start message is only added on the change into venting.
				If PGas > .JGasAccumulator.Max_Pressure_Acc_Solver OrElse _
				   GAVolFt3 = ZeroGasVolume Then 'Accumulator is relieving
					If .JGasAccumulator.GAIsVenting = False Then
						.JGasAccumulator.GAIsVenting = True
						JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "started relieving"), CurrentTime)
				    End If
				    ' A positive signed index uses that pipe's last section and C+ coefficients, a
				    ' negative one section 0 and C- coefficients. Each pass overwrites them, so
				    ' the last pipe of each sign supplies the values.
				    For j = 1 To .NumberOfPipes
				        PipeIndexSigned = .PipeIndexSigned(j)
					    Pipe = PipeObj(System.Math.Abs(PipeIndexSigned))
				        If PipeIndexSigned > 0 Then
							NR = Pipe.NSections
							CP = Pipe.cp(NR)
							BP = Pipe.BP(NR)
                        Else
							PipeIndexSigned = System.Math.Abs(PipeIndexSigned)
							NR = 0
							CM = Pipe.CM(NR)
							BM = Pipe.BM(NR)
						End If
					Next j

					' While relieving, gas pressure is held at the relief setting.
					PGas = .JGasAccumulator.Max_Pressure_Acc_Solver
					' With no lumped resistance, outflow is the difference of the two pipe flows
					' at that pressure: PGas 100, CM 40, BM 2, CP 120, BP 4 give 30 - 5 = 25.
					If Sum_Num < 0.0000000001 And Sum_Denom < 0.0000000001 Then
						FlowRateOutNew = (PGas - CM) / BM - (CP - PGas) / BP
						JctP = PGas
					Else
						' With lumped resistance, both characteristics and the lumped relation are
						' solved together for outflow, and junction pressure is gas pressure less
						' the lumped drop.
						FlowRateOutNew = (BP * (PGas - Sum_Num - CM) - BM * (CP - PGas + Sum_Num)) / (BP * (BM + Sum_Denom) + BM * Sum_Denom)
						JctP = PGas - Sum_Num - Sum_Denom * FlowRateOutNew
					End If
					' An explicit full-step volume update with the new outflow only, floored at
					' zero and, when set, at the minimum volume.
					GAVolFt3New = GAVolFt3 + DeltaTime * FlowRateOutNew / rho
					If GAVolFt3New < ZeroGasVolume Then
						GAVolFt3New = ZeroGasVolume
					End If
					If .JGasAccumulator.MinVolume > 0 And GAVolFt3New <= .JGasAccumulator.MinVolumeFt3 Then GAVolFt3New = .JGasAccumulator.MinVolumeFt3

					' PV_N is reset at the relief pressure and new volume. The vented gas is
					' carried into later steps, because the accumulator reads PV_N at the start of
					' each step.
					.JGasAccumulator.PV_N = PGas * GAVolFt3New ^ polytropic
				Else
					' The stop message is only added on the change out of venting.
					If .JGasAccumulator.GAIsVenting = True Then
						.JGasAccumulator.GAIsVenting = False
						JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "stopped relieving"), CurrentTime)
					End If
				End If
            End If
           End With
        End If

    ' Applies the junction pressure to the connected pipe ends.
    Call UpdateData_KnownPressure(jct, JctP, False, 0, FlowTest)

        'Test for gas accumulator exceeding maximum or minimum volume
        'The gas volume should stay constant until the pressure decreases below the vapor pressure,
        'in which case the pressure should remain constant at pv.
    If JctObj(jct).JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator Then
        Dim GAJunc As GasAccumulator = JctObj(jct).JGasAccumulator
        Dim SetValueEvent As Boolean
        SetValueEvent = False
        ' A positive MaxVolume or MinVolume switches that limit on. Tank total volume also caps
        ' gas volume when the geometry is known.
        If GAJunc.MaxVolume > 0 And _
            GAVolFt3New > GAJunc.MaxVolumeFt3 Then
            'Volume is greater than maximum volume. Set to maximum volume.
            GAVolFt3New = GAJunc.MaxVolumeFt3
            SetValueEvent = True
        ElseIf GAJunc.TankGeometry <> GasAccumulator.tankGeometryType.unspecified AndAlso _
            GAVolFt3New > GAJunc.TankTotalVolumeFt3 Then
           'Volume is greater than Total tank volume. Set to Total Tank Volume.
           GAVolFt3New = GAJunc.TankTotalVolumeFt3
           SetValueEvent = True
        End If
        If GAJunc.MinVolume > 0 And _
            GAVolFt3New <= GAJunc.MinVolumeFt3 Then
            'Volume is less than minimum volume set to minimum volume
            GAVolFt3New = GAJunc.MinVolumeFt3
            SetValueEvent = True
        End If
        ' A clamped volume means zero tank outflow. Without cavitation the junction pressure is
        ' SumFlowCa/SumFlow, the Q = 0 point, and is reapplied to the pipes. With cavitation
        ' BranchVaporCalculations handles the junction.
        If SetValueEvent Then
            If ModelCavitation = False Then
                JctP = SumFlowCa / SumFlow
                Call UpdateData_KnownPressure(jct, JctP, True)
            Else
                Call BranchVaporCalculations(jct, 0, FlowRateOut, SumFlowCa, SumFlow, 0)
            End If

            ' Gas pressure comes from PVN at the pinned volume; the Else branch covers the
            ' minimum-volume clamp.
            If GAJunc.MaxVolume > 0 AndAlso _
                GAVolFt3New = GAJunc.MaxVolumeFt3 Then
                PGas = PVN / GAJunc.MaxVolumeFt3 ^ GAJunc.Polytropic
            ElseIf GAJunc.TankGeometry <> GasAccumulator.tankGeometryType.unspecified AndAlso _
                    GAVolFt3New = GAJunc.TankTotalVolumeFt3 Then
                PGas = PVN / GAJunc.TankTotalVolumeFt3 ^ GAJunc.Polytropic
            Else
                PGas = PVN / GAJunc.MinVolumeFt3 ^ GAJunc.Polytropic
            End If
            ' The junction pressure computed after this, gas pressure plus head at the pinned
            ' volume, is only stored in TransientJctPressure; the pipes were already updated
            ' above.
            If PGas < JctObj(jct).VaporPressure Then PGas = JctObj(jct).VaporPressure
            FlowRateOutNew = 0
            If GAJunc.TankGeometry = GasAccumulator.tankGeometryType.unspecified Then
                JctP = PGas + rho * G * ElevChange * PressureConversion
            Else
                NewLiquidVolFt3 = GAJunc.TankTotalVolumeFt3 - GAVolFt3New
                Select Case GAJunc.TankGeometry
                Case GasAccumulator.tankGeometryType.scalarGeometry_horizontalCircle, _
                     GasAccumulator.tankGeometryType.scalarGeometry_verticalCircle
                     NewLiquidHeight = GAJunc.liquidHeightVsSubmergedVolume.GetInterpolatedValueSolverUnits( _
                      NewLiquidVolFt3, 1, True)
                Case GasAccumulator.tankGeometryType.variableGeometry
                    NewLiquidHeight = GAJunc.TankVariableGeometryData.GetInterpolatedXValueFromY(NewLiquidVolFt3, 1, AllowExtrapolation)
                End Select
                JctP = PGas + rho * G * (NewLiquidHeight + ElevChange) * PressureConversion
            End If
        End If
    End If
        End If
' Write-back point, reached by every path except full venting and a failed iteration.
GoToNewEnergyLevelReentryPoint:
        Select Case JctObj(jct).JctType
            Case ComponentData.JunctionTypeEnum.JctTypeGasAccumulator
                Dim GasAcc As GasAccumulator = JctObj(jct).JGasAccumulator
                GasAcc.GasVolumeFt3 = GAVolFt3New
                GasAcc.FlowRateOut = FlowRateOutNew
                GasAcc.PressureGas = PGas

                ' Liquid height comes from the volume not taken by gas and is floored at zero.
                If GasAcc.TankGeometry <> GasAccumulator.tankGeometryType.unspecified Then
                    NewLiquidVolFt3 = GasAcc.TankTotalVolumeFt3 - GAVolFt3New
                    Select Case GasAcc.TankGeometry
                        Case GasAccumulator.tankGeometryType.scalarGeometry_horizontalCircle, GasAccumulator.tankGeometryType.scalarGeometry_verticalCircle
                            NewLiquidHeight = GasAcc.liquidHeightVsSubmergedVolume.GetInterpolatedValueSolverUnits(NewLiquidVolFt3, _
                              1, True)
                        Case GasAccumulator.tankGeometryType.variableGeometry
                            NewLiquidHeight = GasAcc.TankVariableGeometryData.GetInterpolatedXValueFromY(NewLiquidVolFt3, _
                                                                                                        1, _
                                                                                                        AllowExtrapolation)
                    End Select
                    If NewLiquidHeight < 0 Then
                        GasAcc.LiquidHeightFt = 0
                    Else
                        GasAcc.LiquidHeightFt = NewLiquidHeight
                    End If
                End If
            Case ComponentData.JunctionTypeEnum.JctTypeSurgeTank
                SurgeTank = JctObj(jct).JSurgeTank
                If JctObj(jct).JSurgeTank.UseTankAccumulatedVolData = 0 Then
                    ' A prism level falls by the gas volume change over the area: gas growing 2
                    ' ft3 in a 4 ft2 tank lowers the level 0.5 ft.
                    SurgeTank.LiquidHeightFt = SurgeTank.LiquidHeightFt - (GAVolFt3New - GAVolFt3) / TankArea
                Else
                    ' For a table tank, liquid volume is the full-height table volume minus the
                    ' new gas volume, and its inverse lookup gives the level.
                    NewLiquidVolFt3 = SurgeTank.TankAccVolData.GetInterpolatedValueSolverUnits(TankHeight, 1, AllowExtrapolation) - GAVolFt3New
                    NewLiquidHeight = JctObj(jct).JSurgeTank.TankAccVolData.GetInterpolatedXValueFromY(NewLiquidVolFt3, _
                      1, AllowExtrapolation)
                    If NewLiquidHeight < 0 Then
                        SurgeTank.LiquidHeightFt = 0
                    Else
                        SurgeTank.LiquidHeightFt = NewLiquidHeight
                    End If
                End If
                SurgeTank.FlowRateOut = FlowRateOutNew
                SurgeTank.PressureGas = PGas
        End Select
        ' Read next step as OldJctP, and as the held pressure in the vapor branch.
        JctObj(jct).TransientJctPressure = JctP
		End Sub
#End Region
End Module
