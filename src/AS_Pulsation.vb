' Builds the pulsation-analysis settings panel as a Windows Forms user control. The constructor
' copies the incoming pulsation, transient and pipe-sectioning data into private instances and
' then calls LoadData. LoadData fills the combo lists and unit boxes, writes default values, and
' then overwrites them from the stored pulsation parameters. Which controls are shown, enabled and
' filled depends on two things: whether the active scenario is read-only with natural-frequency
' mode, and otherwise on the stored analysis mode and pulse source. Mode option buttons are
' checked and their CheckedChanged handlers are then called directly, and stored numbers mostly
' reach text boxes only when positive, so zero or unset values leave the defaults in place.
Imports System.Linq

Partial Public Class AS_Pulsation
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Number-of-heads box for the excitation RPM group; it is filled from PFAPumpNumHeads only in
    ''' natural-frequency mode with a PD pump as the pulse source, and only when that count is above
    ''' zero.
    ''' </summary>
    Friend WithEvents TXT_ExcitationRPMNumberOfHeads As System.Windows.Forms.TextBox
    Friend WithEvents LBL_ExcitationRPMNumberOfHeads As System.Windows.Forms.Label
    ''' <summary>
    ''' The pulse start time box, its units combo and its label are Public, unlike most controls
    ''' here, so they can be reached from outside the assembly; the box shows the stored start time
    ''' only when it is above zero.
    ''' </summary>
    Public WithEvents TXT_PulseStartTime As System.Windows.Forms.TextBox
    Public WithEvents CMB_PulseStartTimeUnits As AFTUnitComboBox
    Public WithEvents LBL_PulseStartTime As System.Windows.Forms.Label
    Friend WithEvents FRM_AdvancedPulseProperties As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Group made visible only on the read-only path, where the six labels below show the stored
    ''' pump geometry and pressures as plain text with their unit strings instead of editable boxes.
    ''' </summary>
    Friend WithEvents FRM_RecipPumpSummaryReadOnly As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_ReadOnlyRodLength As System.Windows.Forms.Label
    Friend WithEvents LBL_ReadOnlyBore As System.Windows.Forms.Label
    Friend WithEvents LBL_ReadOnlyStroke As System.Windows.Forms.Label
    Friend WithEvents LBL_ReadOnlyDischargePressure As System.Windows.Forms.Label
    Friend WithEvents LBL_ReadOnlyClearance As System.Windows.Forms.Label
    Friend WithEvents LBL_ReadOnlySuctionPressure As System.Windows.Forms.Label

    Friend Sub New(PFADataIn As AnalysisSetup.PulsationData, FluidDataIn As AnalysisSetup.FluidPropertiesData, TransientDataIn As AnalysisSetup.TransientData, SectioningDataIn As AnalysisSetup.PipeSectioningData, AdvancedDataIn As AnalysisSetup.MiscData)

        ' The flag is raised before InitializeComponent and lowered only after LoadData returns,
        ' so any control event raised while the designer builds the controls or while LoadData
        ' fills them happens with LoadFlag True.
        LoadFlag = True

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

        'Save any data sets needed by this component
        localPFAData = New AnalysisSetup.PulsationData
        ' Each incoming set is copied into a new local instance across all sections of its group;
        ' LoadData works only on localPFAData, including its writes at the pulse-magnitude step,
        ' not on the arguments.
        localPFAData.CopyMeFrom(PFADataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)
        localTransientData = New AnalysisSetup.TransientData
        localTransientData.CopyMeFrom(TransientDataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)
        localPipeSectioningData = New AnalysisSetup.PipeSectioningData
        localPipeSectioningData.CopyMeFrom(SectioningDataIn, AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP)

        'Load the data
        LoadData()

        LoadFlag = False

    End Sub

