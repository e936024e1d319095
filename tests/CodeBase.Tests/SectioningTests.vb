''' <summary>The pipe sectioning: the search for a time step that splits every pipe into whole sections.</summary>
Public Class SectioningTests

    ''' <summary>Pipes of the given lengths (feet), all at 4000 ft/s, as the model's PipeObj.</summary>
    Private Shared Function Pipes(ParamArray Lengths() As Double) As Pipe_Cls()
        Dim Result As New List(Of Pipe_Cls) From {Nothing}
        For i = 0 To Lengths.Length - 1
            Result.Add(New Pipe_Cls With {.Number = i + 1, .LengthTotalFeet = Lengths(i), .Wavespeed = 4000, .WavespeedUnits = "feet/sec"})
        Next
        Return Result.ToArray
    End Function

    <Fact>
    Public Sub TheSearchFindsTheFewestSectionsWithinTheVarianceAndReportsEachPipe()
        ProgramProcess.Run(GetType(SectioningTests), NameOf(SearchRules))
    End Sub

    Public Shared Sub SearchRules()
        ' 1000 ft and 1500 ft: one section in the short pipe leaves 14 % variance, two give 2 and 3 sections exactly.
        ' The trials of a pass run in parallel; repeated searches must agree.
        For Trial = 1 To 20
            Dim Search As New SectionSearch(Pipes(1000, 1500), 2)
            Dim Auto = Search.AutoSearch(0.1)
            Assert.Equal(2, Search.Results.Count)
            Assert.Equal(1, Search.Results(0).SectionCount)
            Assert.InRange(Search.Results(0).MaxAbsFractionalVariance, 0.1428, 0.1429)
            Assert.InRange(Search.Results(0).TimeStepSeconds, 0.2187, 0.2188)
            Assert.Equal(2, Auto.SectionCount)
            Assert.InRange(Auto.TimeStepSeconds, 0.12499, 0.12501)
            Assert.True(Auto.MaxAbsFractionalVariance < 0.0001)
            Assert.Equal(1, Search.ResultControllingPipeTag)
        Next

        ' A fixed step of 0.1 s: 2.5 rounds to 2 sections (+25 %), 3.75 to 4 (-6.25 %).
        Dim Fixed As New SectionSearch(Pipes(1000, 1500), 2)
        Dim Result = Fixed.FixedTimeStepResult(0.1, 0.1)
        Assert.Equal(2, Result.SectionCount)
        Assert.InRange(Result.MaxAbsFractionalVariance, 0.2499, 0.2501)
        Assert.Equal(1, Result.MaxAbsFractionalVariancePipeTag)
        Dim Details = Fixed.CalculateDetails(0.1)
        Assert.Equal({1, 2}, Details.Select(Function(d) d.Tag))
        Assert.Equal({2, 4}, Details.Select(Function(d) d.IntegerSectionCount))
        Assert.Equal({5000.0!, 3750.0!}, Details.Select(Function(d) CSng(Math.Round(d.ModifiedWavespeedFeetPerSecond))))
        Assert.InRange(Details(1).Variance, -0.0626, -0.0624)

        ' A fixed count of 10 in a single 1000 ft pipe: 0.025 s.
        Dim Single10 = New SectionSearch(Pipes(1000), 1).SingleSectionResult(10, 0.1)
        Assert.InRange(Single10.TimeStepSeconds, 0.02499, 0.02501)

        ' A pipe left out of sectioning is still listed but neither controls nor counts.
        Dim Both = Pipes(1000, 1500)
        Both(1).IncludeInSectioning = False
        Dim Excluded As New SectionSearch(Both, 2)
        Assert.Equal(2, Excluded.ResultControllingPipeTag)
        Assert.Equal(2, Excluded.FixedTimeStepResult(0.1, 0.1).MaxAbsFractionalVariancePipeTag)
        Assert.True(Excluded.CalculateDetails(0.1)(0).VarianceWasIgnored)

        ' A pipe without a wavespeed, or a network of connectors only, cannot be sectioned.
        Dim Undefined = Pipes(1000, 1500)
        Undefined(2).Wavespeed = 0
        Assert.False(New SectionSearch(Undefined, 2).ReadyToSection)
        Dim Connectors = Pipes(0)
        Connectors(1).isJctConnector = True
        Assert.False(New SectionSearch(Connectors, 1).ReadyToSection)
    End Sub

    ''' <summary>Opens Analysis Setup from the menu, shows the sectioning panel and runs Action on it; Action ends with OK or Cancel.</summary>
    Private Shared Sub WithPanel(Action As Action(Of AnalysisSetup_Form, AS_Sectioning_bUC))
        ProgramHarness.WithSetup(Sub(Setup)
                                     Dim Index = Setup.Sections.FindIndex(Function(s) TypeOf s.Panel Is AS_Sectioning_bUC)
                                     Setup.LST_Sections.SelectedIndex = Index
                                     Application.DoEvents()
                                     Action(Setup, CType(Setup.Sections(Index).Panel, AS_Sectioning_bUC))
                                 End Sub)
    End Sub

    ''' <summary>Runs Action answering its question Yes (the harness, which closes message boxes, waits meanwhile).</summary>
    Private Shared Sub AnswerYes(Program As ProgramHarness, Action As Action)
        Dim Answerer = CType(GetType(ProgramHarness).GetProperty("Answerer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Program), Timer)
        Answerer.Stop()
        Using Yes As New Timer With {.Interval = 20}
            AddHandler Yes.Tick, Sub()
                                     For Each Box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm" AndAlso f.Visible).ToList
                                         Box.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")?.PerformClick()
                                     Next
                                 End Sub
            Yes.Start()
            Action()
        End Using
        Answerer.Start()
    End Sub

    ''' <summary>A number the panel shows ("0.125 000 000", "25.000%").</summary>
    Private Shared Function Shown(Box As Control) As Double
        Dim Text = Box.Text.Replace(" ", "")
        If Text.EndsWith("%") Then Return Double.Parse(Text.TrimEnd("%"c)) / 100
        Return Double.Parse(Text)
    End Function

    ''' <summary>The details grid's column as numbers, in the grid's order.</summary>
    Private Shared Function GridColumn(Panel As AS_Sectioning_bUC, Field As String) As Double()
        Application.DoEvents()
        Return Enumerable.Range(0, Panel.VIEW_Detail.RowCount).Select(Function(r) Convert.ToDouble(Panel.VIEW_Detail.GetRowCellValue(r, Field))).ToArray
    End Function

    Private Shared ReadOnly Property TwoPipes As String
        Get
            Return """" & Path.Combine(ProgramHarness.Examples, "TwoPipes.imp") & """"
        End Get
    End Property

    <Fact>
    Public Sub ThePanelShowsEachModesSectioningAndOKAppliesItToThePipesAndTheTimeStep()
        Dim UserFolder = ProgramProcess.NewUserFolder()
        ProgramProcess.Run(GetType(SectioningTests), NameOf(SectioningPanel), TwoPipes, UserFolder)
        ProgramProcess.Run(GetType(SectioningTests), NameOf(UserDefaultsAfterRestart), TwoPipes, UserFolder)
    End Sub

    Public Shared Sub SectioningPanel()
        Using Program As New ProgramHarness
            Program.Start()
            WithPanel(Sub(Setup, Sec)
                          ' Automatic at 10 %: 2 sections in the controlling pipe P1 at 0.125 s; P2 gets 3.
                          Assert.True(Sec.OPT_ModeAutomatic.Checked)
                          Assert.True(Sec.OPT_Variance10Percent.Checked)
                          Assert.Equal("10", Sec.TXT_MaxAllowedAbsPercentVariance.Text)
                          Assert.Equal("2", Sec.TXT_AutoSectionCount.Text)
                          Assert.InRange(Shown(Sec.TXT_AutoTimeStep), 0.12499, 0.12501)
                          Assert.InRange(Shown(Sec.TXT_AutoMaxVariance), 0, 0.0001)
                          Assert.Contains("P1", Sec.LBL_SectionCounts.Text)
                          Assert.Equal({1.0, 2.0}, GridColumn(Sec, "PipeTag"))
                          Assert.Equal({2.0, 3.0}, GridColumn(Sec, "IntegerNumberOfSections"))
                          Assert.True(Sec.IsDefined)

                          ' A fixed count of 4 in P1 halves the step: 4 times the run time.
                          Sec.OPT_ModeSpecifiedSectioning.Checked = True
                          Sec.TXT_FixedCountSectionCount.Text = "4"
                          Assert.InRange(Shown(Sec.TXT_FixedCountTimeStep), 0.06249, 0.06251)
                          Assert.Equal({4.0, 6.0}, GridColumn(Sec, "IntegerNumberOfSections"))
                          Assert.Contains("4x slower", Sec.LBL_Note.Text)

                          ' A fixed step of 0.1 s: P1 2 sections at +25 %, P2 4 at -6.25 %; rows over the limit are red,
                          ' and the variance column sorts by size.
                          Sec.OPT_ModeSpecifiedTimeStep.Checked = True
                          Sec.TXT_FixedTimeStepTimeStep.Text = "0.1"
                          Assert.Equal("2", Sec.TXT_FixedTimeStepSectionCount.Text)
                          Assert.InRange(Shown(Sec.TXT_FixedTimeStepVariance), 0.2499, 0.2501)
                          Assert.Equal({0.25, -0.0625}, GridColumn(Sec, "Variance").Select(Function(v) Math.Round(v, 4)))
                          Dim Rows = CType(Sec.GRD_Detail.Controls(0), DataGridView).Rows
                          Assert.Equal(Color.FromArgb(255, 182, 193).ToArgb, Rows(0).DefaultCellStyle.BackColor.ToArgb)
                          Assert.True(Rows(1).DefaultCellStyle.BackColor.IsEmpty)
                          Sec.VIEW_Detail.SortInfo.ClearAndAddRange({New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Sec.VIEW_Detail.Columns("Variance"), DevExpress.Data.ColumnSortOrder.Ascending)})
                          Assert.Equal({2.0, 1.0}, GridColumn(Sec, "PipeTag"))
                          Assert.Contains("exceeding the limit", Sec.LBL_Note.Text)

                          ' Bad entries are flagged and leave the mode undefined.
                          Sec.TXT_FixedTimeStepTimeStep.Text = "-0.1"
                          Assert.True(ProgramHarness.Flagged(Sec.TXT_FixedTimeStepTimeStep))
                          Assert.Equal("TBD", Sec.TXT_FixedTimeStepSectionCount.Text)
                          Assert.False(Sec.IsDefined)
                          Sec.OPT_ModeSpecifiedSectioning.Checked = True
                          Sec.TXT_FixedCountSectionCount.Text = "0"
                          Assert.True(ProgramHarness.Flagged(Sec.TXT_FixedCountSectionCount))
                          Assert.Equal("TBD", Sec.TXT_FixedCountTimeStep.Text)
                          Sec.TXT_FixedCountSectionCount.Text = "4"
                          Assert.False(ProgramHarness.Flagged(Sec.TXT_FixedCountSectionCount))
                          Sec.OPT_VarianceUserDefined.Checked = True
                          Sec.TXT_MaxAllowedAbsPercentVariance.Text = "0"
                          Assert.True(ProgramHarness.Flagged(Sec.TXT_MaxAllowedAbsPercentVariance))
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            ' Cancel keeps the project's settings, which closing the window applies.
            Assert.Equal(SectioningProperties.SearchModes.Automatic, SectioningData.SearchMode)
            Assert.Equal({2, 3}, {PipeObj(1).NSections, PipeObj(2).NSections})

            ' OK applies the fixed step: the pipes' sections and the solver's step are those shown.
            WithPanel(Sub(Setup, Sec)
                          Sec.OPT_ModeSpecifiedTimeStep.Checked = True
                          Sec.TXT_FixedTimeStepTimeStep.Text = "0.1"
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            Assert.Equal(SectioningProperties.SearchModes.FixedTimeStep, SectioningData.SearchMode)
            Assert.Equal(0.1!, SectioningData.TimeStep)
            Assert.Equal({2, 4}, {PipeObj(1).NSections, PipeObj(2).NSections})
            Assert.Equal(0.1!, TransientControl.TimeStepSeconds)
            Assert.Equal(600L, TransientControl.TotalTimeSteps)

            ' Back to Automatic, saved as the user's default (the question answered Yes).
            WithPanel(Sub(Setup, Sec)
                          Sec.OPT_ModeAutomatic.Checked = True
                          Sec.TXT_FixedCountSectionCount.Text = "5"
                          Sec.OPT_VarianceUserDefined.Checked = True
                          Sec.TXT_MaxAllowedAbsPercentVariance.Text = "5"
                          AnswerYes(Program, Sub() Sec.BTN_SetAsDefault.PerformClick())
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            Assert.InRange(SectioningData.TimeStep, 0.12499, 0.12501)
            Assert.Equal({2, 3}, {PipeObj(1).NSections, PipeObj(2).NSections})
            Assert.InRange(TransientControl.TotalTimeSteps, 479, 481)
            Assert.Equal(1, SectioningData.ControllingPipeIndex)
            Assert.Contains("FixedSectionCount= 5", File.ReadAllText(INI_FileName))
        End Using
    End Sub

    ' The next start reads the user's defaults from the INI; the program's defaults are a button away.
    Public Shared Sub UserDefaultsAfterRestart()
        Using Program As New ProgramHarness
            Program.Start()
            WithPanel(Sub(Setup, Sec)
                          Assert.True(Sec.OPT_Variance10Percent.Checked)
                          Sec.BTN_UserDefault.PerformClick()
                          Assert.True(Sec.OPT_ModeAutomatic.Checked)
                          Assert.True(Sec.OPT_VarianceUserDefined.Checked)
                          Assert.Equal("5", Sec.TXT_MaxAllowedAbsPercentVariance.Text)
                          Assert.Equal("5", Sec.TXT_FixedCountSectionCount.Text)
                          Sec.BTN_ImpulseDefault.PerformClick()
                          Assert.True(Sec.OPT_Variance10Percent.Checked)
                          Assert.Equal("1", Sec.TXT_FixedCountSectionCount.Text)
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            Assert.Empty(Program.Messages)
        End Using
    End Sub

End Class
