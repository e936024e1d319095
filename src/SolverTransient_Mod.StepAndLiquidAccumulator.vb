Option Strict Off
Option Explicit On

Imports CodeBase.GlobalDeclarations
Imports CodeBase.ComponentData
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility
Imports C1.Win.C1Report
Imports AFT
Imports System.Windows.Forms
Imports System.Runtime
Imports System.Numerics

Partial Module SolverTransient_Mod



    Private Function FillingDraining_GasPropertiesValid(ByVal List_GasBubblePipeIndices As List(Of Integer), ByRef ErrorMessage As String) As Boolean
        ErrorMessage = ""
        ' An empty list returns False with an empty message, so it counts as not valid.
        If List_GasBubblePipeIndices.Count > 0 Then
            'Gas properties should be the same for all pipes in a bubble. Give an error and exit if the properties aren't equal
            Dim FillingDraining_PipeList As List(Of Pipe_Cls) = List_GasBubblePipeIndices.Select(Function(PipeIndex) PipeObj(PipeIndex)).ToList
            ' Distinct compares Singles exactly, so values that differ only by rounding count as
            ' different.
            Dim FillingDraining_InitialGasPressuresList As List(Of Single) = FillingDraining_PipeList.Select(Function(Pipe) Pipe.FillingDrainingInitialGasPressure_PSIA).Distinct.ToList
            Dim FillingDraining_InitialGasTemperaturesList As List(Of Single) = FillingDraining_PipeList.Select(Function(Pipe) Pipe.FillingDrainingInitialGasTemperature_DEGR).Distinct.ToList
            ' Pressures are checked before temperatures, and only the first mismatch found is
            ' reported.
            If FillingDraining_InitialGasPressuresList.Count > 1 Then
                Dim DisplayGasPressures As List(Of String) = FillingDraining_InitialGasPressuresList.Select(Function(x) String.Format("{0,5:N2}", (ConvertPressure(x, "psia", GetCustomDisplayUnit(6, ParameterData.PreferredUnits(6)), -1)))).ToList
                ' At most the first two distinct values are listed. For example, 5 values show
                ' two, then "and 3 more values".
                Dim lastIdx As Integer = If(DisplayGasPressures.Count > 2, 1, DisplayGasPressures.Count - 1)
                ' The message names only the first pipe in the list.
                ErrorMessage = String.Format("Gas bubble containing pipe P{0} initialized with multiple gas pressures:", FillingDraining_PipeList(0).Number)
                For i As Integer = 0 To lastIdx
                    ErrorMessage &= String.Format(" {0} {1}", DisplayGasPressures(i), GetCustomDisplayUnit(6, ParameterData.PreferredUnits(6)))
                    If i <> lastIdx Then ErrorMessage &= ","
                Next
                If DisplayGasPressures.Count > 2 Then ErrorMessage &= String.Format(", and {0} more values", (DisplayGasPressures.Count - 2).ToString)
                Return False
            ElseIf FillingDraining_InitialGasTemperaturesList.Count > 1 Then
                Dim DisplayGasTemperatures As List(Of String) = FillingDraining_InitialGasTemperaturesList.Select(Function(x) String.Format("{0,5:N2}", (ConvertTemperature(x, "deg. R", GetCustomDisplayUnit(7, ParameterData.PreferredUnits(7)))))).ToList
                Dim lastIdx As Integer = If(DisplayGasTemperatures.Count > 2, 1, DisplayGasTemperatures.Count - 1)
                ErrorMessage = String.Format("Gas bubble containing pipe P{0} initialized with multiple gas temperatures", FillingDraining_PipeList(0).Number)
                For i As Integer = 0 To lastIdx
                    ErrorMessage &= String.Format(" {0} {1}", DisplayGasTemperatures(i), GetCustomDisplayUnit(7, ParameterData.PreferredUnits(7)))
                    If i <> lastIdx Then ErrorMessage &= ","
                Next
                If DisplayGasTemperatures.Count > 2 Then ErrorMessage &= String.Format(", and {0} more values", (DisplayGasTemperatures.Count - 2).ToString)
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Private Function FillingDraining_ContainsLiquidPipes(ByVal List_GasBubblePipeIndices As List(Of Integer), ByRef ErrorMessage As String) As Boolean
        'Generate an error if the selected gas pipes contain a pipe that was marked as a liquid pipe at t=0 (they should have an intervening interface or a closed junction between them)
        ErrorMessage = ""
        ' An empty list returns False, meaning no liquid pipe is reported.
        If List_GasBubblePipeIndices.Count > 0 Then
            Dim FillingDraining_LiquidPipeList As List(Of Pipe_Cls) = List_GasBubblePipeIndices.Select(Function(PipeIndex) PipeObj(PipeIndex)).Where(Function(Pipe) Pipe.FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseLiquid).ToList
            If FillingDraining_LiquidPipeList.Count > 0 Then
                ' Only the first liquid pipe found is named.
                ErrorMessage = String.Format("Liquid pipe P{0} must be separated from an adjacent gas bubble via an interface or a closed junction.", FillingDraining_LiquidPipeList(0).Number)
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function FillingDraining_DuplicatePipesExist(ByVal List_ExistingGasBubbleForPipeIndices As List(Of List(Of Integer)), ByRef ErrorMessage As String) As Boolean
        'Return True if any pipes are selected multiple times for gas bubbles
        '       Alert the user that they need to fix the prbolem and return False if no duplicate pipes exist
        ErrorMessage = ""
        Dim AllGasPipesList As List(Of Integer) = List_ExistingGasBubbleForPipeIndices.SelectMany(Function(GasBubblePipes) GasBubblePipes).ToList
        ' A pipe repeated inside a single bubble's list also counts as a duplicate.
        Dim DuplicatePipes As List(Of Integer) = AllGasPipesList.GroupBy(Function(x) x).Where(Function(x) x.Count > 1).Select(Function(x) x.Key).ToList
        If DuplicatePipes.Count > 0 Then
            Dim DisplayText As List(Of String) = DuplicatePipes.Select(Function(x) "P" & PipeObj(x).Number.ToString).ToList
            ' Up to ten pipes are named. For example, 13 duplicates show ten, then "and 3 more
            ' pipe(s)".
            Dim lastDisplayIdx As Integer = If(DisplayText.Count > 10, 9, DisplayText.Count - 1)
            ErrorMessage = String.Format("The following pipes are initialized to more than one gas bubble:")
            For i As Integer = 0 To lastDisplayIdx
                ErrorMessage &= String.Format(" {0}", DisplayText(i))
                If i <> lastDisplayIdx Then ErrorMessage &= ","
            Next
            If DisplayText.Count > 10 Then ErrorMessage &= String.Format(", and {0} more pipe(s)", (DisplayText.Count - 10).ToString)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function FillingDraining_AllGasPipesAccountedFor(ByVal List_ExistingGasBubbleForPipeIndices As List(Of List(Of Integer)), ByVal List_GasPipeIndices As List(Of Integer), ByRef ErrorMessage As String) As Boolean
        'Return True if all the gas pipes have been assigned to a gas bubble
        '       Display an error message if not all pipes are assigned and returns false
        ErrorMessage = ""
        Dim AllGasPipesList As List(Of Integer) = List_ExistingGasBubbleForPipeIndices.SelectMany(Function(GasBubblePipes) GasBubblePipes).ToList
        ' Except is a set difference. Repeated indices collapse, and bubble pipes absent from
        ' List_GasPipeIndices are ignored.
        Dim UnassignedPipes As List(Of Integer) = List_GasPipeIndices.Except(AllGasPipesList).ToList
        If UnassignedPipes.Count > 0 Then
            Dim DisplayText As List(Of String) = UnassignedPipes.Select(Function(x) "P" & PipeObj(x).Number.ToString).ToList
            ' As with duplicates, at most ten pipes are listed by name.
            Dim lastDisplayIdx As Integer = If(DisplayText.Count > 10, 9, DisplayText.Count - 1)
            ErrorMessage = String.Format("The following gas pipes could not be initialized in a gas bubble:")
            For i As Integer = 0 To lastDisplayIdx
                ErrorMessage &= String.Format(" {0}", DisplayText(i))
                If i <> lastDisplayIdx Then ErrorMessage &= ","
            Next
            If DisplayText.Count > 10 Then ErrorMessage &= String.Format(", and {0} more pipe(s)", (DisplayText.Count - 10).ToString)
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub dbgPrintFourQuadCurves(ByRef jct As Integer)
        Dim p As Pump = JctObj(jct).JPump
        ' Nothing is printed when AngleIncr is zero, and PumpQuadValue is not called.
        If p.AngleIncr = 0.0! Then Exit Sub
        Dim alpha As Double = 1.0#
        alpha = p.alpha
        ' The sweep runs from 0 to 1.5·QR in steps of QR/30, about 46 points. Accumulating the
        ' Single step can drop the last point.
        Dim Qmax As Single = p.QR * 1.5
        Dim Qincr As Single = p.QR / 30.0
        Dim H(), H_q(), eta(), theta As Double
        Dim N As Single
        Dim Q As Single
        ReDim H_q(4)
        ReDim H(4)
        ReDim eta(4)
        For Q = 0 To Qmax Step Qincr
            Dim thetaDeg As Double = 1.0#
            ' Type 0 measures the angle as pi plus ATAN2(arg, alpha). Type 1 uses ATAN2(alpha,
            ' arg) wrapped into 0 to 2pi.
            If p.FourQuadDataAngleType = 0 Then
                Dim arg As Double = Q / p.QR
                theta = 3.1415927 + ATAN2(arg, alpha)
            ElseIf p.FourQuadDataAngleType = 1 Then
                Dim arg As Double = Q / p.QR
                theta = ATAN2(alpha, arg)
                If theta < 0 Then theta = theta + 6.2831854
            End If
            ' Radians to degrees for PumpQuadValue.
            thetaDeg = 180 / 3.1415927 * theta
            ' The dimensionless curve value is scaled by alpha² + (Q/QR)², then by rated head.
            H_q(4) = PumpQuadValue(jct, thetaDeg, p.AngleIncr, 1, 0) * ((alpha ^ 2) + ((Q / p.QR) ^ 2)) * p.HR 'head values go out in feet/seconds squared
            H(4) = H_q(4) * Units_Mod.Convert_From_Feet(p.PressureUnits)
            H_q(1) = PumpQuadValue(jct, thetaDeg, p.AngleIncr, 2, 0) * ((alpha ^ 2) + ((Q / p.QR) ^ 2)) * p.TR 'head values go out in feet/seconds squared
            ' Rated rpm is converted to rad/s and scaled by the speed ratio alpha.
            N = alpha * p.nr / 60.0 * 6.2831854
            eta(1) = H_q(1) * N * 0.00128506746 / 0.7069 'Q defined in gal/min
            ' Prints one comma-separated row per point: flow in the pump's flow units, head, then
            ' eta(1).
            Debug.Print(Q * GetConversionFactor(4, "gal/min", p.FlowUnits) & "," & H(4) & "," & eta(1))
        Next Q
    End Sub

    ''' <summary>
    ''' The optional parameters shadow the module fields of the same name.
    ''' </summary>
    Private Sub UpdateAllPipesAndJcts(Optional ByRef CurrentTimeStep As Long = 0, Optional ByRef CurrentTime As Single = 0.0!)
        Dim AllPipesIdx As Integer, JctIdx As Integer, jct As Integer
        'Iterate through each pipe to get the V=0 pressures and flows
        'PIPE UPDATE
        If (TransientControl.NumPipeTransientThreads = 1 Or Not UseThreads) Then
            For AllPipesIdx = 1 To MaxPipeIndex
                PipeObj(AllPipesIdx).TransientUpdate()
            Next AllPipesIdx
        Else
            PipeTransientUpdate()
        End If
        'TRANSIENT UPDATE CONSTANTS
        'Note: This is needed to reset the value of sigmaPrevStep. Otherwise, the value from the previous
        'run could carry over and make the validation data no longer line up.
        UpdateTransientViscConst(0)

        'JUNCTION UPDATE
        For JctIdx = 1 To NumberOfComponentTypes(7)
            ' Tee/wye list positions are mapped to junction indices. Only component type 7
            ' junctions get the impulse update.
            jct = JctTeeWye(JctIdx).JctIndex
            JctObj(jct).JTeeWye.TransientUpdate_Impulse(CurrentTimeStep)
        Next JctIdx

        ' Partial-pipe status is refreshed after pipes and tee/wyes are updated.
        For jct = 1 To MaxJctIndex
            JctObj(jct).UpdatePartialPipeStatus()
        Next jct

    End Sub

    ''' <summary>
    ''' These parameters shadow the module fields CurrentTime and CurrentStep, so the fields are not
    ''' updated here.
    ''' </summary>
    Friend Sub SolverTransient(ByRef CurrentTime As Single, ByRef CurrentStep As Long)
        UpdateConnectors(CurrentTime, CurrentStep)
        ' TransientSolverError is checked after each stage, and the rest of the step is skipped
        ' once it is set.
        If TransientSolverError Then Exit Sub
        If (TransientControl.NumPipeCalcThreads = 1 Or Not UseThreads) Then
            PipeCalc(CurrentStep)
        Else
            PipeCalcWithThreads(CurrentStep)
        End If
        If TransientSolverError Then Exit Sub
        Dim JctIdx As Integer
        ' Junction boundaries run after all pipe interior calculations for this step.
        For JctIdx = 1 To MaxJctIndex
            RunStandardBoundary(JctIdx, CurrentTime, CurrentStep, True)
            If TransientSolverError Then Exit Sub
        Next JctIdx
        ' Gas movement is solved only under the filling/draining model and never during the
        ' artificial transient resolution run.
        If ActiveCavitationModel = cavitationModelEnum.cavitationModelFillingDraining And Not (ArtificialTransientResolution_RunFlag) Then
            For Each gasBubbleObj As GasBubble In GasBubbleObject
                'Solve for the next gas movement
                gasBubbleObj.SolveNextGasMovement()
            Next gasBubbleObj
        End If
        ' On grid type 1, gas bubbles are updated only on even steps, and odd steps return here.
        If SectioningData.SolutionGridType = 1 Then
            If Not IsEvenNumber(CurrentStep) Then Exit Sub
        End If
        GasBubbleTransientUpdate()
    End Sub


    Private Sub LiquidAccumulatorCalc(ByRef jct As Integer)
        'ALGORITHM
        'rho = fluid density at jct
        'ElasticityPSI = elasticity of accumulator in psi
        'VolumeFt3 = compressed volume of gas in cu. ft
        'FlowRateOut = flow rate in or out of accumulator at last time step. Positive if flow into accumulator.

        Dim rho, ElasticityPSI, VolumeFt3, FlowRateOut, AccumulatorPressureOld, AccumulatorPressureNew, HCoefficient, FlowRateIn_Present, VolumeChangeFt3, SigmaPdt, SigmaHdt As Single
        Dim PipeIdx As Integer, SectionIdx As Integer

        With JctObj(jct).JLiquidAccumulator
            ElasticityPSI = .ElasticityPSI
            FlowRateOut = .FlowRateOut
            VolumeFt3 = .VolumeFt3
        End With
        rho = JctObj(jct).rho
        AccumulatorPressureOld = CSingle(JctObj(jct).TransientJctPressure, False, False)
        ' Compliance term of the gas charge: 2·V·rho/(dt·E). For example, V=2 ft3, rho=1.94,
        ' dt=0.01 and E=1000 give 7.76/10 = 0.776. DeltaTime and ElasticityPSI must be nonzero,
        ' because both divide here.
        HCoefficient = 2.0! * VolumeFt3 * rho / (DeltaTime * ElasticityPSI)
        ' With a partially filled pipe attached, pressure comes from that pipe's moving boundary
        ' rather than the junction sums.
        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0.0)
            AccumulatorPressureNew = CSingle(PipeObj(JctObj(jct).PartialPipeIndex).PressureAtMovingBoundary, False, False)
            FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
        Else
            ' When cavitation is off, ActiveCavitationModel is not consulted.
            If Not ModelCavitation Then
                SumJct(jct, SigmaHdt, SigmaPdt)
                ' Solves the junction balance with the accumulator as an extra branch: SigmaPdt
                ' plus the old pressure times HCoefficient plus last step's flow, divided by
                ' SigmaHdt plus HCoefficient.
                AccumulatorPressureNew = (SigmaPdt + AccumulatorPressureOld * HCoefficient + FlowRateOut) / (SigmaHdt + HCoefficient)
                UpdateData_KnownPressure(jct, AccumulatorPressureNew, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                ' The present inflow comes from the pressure change through the same coefficient,
                ' less the previous flow, so the present and previous flows together average out
                ' to the compliance flow over the step.
                FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
            ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                SumJct(jct, SigmaHdt, SigmaPdt)
                SigmaPdt = SigmaPdt + AccumulatorPressureOld * HCoefficient + FlowRateOut
                SigmaHdt = SigmaHdt + HCoefficient
                BranchVaporCalculations(jct, FlowRateOut, FlowRateOut, SigmaPdt, SigmaHdt, 0.0!)
                PipeIdx = JctObj(jct).PipeIndex(1)
                SectionIdx = GetPipeSectionAtEnd(jct, PipeIdx, -1)
                AccumulatorPressureNew = PipeObj(PipeIdx).PStagSecNew(SectionIdx)
                FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
            Else
                'Filling draining cavitation model
                Dim VaporIsPresent As Boolean = VaporExistsAtJct(jct, 0, False)
                If Not VaporIsPresent Then
                    SumJct(jct, SigmaHdt, SigmaPdt)
                    AccumulatorPressureNew = (SigmaPdt + AccumulatorPressureOld * HCoefficient + FlowRateOut) / (SigmaHdt + HCoefficient)
                    FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
                    ' Above vapor pressure the liquid solution stands. Otherwise pressure is
                    ' pinned at vapor pressure and the vapor volumes take up the flows.
                    If AccumulatorPressureNew > JctObj(jct).VaporPressure Then
                        UpdateData_KnownPressure(jct, AccumulatorPressureNew, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                    Else
                        'Accumulator pressure at or below vapor pressure. NOTE, when gas is present, we don't care about the liquid flow rate. UpdateData_JctVaporVolumes takes care of all
                        'flow rates
                        AccumulatorPressureNew = JctObj(jct).VaporPressure
                        UpdateData_KnownPressure(jct, AccumulatorPressureNew, False, 0, True, False, False, 0, 0, 0, 0, Nothing)
                        FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
                        UpdateData_JctVaporVolumes(jct, CDouble(-FlowRateOut, False, False), CDouble(-FlowRateIn_Present, False, False), 0)
                    End If
                Else
                    'A VAPOR REGION EXISTS AT THE ACCUMULATOR AT THE BEGINNING OF THE STEP
                    'First, see if the vapor can be forced to zero volume
                    AccumulatorPressureNew = JctObj(jct).VaporPressure
                    UpdateData_KnownPressure(jct, AccumulatorPressureNew, False, 0, True, False, False, 0, 0, 0, 0, Nothing)
                    FlowRateIn_Present = (AccumulatorPressureNew - AccumulatorPressureOld) * HCoefficient - FlowRateOut
                    UpdateData_JctVaporVolumes(jct, -FlowRateOut, -FlowRateIn_Present, 0)
                    'Now see if a vapor region still exists at the accumulator
                    VaporIsPresent = VaporExistsAtJct(jct, 0, True)
                    If Not VaporIsPresent Then
                        SumJct(jct, SigmaHdt, SigmaPdt)
                        AccumulatorPressureNew = (SigmaPdt + AccumulatorPressureOld * HCoefficient + FlowRateOut) / (SigmaHdt + HCoefficient)
                        If AccumulatorPressureNew < JctObj(jct).VaporPressure Then AccumulatorPressureNew = JctObj(jct).VaporPressure
                        UpdateData_KnownPressure(jct, AccumulatorPressureNew, False, 0, False, False, False, 0, 0, 0, 0, Nothing)
                    End If
                End If
            End If

        End If

        ' Gas volume shrinks by the average of present and previous inflow over the step, divided
        ' by rho. For example, 0.3 and 0.1 with dt=0.01 and rho=1.94 give 0.4·0.01/3.88 ≈ 0.00103
        ' ft3 less.
        VolumeFt3 = VolumeFt3 - (FlowRateIn_Present + FlowRateOut) * DeltaTime / (2.0! * rho)
        With JctObj(jct).JLiquidAccumulator
            ' The present flow becomes next step's FlowRateOut. This must stay after the volume
            ' update, which still needs the old value.
            .FlowRateOut = FlowRateIn_Present
            .VolumeFt3 = VolumeFt3
        End With
        ' Stored as AccumulatorPressureOld for the next call.
        JctObj(jct).TransientJctPressure = AccumulatorPressureNew
    End Sub

End Module
