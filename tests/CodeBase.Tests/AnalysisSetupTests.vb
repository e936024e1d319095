''' <summary>The Analysis Setup window and its cavitation and artificial-transient panels.</summary>
Public Class AnalysisSetupTests

    ' The example project with [TRANSIENT CONTROL] lines added at the section's end (so they win), written in a fresh folder, quoted for the command line.
    Private Shared Function ProjectWith(ParamArray TransientLines As String()) As String
        ' Reads the shipped example fresh on each call, so every test starts from the same project
        ' text and only the given lines differ.
        Dim Lines = File.ReadAllLines(Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp")).ToList
        ' The search starts just after the [TRANSIENT CONTROL] header and stops at the next line
        ' beginning with "[". The example must therefore have another section after it; with none,
        ' FindIndex gives -1 and InsertRange throws.
        Dim SectionEnd = Lines.FindIndex(Lines.IndexOf("[TRANSIENT CONTROL]") + 1, Function(l) l.StartsWith("["))
        ' Inserting at the next header's index puts the new lines last in the section, after any
        ' earlier entries for the same keys.
        Lines.InsertRange(SectionEnd, TransientLines)
        Dim FileName = Path.Combine(ProgramProcess.NewUserFolder(), "Project.imp")
        File.WriteAllLines(FileName, Lines)
        ' The path is quoted so that a folder with spaces still reaches the program as one
        ' command-line argument.
        Return """" & FileName & """"
    End Function

    ''' <summary>Shows the section whose panel is a T and returns the panel.</summary>
    Private Shared Function Panel(Of T As UserControl)(Setup As AnalysisSetup_Form) As T
        ' Takes the first section whose panel is of type T. The type test is the only link between
        ' the sections list and the wanted panel.
        Dim Index = Setup.Sections.FindIndex(Function(s) TypeOf s.Panel Is T)
        ' Selecting the list entry is what switches the window to that section's panel.
        Setup.LST_Sections.SelectedIndex = Index
        ' Lets the selection's event handlers run before visibility is checked. Without it the
        ' panel may not have been shown yet.
        Application.DoEvents()
        ' Confirms that the selection really brought this panel up before the test touches its
        ' controls.
        Assert.True(Setup.Sections(Index).Panel.Visible)
        Return CType(Setup.Sections(Index).Panel, T)
    End Function

    <Fact>
    Public Sub TheArtificialTransientPanelShowsEditsAndHandsOnTheProjectsSettings()
        ' The Fact does no window work itself. It names the shared test body with NameOf, so
        ' renaming that method keeps this call in step, and passes the project built from the four
        ' extra lines.
        ProgramProcess.Run(GetType(AnalysisSetupTests), NameOf(ArtificialTransientPanel), ProjectWith(
            "StopOnArtificialTransient= 1", "ArtificialTransientCriteria= 2.5", "ArtificialTransientMinFlowCriteria= 3", "ArtificialTransientMinFlowCriteriaUnits= ft3/sec"))
    End Sub

    ''' <summary>
    ''' Opens the Analysis Setup window five times in turn. The rounds cover Cancel, OK with edits,
    ''' a reopen showing them, OK with blanks, and a final look at how the blanks show.
    ''' </summary>
    Public Shared Sub ArtificialTransientPanel()
        Using Program As New ProgramHarness
            Program.Start()
            ' Bad entries are flagged; Cancel leaves the model as it was.
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim AT = Panel(Of AS_ArtificialTransientUC)(Setup)
                          ' The checkbox and the three fields reflect the four lines injected by
                          ' the Fact above.
                          Assert.True(AT.CHK_StopOnArtificalTransient.Checked)
                          Assert.Equal("2.5", AT.TXT_TransientCriteria.Text)
                          Assert.Equal("3", AT.TXT_TransientFlowCriteria.Text)
                          Assert.Equal("ft3/sec", AT.CMB_TransientFlowCriteriaUnits.Text)
                          Assert.Equal("Impulse &Defaults", AT.BTN_Defaults.Text)
                          ' The loaded 2.5 passes the check, so any flag seen later comes from the
                          ' edits.
                          Assert.False(ProgramHarness.Flagged(AT.TXT_TransientCriteria))
                          ' A negative criterion is out of range.
                          AT.TXT_TransientCriteria.Text = "-1"
                          Assert.True(ProgramHarness.Flagged(AT.TXT_TransientCriteria))
                          ' A blank criterion is also flagged, even though OK later stores a blank
                          ' as -1.
                          AT.TXT_TransientCriteria.Text = ""
                          Assert.True(ProgramHarness.Flagged(AT.TXT_TransientCriteria))
                          ' Non-numeric text in the minimum-flow field is flagged.
                          AT.TXT_TransientFlowCriteria.Text = "x"
                          Assert.True(ProgramHarness.Flagged(AT.TXT_TransientFlowCriteria))
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            ' Even though the panel last held "", the model keeps the loaded 2.5.
            Assert.Equal(2.5!, ComponentData.TransientControl.ArtificialTransientCriteria)
            ' Cancelling also leaves the project marked as saved.
            Assert.Equal(ModelSaveFlagEnum.modelIsSaved, ModelSavedFlag)

            ' OK hands the edits to TransientControl, where the solver reads them, and the window shows them again.
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim AT = Panel(Of AS_ArtificialTransientUC)(Setup)
                          AT.CHK_StopOnArtificalTransient.Checked = False
                          AT.TXT_TransientCriteria.Text = "1.5"
                          AT.TXT_TransientFlowCriteria.Text = "20"
                          ' Change_ComboBox_ListIndex returns True only when the text names an
                          ' entry of the list, so a missing unit fails here rather than later.
                          Assert.True(Change_ComboBox_ListIndex(AT.CMB_TransientFlowCriteriaUnits, "gal/min"))
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            With ComponentData.TransientControl
                Assert.False(.StopOnArtificialTransient)
                Assert.Equal(1.5!, .ArtificialTransientCriteria)
                Assert.Equal(20.0!, .ArtificialTransientMinFlowCriteria)
                Assert.Equal("gal/min", .ArtificialTransientMinFlowCriteriaUnits)
            End With
            ' OK with changed values marks the project unsaved.
            Assert.Equal(ModelSaveFlagEnum.modelNotSaved, ModelSavedFlag)
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim AT = Panel(Of AS_ArtificialTransientUC)(Setup)
                          Assert.False(AT.CHK_StopOnArtificalTransient.Checked)
                          Assert.Equal("1.5", AT.TXT_TransientCriteria.Text)
                          Assert.Equal("20", AT.TXT_TransientFlowCriteria.Text)
                          ' Blank entries reach the model as "undefined" (-1) and "no minimum flow" (units None).
                          AT.TXT_TransientCriteria.Text = ""
                          AT.TXT_TransientFlowCriteria.Text = ""
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            ' A blank criterion arrives as -1.
            Assert.Equal(-1.0!, ComponentData.TransientControl.ArtificialTransientCriteria)
            ' A blank minimum flow arrives as the unit "None", the name UnitsExist rejects in the
            ' input-check test.
            Assert.Equal("None", ComponentData.TransientControl.ArtificialTransientMinFlowCriteriaUnits)
            ProgramHarness.WithSetup(Sub(Setup)
                          ' With the criterion at -1, the section's status in the list becomes
                          ' Undefined, matching MiscData.Status further down.
                          Assert.Equal(AnalysisSetup.Status.Undefined, Setup.SectionStatus(Setup.Sections.FindIndex(Function(s) TypeOf s.Panel Is AS_ArtificialTransientUC)))
                          Dim AT = Panel(Of AS_ArtificialTransientUC)(Setup)
                          Assert.Equal("", AT.TXT_TransientCriteria.Text)
                          ' Reopened, the -1 shows as an empty, flagged field.
                          Assert.True(ProgramHarness.Flagged(AT.TXT_TransientCriteria))
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            ' None of the five rounds should have raised a program message.
            Assert.Empty(Program.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub TheCavitationPanelShowsEditsAndHandsOnTheProjectsCavitationSettings()
        ' ArtificialTransientCriteria 0.5 is loaded here only to prove that OK on the cavitation
        ' panel leaves it alone. Likewise, 29.0075 psia is the 2 bar reference pressure (2 ×
        ' 14.5038).
        ProgramProcess.Run(GetType(AnalysisSetupTests), NameOf(CavitationPanel), ProjectWith(
            "CavitationModel= cavitationModelDGCM", "PSI= 0.8", "VoidFraction= 0.001", "VoidFractionReferencePressure= 2",
            "VoidFractionReferencePressureUnits= bar", "VoidReferencePressurePSIA= 29.0075", "ArtificialTransientCriteria= 0.5"))
    End Sub

    Public Shared Sub CavitationPanel()
        Using Program As New ProgramHarness
            Program.Start()
            ' A void fraction out of (0, 1] or a Psi of 0 is flagged; Cancel leaves the model.
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim Cav = Panel(Of AS_CavitationUC)(Setup)
                          ' Compares panels by reference, so the status read is that of the
                          ' section just shown.
                          Assert.Equal(AnalysisSetup.Status.Defined, Setup.SectionStatus(Setup.Sections.FindIndex(Function(s) s.Panel Is Cav)))
                          Assert.True(Cav.OPT_EnableCavitation.Checked)
                          ' The combo's selected value is numeric; it is cast to the enum for the
                          ' comparison.
                          Assert.Equal(cavitationModelEnum.cavitationModelDGCM, CType(Cav.CMB_CavitationModel.AFTListSelectedValue, cavitationModelEnum))
                          Assert.Equal("0.8", Cav.TXT_Psi.Text)
                          Assert.Equal("0.001", Cav.TXT_VoidFraction.Text)
                          Assert.Equal("2", Cav.TXT_VoidFractionPressure.Text)
                          Assert.Equal("bar", Cav.CMB_VoidFractionPressureUnits.Text)
                          ' 1.5 lies above the void fraction's upper bound of 1.
                          Cav.TXT_VoidFraction.Text = "1.5"
                          Assert.True(ProgramHarness.Flagged(Cav.TXT_VoidFraction))
                          ' 0 is flagged because the lower bound is open.
                          Cav.TXT_VoidFraction.Text = "0"
                          Assert.True(ProgramHarness.Flagged(Cav.TXT_VoidFraction))
                          Cav.TXT_Psi.Text = "0"
                          Assert.True(ProgramHarness.Flagged(Cav.TXT_Psi))
                          ' Entering a valid 0.5 clears the flag, so flags follow each edit rather
                          ' than sticking.
                          Cav.TXT_VoidFraction.Text = "0.5"
                          Assert.False(ProgramHarness.Flagged(Cav.TXT_VoidFraction))
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            ' After Cancel, both the void fraction and Psi keep their loaded values.
            Assert.Equal(0.001!, ComponentData.TransientControl.VoidFraction)
            Assert.Equal(0.8!, ComponentData.TransientControl.PSI)

            ' OK: the values reach TransientControl and show when the window opens again.
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim Cav = Panel(Of AS_CavitationUC)(Setup)
                          Cav.TXT_VoidFraction.Text = "0.01"
                          Cav.TXT_VoidFractionPressure.Text = "1"
                          Assert.True(Change_ComboBox_ListIndex(Cav.CMB_VoidFractionPressureUnits, "atm"))
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            With ComponentData.TransientControl
                Assert.Equal(cavitationModelEnum.cavitationModelDGCM, .CavitationModel)
                Assert.Equal(0.8!, .PSI)
                Assert.Equal(0.01!, .VoidFraction)
                Assert.Equal("atm", .VoidFractionReferencePressureUnits)
                ' The psia value is recomputed from the new pressure and its unit: 1 atm is 14.696
                ' psia, checked to three decimals.
                Assert.Equal(14.696, .VoidReferencePressurePSIA, 3)
                ' The artificial-transient settings stay as they were.
                Assert.Equal(0.5!, .ArtificialTransientCriteria)
            End With

            ' Filling/draining with air: the gas and its process are recognised again after OK.
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim Cav = Panel(Of AS_CavitationUC)(Setup)
                          Assert.Equal("0.01", Cav.TXT_VoidFraction.Text)
                          Assert.Equal("atm", Cav.CMB_VoidFractionPressureUnits.Text)
                          Cav.OPT_EnableFillingDraining.Checked = True
                          ' Enabling filling/draining selects air as the gas without any further
                          ' click.
                          Assert.True(Cav.OPT_FillingDraining_Air.Checked)
                          ' The process is the user's choice; Isentropic takes the gas's expansion factor as the index.
                          Assert.True(Change_ComboBox_ListIndex(Cav.CMB_FillingDraining_CompressionProcess, "Isentropic"))
                          ' Choosing Isentropic fills the constant with 1.4, the expansion factor
                          ' given for air.
                          Assert.Equal("1.4", Cav.TXT_FillingDraining_PolytropicConstant.Text)
                          Cav.TXT_MaxNumberOfBlocks.Text = "12"
                          Setup.BTN_OK.PerformClick()
                      End Sub)
            ' Selecting the filling/draining option replaces DGCM as the cavitation model.
            Assert.Equal(cavitationModelEnum.cavitationModelFillingDraining, ComponentData.TransientControl.CavitationModel)
            Assert.Equal(12, ComponentData.TransientControl.FillingATRMaxNumberBlocks)
            ProgramHarness.WithSetup(Sub(Setup)
                          Dim Cav = Panel(Of AS_CavitationUC)(Setup)
                          Assert.True(Cav.OPT_FillingDraining_Air.Checked)
                          Assert.Equal("1.4", Cav.TXT_FillingDraining_PolytropicConstant.Text)
                          Assert.Equal("Isentropic", Cav.CMB_FillingDraining_CompressionProcess.Text)
                          Cav.OPT_FillingDraining_Other.Checked = True
                          Cav.TXT_FillingDraining_MolecularWeight.Text = "-4"
                          ' A negative molecular weight for a user-defined gas is flagged.
                          Assert.True(ProgramHarness.Flagged(Cav.TXT_FillingDraining_MolecularWeight))
                          Setup.BTN_Cancel.PerformClick()
                      End Sub)
            Assert.Empty(Program.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub InputChecksAcceptOnlyNumbersWithinTheirBounds()
        ' The flag after each bound says whether the bound itself is allowed. "0" passes against
        ' an inclusive 0 but fails when 0 is exclusive.
        Assert.True(ValueOK("0", 0, True, 1, True, ValidationDataType.Float))
        Assert.False(ValueOK("0", 0, False, 1, True, ValidationDataType.Float))
        ' An exclusive lower bound still allows the inclusive upper bound of 1.
        Assert.True(ValueOK("1", 0, False, 1, True, ValidationDataType.Float))
        ' Even a small amount over an inclusive maximum is rejected.
        Assert.False(ValueOK("1.0001", 0, False, 1, True, ValidationDataType.Float))
        ' Empty and non-numeric text fail even against the widest Single range.
        Assert.False(ValueOK("", Single.MinValue, True, Single.MaxValue, True, ValidationDataType.Float))
        Assert.False(ValueOK("abc", Single.MinValue, True, Single.MaxValue, True, ValidationDataType.Float))
        ' A fractional value fails the Integer type even inside its bounds.
        Assert.False(ValueOK("2.5", 0, True, 10, True, ValidationDataType.Integer))
        ' Surrounding spaces are ignored and exponent notation is read: 1E-7 lies inside (0, 1].
        Assert.True(ValueOK(" 1E-7 ", 0, False, 1, True, ValidationDataType.Float))
        Assert.True(ControlDefined(New TextBox With {.Text = "-3.5"}))
        ' Text of only spaces counts as undefined, while any number, negative included, is
        ' defined.
        Assert.False(ControlDefined(New TextBox With {.Text = " "}))
        ' CommonNumbers.CSingle does not map "" to a value; it throws.
        Assert.Throws(Of FormatException)(Function() CommonNumbers.CSingle(""))
        Assert.False(UnitsExist("None"))
    End Sub

    <Fact>
    Public Sub ComboEntriesAreFoundByValueWhateverTheNumbersType()
        Dim Combo As New AFTComboBox
        ' The entries are added between BindStart and BindEnd, after which the combo holds both.
        Combo.BindStart()
        Combo.AFTListAdd("DVCM", 1)
        Combo.AFTListAdd("DGCM", 2)
        Combo.BindEnd()
        Assert.Equal(2, Combo.Items.Count)
        ' Lookup compares by numeric value, so the DGCM enum member finds the entry added with the
        ' Integer 2, at index 1.
        Assert.Equal(1, Combo.AFTListGetIndex(cavitationModelEnum.cavitationModelDGCM))
        ' A value missing from the list gives -1.
        Assert.Equal(-1, Combo.AFTListGetIndex(cavitationModelEnum.cavitationModelNone))
        Combo.SelectedValue = cavitationModelEnum.cavitationModelDGCM
        ' Setting the selection with an enum reads back as the plain number 2.
        Assert.Equal(2, Combo.AFTListSelectedValue)
        Assert.Equal("DGCM", Combo.AFTListSelectedNameText)
        ' Matching by name ignores case: "dvcm" selects the entry whose value is 1.
        Assert.True(Change_ComboBox_ListIndex(Combo, "dvcm"))
        Assert.Equal(1, Combo.SelectedValue)
        ' A name not in the list returns False.
        Assert.False(Change_ComboBox_ListIndex(Combo, "None"))
    End Sub

    <Fact>
    Public Sub AnExpandablePanelCollapsesToItsHeaderAndReportsIt()
        Dim Events As New List(Of String)
        Dim Xpand As New AFTPanelXpand With {.HeaderHeight = 25, .ExpandedHeight = 198}
        AddHandler Xpand.PanelExpanded, Sub(p) Events.Add("expanded")
        AddHandler Xpand.PanelContracted, Sub(p) Events.Add("contracted")
        ' A new panel starts expanded at ExpandedHeight.
        Assert.Equal(198, Xpand.Height)
        Xpand.IsExpanded = False
        Assert.Equal(25, Xpand.Height)
        ' Setting the current state again raises no event; the four-entry list checked at the end
        ' proves it.
        Xpand.IsExpanded = False
        Xpand.IsExpanded = True
        Assert.Equal(198, Xpand.Height)
        ' Sizing the expanded panel sets the height it expands to.
        Xpand.Height = 300
        Xpand.IsExpanded = False
        Xpand.IsExpanded = True
        Assert.Equal(300, Xpand.Height)
        Assert.Equal({"contracted", "expanded", "contracted", "expanded"}, Events)
    End Sub

    <Fact>
    Public Sub EachSectionHandsOnOnlyItsOwnTransientSettings()
        ' TransientControl is shared program state, so it is saved here and restored in Finally
        ' whatever the assertions do.
        Dim Saved = ComponentData.TransientControl
        Try
            ComponentData.TransientControl = New ComponentData.TransientControlStyle With {
                .StopTimeSeconds = 10, .CavitationModel = cavitationModelEnum.cavitationModelDVCM, .PSI = 0.5, .ArtificialTransientCriteria = 0.5, .ArtificialTransientMinFlowCriteriaUnits = "gal/min"}
            ' Both sections are built after the replacement above, so they start from its values.
            Dim Transient As New AnalysisSetup.TransientData
            Dim Misc As New AnalysisSetup.MiscData
            Assert.Equal(AnalysisSetup.Status.Defined, Transient.Status())
            Assert.Equal(AnalysisSetup.Status.Defined, Misc.Status())

            Misc.ArtificialTransientCriteria = 2
            Transient.LocalTransientControl.CavitationModel = cavitationModelEnum.cavitationModelNone
            ' A fresh MiscData reads the shared 0.5, so the edited 2 makes the two differ.
            Assert.False(Misc.IsEquivalentTo(New AnalysisSetup.MiscData))
            Assert.Contains("Artificial Transient Criteria: 0.5 % -> 2 %", Misc.GetMyDifferencesListRelativeTo(New AnalysisSetup.MiscData).ToString)
            Misc.TransferDataToExternalObjects()
            ' Each section writes only its own fields into the one shared object. After both
            ' transfers, the criterion from Misc and the cavitation model from Transient sit side
            ' by side.
            Transient.TransferDataToExternalObjects()
            Assert.Equal(2.0!, ComponentData.TransientControl.ArtificialTransientCriteria)
            Assert.Equal(cavitationModelEnum.cavitationModelNone, ComponentData.TransientControl.CavitationModel)
            ' After the transfer, a fresh MiscData reads 2 as well and so compares equal.
            Assert.True(Misc.IsEquivalentTo(New AnalysisSetup.MiscData))

            ' A void fraction out of (0, 1] or a stop time not after the start leaves the section undefined.
            Transient.LocalTransientControl = New ComponentData.TransientControlStyle With {
                .StopTimeSeconds = 10, .CavitationModel = cavitationModelEnum.cavitationModelDGCM, .PSI = 1, .VoidFraction = 1.5, .VoidReferencePressurePSIA = 14.7}
            Assert.Equal(AnalysisSetup.Status.Undefined, Transient.Status())
            ' A void fraction of exactly 1 is allowed, since the upper bound is closed.
            Transient.LocalTransientControl.VoidFraction = 1
            Assert.Equal(AnalysisSetup.Status.Defined, Transient.Status())
            Transient.LocalTransientControl.StopTimeSeconds = 0
            ' Status takes a section argument. Here only the simulation-duration part is asked
            ' for, and it fails with a stop time of 0.
            Assert.Equal(AnalysisSetup.Status.Undefined, Transient.Status(AnalysisSetup.Section.SimulationDuration))
            Misc.ArtificialTransientCriteria = -1
            ' A criterion of -1, the value a blank entry is stored as, leaves Misc undefined.
            Assert.Equal(AnalysisSetup.Status.Undefined, Misc.Status())
        Finally
            ComponentData.TransientControl = Saved
        End Try
    End Sub

End Class
