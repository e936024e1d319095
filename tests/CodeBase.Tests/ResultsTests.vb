''' <summary>
''' The results: the pulsation frequency analysis behind the licence check (the graph window's
''' spectra, the API 674 check and limit curve) and the rules they rest on.
''' </summary>
Public Class ResultsTests

    ''' <summary>
    ''' The example of one water pipe, 1000 ft at 4000 ft/s (T = L/a = 0.25 s), from a reservoir (junction 1)
    ''' to an assigned flow of 100 gal/min (junction 2); 10 sections, dt 0.025 s, 10 s; a natural-
    ''' frequency pulse at the assigned flow from 0.1 s.
    ''' </summary>
    Private Shared Function OnePipeProject() As String
        Dim FileName = ProgramHarness.ExampleCopy("OnePipeNaturalFrequency.imp")
        Return """" & FileName & """"
    End Function

    <Fact>
    Public Sub NaturalFrequencyResponsePeaksAtOddMultiplesOfAOver4L()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(NaturalFrequency), OnePipeProject())
    End Sub

    Public Shared Sub NaturalFrequency()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            ' The pulsation panel's OK applies the pulse: 200 gal/min at 0.1 and 0.125 s.
            PFA_Mod.ApplyPulse(PFAParameters)
            Assert.True(PFA_Mod.IsPFADefined())
            Assert.True(PFA_Mod.CheckPFADataIsConsistent())
            Assert.True(PFA_Mod.RuntimePulsationSummaryCriteriaCheck())
            FORMMDI.tb_Analysis_Run.PerformClick()
            Assert.StartsWith("Transient run complete", Assert.Single(Program.Messages))

            FORMMDI.tb_Output_Graph.PerformClick()
            Dim Controls = FORMMDIControls.MdiControlsGraph1
            Assert.True(Controls.pnlPFA.Visible)
            Assert.True(FORMMDI.PulsationMgrControl1.Visible)
            Controls.LST_Stations.SetItemChecked(Controls.LST_Stations.Items.Cast(Of MdiControlsGraph.Station).ToList.FindIndex(Function(S) S.Key = "1,10"), True)
            FORMMDI.PulsationMgrControl1.CMB_FlowUnits.SelectedItem = "gal/min"
            Controls.BTN_Graph.PerformClick()

            ' |P/Q| at the flow end: peaks at a/(4L) = 1 Hz and its odd multiples, troughs between.
            Dim Response = Assert.Single(FORMGraph.Chart.SeriesList)
            Assert.Equal(0.1, Response.X(1), 6)
            Dim Below8Hz = Enumerable.Range(1, 79).OrderByDescending(Function(j) Response.Y(j)).ToList
            Assert.Equal({1.0, 3, 5, 7}, Below8Hz.Take(4).Select(Function(j) Response.X(j)).OrderBy(Function(f) f))
            For Each Trough In {2, 4, 6}
                Assert.True(Response.Y(10) > 10 * Response.Y(Trough * 10), $"no trough at {Trough} Hz")
            Next
            Assert.Equal(10.0, FORMGraph.Chart.XMax)

            ' A changed steady flow leaves the pulse stale: Run lists it and does not run.
            Dim Listed As New List(Of String)
            Using Closer As New Timer With {.Interval = 50}
                AddHandler Closer.Tick, Sub()
                                            Dim Dlg = Application.OpenForms.OfType(Of General_Info_Form).FirstOrDefault
                                            If Dlg Is Nothing OrElse Not Dlg.Visible Then Exit Sub
                                            Listed.AddRange(Dlg.LST_Info.Items.Cast(Of String))
                                            Dlg.Close()
                                        End Sub
                Closer.Start()
                JctObj(2).JFlowKnown.Flow = 120
                Program.Messages.Clear()
                FORMMDI.tb_Analysis_Run.PerformClick()
            End Using
            Assert.Empty(Program.Messages)
            Assert.Contains(Listed, Function(L) L.Contains("no longer a valid pulse"))
        End Using
    End Sub

    <Fact>
    Public Sub AnOpenGraphWindowFollowsTheProjectThatOpens()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(GraphFollowsProject), OnePipeProject())
    End Sub

    ''' <summary>The natural-frequency example run and graphed; then the (unrun) reciprocating pump example opens.</summary>
    Public Shared Sub GraphFollowsProject()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            PFA_Mod.ApplyPulse(PFAParameters)
            FORMMDI.tb_Analysis_Run.PerformClick()
            FORMMDI.tb_Output_Graph.PerformClick()
            Dim Controls = FORMMDIControls.MdiControlsGraph1
            Assert.True(Controls.pnlPFA.Visible)

            FORMMDI.OpenProject(ProgramHarness.ExampleCopy("ReciprocatingPumpPulsation.imp"))
            Assert.Equal("P2 (Discharge line) station 0", Controls.LST_Stations.Items(3).ToString)
            Assert.Equal("F1 Discharge line", Assert.Single(Controls.LST_ForceSets.Items).ToString)
            Assert.False(Controls.pnlPFA.Visible)
            Program.Messages.Clear()
            Controls.LST_Stations.SetItemChecked(3, True)
            Controls.BTN_Graph.PerformClick()
            Assert.Equal("There is no output to graph: run the project first.", Assert.Single(Program.Messages))
        End Using
    End Sub

    ''' <summary>
    ''' One pipe of ID 6 in with 2 sections; every station's static pressure over 1000 steps of 1 ms
    ''' is 100 psia plus a sine of Amplitude at 24 Hz, as a steady-state pulsation run leaves it in
    ''' the output file and in the solver's store; a pump at 300 RPM, cutoff 100 Hz.
    ''' </summary>
    Private Shared Sub SinePressures(Amplitude As Double)
        ProjectDir = ProgramProcess.NewUserFolder() : ProjectName = "Sine"
        MaxPipeIndex = 1 : MaxJctIndex = 2
        PipeObj = {Nothing, New Pipe_Cls With {.Number = 1, .NSections = 2, .IDFeet = {0.5, 0.5},
                   .PStagSecNew = {100.0, 100, 100}, .FlowUpSecNew = New Double(2) {}, .FlowDnSecNew = New Double(2) {}}}
        JctObj = {Nothing, New JunctionCommon With {.Number = 1}, New JunctionCommon With {.Number = 2}}
        TransientControl.StopTimeSeconds = 1
        TransientControl.TotalTimeSteps = 1000
        TransientControl.TimeStepSeconds = 0.001
        SectioningData.TimeStep = 0.001
        SectioningData.ControllingPipeIndex = 1
        With PFAParameters
            .PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation
            .PFAPumpSpeed = 300
            .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypeUser
            .PFACutoffFrequency = 100
            .MinNumFequencySamples = 100
        End With
        SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime.Clear()
        TransOutFile.OpenFile(True)
        For k = 0 To 1000
            Dim p = CSng(100 + Amplitude * Math.Sin(2 * Math.PI * 24 * k * 0.001))
            PipeObj(1).PStagSecNew = {p, p, p}
            TransOutFile.WriteTransWHOutput(k * 0.001)
            If k > 0 Then SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime.Add(New List(Of List(Of Single)) From {New List(Of Single) From {p, p, p}})
        Next
        TransOutFile.CloseFile(False)
        MessageManager.ClearTransientMessages()
    End Sub

    <Fact>
    Public Sub A5PsiSineAt24HzInA6InchPipeIs120PercentOfTheAPI674Limit()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(API674Check))
    End Sub

    Public Shared Sub API674Check()
        Using Program As New ProgramHarness
            Program.Start()
            SinePressures(5)
            PFA_Mod.CheckAPI674()
            ' 10 psi peak to peak against 100/√(6·24) = 8.333 psi at each of the 3 stations.
            Dim Messages = MessageManager.Messages
            Assert.Equal({"3"}, Messages.First(Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFANumMaxPeakExceeded).Arguments)
            Dim Items = Messages.Where(Function(M) M.MessageType = MessageMgr.messageTypeEnum.PSItemsPSI).ToList
            Assert.Equal(3, Items.Count)
            Assert.Equal("Pipe 1 station 0: limit 8.333 psi; at 24 Hz the amplitude is 10 psi, 120% of the limit", Items.Last.Text)
            Assert.Equal(120, PipeObj(1).PFAMaxPercentOfAPILimit, 2)
            Assert.Contains(Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFAAllVaporPressOK)
            ' The graph of the amplitudes at station 0 with the limit over it: 10 psi against 8.333 at 24 Hz.
            FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            FORMMDI.tb_Output_Graph.PerformClick()
            Dim Controls = FORMMDIControls.MdiControlsGraph1
            Assert.False(Controls.pnlPFA.Visible)
            Controls.LST_Stations.SetItemChecked(0, True)
            Controls.CHK_API674.Checked = True
            Controls.BTN_Graph.PerformClick()
            Dim Amplitude = FORMGraph.Chart.SeriesList(0), Limit = FORMGraph.Chart.SeriesList(1)
            Assert.Equal(24.0, Amplitude.X(24), 4)
            Assert.Equal(10, Amplitude.Y(24), 2)
            Assert.Equal("API 674 limit P1", Limit.Name)
            Assert.Equal(8.333, Limit.Y(Limit.X.IndexOf(24)), 3)

            SinePressures(3)
            PFA_Mod.CheckAPI674()
            Assert.Equal(72, PipeObj(1).PFAMaxPercentOfAPILimit, 2)
            Assert.Contains(MessageManager.Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFAAllPeakPressOK)
            Assert.DoesNotContain(MessageManager.Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PSItemsPSI)

            ' A swing of ±101 psi takes the pressure to -0.992 psia at its lowest sample, below 110 % of the vapour pressure (0 here).
            SinePressures(101)
            PFA_Mod.CheckAPI674()
            Assert.Equal("Pulsation: the pressure at Pipe 1 station 0 falls to -0.99203 psia, below 110% of the vapor pressure; 2 other stations do too",
                         MessageManager.Messages.Single(Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFAVaporPress).Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheAnimationStepsTheValveClosureWithTheSurgeMovingUpThePipe()
        Dim FileName = ProgramHarness.ExampleCopy("ReservoirPipeValve.imp")
        ProgramProcess.Run(GetType(ResultsTests), NameOf(Animation), """" & FileName & """")
    End Sub

    ''' <summary>
    ''' The valve-closure example: 4000 ft at 4000 ft/s in 10 sections (0.1 s a section), the valve shut
    ''' from 0.5 to 0.6 s on 5.0 ft/s; the graph window animates it a step at a time.
    ''' </summary>
    Public Shared Sub Animation()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.tb_Output_Graph.PerformClick()
            Dim Controls = FORMMDIControls.MdiControlsGraph1
            Controls.TabTop.SelectedTab = Controls.TAB_Animation
            Application.DoEvents()
            Controls.BTN_Animate.PerformClick()
            Dim Steady = FORMGraph.Chart.SeriesList(0).Y.ToArray
            Assert.Equal(4000.0, FORMGraph.Chart.SeriesList(0).X.Last)
            Dim Profiles As New List(Of Double())
            Do While FORMGraph.Animating
                Assert.Equal(AnimationModeEnum.AnimationOnPushButton, FORMGraph.AnimationMode)
                Controls.BTN_Step.PerformClick()
                Profiles.Add(FORMGraph.Chart.SeriesList(0).Y.ToArray)
            Loop
            Assert.Equal(100, Profiles.Count)
            Assert.Equal(AnimationModeEnum.AnimationModePlay, FORMGraph.AnimationMode)
            ' The surge reaches the valve (station 10) at 0.6 s, step 6, and a station further up each step
            ' after, up to station 1 at step 15; the reservoir (station 0) holds its pressure.
            For Station = 1 To 10
                Dim S = Station
                Assert.Equal(16 - Station, Profiles.FindIndex(Function(P) P(S) > Steady(S) + 100) + 1)
            Next
            Assert.All(Profiles, Sub(P) Assert.Equal(Steady(0), P(0), 3))
            ' The rise is about Joukowsky's ρaΔV: 62.3/32.174 · 4000 · 5.0 ft/s / 144 = 269 psi.
            Assert.InRange(Profiles(5)(10) - Steady(10), 269 * 0.98, 269 * 1.02)

            ' Play steps on by itself to the end, the same steps.
            Controls.BTN_Play.PerformClick()
            Assert.Equal(AnimationModeEnum.AnimationContinuous, FORMGraph.AnimationMode)
            Dim Waited = Stopwatch.StartNew
            Do While FORMGraph.Animating AndAlso Waited.ElapsedMilliseconds < 30000
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            Loop
            Assert.Equal(100L, FORMGraph.AnimationStep)
            Assert.Equal(Profiles.Last, FORMGraph.Chart.SeriesList(0).Y)
            Assert.Equal(AnimationModeEnum.AnimationModePlay, FORMGraph.AnimationMode)
        End Using
    End Sub

    <Fact>
    Public Sub TheReciprocatingPumpsCycleDeliversItsDisplacementLessTheLiquidsCompression()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(PumpCycle))
    End Sub

    ''' <summary>
    ''' A triplex single-acting plunger pump (junction 2, 4 in bore, 6 in stroke, 24 in rod, 16.7 %
    ''' clearance: 1 in) at 300 RPM from 20 to 1020 psia into a pipe of water (K 319000 psi), dt 1 ms.
    ''' </summary>
    Public Shared Sub PumpCycle()
        SystemData = New SystemDataType With {.BulkModulus = 319000, .BulkModulusUnits = "psia"}
        MaxPipeIndex = 1 : MaxJctIndex = 2
        PipeObj = {Nothing, New Pipe_Cls With {.Number = 1, .UpstreamJctIndex = 2, .DownstreamJctIndex = 1, .rho = 62.3}}
        Dim PumpJct As New JunctionCommon With {.Number = 2, .JctType = JunctionTypeEnum.jctPump}
        PumpJct.JPump.IsFixedFlowPump = True
        PumpJct.JPump.PumpType = FixedFlowPumpTypeEnum.LPMassFlowPump
        PumpJct.JPump.DesignFlowHeadUnits = "gal/min"
        JctObj = {Nothing, New JunctionCommon With {.Number = 1}, PumpJct}
        TransientControl.TimeStepSeconds = 0.001
        With PFAParameters
            .PFAPulseLocationTag = 2 : .PFAPumpNumHeads = 3
            .PFAPumpBore = 4 : .PFAPumpBoreUnits = "inches" : .PFAPumpStroke = 6 : .PFAPumpStrokeUnits = "inches"
            .PFAPumpRodLength = 24 : .PFAPumpRodLengthUnits = "inches" : .PFAPumpClearance = 100 / 6 : .PFAPumpClearanceUnits = "Percent"
            .PFAPumpSuctionPress = 20 : .PFAPumpSuctionPressUnits = "psia" : .PFAPumpDischargePress = 1020 : .PFAPumpDischargePressUnits = "psia"
        End With
        PFA_Mod.CalcReciprocatingPumpForcingFunction(300)

        ' One turn (0.2 s) in 2·3·(1 + Int(0.2/0.006)) = 204 steps of crank angle, 0 to 360°.
        Dim Cycle = PumpJct.JPump.TransientData(0)
        Assert.Equal(205, Cycle.NumDataPoints)
        Assert.Equal(0.2, Cycle.XValue(205), 6)
        Assert.Equal(Cycle.YValue(1), PumpJct.JPump.DesignFlowHead, 3)
        ' The mean delivery: 3 plungers of 0.08727 ft² over 0.5 ft, 5 times a second = 0.6545 ft³/s
        ' = 293.7 gal/min, less what compressing the liquid takes: (0.5 + 1/12) ft · 1000/319000 of
        ' each stroke's 0.5 ft, 0.37 %.
        Dim Mean = Enumerable.Range(1, 204).Sum(Function(r) (Cycle.YValue(r) + Cycle.YValue(r + 1)) / 2 * (Cycle.XValue(r + 1) - Cycle.XValue(r))) / 0.2
        Assert.Equal(293.7 * (1 - 0.5833 * 1000 / 319000 / 0.5), Mean, 0)

        ' The valves: the discharge opens once the plunger has squeezed the cylinder by Δp/K of its
        ' length, the suction once the clearance has re-expanded by as much.
        Dim SO, SC, DO_, DC As Double
        Pump_Mod.EstimateValveTimingCrankAngles(0.5F, 0.25F, 2.0F, 1000, 1, 62.3F, 319000, False, SO, SC, DO_, DC)
        Assert.Equal((0.5 + 1 / 12) * 1000 / 319000, Pump_Mod.PistonPositionFeet(180, 0.25, 2) - Pump_Mod.PistonPositionFeet(DO_, 0.25, 2), 9)
        Assert.Equal(1 / 12 * 1000 / 319000, Pump_Mod.PistonPositionFeet(SO, 0.25, 2), 9)
        Assert.Equal({180.0, 360.0}, {SC, DC})
    End Sub

    <Fact>
    Public Sub ATriplexPumpsSteadyPulsationRunEndsWithTheAPI674Check()
        Dim FileName = ProgramHarness.ExampleCopy("ReciprocatingPumpPulsation.imp")
        ProgramProcess.Run(GetType(ResultsTests), NameOf(ReciprocatingPumpRun), """" & FileName & """")
    End Sub

    ''' <summary>
    ''' The reciprocating pump example: a triplex single-acting pump (3 in bore, 4 in stroke, 12 in
    ''' rod) at 300 RPM from a tank through 20 ft of 6 in pipe into 200 ft of 6 in pipe to a vessel at
    ''' 500 psig; 2 s in steps of 1 ms, with the API 674 evaluation.
    ''' </summary>
    Public Shared Sub ReciprocatingPumpRun()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            FORMMDI.tb_Analysis_Run.PerformClick()
            Assert.StartsWith("Transient run complete", Assert.Single(Program.Messages))

            ' The pump delivers its displacement, 3 x 0.04909 ft² x 1/3 ft, 5 times a second =
            ' 0.2454 ft³/s (15.29 lbm/s), less 400/319000 of it to squeeze the liquid, in 3 pulses a
            ' turn: over the last turn (0.2 s), the mean flow into the discharge line; a
            ' single-acting triplex's delivery dips to cos 30° = 0.87 of its peak, less with a short rod.
            Dim Flow() As Single = Nothing
            TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipeMassFlowUp, 2, 0, 0, Flow, 0, -1, 1801, 2000, "None")
            Assert.Equal(15.2907 * (1 - 400 / 319000), Flow.Average(Function(F) CDbl(F)), 2)
            Assert.InRange(Flow.Min / Flow.Max, 0.75, 0.87)

            ' The 15 Hz pulses drive the discharge line, a flow end 80 ft from a fixed pressure:
            ' p = Z·tan(ωL/a)·Q there, Z = a/(gA) = 4.397 psi per lbm/s, tan(2π·15·80/4000) = -3.078,
            ' Q the 15 Hz part of the pump's cycle (peak to peak, 4/N of its transform).
            ' Each discharge valve opens once the plunger has squeezed the liquid by 400 psi.
            Dim SO, SC, DO_, DC As Double
            Pump_Mod.EstimateValveTimingCrankAngles(1 / 3.0F, 1 / 6.0F, 1, 400, 0, 62.3F, 319000, False, SO, SC, DO_, DC)
            Dim Turn = Enumerable.Range(0, 360).Select(Function(Deg) 62.3 * Pump_Mod.GetMulticylinderVolumetricFlow_Liquid(Pump.cylinderArrangement.Radial, 3, False, 300, Deg,
                                                        0.25, 1 / 6.0F, 1, False, SO, SC, DO_, DC, SO, SC, DO_, DC, 0)).ToList
            Dim Re = Turn.Select(Function(Q, Deg) Q * Math.Cos(3 * Deg * Math.PI / 180)).Sum, Im = Turn.Select(Function(Q, Deg) Q * Math.Sin(3 * Deg * Math.PI / 180)).Sum
            Dim Q15 = 4 / 360 * Math.Sqrt(Re * Re + Im * Im)
            Dim Z = 4000 / (32.174 * Math.PI / 4 * 0.25 * 144)
            Dim AtPump = PFA_Mod.GetPFAFrequencyData(New List(Of String) From {"2,0"}, "psia", "None")
            Assert.Equal(15.0, CDbl(AtPump(30)("Argument")), 4)
            Assert.Equal(Q15 * Z * 3.078, CDbl(AtPump(30)("Value")), 0.3)

            ' The API 674 check ends the run: 100/√(6·15) = 10.54 psi at 15 Hz, so the line is at
            ' more than 250 % of the limit (most a few stations on); the short suction line is within it.
            Dim Messages = MessageManager.Messages
            Assert.Contains(Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFANumMaxPeakExceeded)
            Assert.Contains(Messages, Function(M) M.Text.StartsWith("Pipe 2 station 0: limit 10.541 psi; at 15 Hz"))
            Assert.Contains(Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFAAllVaporPressOK)
            Assert.InRange(PipeObj(2).PFAMaxPercentOfAPILimit, CDbl(AtPump(30)("Value")) / 10.541 * 100, 300)
            Assert.InRange(PipeObj(1).PFAMaxPercentOfAPILimit, 0, 100)

            ' The force set over the discharge line in the graph window: the pump end's pressure
            ' swing over the pipe's 28.27 in², the tank end holding still.
            FORMMDI.tb_Output_Graph.PerformClick()
            Dim Controls = FORMMDIControls.MdiControlsGraph1
            Controls.TabTop.SelectedTab = Controls.TAB_ForceSets
            Controls.LST_ForceSets.SetItemChecked(0, True)
            Controls.BTN_GraphForces.PerformClick()
            Dim Force = Assert.Single(FORMGraph.Chart.SeriesList)
            Assert.Equal("F1 Discharge line", Force.Name)
            Assert.Equal(CDbl(AtPump(30)("Value")) * Math.PI / 4 * 36, Force.Y(30), 0.01 * Force.Y(30))
        End Using
    End Sub

    <Fact>
    Public Sub FFTDataGivesASinesAmplitudeAtItsFrequencyForAnyLength()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(FftRules))
    End Sub

    Public Shared Sub FftRules()
        ' Any length: 3 sin(2π·5n/1000) over 1000 points from index 1 gives peak 3 (p-p 6) at 5 Hz and 995 Hz.
        Dim Samples(1000) As Single
        For n = 0 To 999
            Samples(n + 1) = CSng(3 * Math.Sin(2 * Math.PI * 5 * n / 1000))
        Next
        Dim Freq As New List(Of Double), Mag As New List(Of Double)
        PFA_Mod.FFTData(Samples, 1000, 1000, Freq, Mag)
        Assert.Equal(5.0, Freq(5))
        Assert.Equal(3.0, Mag(5), 4)
        Assert.Equal(3.0, Mag(995), 4)
        Assert.True(Mag.Where(Function(M, j) j <> 5 AndAlso j <> 995).Max < 0.001)
        Freq.Clear() : Mag.Clear()
        PFA_Mod.FFTData(Samples, 1000, 1000, Freq, Mag, Nothing, False, True)
        Assert.Equal(6.0, Mag(5), 4)
    End Sub

    <Fact>
    Public Sub TheAPI674LimitCurveFallsAs1OverRootFAndScalesWithThePressureUnits()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(LimitCurve))
    End Sub

    Public Shared Sub LimitCurve()
        SinePressures(5)
        PFAParameters.PFACutoffFrequency = 200
        Dim Curve = PFA_Mod.CreateAPI674LimitCurveForGraphs(1, "psia")
        Assert.True(Curve.Item1)
        Assert.Equal(101, Curve.Item2.Count)
        Assert.Equal(24.0F, Curve.Item2(12))
        Assert.Equal(8.333, Curve.Item3(12), 3)
        Assert.True(Single.IsPositiveInfinity(Curve.Item3(0)))
        ' An amplitude is a difference of pressures: the same in psig, 6.895 times in kPa.
        Assert.Equal(8.333, PFA_Mod.CreateAPI674LimitCurveForGraphs(1, "psig").Item3(12), 3)
        Assert.Equal(6.895, PFA_Mod.CreateAPI674LimitCurveForGraphs(1, "kPa").Item3(12) / Curve.Item3(12), 3)
    End Sub

    <Fact>
    Public Sub APulsationRunNeedsAStepShortEnoughForTheCutoffAndEnoughSamples()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(SummaryCriteria))
    End Sub

    Public Shared Sub SummaryCriteria()
        FORMMDI = New MDI_Form
        MaxPipeIndex = 1
        PipeObj = {Nothing, New Pipe_Cls With {.Number = 1, .NSections = 4}}
        SectioningData.ControllingPipeIndex = 1
        SectioningData.TimeStep = 0.001
        PFAParameters.PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypeUser
        PFAParameters.MinNumFequencySamples = 1000
        For Each Item In {(400.0F, 2.0F, True), (400.0F, 1.9F, False), (600.0F, 2.0F, False)}
            PFAParameters.PFACutoffFrequency = Item.Item1
            TransientControl.StopTimeSeconds = Item.Item2
            Assert.Equal(Item.Item3, PFA_Mod.RuntimePulsationSummaryCriteriaCheck())
        Next
    End Sub

End Class
