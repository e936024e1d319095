' Copies the pulsation analysis settings from this control's option buttons, text boxes and combos
' into localPFAData.localPFAParameters, then re-checks them against the pipe sectioning and the
' transient duration. TransferData writes fields according to the selected mode and always ends by
' calling Check_Pulsation_Parameters. That check derives the maximum detectable frequency, the
' section count needed for the cutoff frequency and the minimum duration. It stores the section
' count and duration on localPFAData and updates the status labels and the update button. Other
' helpers keep the pulse-location junction valid, refresh the peak-magnitude label and place a
' forcing function on the selected junction.
Option Strict Off
Option Explicit On

Partial Public Class AS_Pulsation
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Select Case True takes the first checked mode option. If none of the three is checked, no
    ''' field is written, but the check below still runs.
    ''' </summary>
    Friend Sub TransferData()
        With localPFAData.localPFAParameters
            Select Case True

                Case OPT_Mode_None.Checked
                    .PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.None
                    ' EvaluatingAPI618 is reset here and in natural-frequency mode. Only the
                    ' reciprocating-compressor path of steady-state mode can set it.
                    .EvaluatingAPI618 = False

                Case OPT_Mode_NaturalFreqEval.Checked
                    .PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation
                    .EvaluatingAPI618 = False
                    If Not String.IsNullOrEmpty(CMB_PulseLocation.Text) Then
                        ' The combo's selected value is an index into JctObj, but the parameters
                        ' store that junction's Number. CheckPFAPulseLocationTagValid maps it back
                        ' with JctIndexFromTag.
                        Dim jctIndex As Integer = CMB_PulseLocation.AFTListSelectedValue
                        .PFAPulseLocationTag = JctObj(jctIndex).Number
                    Else
                        ' A tag of 0 means no pulse location. The automatic-magnitude branch below
                        ' then skips the junction lookup.
                        .PFAPulseLocationTag = 0
                    End If

                    ' A field guarded by ControlDefined keeps its previous value when the box
                    ' fails that check. Only the pump block below writes explicit zeros in that
                    ' case.
                    If ControlDefined(TXT_Pulsation_MinSamples) Then .MinNumFequencySamples = CInteger(TXT_Pulsation_MinSamples.Text)

                    If ControlDefined(TXT_CutoffFrequency) Then .PFACutoffFrequency = CSingle(TXT_CutoffFrequency.Text)

                    If OPT_CutoffFreqUser.Checked Then
                        .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypeUser
                    ElseIf OPT_EstimateCutOffFreq.Checked Then
                        .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump
                        ' Heads, pump speed and speed buffer are read only for the estimated
                        ' cutoff. Check_Pulsation_Parameters feeds these same three boxes to
                        ' EstimateCutoffFrequency.
                        If ControlDefined(TXT_CutoffFreqNumHeads) Then .PFANumHeads_CutoffFreq = CInteger(TXT_CutoffFreqNumHeads.Text)
                        If ControlDefined(TXT_CutoffFreqPumpSpeed) Then .PFAPumpSpeed_CutoffFreq = CSingle(TXT_CutoffFreqPumpSpeed.Text)
                        If ControlDefined(TXT_CutoffFreqSpeedBuffer) Then .PFAPumpSpeedBuffer = CSingle(TXT_CutoffFreqSpeedBuffer.Text)
                    End If

                    ' Each pump value is either read together with its unit name or zeroed with
                    ' unit "None", so no stale pump data is left over. Minimum speed always uses
                    ' "RPM" and clearance always uses "Percent"; the other units come from their
                    ' combos.
                    If FRM_ExcitationRPMScenarios.AFTChecked Then
                        .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump

                        If ControlDefined(TXT_MinPumpRPM) Then
                            .PFAPumpMinRPM = CSingle(TXT_MinPumpRPM.Text)
                            .PFAPumpMinRPMUnits = "RPM"
                        Else
                            .PFAPumpMinRPM = 0
                            .PFAPumpMinRPMUnits = "None"
                        End If

                        If ControlDefined(TXT_ExcitationRPMNumberOfHeads) Then
                            .PFAPumpNumHeads = CInteger(TXT_ExcitationRPMNumberOfHeads.Text)
                        Else
                            .PFAPumpNumHeads = 0
                        End If

                        If ControlDefined(TXT_Bore) Then
                            .PFAPumpBore = CSingle(TXT_Bore.Text)
                            .PFAPumpBoreUnits = CMB_BoreUnits.AFTListSelectedNameText
                        Else
                            .PFAPumpBore = 0
                            .PFAPumpBoreUnits = "None"
                        End If

                        If ControlDefined(TXT_Stroke) Then
                            .PFAPumpStroke = CSingle(TXT_Stroke.Text)
                            .PFAPumpStrokeUnits = CMB_StrokeUnits.AFTListSelectedNameText
                        Else
                            .PFAPumpStroke = 0
                            .PFAPumpStrokeUnits = "None"
                        End If

                        If ControlDefined(TXT_RodLength) Then
                            .PFAPumpRodLength = CSingle(TXT_RodLength.Text)
                            .PFAPumpRodLengthUnits = CMB_RodLengthUnits.AFTListSelectedNameText
                        Else
                            .PFAPumpRodLength = 0
                            .PFAPumpRodLengthUnits = "None"
                        End If

                        If ControlDefined(TXT_Clearance) Then
                            .PFAPumpClearance = CSingle(TXT_Clearance.Text)
                            .PFAPumpClearanceUnits = "Percent"
                        Else
                            .PFAPumpClearance = 0
                            .PFAPumpClearanceUnits = "None"
                        End If

                        If ControlDefined(TXT_SuctionPressure) Then
                            .PFAPumpSuctionPress = CSingle(TXT_SuctionPressure.Text)
                            .PFAPumpSuctionPressUnits = CMB_SuctionPressureUnits.AFTListSelectedNameText
                        Else
                            .PFAPumpSuctionPress = 0
                            .PFAPumpSuctionPressUnits = "None"
                        End If

                        If ControlDefined(TXT_DischargePressure) Then
                            .PFAPumpDischargePress = CSingle(TXT_DischargePressure.Text)
                            .PFAPumpDischargePressUnits = CMB_DischargePressureUnits.AFTListSelectedNameText
                        Else
                            .PFAPumpDischargePress = 0
                            .PFAPumpDischargePressUnits = "None"
                        End If
                    Else
                        ' A non-pump source clears every pump field, as the pump branch does for
                        ' boxes that fail ControlDefined.
                        .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourceOther

                        .PFAPumpMinRPM = 0
                        .PFAPumpMinRPMUnits = "None"
                        .PFAPumpNumHeads = 0
                        .PFAPumpBore = 0
                        .PFAPumpBoreUnits = "None"
                        .PFAPumpStroke = 0
                        .PFAPumpStrokeUnits = "None"
                        .PFAPumpRodLength = 0
                        .PFAPumpRodLengthUnits = "None"
                        .PFAPumpClearance = 0
                        .PFAPumpClearanceUnits = "None"
                        .PFAPumpSuctionPress = 0
                        .PFAPumpSuctionPressUnits = "None"
                        .PFAPumpDischargePress = 0
                        .PFAPumpDischargePressUnits = "None"
                    End If

                    If OPT_PulseMagAuto.Checked Then

                        .PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.AutomaticallyCalculated
                        ' Both magnitude values are set to -1 in automatic mode. When a pulse
                        ' location is set, GetPulseDataFromJunction fills the pulse data from the
                        ' junction.
                        .PFAPulseMagnitudeValue = -1
                        .PFAUserPulseMagnitudeValue = -1
                        .PFAPulseMagnitudeUnits = LBL_PulseMagUnits.Text

                        If .PFAPulseLocationTag > 0 Then GetPulseDataFromJunction(localPFAData.localPFAParameters)
                    Else

                        .PFAPulseMagnitudeType = PFAParamsStruct.PulseMagnitudeType.UserSpecified
                        ' PFAPulseMagnitudeValue stays at -1 unless the user box passes
                        ' ControlDefined. In that case it becomes 1 and the user value and units
                        ' are stored; otherwise those two keep their earlier contents.
                        .PFAPulseMagnitudeValue = -1
                        If ControlDefined(TXT_PulseMagUserValue) Then
                            .PFAUserPulseMagnitudeValue = CSingle(TXT_PulseMagUserValue.Text)
                            .PFAPulseMagnitudeValue = 1
                            .PFAPulseMagnitudeUnits = LBL_PulseMagUnits.Text
                        End If
                    End If

                    If ControlDefined(TXT_PulseStartTime) Then
                        .PFAPulseStartTime = CSingle(TXT_PulseStartTime.Text)
                        .PFAPulseStartTimeUnits = CMB_PulseStartTimeUnits.AFTListSelectedNameText
                    Else
                        .PFAPulseStartTime = 0
                        .PFAPulseStartTimeUnits = "None"
                    End If

                    ' AFTListGetValue maps the displayed tolerance-type text back to its stored
                    ' value. In this mode, tolerance and settling-block values are read on every
                    ' transfer, with no steadying flag involved.
                    .AllowedMismatchAvgPressure_ToleranceType = CMB_AvgPressure_ToleranceType.AFTListGetValue(CMB_AvgPressure_ToleranceType.Text)
                    If ControlDefined(TXT_ToleranceAvgPressure_Absolute) Then .AllowedMismatchAvgPressure_Absolute = CSingle(TXT_ToleranceAvgPressure_Absolute.Text)
                    .AllowedMismatchAvgPressure_Absolute_Units = CMB_ToleranceAvgPressure_Absolute_Units.Text
                    If ControlDefined(TXT_ToleranceAvgPressure_Relative) Then .AllowedMismatchAvgPressure_Relative = CSingle(TXT_ToleranceAvgPressure_Relative.Text)

                    If ControlDefined(TXT_MaxNumberOfBlocks) Then .MaximumSettlingBlocks = CInteger(TXT_MaxNumberOfBlocks.Text)
                    If ControlDefined(TXT_SuccessiveBlocksRequired) Then .SuccessiveSettlingBlocksRequired = CInteger(TXT_SuccessiveBlocksRequired.Text)
                    If ControlDefined(TXT_RevsOrStepsPerBlock) Then .RevolutionsOrStepsPerSettlingBlock = CInteger(TXT_RevsOrStepsPerBlock.Text)

                Case OPT_Mode_SSPulsation.Checked
                    .PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation

                    ' This flag decides below whether the tolerance and settling-block fields are
                    ' read at all in steady-state mode.
                    .UsePulsationSteadying = CHK_UsePulsationResolution.Checked

                    Select Case True
                        Case OPT_RecipCompressor.Checked
                            .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourcePDPump
                            ' The compressor tag comes straight from the combo's selected value,
                            ' unlike the pulse location, which stores a junction Number.
                            .ReciprocatingCompressorTag = CMB_Compressor.AFTListSelectedValue
                            If ControlDefined(TXT_PDCompressorRPM) Then
                                .PFAPumpSpeed = CSingle(TXT_PDCompressorRPM.Text)
                                .PFAPumpSpeed_CutoffFreq = .PFAPumpSpeed 'values need to be set the same as special case for API618
                            End If

                            If ControlDefined(TXT_NumberOfHeads) Then
                                .PFAPumpNumHeads = CInteger(TXT_NumberOfHeads.Text)
                                .PFANumHeads_CutoffFreq = .PFAPumpNumHeads 'values need to be set the same as special case for API618
                            End If


                            .EvaluatingAPI618 = CHK_EvaluateWithAPI618.Checked
                        ' The "other" source changes only PFAPulseSource. Compressor speed, heads
                        ' and EvaluatingAPI618 keep whatever they held before.
                        Case OPT_Other.Checked
                            .PFAPulseSource = PFAPulseSourceEnum.PFAPulseSourceOther
                    End Select

                    If ControlDefined(TXT_Pulsation_MinSamples) Then
                        .MinNumFequencySamples = CInteger(TXT_Pulsation_MinSamples.Text)
                    End If

                    If ControlDefined(TXT_CutoffFrequency) Then
                        .PFACutoffFrequency = CSingle(TXT_CutoffFrequency.Text)
                    End If

                    If OPT_CutoffFreqUser.Checked Then
                        .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypeUser
                    ElseIf OPT_EstimateCutOffFreq.Checked Then
                        .PFACutoffFequencyType = pfacutofftypeEnum.pfacutofftypePDPump
                        ' Only the speed buffer is read here. For the estimate, heads and speed
                        ' come from the compressor boxes, the same ones Check_Pulsation_Parameters
                        ' uses in steady-state mode.
                        If ControlDefined(TXT_CutoffFreqSpeedBuffer) Then .PFAPumpSpeedBuffer = CSingle(TXT_CutoffFreqSpeedBuffer.Text)
                    End If

                    If .UsePulsationSteadying Then
                        .AllowedMismatchAvgPressure_ToleranceType = CMB_AvgPressure_ToleranceType.AFTListGetValue(CMB_AvgPressure_ToleranceType.Text)
                        If ControlDefined(TXT_ToleranceAvgPressure_Absolute) Then
                            .AllowedMismatchAvgPressure_Absolute = CSingle(TXT_ToleranceAvgPressure_Absolute.Text)
                        End If
                        .AllowedMismatchAvgPressure_Absolute_Units = CMB_ToleranceAvgPressure_Absolute_Units.Text
                        If ControlDefined(TXT_ToleranceAvgPressure_Relative) Then
                            .AllowedMismatchAvgPressure_Relative = CSingle(TXT_ToleranceAvgPressure_Relative.Text)
                        End If

                        If ControlDefined(TXT_MaxNumberOfBlocks) Then .MaximumSettlingBlocks = CInteger(TXT_MaxNumberOfBlocks.Text)
                        If ControlDefined(TXT_SuccessiveBlocksRequired) Then .SuccessiveSettlingBlocksRequired = CInteger(TXT_SuccessiveBlocksRequired.Text)
                        If ControlDefined(TXT_RevsOrStepsPerBlock) Then .RevolutionsOrStepsPerSettlingBlock = CInteger(TXT_RevsOrStepsPerBlock.Text)
                    End If


            End Select
        End With
        ' Running the check after every transfer keeps the status labels and the update button in
        ' step with the values just stored.
        Check_Pulsation_Parameters()
    End Sub
    ''' <summary>
    ''' Computes whether the current sectioning and duration support the cutoff frequency and the
    ''' minimum number of frequency samples. It shows the results in labels and enables the update
    ''' button only when inputs are usable but not yet sufficient.
    ''' </summary>
    Private Sub Check_Pulsation_Parameters()

        'The following logical checks are performed. Primary objective is to check all items within pulsation sections for user entries that have invalid values (as judged by numerical value comparisons) and 
        'provide meaningful error messages so those users can identify the error in analysis setup(s) and correct them

        'Declarations and Inits
        Dim flagError As Boolean = False
        ' ValidateInput runs before any value below is parsed or estimated.
        ValidateInput()

        Dim flag_PFATimeStepOK As Boolean
        Dim Flag_MinSampleFreqsOK As Boolean
        Dim PFAnumSections As Integer
        Dim PFADurationInSeconds As Single
        Dim PFATimeStep As Double
        Dim PFAMaxDetectableFrequency As Double
        Dim PFACutoffFrequency As Double
        Dim PFAMinimumFrequencySamples As Double
        Dim PFAActualCalculatedFrequencySamples As Integer
        Dim PFAMaxFrequencyBasedValuesCalculable As Boolean
        Dim PFACutOffFreqBasedValuesCalculable As Boolean
        Dim PFASectionsMeetCutoffRequired As Boolean
        Dim PFAMinSamplesDurationMeetsRequired As Boolean
        Dim PFANumSectionsMeetsRequired As Boolean
        Dim Flag_MinNumDurationSecondsOK As Boolean
        Dim PFAMinNumFrequencySamples As Integer

        ' In a steady-only analysis there is no time step or duration to test, so the labels say
        ' so in red and nothing else is computed.
        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then
            'The following portion of the code detects the simulation type set in Transient Simulation Section first and based on that simulation type, then detects the user entries in Pulsation section
            'overrides to provide error messages to users. This kind of override design is required because user may correct most of the parameters (nearly all the necessary items) for a pulsation group
            'analysis setup(s) for both SDU and SSP options and still end up with failed validations in Transient Simulation section in Preferences. Subsequently, user is unable to figure out what the issue
            'is with the analysis setup(s) could be by simply looking at the error message displayed in Messages window.

            'Reset analysis setup values
            LBL_Pulsation_CurrentMaxFreq.Text = "Max Detectable Frequency: Cannot Evaluate"
            LBL_Pulsation_ReqForCutoff.Text = "Time Simulation is set to Steady Only"
            LBL_Pulsation_ReqForCutoff.ForeColor = Color.Red

            LBL_Pulsation_CurrentMaxSamples.Text = "Actual Frequency Samples: Cannot Evaluate"
            LBL_Pulsation_ReqForMinSamples.Text = "Time Simulation is set to Steady Only"
            LBL_Pulsation_ReqForMinSamples.ForeColor = Color.Red

            Exit Sub
        End If

        If OPT_CutoffFreqUser.Checked Then
            If Not String.IsNullOrEmpty(TXT_CutoffFrequency.Text) Then
                ' An empty or non-numeric box leaves PFACutOffFreqBasedValuesCalculable False,
                ' which blanks every cutoff-based result below.
                PFACutOffFreqBasedValuesCalculable = Double.TryParse(TXT_CutoffFrequency.Text, PFACutoffFrequency)
            End If
        ElseIf OPT_EstimateCutOffFreq.Checked Then
            If OPT_Mode_NaturalFreqEval.Checked Then
                With localPFAData.localPFAParameters
                    ' A box that does not hold a number gives no estimate (-1); ValidateInput has
                    ' flagged it.
                    .PFACutoffFrequency = If(ControlDefined(TXT_CutoffFreqNumHeads) AndAlso ControlDefined(TXT_CutoffFreqPumpSpeed) AndAlso ControlDefined(TXT_CutoffFreqSpeedBuffer), EstimateCutoffFrequency(CSingle(TXT_CutoffFreqNumHeads.Text), CSingle(TXT_CutoffFreqPumpSpeed.Text), CSingle(TXT_CutoffFreqSpeedBuffer.Text)), -1)
                End With
            ElseIf OPT_Mode_SSPulsation.Checked Then
                With localPFAData.localPFAParameters
                    ' In steady-state mode the estimate uses the compressor heads and speed boxes
                    ' rather than the cutoff-frequency boxes used in natural-frequency mode.
                    .PFACutoffFrequency = If(ControlDefined(TXT_NumberOfHeads) AndAlso ControlDefined(TXT_PDCompressorRPM) AndAlso ControlDefined(TXT_CutoffFreqSpeedBuffer), EstimateCutoffFrequency(CSingle(TXT_NumberOfHeads.Text), CSingle(TXT_PDCompressorRPM.Text), CSingle(TXT_CutoffFreqSpeedBuffer.Text)), -1)
                End With
            End If
            ' -1 marks "no estimate". If neither mode option is checked, the value TransferData
            ' stored is used as is.
            If localPFAData.localPFAParameters.PFACutoffFrequency <> -1 Then
                PFACutoffFrequency = localPFAData.localPFAParameters.PFACutoffFrequency
                PFACutOffFreqBasedValuesCalculable = True
            End If
        End If

        If Not String.IsNullOrEmpty(TXT_Pulsation_MinSamples.Text) Then
            ' Flag_MinSampleFreqsOK is True only when the box holds an integer. An empty box
            ' leaves both the flag and PFAMinNumFrequencySamples at their defaults.
            Flag_MinSampleFreqsOK = Integer.TryParse(TXT_Pulsation_MinSamples.Text, PFAMinNumFrequencySamples)
        End If

        ' PFATimeStep holds 1 until the gate below, so flag_PFATimeStepOK is always True. The
        ' real step from the sectioning data is read only inside that gate.
        PFATimeStep = 1

        ' An index of 0 means no controlling pipe. PFAnumSections then stays 0, so the section
        ' gate below fails.
        If localPipeSectioningData.LocalSectioningData.ControllingPipeIndex <> 0 Then
            PFAnumSections = PipeObj(localPipeSectioningData.LocalSectioningData.ControllingPipeIndex).NSections
        End If

        Dim transName As String = ""
        ' An app number of 9 always passes the duration flag. For 20 it passes only with a nonzero
        ' sample count, and for any other number it stays False, which closes the section gate
        ' below.
        If GetAppNumber(transName) = 9 Then
            Flag_MinNumDurationSecondsOK = True
        Else
            transName = ""
            If GetAppNumber(transName) = 20 Then
                Flag_MinNumDurationSecondsOK = PFAMinNumFrequencySamples <> 0
            End If
        End If

        flag_PFATimeStepOK = PFATimeStep > 0
        PFANumSectionsMeetsRequired = PFAnumSections > 0
        LBL_Pulsation_CurrentSections.Text = String.Format("Current Number of Sections: {0}", PFAnumSections)

        If Flag_MinNumDurationSecondsOK AndAlso flag_PFATimeStepOK AndAlso PFANumSectionsMeetsRequired Then
            PFATimeStep = CDec(localPipeSectioningData.LocalSectioningData.TimeStep) ' its decimal digits, so 0.025 s needs exactly 5 sections for 10 Hz over 10 sections
            If PFATimeStep > 0 Then
                ' This is the Nyquist limit of the time step. For example, 0.001 s gives 1 / (2 ×
                ' 0.001) = 500 Hz.
                PFAMaxDetectableFrequency = 1 / (2 * PFATimeStep)
                LBL_Pulsation_CurrentMaxFreq.Text = String.Format("Max Detectable Frequency: {0:F} Hz", PFAMaxDetectableFrequency)
                PFAMaxFrequencyBasedValuesCalculable = True
            Else
                LBL_Pulsation_CurrentMaxFreq.Text = "Max Detectable Frequency: ---"
                PFAMaxFrequencyBasedValuesCalculable = False
            End If

            If PFACutOffFreqBasedValuesCalculable Then
                ' Minimum section count is ceil(cutoff × 2 × sections × time step). For example,
                ' 50 Hz × 2 × 100 sections × 0.001 s = 10, so 100 current sections pass. The
                ' result is stored in PFASectionsMeetCutoffRequired.
                localPFAData.MinSectionCount = Convert.ToInt32(Math.Ceiling(PFACutoffFrequency * 2 * PFAnumSections * (PFATimeStep)))
                LBL_Pulsation_ReqForCutoff.Text = String.Format("Required For Cutoff Frequency: {0}", localPFAData.MinSectionCount)
                If PFAnumSections >= localPFAData.MinSectionCount Then
                    PFASectionsMeetCutoffRequired = True
                    LBL_Pulsation_ReqForCutoff.ForeColor = Color.DarkGreen
                Else
                    PFASectionsMeetCutoffRequired = False
                    LBL_Pulsation_ReqForCutoff.ForeColor = Color.Red
                End If
            Else
                ' PFASectionsMeetCutoffRequired keeps its default of False here, so the final test
                ' below fails.
                LBL_Pulsation_ReqForCutoff.Text = "Required For Cutoff Frequency: ---"
            End If
        Else
            LBL_Pulsation_ReqForCutoff.Text = "Required For Cutoff Frequency: ---"
            LBL_Pulsation_ReqForCutoff.ForeColor = Color.Red
            PFASectionsMeetCutoffRequired = False
        End If

        'Duration in seconds
        Dim PFAStartTime As Single = localTransientData.LocalTransientControl.StartTimeSeconds
        Dim PFAStopTime As Single = localTransientData.LocalTransientControl.StopTimeSeconds
        Dim PFATimeUnits As String = "seconds"
        ' The duration counts only when the transient duration section is Defined or
        ' OptionalDefault; otherwise it is 0, and any positive minimum duration then fails.
        ' PFATimeUnits is fixed to seconds for both conversion and display.
        If localTransientData.Status(AnalysisSetup.Section.SimulationDuration) = AnalysisSetup.Status.Defined OrElse localTransientData.Status(AnalysisSetup.Section.SimulationDuration) = AnalysisSetup.Status.OptionalDefault Then
            PFADurationInSeconds = (PFAStopTime - PFAStartTime) * Convert_To_seconds(PFATimeUnits)
        Else
            PFADurationInSeconds = 0
        End If

        LBL_Pulsation_CurrentDuration.Text = String.Format("Current Duration: {0} {1}", PFADurationInSeconds * Convert_From_seconds(PFATimeUnits), PFATimeUnits)

        If PFACutOffFreqBasedValuesCalculable AndAlso Flag_MinSampleFreqsOK AndAlso Flag_MinNumDurationSecondsOK AndAlso flag_PFATimeStepOK AndAlso PFANumSectionsMeetsRequired Then
            ' Samples are the whole count of duration × max frequency. For example, 2 s × 500 Hz =
            ' 1000 samples; Math.Floor's Double is converted to Integer under Option Strict Off.
            PFAActualCalculatedFrequencySamples = Math.Floor(PFADurationInSeconds * PFAMaxDetectableFrequency)
            LBL_Pulsation_CurrentMaxSamples.Text = String.Format("Actual Frequency Samples: {0}", PFAActualCalculatedFrequencySamples)
            If Flag_MinSampleFreqsOK Then
                ' The minimum duration is samples needed divided by samples per second. For
                ' example, 1000 samples / 500 Hz = 2 s; the label shows it rounded by RoundNumber,
                ' while the comparison below uses the unrounded value.
                localPFAData.MinDurationSeconds = PFAMinNumFrequencySamples / PFAMaxDetectableFrequency
                LBL_Pulsation_ReqForMinSamples.Text = String.Format("Required For Min. Frequency Samples: {0:F} {1}", RoundNumber(localPFAData.MinDurationSeconds, 1, 3) * Convert_From_seconds(PFATimeUnits), PFATimeUnits)

                'check for pfa min duration which is based simply on user entry value for min. num. of frequency samples and not considering user entered value for cutoff frequency 
                'when PFATimeStep (auto) is fully resolving the critical frequency
                If PFADurationInSeconds >= localPFAData.MinDurationSeconds Then
                    PFAMinSamplesDurationMeetsRequired = True
                    LBL_Pulsation_ReqForMinSamples.ForeColor = Color.DarkGreen
                Else
                    PFAMinSamplesDurationMeetsRequired = False
                    LBL_Pulsation_ReqForMinSamples.ForeColor = Color.Red
                End If
            Else
                LBL_Pulsation_ReqForMinSamples.Text = "Required For Min. Frequency Samples: ---"
            End If
        Else
            LBL_Pulsation_CurrentMaxSamples.Text = "Actual Frequency Samples: ---"
            LBL_Pulsation_ReqForMinSamples.Text = "Required For Min. Frequency Samples: ---"
            PFAMinSamplesDurationMeetsRequired = False
            LBL_Pulsation_ReqForMinSamples.ForeColor = Color.Red
        End If

        ' When both requirements hold, there is nothing to update, so the button is disabled.
        ' flagError is set but never read afterward.
        If PFASectionsMeetCutoffRequired AndAlso PFAMinSamplesDurationMeetsRequired Then
            flagError = True
            BTN_Pulsation_UpdateSectionsAndDuration.Enabled = False
            LBL_Pulsation_UpdateSummaryInfo.Visible = False
        Else
            flagError = False
            ' The button is enabled only when every input could be evaluated but a requirement
            ' failed. When an input is missing, the summary hint is shown only for app number 20.
            If PFACutOffFreqBasedValuesCalculable AndAlso Flag_MinNumDurationSecondsOK AndAlso flag_PFATimeStepOK AndAlso PFACutOffFreqBasedValuesCalculable AndAlso Flag_MinSampleFreqsOK AndAlso PFANumSectionsMeetsRequired Then
                BTN_Pulsation_UpdateSectionsAndDuration.Enabled = True
                LBL_Pulsation_UpdateSummaryInfo.Visible = False
            Else
                BTN_Pulsation_UpdateSectionsAndDuration.Enabled = False
                transName = ""
                If GetAppNumber(transName) = 20 Then
                    LBL_Pulsation_UpdateSummaryInfo.Visible = True
                End If
            End If
        End If
    End Sub

    Private Sub BTN_Pulsation_UpdateSectionsTime_Click(sender As Object, e As EventArgs) Handles BTN_Pulsation_UpdateSectionsAndDuration.Click

    End Sub

    ''' <summary>
    ''' Shows the expected peak flow for the selected pulse junction. It does nothing outside
    ''' natural-frequency mode.
    ''' </summary>
    Private Sub UpdatePeakMagnitudeText()
        If Not OPT_Mode_NaturalFreqEval.Checked Then
            Return
        End If
        ' The units label is cleared first, so it stays empty unless a supported junction type
        ' with units is found.
        LBL_PulseMagUnits.Text = ""
        Dim baseFlow As Single
        Dim units As String
        If CMB_PulseLocation.Items.Count > 0 Then
            If CMB_PulseLocation.AFTListSelectedValue <> 0 Then
                Dim jctIndex As Integer = CMB_PulseLocation.AFTListSelectedValue
                If jctIndex > 0 Then
                    With JctObj(jctIndex)
                        ' Only flow-known and pump junctions give a base flow. For any other type,
                        ' units stays Nothing, which VB compares equal to "", so the test below
                        ' skips the labels.
                        Select Case .JctType
                            Case ResDefs.JctType.FlowKnown_JUNCTION
                                baseFlow = .JFlowKnown.Flow
                                units = .JFlowKnown.FlowUnits
                            Case ResDefs.JctType.Pump_JUNCTION
                                baseFlow = .JPump.DesignFlowHead
                                units = .JPump.DesignFlowHeadUnits
                        End Select
                    End With
                End If
                If (baseFlow <> -1) And (units <> "") Then
                    If OPT_PulseMagAuto.Checked Then
                        ' The automatic peak is twice the base flow. For example, a base flow of
                        ' 10 gives a peak of 20 in the same units.
                        LBL_PeakMagValue.Text = String.Format("Peak: {0:F} {1}", baseFlow * (1 + 1), units)
                        LBL_PulseMagUnits.Text = units
                    Else
                        LBL_PulseMagUnits.Text = units
                        Dim pulseMagUserEntered As Single
                        If Single.TryParse(TXT_PulseMagUserValue.Text, pulseMagUserEntered) Then
                            ' A user magnitude is added to the base flow. For example, 10 + 3
                            ' gives a peak of 13.
                            LBL_PeakMagValue.Text = String.Format("Peak: {0:F} {1}", baseFlow + pulseMagUserEntered, units)
                        Else
                            LBL_PeakMagValue.Text = "Peak: Enter Magnitude"
                        End If
                    End If
                End If
            Else
                LBL_PeakMagValue.Text = "Peak: Select Junction"
            End If
        Else
            LBL_PeakMagValue.Text = "Peak: Select Junction"
        End If
    End Sub

    ''' <summary>
    ''' Clears the stored pulse-location tag unless it names a flow-known junction or a fixed-flow
    ''' pump. It then brings the combo selection in line with the tag.
    ''' </summary>
    Private Sub CheckPFAPulseLocationTagValid()
        If localPFAData.localPFAParameters.PFAPulseLocationTag > 0 Then
            ' A tag that maps to no junction (index 0 or less) leaves both the tag and the combo
            ' unchanged.
            Dim jctIndex As Integer = JctIndexFromTag(localPFAData.localPFAParameters.PFAPulseLocationTag)
            If jctIndex > 0 Then
                With JctObj(jctIndex)
                    If .JctType <> ResDefs.JctType.FlowKnown_JUNCTION AndAlso .JctType <> ResDefs.JctType.Pump_JUNCTION Then
                        localPFAData.localPFAParameters.PFAPulseLocationTag = 0
                        Return
                    End If
                    ' This second test also drops pumps that are not fixed-flow, so a pump is kept
                    ' only when IsFixedFlowPump is True.
                    If .JctType <> ResDefs.JctType.FlowKnown_JUNCTION And (.JctType <> ResDefs.JctType.Pump_JUNCTION OrElse Not .JPump.IsFixedFlowPump) Then
                        localPFAData.localPFAParameters.PFAPulseLocationTag = 0
                        Return
                    End If
                End With
                With CMB_PulseLocation
                    ' If the junction is not in the combo list, the first item is chosen and its
                    ' Number becomes the tag. An empty list leaves SelectedIndex at -1 and the tag
                    ' at 0.
                    If .AFTListGetIndex(jctIndex) <> -1 Then
                        .AFTListSetSelectedItem(jctIndex, True)
                    Else
                        If .Items.Count > 0 Then .SelectedIndex = 0
                        localPFAData.localPFAParameters.PFAPulseLocationTag = If(.SelectedIndex >= 0, JctObj(CInt(.SelectedValue)).Number, 0)
                    End If
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places the pulse forcing function on the selected junction as transient data. It does so
    ''' only with use access, in natural-frequency mode, with a defined junction and with the group
    ''' status not Undefined.
    ''' </summary>
    Friend Sub ApplyForcingFunction()
        If FORMMDI.pfaAccess <> pfaAccessEnum.pfaAccessUse Then
            Exit Sub 'Ignore, we are not supposed to fire on data entry
        End If
        If Not OPT_Mode_NaturalFreqEval.Checked Then
            Exit Sub 'Ignore, we are not supposed to fire
        End If
        ' This step uses the stored junction index, not the tag, so an index of 0 or less stops
        ' here.
        Dim jctIndex As Integer = localPFAData.localPFAParameters.PFAPulseLocationJctIndex
        If jctIndex <= 0 Then
            Exit Sub 'Ignore, we are not ready to fire
        End If
        If Not JctObj(jctIndex).Defined Then
            Exit Sub 'Ignore, we are not ready to fire
        End If
        If localPFAData.Status(AnalysisSetup.Section.ALL_SECTIONS_IN_GROUP) <> AnalysisSetup.Status.Undefined Then
            Try
                Dim resultApplyPulse As Boolean
                ' The confirmation is shown only when resultApplyPulse comes back True. Any
                ' exception is written to the log without a message to the user.
                ApplyPulse(localPFAData.localPFAParameters, -1, resultApplyPulse)
                If resultApplyPulse Then
                    ShowMessage("The PFA Module has placed the forcing function onto the junction you selected (" & JctObj(jctIndex).NumberAndName & ") as transient data.", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                End If
            Catch ex As Exception
                WriteLog(ex)
            End Try
        End If
    End Sub
End Class
