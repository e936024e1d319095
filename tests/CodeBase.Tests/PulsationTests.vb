''' <summary>
''' The pulsation frequency analysis set-up: the Analysis Setup panel behind the PFA licence, and
''' the pulse it places on an assigned-flow junction.
''' </summary>
Public Class PulsationTests

    Private Shared ReadOnly Example As String = """" & Path.Combine(ProgramHarness.Examples, "OnePipeNaturalFrequency.imp") & """"

    <Fact>
    Public Sub ThePulsationPanelSetsUpANaturalFrequencyPulseOnTheAssignedFlow()
        ProgramProcess.Run(GetType(PulsationTests), NameOf(NaturalFrequencyPulse), Example)
    End Sub

    Public Shared Sub NaturalFrequencyPulse()
        Using Program As New ProgramHarness
            Program.Start()
            ' The licence stand-in refuses the PFA module, so the window has no pulsation section.
            Assert.NotEqual(pfaAccessEnum.pfaAccessUse, FORMMDI.pfaAccess)
            ProgramHarness.WithSetup(Sub(Setup)
                          Assert.DoesNotContain(Setup.Sections, Function(s) TypeOf s.Panel Is AS_Pulsation)
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)

            FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim Index = Setup.Sections.FindIndex(Function(s) TypeOf s.Panel Is AS_Pulsation)
                          Setup.LST_Sections.SelectedIndex = Index
                          Application.DoEvents()
                          Dim P = CType(Setup.Sections(Index).Panel, AS_Pulsation)
                          Assert.True(P.Visible)

                          ' Natural frequency evaluation lists the assigned flow (key: its array index) with its 100 gal/min.
                          Assert.True(P.OPT_Mode_NaturalFreqEval.Checked)
                          Assert.True(P.FRM_PulseLocation.Visible)
                          Assert.False(P.FRM_PulseSource.Visible)
                          Assert.Equal({"J2 Demand"}, P.CMB_PulseLocation.AFTList.Select(Function(i) i.Text))
                          Assert.Equal(2, P.CMB_PulseLocation.AFTListSelectedValue)
                          Assert.True(P.OPT_PulseMagAuto.Checked)
                          Assert.Equal("Peak: 200.00 gal/min", P.LBL_PeakMagValue.Text)

                          ' A 10 Hz cutoff with 10 sections at 0.025 s needs 5 sections; 100 samples at 20 Hz need 5 of the 10 s.
                          Assert.Equal("Current Number of Sections: 10", P.LBL_Pulsation_CurrentSections.Text)
                          Assert.Equal("Max Detectable Frequency: 20.00 Hz", P.LBL_Pulsation_CurrentMaxFreq.Text)
                          Assert.Equal("Required For Cutoff Frequency: 5", P.LBL_Pulsation_ReqForCutoff.Text)
                          Assert.Equal(Color.DarkGreen, P.LBL_Pulsation_ReqForCutoff.ForeColor)
                          Assert.Equal("Current Duration: 10 seconds", P.LBL_Pulsation_CurrentDuration.Text)
                          Assert.Equal("Actual Frequency Samples: 200", P.LBL_Pulsation_CurrentMaxSamples.Text)
                          Assert.Equal("Required For Min. Frequency Samples: 5.00 seconds", P.LBL_Pulsation_ReqForMinSamples.Text)
                          Assert.Equal(Color.DarkGreen, P.LBL_Pulsation_ReqForMinSamples.ForeColor)
                          Assert.False(P.BTN_Pulsation_UpdateSectionsAndDuration.Enabled)

                          ' Estimated from 3 heads at 300 RPM with a 10 % buffer: 99 Hz, which needs 50 sections: red.
                          P.OPT_EstimateCutOffFreq.Checked = True
                          P.TXT_CutoffFreqNumHeads.Text = "3"
                          P.TXT_CutoffFreqPumpSpeed.Text = "300"
                          P.TXT_CutoffFreqSpeedBuffer.Text = "10"
                          Assert.Equal("99", P.TXT_CutoffFrequency.Text)
                          Assert.Equal("Required For Cutoff Frequency: 50", P.LBL_Pulsation_ReqForCutoff.Text)
                          Assert.Equal(Color.Red, P.LBL_Pulsation_ReqForCutoff.ForeColor)
                          Assert.True(P.BTN_Pulsation_UpdateSectionsAndDuration.Enabled)
                          ' 300 samples would need 15 s: red.
                          P.TXT_Pulsation_MinSamples.Text = "300"
                          Assert.Equal("Required For Min. Frequency Samples: 15.00 seconds", P.LBL_Pulsation_ReqForMinSamples.Text)
                          Assert.Equal(Color.Red, P.LBL_Pulsation_ReqForMinSamples.ForeColor)

                          ' Bad entries are flagged (and give no estimate); good ones are not.
                          Assert.False(ProgramHarness.Flagged(P.TXT_CutoffFreqNumHeads))
                          P.TXT_CutoffFreqNumHeads.Text = "x"
                          Assert.True(ProgramHarness.Flagged(P.TXT_CutoffFreqNumHeads))
                          Assert.Equal("", P.TXT_CutoffFrequency.Text)
                          P.TXT_CutoffFreqNumHeads.Text = "2.5"
                          Assert.True(ProgramHarness.Flagged(P.TXT_CutoffFreqNumHeads))
                          P.TXT_CutoffFreqSpeedBuffer.Text = "120"
                          Assert.True(ProgramHarness.Flagged(P.TXT_CutoffFreqSpeedBuffer))
                          P.TXT_CutoffFreqNumHeads.Text = "3"
                          P.TXT_CutoffFreqSpeedBuffer.Text = "10"
                          Assert.False(ProgramHarness.Flagged(P.TXT_CutoffFreqNumHeads))
                          Assert.False(ProgramHarness.Flagged(P.TXT_CutoffFreqSpeedBuffer))
                          ' The excitation pump's heads are checked as they are typed.
                          P.FRM_ExcitationRPMScenarios.AFTChecked = True
                          P.TXT_ExcitationRPMNumberOfHeads.Text = "0"
                          Assert.True(ProgramHarness.Flagged(P.TXT_ExcitationRPMNumberOfHeads))
                          P.TXT_ExcitationRPMNumberOfHeads.Text = "3"
                          Assert.False(ProgramHarness.Flagged(P.TXT_ExcitationRPMNumberOfHeads))
                          P.FRM_ExcitationRPMScenarios.AFTChecked = False
                          Assert.False(ProgramHarness.Flagged(P.TXT_Bore))

                          ' Back to the given 10 Hz and 100 samples: green again; OK applies the pulse.
                          P.OPT_CutoffFreqUser.Checked = True
                          P.TXT_CutoffFrequency.Text = "10"
                          P.TXT_Pulsation_MinSamples.Text = "100"
                          Assert.Equal(Color.DarkGreen, P.LBL_Pulsation_ReqForCutoff.ForeColor)
                          Assert.Equal(Color.DarkGreen, P.LBL_Pulsation_ReqForMinSamples.ForeColor)
                          Setup.BTN_OK.PerformClick()
                      End Sub)

            ' The junction's transient table holds the pulse: 100 gal/min, twice that for two steps from 0.1 s, then 100 again.
            With JctObj(2).JFlowKnown.TransientData(0)
                Assert.Equal({0, 0.075, 0.1, 0.125, 0.15, 9.975}, .Rows.Select(Function(r) Math.Round(r(0), 6)))
                Assert.Equal({100.0, 100, 200, 200, 100, 100}, .Rows.Select(Function(r) r(1)))
                Assert.Equal("gal/min", .YUnits(1))
            End With
            Assert.True(JctObj(2).TransientExists)
            Assert.Equal(2, ComponentData.PFAParameters.PFAPulseLocationJctIndex)
            Assert.Equal(200.0!, ComponentData.PFAParameters.PFAPulseMagnitudeValue)
            Assert.Equal({"The PFA Module has placed the forcing function onto the junction you selected (J2 (Demand)) as transient data."}, Program.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ThePulseRulesHoldForCutoffStartTimeMagnitudeAndLocations()
        ProgramProcess.Run(GetType(PulsationTests), NameOf(PulseRules))
    End Sub

    ''' <summary>A model of a reservoir and the junctions given, numbered as given, with a 10 s run of 0.01 s steps.</summary>
    Private Shared Sub SetUpModel(ParamArray Jcts As JunctionCommon())
        JctObj = (New JunctionCommon() {New JunctionCommon}).Concat(Jcts).ToArray
        MaxJctIndex = Jcts.Length
        ComponentData.TransientControl = New ComponentData.TransientControlStyle With {.StartTimeSeconds = 0, .StopTimeSeconds = 10, .TimeStep = 0.01, .TimeStepSeconds = 0.01, .TimeStepUnits = "seconds", .TotalTimeSteps = 1000}
    End Sub

    Private Shared Function AssignedFlow(Number As Integer, Flow As Single, Units As String) As JunctionCommon
        Dim Jct As New JunctionCommon With {.Number = Number, .Name = "Flow", .JctType = ComponentData.JunctionTypeEnum.jctFlowKnown}
        Jct.JFlowKnown.Flow = Flow
        Jct.JFlowKnown.FlowUnits = Units
        Return Jct
    End Function

    Public Shared Sub PulseRules()
        ' The cutoff: 6 x heads x RPM x (1 + buffer) / 60; fewer than one head, no speed or a negative buffer give -1.
        Assert.Equal(99.0!, PFA_Mod.EstimateCutoffFrequency(3, 300, 10), 3)
        Assert.Equal(30.0!, PFA_Mod.EstimateCutoffFrequency(1, 300, 0), 3)
        Assert.Equal(-1.0!, PFA_Mod.EstimateCutoffFrequency(0.5, 300, 10))
        Assert.Equal(-1.0!, PFA_Mod.EstimateCutoffFrequency(3, 0, 10))
        Assert.Equal(-1.0!, PFA_Mod.EstimateCutoffFrequency(3, 300, -1))

        ' Possible locations: assigned flows and fixed-flow (mass-flow) pumps, by junction number, keyed by array index.
        Dim Pump As New JunctionCommon With {.Number = 5, .Name = "Pump", .JctType = ComponentData.JunctionTypeEnum.jctPump}
        Pump.JPump.PumpType = ComponentData.FixedFlowPumpTypeEnum.LPMassFlowPump
        Dim CurvePump As New JunctionCommon With {.Number = 1, .Name = "Curve", .JctType = ComponentData.JunctionTypeEnum.jctPump}
        SetUpModel(AssignedFlow(9, 100, "gal/min"), Pump, New JunctionCommon With {.Number = 2, .Name = "Valve"}, CurvePump, AssignedFlow(3, 5, "lbm/sec"))
        Dim Locations = PFA_Mod.GetListOfPossiblePulseLocations()
        Assert.Equal({5, 2, 1}, Locations.Keys)
        Assert.Equal({"J3 Flow", "J5 Pump", "J9 Flow"}, Locations.Values)

        ' The pulse lies on the start time: 0.05 s with 0.01 s steps puts it at 0.05 and 0.06 s.
        Dim Params As New ComponentData.PFAParamsStruct With {.PFAPulseLocationTag = 9, .PFAPulseStartTime = 0.05, .PFAPulseStartTimeUnits = "seconds"}
        PFA_Mod.GetPulseDataFromJunction(Params)
        Assert.Equal(1, Params.PFAPulseLocationJctIndex)
        Assert.Equal(200.0!, Params.PFAPulseMagnitudeValue)
        Dim Pulse = PFA_Mod.GeneratePulse(Params, "gal/min")
        Assert.Equal(1000, Pulse.NumDataPoints)
        Dim Peak = Enumerable.Range(1, Pulse.NumDataPoints).Where(Function(r) Pulse.YValue(r) = 200).Select(Function(r) Math.Round(Pulse.XValue(r), 6))
        Assert.Equal({0.05, 0.06}, Peak)
        ' In other units and for the spectrum (the change only); a start in milliseconds is converted.
        Params.PFAPulseStartTime = 50
        Params.PFAPulseStartTimeUnits = "milliseconds"
        Dim Change = PFA_Mod.GeneratePulse(Params, "ft3/sec", True)
        Assert.Equal(0.0, Change.YValue(5), 6)
        Assert.Equal(100 * 0.133680556 / 60, Change.YValue(6), 5)
        Assert.Equal(0.0, Change.YValue(8), 6)

        ' A user increment of 50 on 100 gal/min peaks at 150; no increment gives -1.
        Params.PFAPulseMagnitudeType = ComponentData.PFAParamsStruct.PulseMagnitudeType.UserSpecified
        Params.PFAUserPulseMagnitudeValue = 50
        PFA_Mod.GetPulseDataFromJunction(Params)
        Assert.Equal(150.0!, Params.PFAPulseMagnitudeValue)
        Params.PFAUserPulseMagnitudeValue = -1
        PFA_Mod.GetPulseDataFromJunction(Params)
        Assert.Equal(-1.0!, Params.PFAPulseMagnitudeValue)

        ' Applying puts the thinned pulse in the junction's table; the same pulse again is not news.
        Params.PFAPulseMagnitudeType = ComponentData.PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated
        Dim Changed As Boolean
        PFA_Mod.ApplyPulse(Params, -1, Changed)
        Assert.True(Changed)
        With JctObj(1).JFlowKnown.TransientData(0)
            Assert.Equal({100.0, 100, 200, 200, 100, 100}, .Rows.Select(Function(r) r(1)))
            Assert.Equal("seconds", .XUnits)
        End With
        PFA_Mod.ApplyPulse(Params, -1, Changed)
        Assert.False(Changed)
        ' A pump's pulse is in the pump's own flow units, whatever the project's pulse last had.
        ComponentData.PFAParameters.PFAPulseMagnitudeUnits = "gal/min"
        Pump.JPump.IsFixedFlowPump = True : Pump.JPump.DesignFlowHead = 10 : Pump.JPump.DesignFlowHeadUnits = "ft3/sec"
        Params.PFAPulseLocationTag = 5
        PFA_Mod.ApplyPulse(Params, -1, Changed)
        Assert.Equal("ft3/sec", Pump.JPump.TransientData(0).YUnits(1))

        ' The panel's data section drops a location that is no longer an assigned flow or a pump.
        ComponentData.PFAParameters = New ComponentData.PFAParamsStruct With {.PFAPulseLocationTag = 2, .PFAPulseLocationJctIndex = 3}
        Dim Section As New AnalysisSetup.PulsationData
        Assert.Equal(0, Section.localPFAParameters.PFAPulseLocationTag)
        Assert.Equal(0, Section.localPFAParameters.PFAPulseLocationJctIndex)
    End Sub

    <Fact>
    Public Sub TheDataTableCopiesComparesAndThinsAsItShould()
        ProgramProcess.Run(GetType(PulsationTests), NameOf(DataRules))
    End Sub

    Public Shared Sub DataRules()
        ' Thinning keeps the first and last rows and every row where the values change.
        Dim Table As New RawDataSet
        Table.ReDimNumRows(7, False, False)
        Dim Ys = {1.0, 1, 1, 2, 2, 1, 1}
        For r = 1 To 7
            Table.AddXYData(r, Ys(r - 1), 1, r, False)
        Next
        Table.AddXYData(8, 1, 1, 8, True)
        Table.CleanRepeatedDataPoints()
        Assert.Equal({1.0, 3, 4, 5, 6, 8}, Table.Rows.Select(Function(r) r(0)))

        ' A copy is equal and independent; units count in the comparison.
        Dim Copy As New RawDataSet
        Copy.CopyMeFrom(Table)
        Assert.True(Copy.Equals(Table))
        Copy.AddXYData(8, 5, 1, 6, False)
        Assert.False(Copy.Equals(Table))
        Assert.Equal(1.0, Table.YValue(6))
        Copy.CopyMeFrom(Table)
        Copy.YUnits(1) = "gal/min"
        Assert.False(Copy.Equals(Table))
        Dim Values() As Single = Nothing
        Dim Count As Integer
        Table.GetYDataIntoArray(1, Values, 2, 0, Count, True)
        Assert.Equal(5, Count)
        Assert.Equal({1.0!, 2, 2, 1, 1}, Values)
    End Sub

End Class