#Region " local methods "

    ''' <summary>
    ''' Fills lists and defaults first, then picks one of two paths: a locked read-only layout, or
    ''' an editable layout chosen by the stored analysis mode, ending with a parameter check on the
    ''' editable path only.
    ''' </summary>
    Private Sub LoadData()

        ' Every dotted member inside this block refers to the copied parameters in
        ' localPFAData.localPFAParameters.
        With localPFAData.localPFAParameters
            'Get the list of possible pulse locations and load them into the combo
            Dim dictPulseLocations As Dictionary(Of Integer, String) = PFA_Mod.GetListOfPossiblePulseLocations()
            ' Pulse locations are added as display text paired with their integer tag, with the
            ' adds bracketed by BindStart and BindEnd.
            CMB_PulseLocation.BindStart()
            For Each Tag As Integer In dictPulseLocations.Keys
                CMB_PulseLocation.AFTListAdd(dictPulseLocations(Tag), Tag)
            Next
            CMB_PulseLocation.BindEnd()

            'Get the list of compressors and load them into the combo
            Dim Compressors As SortedList(Of Integer, String) = PFA_Mod.GetListOfReciprocatingCompressors()
            With CMB_Compressor
                .BindStart()
                ' User Defined takes tag 0 and goes first; SortedList returns its keys in
                ' ascending order, so the compressors follow sorted by tag. The read-only path
                ' later selects this entry by its text.
                .AFTListAdd("User Defined", 0)
                For Each Tag As Integer In Compressors.Keys
                    .AFTListAdd(Compressors(Tag), Tag)
                Next
                .BindEnd()
            End With

            'Fill the boxes with their unit data
            Units_Mod.Load_Length_Units(CMB_BoreUnits)
            Units_Mod.Load_Length_Units(CMB_StrokeUnits)
            Units_Mod.Load_Length_Units(CMB_RodLengthUnits)
            Units_Mod.Load_Pressure_Units(CMB_SuctionPressureUnits)
            Units_Mod.Load_Pressure_Units(CMB_DischargePressureUnits)
            Units_Mod.Load_Time_Units(CMB_PulseStartTimeUnits)
            With CMB_AvgPressure_ToleranceType
                .BindStart()
                ' Each entry carries its enum value, and the stored
                ' AllowedMismatchAvgPressure_ToleranceType is later selected by that value.
                .AFTListAdd("Either Absolute Or Relative", AllowedMismatch_ToleranceTypeEnum.EitherTolerance)
                .AFTListAdd("Both Absolute And Relative", AllowedMismatch_ToleranceTypeEnum.BothTolerances)
                .AFTListAdd("Absolute Only", AllowedMismatch_ToleranceTypeEnum.AbsoluteTolerance)
                .AFTListAdd("Relative Only", AllowedMismatch_ToleranceTypeEnum.RelativeTolerance)
                .BindEnd()
            End With

            Units_Mod.LoadUnitsInCombo(CMB_ToleranceAvgPressure_Absolute_Units, Units_Mod.LoadComboOptions.Pressures)

            'Set the text for the "Pump" option (user might wish to change to other terms like "Reciprocating Compressor")
            OPT_RecipCompressor.Text = "Reciprocating Pump"
            ' Only the displayed captions change here; the data fields these controls load, such
            ' as EvaluatingAPI618 and ReciprocatingCompressorTag, keep their names.
            LBL_Compressor.Text = "Pump:"
            CHK_EvaluateWithAPI618.Text = "Evaluate with API 674"

            'Hide the Simulation Summary and Update Sections and Duration controls
            BTN_Pulsation_UpdateSectionsAndDuration.Visible = False
            LBL_Pulsation_UpdateSummaryInfo.Visible = False
            ' A fixed height of 190 is set here because the read-only path later shrinks the group
            ' relatively by 36, giving 154.
            FRM_PulsationSummary.Height = 190

            If TXT_ToleranceAvgPressure_Absolute.Text = "" Then
                ' The absolute default is 0.1 psia converted into whatever unit the
                ' absolute-tolerance combo currently shows, and it is written only when the box is
                ' empty.
                TXT_ToleranceAvgPressure_Absolute.Text = Units_Mod.ConvertPressure(0.1, "psia", CMB_ToleranceAvgPressure_Absolute_Units.Text, -1).ToString
            End If
            ' These defaults (relative 0.1, blocks 10, 2 and 10) are always written and stay in
            ' place unless a later branch loads a positive stored value; for example, a stored
            ' MaximumSettlingBlocks of 0 leaves "10".
            TXT_ToleranceAvgPressure_Relative.Text = "0.1"
            TXT_MaxNumberOfBlocks.Text = "10"
            TXT_SuccessiveBlocksRequired.Text = "2"
            TXT_RevsOrStepsPerBlock.Text = "10"

            ' Top is relative to the group's container, so this places the advanced pulse group 30
            ' pixels below the container's top edge.
            FRM_AdvancedPulseProperties.Top = 30

            ' The read-only path runs only when the scenario flag equals 1 and the stored mode is
            ' natural-frequency evaluation; any other combination, including a read-only scenario
            ' in another mode, takes the editable Else branch.
            If ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 AndAlso .PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation Then
                'This implies this is a scenario with autodiagnostic analysis, handle read-only systems
                OPT_Mode_SSPulsation.Checked = True
                ' Setting Checked raises CheckedChanged only if the value actually changes, so the
                ' handler is also called directly to make sure the steady-state layout is applied;
                ' the other two modes are then disabled to lock this choice.
                OPT_Mode_SSPulsation_CheckedChanged(Nothing, Nothing)
                OPT_Mode_None.Enabled = False
                OPT_Mode_NaturalFreqEval.Enabled = False

                ' Steadying and the reciprocating pump source are forced on here, whatever the
                ' stored UsePulsationSteadying and PFAPulseSource say.
                CHK_UsePulsationResolution.Checked = True

                OPT_RecipCompressor.Checked = True

                ' Selecting by text picks the tag-0 entry added when the compressor list was
                ' filled.
                CMB_Compressor.Text = "User Defined"

                ' The RPM comes from PFAScenarioRPM here, whereas the editable steady-state path
                ' loads PFAPumpSpeed into the same box.
                TXT_PDCompressorRPM.Text = .PFAScenarioRPM.ToString()

                If (.PFAPumpNumHeads > 0) Then TXT_NumberOfHeads.Text = .PFAPumpNumHeads.ToString()

                CHK_EvaluateWithAPI618.Checked = True
                If .MinNumFequencySamples > 0 Then TXT_Pulsation_MinSamples.Text = .MinNumFequencySamples.ToString()

                ' Only the user and PD-pump cutoff types are handled; any other type leaves the
                ' cutoff option buttons and buffer controls as they were.
                Select Case .PFACutoffFequencyType

                    Case ComponentData.pfacutofftypeEnum.pfacutofftypeUser
                        OPT_CutoffFreqUser.Checked = True

                        LBL_CutoffFreqSpeedBuffer.Enabled = False
                        TXT_CutoffFreqSpeedBuffer.Enabled = False
                        LBL_CutoffFreqSpeedBufferUnits.Enabled = False

                        If .PFACutoffFrequency > 0.0# Then
                            TXT_CutoffFrequency.Text = .PFACutoffFrequency.ToString()
                        End If

                    Case ComponentData.pfacutofftypeEnum.pfacutofftypePDPump
                        OPT_EstimateCutOffFreq.Checked = True

                        LBL_CutoffFreqSpeedBuffer.Enabled = True
                        TXT_CutoffFreqSpeedBuffer.Enabled = True
                        LBL_CutoffFreqSpeedBufferUnits.Enabled = True

                        ' A buffer of exactly 0 is loaded because the test is >= 0; a negative
                        ' stored value leaves the box's existing text.
                        If .PFAPumpSpeedBuffer >= 0.0# Then TXT_CutoffFreqSpeedBuffer.Text = .PFAPumpSpeedBuffer

                        ' This must stay after the RPM, heads and buffer boxes are filled, because
                        ' the estimate is parsed back from their text rather than read from the
                        ' stored fields. For example, with PFAPumpNumHeads 0 the heads box keeps
                        ' whatever text it already had, and that text feeds the estimate.
                        TXT_CutoffFrequency.Text = PFA_Mod.EstimateCutoffFrequency(CommonNumbers.CSingle(TXT_NumberOfHeads.Text, False, False), CommonNumbers.CSingle(TXT_PDCompressorRPM.Text, False, False), CommonNumbers.CSingle(TXT_CutoffFreqSpeedBuffer.Text, False, False))
                End Select

                LBL_Pulsation_ReqForCutoff.Visible = False
                LBL_Pulsation_ReqForMinSamples.Visible = False

                'Set box size 
                FRM_PulsationSummary.Height -= 36
                ' These are relative changes to the current sizes, applied once per construction;
                ' the minimum-duration group loses 20 in height and also moves up 20, matching the
                ' 20 taken from the minimum-sections group.
                FRM_MinSections.Height -= 20
                FRM_MinSimulationDuration.Height -= 20

                'Move elements up
                FRM_MinSimulationDuration.Top -= 20

                'Set read only controls:
                FRM_RecipPumpSummaryReadOnly.Visible = True
                ' The read-only summary takes the summary group's left edge and the
                ' frequency-analysis group's top, so it lines up with them wherever the designer
                ' placed them.
                FRM_RecipPumpSummaryReadOnly.Left = FRM_PulsationSummary.Left
                FRM_RecipPumpSummaryReadOnly.Top = FRM_Pulsation_FrequencyAnalysis.Top
                ' Each label joins the stored number and its unit string with spaces; for example,
                ' a bore of 3.5 with units "in" reads "Bore: 3.5 in". Values are shown even when
                ' zero or when the unit string is empty.
                LBL_ReadOnlyBore.Text = "Bore: " & .PFAPumpBore & " " & .PFAPumpBoreUnits
                LBL_ReadOnlyStroke.Text = "Stroke: " & .PFAPumpStroke & " " & .PFAPumpStrokeUnits
                LBL_ReadOnlyRodLength.Text = "Rod Length: " & .PFAPumpRodLength & " " & .PFAPumpRodLengthUnits
                LBL_ReadOnlyClearance.Text = "Clearance: " & .PFAPumpClearance & " " & .PFAPumpClearanceUnits
                LBL_ReadOnlySuctionPressure.Text = "Suction Pressure: " & .PFAPumpSuctionPress & " " & .PFAPumpSuctionPressUnits
                LBL_ReadOnlyDischargePressure.Text = "Discharge Pressure: " & .PFAPumpDischargePress & " " & .PFAPumpDischargePressUnits

                ' Unlike the boxes above, the tolerance type and units are applied
                ' unconditionally, while each number replaces its default only when positive.
                PNL_Advanced.Height = 175
                PNL_Advanced.IsExpanded = False

                CMB_AvgPressure_ToleranceType.AFTListSetSelectedItem(.AllowedMismatchAvgPressure_ToleranceType, True)
                If .AllowedMismatchAvgPressure_Absolute > 0.0# Then TXT_ToleranceAvgPressure_Absolute.Text = .AllowedMismatchAvgPressure_Absolute.ToString()
                CMB_ToleranceAvgPressure_Absolute_Units.Text = .AllowedMismatchAvgPressure_Absolute_Units
                If .AllowedMismatchAvgPressure_Relative > 0.0# Then TXT_ToleranceAvgPressure_Relative.Text = .AllowedMismatchAvgPressure_Relative.ToString()
                If .MaximumSettlingBlocks > 0 Then TXT_MaxNumberOfBlocks.Text = .MaximumSettlingBlocks.ToString()
                If .SuccessiveSettlingBlocksRequired > 0 Then TXT_SuccessiveBlocksRequired.Text = .SuccessiveSettlingBlocksRequired.ToString()
                If .RevolutionsOrStepsPerSettlingBlock > 0 Then TXT_RevsOrStepsPerBlock.Text = .RevolutionsOrStepsPerSettlingBlock.ToString()

            Else   'Function should not run on read only systems
                ' Each mode case checks its option and calls its handler directly, then loads that
                ' mode's fields. A mode value outside these three cases loads nothing beyond the
                ' defaults, but Check_Pulsation_Parameters still runs afterwards.
                Select Case .PulsationFrequencyAnalysisMode

                    Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.None

                        'Automatic check of "none" mode
                        OPT_Mode_None.Checked = True
                        OPT_Mode_None_CheckedChanged(Nothing, Nothing)

                    Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation

                        'Automatic check of "natural frequency" mode
                        OPT_Mode_NaturalFreqEval.Checked = True
                        OPT_Mode_NaturalFreqEval_CheckedChanged(Nothing, Nothing)

                        'Check to see if the Pulse Location tag is valid for this scenario
                        CheckPFAPulseLocationTagValid()

                        'Load relevant data
                        UpdatePeakMagnitudeText()

                        'Load Minimum samples
                        If .MinNumFequencySamples > 0 Then TXT_Pulsation_MinSamples.Text = .MinNumFequencySamples.ToString()

                        ' In this mode the cutoff estimate has its own pump speed and heads boxes,
                        ' separate from the steady-state RPM and heads boxes. The user type
                        ' disables all three input rows; the PD-pump type enables them and loads
                        ' speed and heads only when positive, and the buffer when zero or more.
                        Select Case .PFACutoffFequencyType

                            Case ComponentData.pfacutofftypeEnum.pfacutofftypeUser
                                OPT_CutoffFreqUser.Checked = True
                                LBL_CutoffFreqPumpSpeed.Enabled = False
                                TXT_CutoffFreqPumpSpeed.Enabled = False
                                LBL_CutoffFreqPumpSpeedUnits.Enabled = False

                                LBL_CutoffFreqPDPumpHeads.Enabled = False
                                TXT_CutoffFreqNumHeads.Enabled = False

                                LBL_CutoffFreqSpeedBuffer.Enabled = False
                                TXT_CutoffFreqSpeedBuffer.Enabled = False
                                LBL_CutoffFreqSpeedBufferUnits.Enabled = False

                            Case ComponentData.pfacutofftypeEnum.pfacutofftypePDPump
                                OPT_EstimateCutOffFreq.Checked = True
                                LBL_CutoffFreqPumpSpeed.Enabled = True
                                TXT_CutoffFreqPumpSpeed.Enabled = True
                                LBL_CutoffFreqPumpSpeedUnits.Enabled = True

                                LBL_CutoffFreqPDPumpHeads.Enabled = True
                                TXT_CutoffFreqNumHeads.Enabled = True

                                LBL_CutoffFreqSpeedBuffer.Enabled = True
                                TXT_CutoffFreqSpeedBuffer.Enabled = True
                                LBL_CutoffFreqSpeedBufferUnits.Enabled = True

                                If .PFANumHeads_CutoffFreq > 0 Then TXT_CutoffFreqNumHeads.Text = .PFANumHeads_CutoffFreq.ToString()
                                If .PFAPumpSpeed_CutoffFreq > 0.0# Then TXT_CutoffFreqPumpSpeed.Text = .PFAPumpSpeed_CutoffFreq.ToString()
                                If .PFAPumpSpeedBuffer >= 0.0# Then TXT_CutoffFreqSpeedBuffer.Text = .PFAPumpSpeedBuffer.ToString()
                        End Select

                        'Load Cutoff Frequency
                        If .PFACutoffFrequency > 0.0# Then TXT_CutoffFrequency.Text = .PFACutoffFrequency.ToString()

                        'Show PD Pump data if PD pump was chosen as the source (only access scenarios have multiple pulse sources)
                        If .PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                            'If previously chosen as a Pulse Source, show it with data now

                            'Show Excitation RPMs (LevelRPM component)
                            FRM_ExcitationRPMScenarios.AFTChecked = True

                            'Show PD Pump properties:
                            If UnitsExist(.PFAPumpMinRPMUnits) And Not (.PFAPumpMinRPM = 0.0#) Then
                                ' Each pump field below is shown only if its unit string passes
                                ' UnitsExist and its value is non-zero; otherwise the box is
                                ' cleared rather than left with earlier text. The units combo is
                                ' selected only in the shown case, and And evaluates both sides
                                ' without short-circuiting.
                                TXT_MinPumpRPM.Text = .PFAPumpMinRPM.ToString()
                            Else
                                TXT_MinPumpRPM.Text = ""
                            End If

                            If .PFAPumpNumHeads > 0 Then TXT_ExcitationRPMNumberOfHeads.Text = .PFAPumpNumHeads.ToString()

                            If UnitsExist(.PFAPumpBoreUnits) And Not (.PFAPumpBore = 0.0#) Then
                                TXT_Bore.Text = .PFAPumpBore.ToString()
                                CMB_BoreUnits.AFTListSetSelectedItem(.PFAPumpBoreUnits, True)
                            Else
                                TXT_Bore.Text = ""
                            End If

                            If UnitsExist(.PFAPumpStrokeUnits) And Not (.PFAPumpStroke = 0.0#) Then
                                TXT_Stroke.Text = .PFAPumpStroke.ToString()
                                CMB_StrokeUnits.AFTListSetSelectedItem(.PFAPumpStrokeUnits, True)
                            Else
                                TXT_Stroke.Text = ""
                            End If

                            If UnitsExist(.PFAPumpRodLengthUnits) And Not (.PFAPumpRodLength = 0.0#) Then
                                TXT_RodLength.Text = .PFAPumpRodLength.ToString()
                                CMB_RodLengthUnits.AFTListSetSelectedItem(.PFAPumpRodLengthUnits, True)
                            Else
                                TXT_RodLength.Text = ""
                            End If

                            ' Clearance has no unit check and follows a different rule: any value
                            ' above -1.0, including 0, is shown, and otherwise the box keeps its
                            ' text.
                            If .PFAPumpClearance > -1.0 Then TXT_Clearance.Text = .PFAPumpClearance.ToString()

                            If UnitsExist(.PFAPumpSuctionPressUnits) And Not (.PFAPumpSuctionPress = 0.0#) Then
                                TXT_SuctionPressure.Text = .PFAPumpSuctionPress.ToString()
                                CMB_SuctionPressureUnits.AFTListSetSelectedItem(.PFAPumpSuctionPressUnits, True)
                            Else
                                TXT_SuctionPressure.Text = ""
                            End If

                            If UnitsExist(.PFAPumpDischargePressUnits) And Not (.PFAPumpDischargePress = 0.0#) Then
                                TXT_DischargePressure.Text = .PFAPumpDischargePress.ToString()
                                CMB_DischargePressureUnits.AFTListSetSelectedItem(.PFAPumpDischargePressUnits, True)
                            Else
                                TXT_DischargePressure.Text = ""
                            End If

                        Else
                            'Source is not PD pump, so hide Excitation RPM checkbox.
                            'The Excitation RPM group and checkbox is hidden further below.
                            FRM_ExcitationRPMScenarios.AFTChecked = False
                        End If

                        'Hide average pressure tolerance group
                        FRM_AvgPressureTolerance.Visible = False

                        'Hide Block Iteration Limits
                        FRM_BlockIterLimits.Visible = False

                        'Collapse Advanced Pulse Properties
                        PNL_Advanced.IsExpanded = False   'Collapses the panel

                        'Load the advanced pulse properties
                        If .PFAPulseLocationTag > 0 Then
                            ' With a pulse location chosen, the junction's pulse data is read into
                            ' the same parameter object before the magnitude type is tested below;
                            ' with a tag of 0 or less, only the magnitude units are blanked.
                            PFA_Mod.GetPulseDataFromJunction(localPFAData.localPFAParameters)
                        Else
                            .PFAPulseMagnitudeUnits = ""
                        End If

                        ' Any magnitude type other than these two leaves both magnitude options as
                        ' they were.
                        If .PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated Then

                            'The data in this object was taken from the junction by GetPulseDataFromJunction
                            OPT_PulseMagAuto.Checked = True

                        ElseIf .PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.UserSpecified Then

                            'Restore the user's previous input of pulse magnitude
                            OPT_PulseMagUser.Checked = True
                            ' A user magnitude of zero or less leaves the box's existing text.
                            If .PFAUserPulseMagnitudeValue > 0.0# Then TXT_PulseMagUserValue.Text = .PFAUserPulseMagnitudeValue.ToString()

                        End If

                        ' Zero, negative and unset start times all display as "0".
                        If .PFAPulseStartTime > 0.0# Then
                            TXT_PulseStartTime.Text = .PFAPulseStartTime
                        Else
                            TXT_PulseStartTime.Text = "0"
                        End If

                        'Set the Advanced Property Panel height
                        PNL_Advanced.Height = 300
                        ' The panel is 300 tall in this mode versus 175 in the others, and it
                        ' stays collapsed. The two groups hidden earlier in this case are made
                        ' visible again below, so both end up visible, with Enabled following the
                        ' pulse source.
                        PNL_Advanced.IsExpanded = False

                        'Show average pressure tolerance group
                        FRM_AvgPressureTolerance.Visible = True

                        ' The tolerance and block-limit values are still loaded when a direct
                        ' source leaves these groups disabled.
                        If .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                            'Enable the pressure tolerance setup group (no effect for direct source)
                            FRM_AvgPressureTolerance.Enabled = True
                        Else
                            FRM_AvgPressureTolerance.Enabled = False
                        End If

                        'The pressure tolerance default values are set in the properties themselves
                        CMB_AvgPressure_ToleranceType.AFTListSetSelectedItem(.AllowedMismatchAvgPressure_ToleranceType, True)
                        If .AllowedMismatchAvgPressure_Absolute > 0.0# Then TXT_ToleranceAvgPressure_Absolute.Text = .AllowedMismatchAvgPressure_Absolute.ToString()
                        CMB_ToleranceAvgPressure_Absolute_Units.Text = .AllowedMismatchAvgPressure_Absolute_Units
                        If .AllowedMismatchAvgPressure_Relative > 0.0# Then TXT_ToleranceAvgPressure_Relative.Text = .AllowedMismatchAvgPressure_Relative.ToString()

                        'Show Block Iteration Limits
                        FRM_BlockIterLimits.Visible = True

                        If .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                            'Enable the block iteration limits group (no effect for direct source)
                            FRM_BlockIterLimits.Enabled = True
                        Else
                            FRM_BlockIterLimits.Enabled = False
                        End If

                        If .MaximumSettlingBlocks > 0 Then TXT_MaxNumberOfBlocks.Text = .MaximumSettlingBlocks.ToString()
                        If .SuccessiveSettlingBlocksRequired > 0 Then TXT_SuccessiveBlocksRequired.Text = .SuccessiveSettlingBlocksRequired.ToString()
                        If .RevolutionsOrStepsPerSettlingBlock > 0 Then TXT_RevsOrStepsPerBlock.Text = .RevolutionsOrStepsPerSettlingBlock.ToString()

                    Case GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation

                        OPT_Mode_SSPulsation.Checked = True
                        OPT_Mode_SSPulsation_CheckedChanged(Nothing, Nothing)

                        ' In this mode steadying follows the stored flag, unlike the read-only
                        ' path, which forces it on.
                        CHK_UsePulsationResolution.Checked = .UsePulsationSteadying

                        'Load Reciprocating Pump and Sub Mode
                        If .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump Then
                            OPT_RecipCompressor.Checked = True
                            ' The stored compressor tag is applied through SelectedValue; tag 0 is
                            ' the value given to User Defined when the list was filled.
                            CMB_Compressor.SelectedValue = .ReciprocatingCompressorTag
                            If .PFAPumpSpeed > 0.0# Then TXT_PDCompressorRPM.Text = .PFAPumpSpeed.ToString()
                            If .PFAPumpNumHeads > 0 Then TXT_NumberOfHeads.Text = .PFAPumpNumHeads.ToString()
                            CHK_EvaluateWithAPI618.Checked = .EvaluatingAPI618
                        Else
                            OPT_Other.Checked = True
                            ' With any source other than a PD pump, the API checkbox is cleared
                            ' regardless of the stored EvaluatingAPI618.
                            CHK_EvaluateWithAPI618.Checked = False
                        End If

                        If .MinNumFequencySamples > 0 Then TXT_Pulsation_MinSamples.Text = .MinNumFequencySamples.ToString()

                        ' The same cutoff handling as the read-only path, but no estimate is
                        ' computed here; the stored cutoff frequency below is loaded for either
                        ' type when positive.
                        Select Case .PFACutoffFequencyType
                            Case ComponentData.pfacutofftypeEnum.pfacutofftypeUser
                                OPT_CutoffFreqUser.Checked = True
                                LBL_CutoffFreqSpeedBuffer.Enabled = False
                                TXT_CutoffFreqSpeedBuffer.Enabled = False
                                LBL_CutoffFreqSpeedBufferUnits.Enabled = False
                            Case ComponentData.pfacutofftypeEnum.pfacutofftypePDPump
                                OPT_EstimateCutOffFreq.Checked = True
                                LBL_CutoffFreqSpeedBuffer.Enabled = True
                                TXT_CutoffFreqSpeedBuffer.Enabled = True
                                LBL_CutoffFreqSpeedBufferUnits.Enabled = True
                                If .PFAPumpSpeedBuffer >= 0.0# Then TXT_CutoffFreqSpeedBuffer.Text = .PFAPumpSpeedBuffer
                        End Select
                        If .PFACutoffFrequency > 0.0# Then TXT_CutoffFrequency.Text = .PFACutoffFrequency.ToString()

                        PNL_Advanced.Height = 175
                        PNL_Advanced.IsExpanded = False

                        ' When steadying is off, the defaults written near the top of LoadData
                        ' stay in the tolerance and block boxes, for example block limits 10, 2
                        ' and 10.
                        If .UsePulsationSteadying = True Then
                            'Only load data if pulse steadying is on, otherwise leave as defaults
                            ' to save memory space
                            CMB_AvgPressure_ToleranceType.AFTListSetSelectedItem(.AllowedMismatchAvgPressure_ToleranceType, True)
                            If .AllowedMismatchAvgPressure_Absolute > 0.0# Then TXT_ToleranceAvgPressure_Absolute.Text = .AllowedMismatchAvgPressure_Absolute.ToString()
                            CMB_ToleranceAvgPressure_Absolute_Units.Text = .AllowedMismatchAvgPressure_Absolute_Units
                            If .AllowedMismatchAvgPressure_Relative > 0.0# Then TXT_ToleranceAvgPressure_Relative.Text = .AllowedMismatchAvgPressure_Relative.ToString()
                            If .MaximumSettlingBlocks > 0 Then TXT_MaxNumberOfBlocks.Text = .MaximumSettlingBlocks.ToString()
                            If .SuccessiveSettlingBlocksRequired > 0 Then TXT_SuccessiveBlocksRequired.Text = .SuccessiveSettlingBlocksRequired.ToString()
                            If .RevolutionsOrStepsPerSettlingBlock > 0 Then TXT_RevsOrStepsPerBlock.Text = .RevolutionsOrStepsPerSettlingBlock.ToString()
                        End If

                End Select

                ' This runs once, after whichever mode was loaded, so it sees the fully populated
                ' controls; the read-only path does not call it.
                Check_Pulsation_Parameters()
            End If 'Read only system
        End With

    End Sub

#End Region

End Class
