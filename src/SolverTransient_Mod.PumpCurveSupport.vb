' Prepares pump data for the transient solver. It builds a local straight-line head–flow fit
' around a given flow from the pump's raw curve points, scaled by the speed ratio alf, the
' impeller ratio and the TransientPumpCQ/TransientPumpCH factors. It finds the flow where the
' fitted head reaches zero, and it solves the pump flow by bracketing when the suction side is
' checked against vapor pressure. The line-fit routine is called by the runout and vapor-pressure
' routines. UpdateTransientViscConst sets the CQ/CH factors that the line fit multiplies into
' flows and heads, so it has to run before any fit that should reflect the current correction.
' LocalConstants holds the coefficients of a + bQ + cQ^2 + dQ^3 + eQ^4 and needs at least five
' entries.
Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

#Region "Variables"

#End Region

    ''' <summary>
    ''' Returns the intercept and slope of the curve segment that brackets PumpFlow. It also returns
    ''' that segment's end flows in LowerFlow and UpperFlow, scaled the same way as the heads.
    ''' </summary>
    Private Sub GetConstantsForLineBetweenPumpXYPoints(ByVal jct As Single, ByRef LocalConstants() As Single,
        ByVal PumpFlow As Double, Optional ByRef LowerFlow As Double = 0, Optional ByRef UpperFlow As Double = 0,
        Optional ByVal alf As Double = 1,
        Optional ByVal impellerRatio As Single = 1)

        'This sub figures out the curve values for the solved flow rate and then finds
        '   the constants for the local line between the 2 curve values
        '   a = LocalConstants(0), b = LocalConstants(1)

        Dim Term As Integer
        Dim LowIndex As Integer
        Dim HighIndex As Integer
        Dim H1 As Double
        Dim H2 As Double
        Dim Slope As Double
        Dim GM As Double
        Dim ConvertHtoP As Double

        With JctObj(jct).JPump

            ' The curve Y values are multiplied by ConvertHtoP. That factor is 1 when the curve is
            ' stored as head; otherwise it is the pump's GetHtoP factor.
            If .PressureType = PressTypeEnum.unitHead Then ConvertHtoP = 1.0# Else ConvertHtoP = .GetHtoP

            ' The curve X values are multiplied by GM, which is rho unless FlowType equals
            ' PressTypeEnum.unitHead. This keeps the curve flows on the same basis as PumpFlow in
            ' the bracket tests below, where PumpFlow is also divided by alf and impellerRatio.
            If .FlowType = PressTypeEnum.unitHead Then GM = 1.0# Else GM = .rho

            'get raw data points on flow
            If RawDataManager(.PumpCurveSetIndex).MaxXSolver * GM < PumpFlow / alf / impellerRatio Then
                ' Beyond the last curve point the last segment is used, so the line extrapolates
                ' past the data.
                HighIndex = RawDataManager(.PumpCurveSetIndex).NumDataPoints
                LowIndex = HighIndex - 1
            ElseIf RawDataManager(.PumpCurveSetIndex).MinXSolver * GM >= PumpFlow / alf / impellerRatio Then
                ' At or below the first curve point, the first segment is used. A flow below the
                ' data therefore extrapolates along it.
                LowIndex = 1
                HighIndex = 2
            Else
                ' unit flow
                RawDataManager(.PumpCurveSetIndex).GetDataPointsForInterpolation(CSng(PumpFlow / (alf * impellerRatio * GM)), LowIndex, HighIndex, 1, False, False)
            End If

            ' For negative flow the fit is flat at the first curve point's head times alf^2 and
            ' impellerRatio^2. DesignFactor and TransientPumpCH are not applied, and LowerFlow and
            ' UpperFlow keep the values passed in.
            If PumpFlow < 0.0# Then
                LocalConstants(0) = CSng(RawDataManager(.PumpCurveSetIndex).YValueSolverUnits(1, 1) * ConvertHtoP _
                               * alf ^ 2 * impellerRatio ^ 2)
                LocalConstants(1) = 0.0!
            Else

                LowerFlow = RawDataManager(.PumpCurveSetIndex).XValueSolverUnits(LowIndex) * GM
                ' Curve flows scale with alf*impellerRatio and heads with their squares. For
                ' example, with alf 0.5 and impellerRatio 1, a point at flow 100 and head 50
                ' becomes flow 50 and head 12.5, before CQ, DesignFactor and CH are applied.
                LowerFlow = LowerFlow * alf * impellerRatio * .TransientPumpCQ

                UpperFlow = RawDataManager(.PumpCurveSetIndex).XValueSolverUnits(HighIndex) * GM
                UpperFlow = UpperFlow * alf * impellerRatio * .TransientPumpCQ

                H1 = RawDataManager(.PumpCurveSetIndex).YValueSolverUnits(LowIndex, 1) * ConvertHtoP

                H1 = H1 * alf ^ 2 * impellerRatio ^ 2 * JctObj(jct).DesignFactor * .TransientPumpCH

                H2 = RawDataManager(.PumpCurveSetIndex).YValueSolverUnits(HighIndex, 1) * ConvertHtoP

                H2 = H2 * alf ^ 2 * impellerRatio ^ 2 * JctObj(jct).DesignFactor * .TransientPumpCH

                ' The slope and intercept come from the two scaled points. For points (10, 100)
                ' and (20, 80), Slope = -2 and LocalConstants(0) = 100 + 2*10 = 120.
                Slope = (H2 - H1) / (UpperFlow - LowerFlow)
                LocalConstants(0) = CSng(H1 - Slope * LowerFlow)
                LocalConstants(1) = CSng(Slope)

            End If

            ' When the last segment is selected, UpperFlow is replaced by the flow where that line
            ' reaches zero head, -a/b. For the example above this is 120/2 = 60, which callers use
            ' as a maximum pump flow.
            If HighIndex = RawDataManager(.PumpCurveSetIndex).NumDataPoints Then
                UpperFlow = -LocalConstants(0) / LocalConstants(1)
            End If

        End With

        ' Zeroing the higher-order terms lets callers that evaluate the full quartic, such as
        ' SubVpPumpFlowCorrection, get exactly the straight line.
        For Term = 2 To 4
            LocalConstants(Term) = 0.0#
        Next

    End Sub

    '*********************************************************************************************************************************
    Private Function FindRunoutFlow(ByRef LocalConstants() As Single, ByRef jct As Integer) As Double
        '*******************************************************************************
        '  If the flow in a pump becomes negative, we must first find the H-Q info
        '  for when the flow is negative.  A pump will reverse flow to the point
        '  where the head added from the pump and the head lost due to pump freewheeling
        '  balance.
        '  Return: RunoutFlow
        '*******************************************************************************
        Dim Index As Integer
        Dim HTestH As Double
        Dim RunoutFlow As Double
        Dim MoveFactor As Integer
        Dim Coef0 As Double
        Dim Coef1 As Double
        Dim Coef2 As Double
        Dim Coef3 As Double
        Dim Coef4 As Double

        'LocalConstants contains the H-Q curve in the range suspected.
        '  Use a bi-section technique to find the flow where the head is zero.

        Coef0 = LocalConstants(0)
        Coef1 = LocalConstants(1)
        Coef2 = LocalConstants(2)
        Coef3 = LocalConstants(3)
        Coef4 = LocalConstants(4)

        ' The search starts at the combined steady pump flow, or at 10 when that flow is zero.
        MoveFactor = 1
        RunoutFlow = JctObj(jct).JPump.SteadyFlowCombinedPump
        If RunoutFlow = 0.0# Then RunoutFlow = 10.0#

        ' The quartic is stepped rather than bisected. While the head is positive, the flow grows
        ' by the fraction 1/(2*MoveFactor); otherwise it shrinks by that fraction. MoveFactor is
        ' advanced according to IsEvenNumber and the sign of the head, so the step fraction falls
        ' as the sign alternates. The loop stops once MoveFactor exceeds 10 or after 100 tests.
        If JctObj(jct).JPump.PumpConfig(JctObj(jct).JPump.CurrentConfig).CurveFitType = PumpCurveFitTypes.Quadratic Then

            For Index = 1 To 100

                HTestH = Coef0 + Coef1 * RunoutFlow + Coef2 * RunoutFlow ^ 2 + Coef3 * RunoutFlow ^ 3 + Coef4 * RunoutFlow ^ 4

                If HTestH > 0.0# Then
                    If IsEvenNumber(MoveFactor) Then MoveFactor = MoveFactor + 1
                    RunoutFlow = RunoutFlow + RunoutFlow * 1 / (2 * MoveFactor)
                Else
                    If Not IsEvenNumber(MoveFactor) Then MoveFactor = MoveFactor + 1
                    RunoutFlow = RunoutFlow - RunoutFlow * 1 / (2 * MoveFactor)
                End If

                If MoveFactor > 10 Then
                    Exit For
                End If

            Next Index
        Else
            ' For any other fit type, a huge flow forces the last curve segment, and the runout
            ' flow is that line's zero-head crossing, -a/b. LocalConstants is passed by reference,
            ' so the caller's array is left holding this line.
            GetConstantsForLineBetweenPumpXYPoints(jct, LocalConstants, 1.0E+29)
            RunoutFlow = (LocalConstants(0) / LocalConstants(1)) * (-1)
        End If

        Return RunoutFlow

    End Function

    ''' <summary>
    ''' Finds a pump flow consistent with both connecting characteristics by shrinking the bracket
    ''' [MinPumpFlow, MaxPumpFlow]. The upstream flow is taken from the suction head after
    ''' SubVpCheck has processed it. Each trial flow gives a pump head, a discharge head and,
    ''' through the downstream characteristic, a downstream flow.
    ''' </summary>
    Private Sub SubVpPumpFlowCorrection(ByRef UpFlow As Double, ByRef DnFlow As Double,
        ByRef PumpFlow As Double, ByRef LocalConstants() As Single,
        ByRef jct As Integer, ByRef CP1 As Double,
        ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double, Optional ByVal alf As Double = 1,
                                         Optional ByVal impellerRatio As Double = 1)

        'DnFlow = Flow in the downstream pipe
        'PumpFlow = The pump flow
        'UpFlow = Flow in the upstream pipe
        'LocalConstants = Local constants for the pump head curve
        ' returns corrected pump flow, up flow, and down flow

        Dim NumIterations As Integer
        Dim SubVpPipeNum1 As Integer
        Dim SubVpPipeNum2 As Integer
        Dim SubVpPipeSecNum1 As Long
        Dim SubVpPipeSecNum2 As Long
        Dim SuctionHead As Double
        Dim DnHead As Double
        Dim PumpHead As Double
        Dim MinPumpFlow As Double
        Dim MaxPumpFlow As Double
        Dim dq As Double
        Dim PumpFlowTemp As Double
        Dim DnFlowTemp As Double
        Dim Critical_Conversion_Factor As Double
        Dim Max_Iterations As Integer
        Dim Q_Convergence_Factor As Double
        Dim FreeWheelOK As Boolean


        ' FreeWheelOK is decided once, before the loop. When InteriorPipeFlow with the shutoff
        ' head LocalConstants(0) is negative, every trial uses that constant head instead of
        ' evaluating the curve.
        If InteriorPipeFlow(CP1, CM2, BP1, BM2, LocalConstants(0)) < 0.0# Then FreeWheelOK = True Else FreeWheelOK = False
        'Use the method of False Position

        GetConnectingPipeSectionNums(jct, SubVpPipeNum1, SubVpPipeSecNum1, SubVpPipeNum2, SubVpPipeSecNum2)

        ' The suction head from the upstream characteristic, H = CP1 - B*Q.
        ' It is added to pump head below.
        SuctionHead = CP1 - UpFlow * BP1

        'Last param = false so as not to set the transient liquid error flag
        SubVpCheck(SuctionHead, PipeObj(SubVpPipeNum1).PStagSecOld(SubVpPipeSecNum1),
            PipeObj(SubVpPipeNum1).vp(1), DeltaTime, jct, False)

        ' For linear interpolation, the call with 1.0E+29 selects the last segment and returns its
        ' zero-head flow through UpperFlow into MaxPumpFlow. Other fit types use twice the
        ' single-pump steady flow as the upper bracket.
        If JctObj(jct).JPump.PumpConfig(JctObj(jct).JPump.CurrentConfig).CurveFitType = PumpCurveFitTypes.LinearInterpolation Then

            GetConstantsForLineBetweenPumpXYPoints(jct, LocalConstants, (1.0E+29), , MaxPumpFlow, alf, impellerRatio)

        Else
            MaxPumpFlow = JctObj(jct).JPump.SteadyFlowOnePump * 2.0#

        End If

        MinPumpFlow = 0.0#

        dq = MaxPumpFlow - MinPumpFlow
        Dim HDFlow As Double

        'Derived from up flow equation
        HDFlow = (CP1 - SuctionHead) / BP1

        ' Iteration ends when the bracket is narrower than Q_Convergence_Factor, or after
        ' Max_Iterations, whichever comes first.
        Q_Convergence_Factor = 0.00001
        Max_Iterations = 100
        Critical_Conversion_Factor = 1.62

        For NumIterations = 1 To Max_Iterations

            ' The trial point sits at 1/1.62 of the bracket width above the lower bound, not at
            ' the midpoint. With Min 0 and Max 100, the trial is about 61.7.
            PumpFlowTemp = MinPumpFlow + (dq) / (Critical_Conversion_Factor)

            If JctObj(jct).JPump.PumpConfig(JctObj(jct).JPump.CurrentConfig).CurveFitType = PumpCurveFitTypes.LinearInterpolation Then
                ' For linear interpolation the local line is refitted at each trial flow, so the
                ' head comes from the segment that contains it.
                GetConstantsForLineBetweenPumpXYPoints(jct, LocalConstants, PumpFlowTemp, , , alf, impellerRatio)
            End If

            If Not FreeWheelOK Then
                PumpHead = LocalConstants(0) + LocalConstants(1) * PumpFlowTemp + LocalConstants(2) * PumpFlowTemp ^ 2 +
                    LocalConstants(3) * PumpFlowTemp ^ 3 + LocalConstants(4) * PumpFlowTemp ^ 4
            Else
                PumpHead = LocalConstants(0)
            End If

            DnHead = SuctionHead + PumpHead
            'Derived from down flow equation
            DnFlowTemp = (DnHead - CM2) / (BM2)

            ' The trial flow is compared with the average of HDFlow and the downstream flow it
            ' produced. Below that average the lower bound rises; otherwise the upper bound falls.
            ' For example, with HDFlow 40 and DnFlowTemp 60 the average is 50, so a trial of 61.7
            ' becomes MaxPumpFlow.
            If PumpFlowTemp < HDFlow + (DnFlowTemp - HDFlow) / 2.0# Then
                MinPumpFlow = PumpFlowTemp
            Else
                MaxPumpFlow = PumpFlowTemp
            End If

            dq = MaxPumpFlow - MinPumpFlow
            ' The PumpFlow returned is this next trial point in the narrowed bracket, not the
            ' trial from which DnFlow was computed.
            PumpFlowTemp = MinPumpFlow + (dq) / (Critical_Conversion_Factor)

            If dq < Q_Convergence_Factor Or NumIterations = Max_Iterations Then
                UpFlow = HDFlow
                PumpFlow = PumpFlowTemp
                DnFlow = DnFlowTemp
                Exit For
            End If

        Next NumIterations


    End Sub

    ''' <summary>
    ''' Sets TransientPumpCH/TransientPumpCQ for every pump. The branch order matters: no correction
    ''' gives 1/1, SlurryDerateMethod 3 copies the user values, and otherwise CheckFixedFlow selects
    ''' which pumps are recalculated. It is compared with CInt of the fixed-flow and control-flow
    ''' flags, where True converts to -1 and False to 0. With -1, only fixed or control-flow pumps
    ''' are recalculated; with 0, a pump is recalculated when either flag is False.
    ''' </summary>
    Private Sub UpdateTransientViscConst(ByVal CheckFixedFlow As Integer)

        'Updates TransientPumpCQ and TransientPumpCH of each pump to be used in the transient solver

        Dim PumpNum As Integer
        Dim SuctionPipeNum As Integer
        Dim SuctionPipeSecNum As Long
        Dim DischargePipeNum As Integer
        Dim DischargePipeSecNum As Long
        Dim JctNum As Integer
        Dim FlowcfspFromLastPipeSec As Double
        Dim QTPerPumpCQ As Double

        Dim StagnationPressureRise As Single
        Dim CHValueSolids As Single

        Dim ImpellerDiaSolver As Single
        Dim ImpellerDia_mm As Single

        'Local variables used by this procedure
        Dim WaterT As Single
        Dim TemperatureFluidUnits As Single
        Dim SG_Liquid As Single
        Dim SGsolids As Single
        Dim D50_mm As Single
        Dim SolidMassPercent As Single
        Dim SolidVolumePercent As Single
        Dim PipeMu As Single
        Dim PipeRho As Single
        Dim QT As Double

        'Loop through all the jct pumps
        For PumpNum = 1 To ComponentData.NumberOfComponentTypes(ComponentDefinitions.Pump)

            JctNum = JctPump(PumpNum).JctIndex

            With JctPump(PumpNum).JPump

                If .ViscosityCorrection = 0 And .SlurryDerateMethod <= 0 Then

                    'No correction required
                    .TransientPumpCH = 1.0
                    .TransientPumpCQ = 1.0


                ElseIf .SlurryDerateMethod = 3 Then

                    .TransientPumpCH = .UserPumpCH
                    .TransientPumpCQ = .UserPumpCQ

                ElseIf Not .IsFixedFlowPump And Not .IsControlFlowPump And CheckFixedFlow = -1 Then
                    'Nothing to do for this pump

                ElseIf CInt(.IsFixedFlowPump) = CheckFixedFlow Or CInt(.IsControlFlowPump) = CheckFixedFlow Then

                    'Get pipe numbers and section numbers
                    GetConnectingPipeSectionNums(JctNum, SuctionPipeNum, SuctionPipeSecNum, DischargePipeNum, DischargePipeSecNum)

                    Dim UseDerateFormula As Boolean
                    Dim UseCalcCHSolids As Boolean
                    Dim FluidIndexInt As Integer

                    UseDerateFormula = False
                    UseCalcCHSolids = False

                    FluidIndexInt = 1
                    ' With variable properties, the fluid index comes from the suction pipe. An
                    ' index of 0 is logged and falls back to fluid 1.
                    If SystemData.VariableProperties = 1 Then
                        FluidIndexInt = PipeObj(SuctionPipeNum).FluidIndex
                        If FluidIndexInt = 0 Then
                            WriteLog()
                            FluidIndexInt = 1
                        End If
                    End If

                    If Not .SubmergedPump Then
                        ' The per-pump flow divides the suction pipe's section flow by density, by
                        ' 0.0022280100000000003 and by the number of parallel pumps. The
                        ' stagnation pressure rise across the pump is converted with PToH.
                        QT = PipeObj(SuctionPipeNum).FlowDnSecNew(SuctionPipeSecNum) / PipeObj(SuctionPipeNum).rho / 0.0022280100000000003 / .NumberParallelPumps
                        QTPerPumpCQ = QT / .PumpCQ
                        FlowcfspFromLastPipeSec = PipeObj(SuctionPipeNum).FlowDnSecNew(SuctionPipeSecNum) / .PumpCQ
                        StagnationPressureRise = CSng((PipeObj(DischargePipeNum).PStagSecNew(DischargePipeSecNum) - PipeObj(SuctionPipeNum).PStagSecNew(SuctionPipeSecNum)) * PToH(SuctionPipeNum, G))
                        PipeMu = PipeObj(SuctionPipeNum).mu
                        PipeRho = PipeObj(SuctionPipeNum).rho

                    Else
                        ' A submerged pump takes its flow and fluid properties from the discharge
                        ' pipe. Its suction pressure comes from the pump's surface setting instead
                        ' of a suction pipe.
                        QT = PipeObj(DischargePipeNum).FlowDnSecNew(DischargePipeSecNum) / PipeObj(SuctionPipeNum).rho / 0.0022280100000000003 / .NumberParallelPumps
                        QTPerPumpCQ = QT / .PumpCQ
                        FlowcfspFromLastPipeSec = PipeObj(DischargePipeNum).FlowDnSecNew(DischargePipeSecNum) / .PumpCQ

                        Dim PSuctionAtElev As Single

                        'Checks the pump's surface type to see if it is set to pressure or head for calculating the suction pressure of the submerged pump.
                        With JctObj(JctNum).JPump
                            ' When variable gravity exists and the surface is given as head,
                            ' SubmergedPressureSolver is used as a surface elevation. The depth
                            ' below it, times rho and G, is added to the ambient pressure at the
                            ' junction elevation. Otherwise the value is used directly as a
                            ' pressure.
                            If SystemData.VariableGExists And .SubmergedPumpSurfaceType = SubmergedPumpSurfaceTypeEnum.Head Then
                                PSuctionAtElev = CSng((.SubmergedPressureSolver - JctObj(JctNum).JctElevation(1)) * JctObj(JctNum).rho * G * 0.0002158399718807119 +
                                    GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(JctNum).JctElevation(1), 0))
                            Else
                                PSuctionAtElev = CSng(JctObj(JctNum).JPump.SubmergedPressureSolver)
                            End If
                        End With

                        StagnationPressureRise = CSng((PipeObj(DischargePipeNum).PStagSecNew(DischargePipeSecNum) - PSuctionAtElev) * PToH(DischargePipeNum, G))
                        PipeMu = PipeObj(DischargePipeNum).mu
                        PipeRho = PipeObj(DischargePipeNum).rho

                    End If
                    ' SlurryDerateMethod 1 uses CalcCHSolids and 2 uses the derate formula. Any
                    ' other pump reaching here, such as one with viscosity correction but no
                    ' slurry method, falls to the else branch and takes its steady PumpCH/PumpCQ.
                    If .SlurryDerateMethod = 1 Then
                        UseCalcCHSolids = True
                    ElseIf .SlurryDerateMethod = 2 Then
                        UseDerateFormula = True
                    End If

                    If UseDerateFormula Or UseCalcCHSolids Then

                        ' Both factors are reset to 1, but only CH is recalculated afterward.
                        ' Slurry derating therefore always leaves TransientPumpCQ at 1.
                        .TransientPumpCH = 1.0
                        .TransientPumpCQ = 1.0

                        If SystemData.VariableProperties = 1 Then
                            WaterT = ConvertTemperature(PipeObj(SuctionPipeNum).FluidTemperature, PipeObj(SuctionPipeNum).FluidTemperatureUnits, "deg. C")
                        Else
                            WaterT = ConvertTemperature(SystemData.Temperature, SystemData.TemperatureUnits, "deg. C")
                        End If

                        ' The specific gravities are found by converting each density to lbm/ft3
                        ' and then to "S.G.". The solid density is evaluated at WaterT in deg. C,
                        ' while the liquid density is evaluated in the fluid's own temperature
                        ' units.
                        With SystemData.ProjectFluid(FluidIndexInt)
                            ' specific gravity of the solid
                            SGsolids = .FluidSolid.GetDensityValue(WaterT)
                            SGsolids = SGsolids * Convert_To_lbm_ft3(.FluidSolid.DensityUnits) * Convert_From_lbm_ft3("S.G.")

                            'specific gravity of the liquid
                            TemperatureFluidUnits = ConvertTemperature(WaterT, "deg. C", .TemperatureUnits)
                            SG_Liquid = .GetDensityValue(TemperatureFluidUnits, False)
                            SG_Liquid = SG_Liquid * Convert_To_lbm_ft3(.DensityUnits) * Convert_From_lbm_ft3("S.G.")

                            SolidMassPercent = .SolidMassFraction * 100.0!
                            SolidVolumePercent = .SolidVolFraction * 100.0!

                            D50_mm = .FluidSolid.d50Meters * 1000.0!

                        End With
                        ' The impeller diameter is chosen in this order: the slurry-derate size
                        ' when linked, then an explicit impeller size, then the ratio times the
                        ' configured diameter when the units exist and ImpellerData is under 1000,
                        ' and finally the configured diameter alone.
                        If .SlurryDerateImpellerLink = 1 Then
                            ImpellerDiaSolver = .SlurryDerateImpellerSizeSolver
                        Else
                            If .ImpellerSizeSolver > 0.0 Then
                                ImpellerDiaSolver = .ImpellerSizeSolver
                            ElseIf .ImpellerRatioSolver > 0.0 And UnitsExist(.PumpConfig(.CurrentConfig).ImpellerDiaUnits) And .ImpellerData < 1000.0 Then
                                ImpellerDiaSolver = .ImpellerRatioSolver * .PumpConfig(.CurrentConfig).ImpellerDiaSolver
                            Else
                                ImpellerDiaSolver = .PumpConfig(.CurrentConfig).ImpellerDiaSolver
                            End If
                        End If

                        If UseDerateFormula Then

                            ' A zero D50 gives no solids derate. Otherwise CH depends on the
                            ' density contrast, the solids mass percent and ln(D50_mm/0.0227).
                            If D50_mm > 0.0 Then
                                CHValueSolids = CSng(1.0 - 0.000385 * ((SGsolids - SG_Liquid) / SG_Liquid) * (1.0! + 4.0! / SGsolids) * SolidMassPercent * Math.Log(D50_mm / 0.0227))
                            Else
                                CHValueSolids = 1.0
                            End If
                            ImpellerDia_mm = CSng(ImpellerDiaSolver / 0.00328084)
                            ' The derate is scaled by impeller size as 1 - 120/D^0.8*(1 - CH),
                            ' where D is ImpellerDiaSolver divided by 0.00328084. For example, a
                            ' solids CH of 0.9 with D = 300 gives 120/300^0.8 ≈ 1.25 and a final
                            ' CH ≈ 0.875.
                            CHValueSolids = CSng(1.0 - 120.0 / ImpellerDia_mm ^ 0.8 * (1.0! - CHValueSolids))

                        ElseIf UseCalcCHSolids Then

                            If D50_mm > 0.0 Then
                                ' CalcCHSolids receives the volume and fines percentages as
                                ' fractions, and D50 as 1000 times D50_mm.
                                CHValueSolids = CalcCHSolids(SGsolids, SolidVolumePercent / 100.0!, ImpellerDiaSolver, .SlurryDeratePercentFines / 100.0!, 1000.0! * D50_mm)
                            Else
                                CHValueSolids = 1.0
                            End If

                        End If

                        .TransientPumpCH = CHValueSolids

                    Else

                        .TransientPumpCH = .PumpCH
                        .TransientPumpCQ = .PumpCQ
                    End If
                End If
            End With

        Next PumpNum

    End Sub


End Module
