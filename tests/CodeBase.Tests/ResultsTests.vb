Imports NationalInstruments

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
        Dim FileName = Path.Combine(ProgramProcess.NewUserFolder(), "OnePipeNaturalFrequency.imp")
        File.Copy(Path.Combine(ProgramHarness.Examples, "OnePipeNaturalFrequency.imp"), FileName)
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

    ''' <summary>
    ''' One pipe of ID 6 in with 2 sections; every station's static pressure over 1000 steps of 1 ms
    ''' is 100 psia plus a sine of Amplitude at 24 Hz; a pump at 300 RPM, cutoff 100 Hz.
    ''' </summary>
    Private Shared Sub SinePressures(Amplitude As Double)
        ProjectDir = ProgramProcess.NewUserFolder() : ProjectName = "Sine"
        MaxPipeIndex = 1 : MaxJctIndex = 2
        PipeObj = {Nothing, New Pipe_Cls With {.Number = 1, .NSections = 2, .IDFeet = {0.5, 0.5},
                   .PStagSecNew = {100.0, 100, 100}, .FlowUpSecNew = New Double(2) {}, .FlowDnSecNew = New Double(2) {}}}
        JctObj = {Nothing, New JunctionCommon With {.Number = 1}, New JunctionCommon With {.Number = 2}}
        TransientControl.TotalTimeSteps = 1000
        TransientControl.TimeStepSeconds = 0.001
        PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation
        PFAParameters.PFAPumpSpeed = 300
        PFAParameters.PFACutoffFrequency = 100
        ' The output file the check opens.
        TransOutFile.OpenFile(True)
        TransOutFile.WriteTransWHOutput(0)
        TransOutFile.CloseFile(False)
        SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime.Clear()
        For k = 1 To 1000
            Dim p = CSng(100 + Amplitude * Math.Sin(2 * Math.PI * 24 * k * 0.001))
            SolverTransient_Mod.StaticPressureOfAllSectionsAcrossAllTime.Add(New List(Of List(Of Single)) From {New List(Of Single) From {p, p, p}})
        Next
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

            SinePressures(3)
            PFA_Mod.CheckAPI674()
            Assert.Equal(72, PipeObj(1).PFAMaxPercentOfAPILimit, 2)
            Assert.Contains(MessageManager.Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PFAAllPeakPressOK)
            Assert.DoesNotContain(MessageManager.Messages, Function(M) M.MessageType = MessageMgr.messageTypeEnum.PSItemsPSI)
        End Using
    End Sub

    <Fact>
    Public Sub TheAnimationStepsTheValveClosureWithTheSurgeMovingUpThePipe()
        Dim FileName = Path.Combine(ProgramProcess.NewUserFolder(), "ReservoirPipeValve.imp")
        File.Copy(Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp"), FileName)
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
        End Using
    End Sub

    <Fact>
    Public Sub TheFftIsAnUnscaledForwardTransformOfAnyLengthAndFFTDataScalesIt()
        ProgramProcess.Run(GetType(ResultsTests), NameOf(FftRules))
    End Sub

    Public Shared Sub FftRules()
        ' X(k) = Σ x(n)·exp(-2πikn/N), in place, no 1/N: {1,2,3,4} → {10, -2+2i, -2, -2-2i}.
        Dim Data = ComplexDouble.ComposeArray({1.0, 2, 3, 4}, {0.0, 0, 0, 0})
        Analysis.Dsp.Transforms.Fft(Data)
        Assert.Equal({10.0, -2, -2, -2}, Data.Select(Function(C) Math.Round(C.Real, 9)))
        Assert.Equal({0.0, 2, 0, -2}, Data.Select(Function(C) Math.Round(C.Imaginary, 9)))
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
