''' <summary>
''' The pulsation panel's state and its answers to the user: the layout of each analysis mode,
''' the enabling of the inputs that depend on an option, and the check of the inputs and the
''' summary after every change.
''' </summary>
Partial Public Class AS_Pulsation

    ''' <summary>The panel's copy of the pulsation data; TransferData writes the screen into it.</summary>
    Friend localPFAData As AnalysisSetup.PulsationData
    ' The copies of the other sections the summary reads (duration; time step and controlling pipe).
    Private localTransientData As AnalysisSetup.TransientData
    Private localPipeSectioningData As AnalysisSetup.PipeSectioningData
    ''' <summary>True while the constructor fills the screen; the input check and the summary wait until it is done.</summary>
    Private LoadFlag As Boolean

#Region " analysis mode "

    Private Sub OPT_Mode_None_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_Mode_None.CheckedChanged
        If OPT_Mode_None.Checked Then ArrangeForMode()
    End Sub

    Private Sub OPT_Mode_NaturalFreqEval_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_Mode_NaturalFreqEval.CheckedChanged
        If OPT_Mode_NaturalFreqEval.Checked Then ArrangeForMode()
    End Sub

    Private Sub OPT_Mode_SSPulsation_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_Mode_SSPulsation.CheckedChanged
        If OPT_Mode_SSPulsation.Checked Then ArrangeForMode()
    End Sub

    ''' <summary>
    ''' Shows the frames of the chosen mode: natural frequency evaluation has the pulse location,
    ''' the excitation scenarios and the pulse's advanced properties; steady-state pulsation has
    ''' the pulse source and, when steadying is used, the tolerance and block frames at the top of
    ''' the advanced panel; None shows only the mode.
    ''' </summary>
    Private Sub ArrangeForMode()
        Dim Natural = OPT_Mode_NaturalFreqEval.Checked
        Dim Steady = OPT_Mode_SSPulsation.Checked
        FRM_PulseLocation.Visible = Natural
        FRM_ExcitationRPMScenarios.Visible = Natural
        FRM_PulseSource.Visible = Steady
        FRM_Pulsation_FrequencyAnalysis.Visible = Natural Or Steady
        FRM_PulsationSummary.Visible = Natural Or Steady
        PNL_Advanced.Visible = Natural Or Steady
        FRM_AdvancedPulseProperties.Visible = Natural
        Dim FramesTop = If(Natural, FRM_AdvancedPulseProperties.Bottom + 4, FRM_AdvancedPulseProperties.Top)
        FRM_AvgPressureTolerance.Top = FramesTop
        FRM_BlockIterLimits.Top = FramesTop
        PNL_Advanced.ExpandedHeight = If(Natural, 300, 175)
        ArrangeToleranceFrames()
        UpdateCutoffInputs()
        UpdatePeakMagnitudeText()
        InputChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The tolerance and block frames: in natural frequency evaluation they are shown and can be
    ''' edited only for a PD pump source; in steady-state pulsation they are shown when steadying
    ''' is used.
    ''' </summary>
    Private Sub ArrangeToleranceFrames()
        If OPT_Mode_NaturalFreqEval.Checked Then
            FRM_AvgPressureTolerance.Visible = True
            FRM_BlockIterLimits.Visible = True
            FRM_AvgPressureTolerance.Enabled = FRM_ExcitationRPMScenarios.AFTChecked
            FRM_BlockIterLimits.Enabled = FRM_ExcitationRPMScenarios.AFTChecked
        Else
            FRM_AvgPressureTolerance.Visible = CHK_UsePulsationResolution.Checked
            FRM_BlockIterLimits.Visible = CHK_UsePulsationResolution.Checked
            FRM_AvgPressureTolerance.Enabled = True
            FRM_BlockIterLimits.Enabled = True
        End If
    End Sub

#End Region

#Region " options "

    ''' <summary>
    ''' The cutoff inputs: a user cutoff is typed in; an estimated one is shown in the cutoff box
    ''' from the speed buffer and, in natural frequency evaluation, the pump's speed and heads
    ''' given here (steady-state pulsation takes them from the pulse source).
    ''' </summary>
    Private Sub UpdateCutoffInputs()
        Dim Estimate = OPT_EstimateCutOffFreq.Checked
        Dim PumpInputs = Estimate And OPT_Mode_NaturalFreqEval.Checked
        LBL_CutoffFreqPumpSpeed.Enabled = PumpInputs
        TXT_CutoffFreqPumpSpeed.Enabled = PumpInputs
        LBL_CutoffFreqPumpSpeedUnits.Enabled = PumpInputs
        LBL_CutoffFreqPDPumpHeads.Enabled = PumpInputs
        TXT_CutoffFreqNumHeads.Enabled = PumpInputs
        LBL_CutoffFreqSpeedBuffer.Enabled = Estimate
        TXT_CutoffFreqSpeedBuffer.Enabled = Estimate
        LBL_CutoffFreqSpeedBufferUnits.Enabled = Estimate
        TXT_CutoffFrequency.ReadOnly = Estimate
    End Sub

    Private Sub OPT_CutoffFreq_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_CutoffFreqUser.CheckedChanged, OPT_EstimateCutOffFreq.CheckedChanged
        UpdateCutoffInputs()
        InputChanged(sender, e)
    End Sub

    Private Sub PulseMagnitude_Changed(sender As Object, e As EventArgs) Handles OPT_PulseMagAuto.CheckedChanged, OPT_PulseMagUser.CheckedChanged, CMB_PulseLocation.SelectedIndexChanged, TXT_PulseMagUserValue.TextChanged
        TXT_PulseMagUserValue.Enabled = OPT_PulseMagUser.Checked
        UpdatePeakMagnitudeText()
        InputChanged(sender, e)
    End Sub

    Private Sub FRM_ExcitationRPMScenarios_CheckedChanged(sender As Object, e As EventArgs) Handles FRM_ExcitationRPMScenarios.CheckedChanged
        ArrangeToleranceFrames()
        InputChanged(sender, e)
    End Sub

    Private Sub CHK_UsePulsationResolution_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_UsePulsationResolution.CheckedChanged
        ArrangeToleranceFrames()
        InputChanged(sender, e)
    End Sub

    ''' <summary>The reciprocating pump's inputs apply only with that source.</summary>
    Private Sub PulseSource_CheckedChanged(sender As Object, e As EventArgs) Handles OPT_RecipCompressor.CheckedChanged, OPT_Other.CheckedChanged
        For Each Input As Control In {LBL_Compressor, CMB_Compressor, TXT_PDCompressorRPM, TXT_NumberOfHeads, CHK_EvaluateWithAPI618}
            Input.Enabled = OPT_RecipCompressor.Checked
        Next
        InputChanged(sender, e)
    End Sub

#End Region

#Region " input check "

    ''' <summary>
    ''' An input changed: once the screen is filled, the inputs are checked and the summary is
    ''' worked out again (Check_Pulsation_Parameters); an estimated cutoff is shown in its box.
    ''' </summary>
    Private Sub InputChanged(sender As Object, e As EventArgs) Handles TXT_ExcitationRPMNumberOfHeads.TextChanged, TXT_MinPumpRPM.TextChanged,
            TXT_Bore.TextChanged, TXT_Stroke.TextChanged, TXT_RodLength.TextChanged, TXT_Clearance.TextChanged, TXT_SuctionPressure.TextChanged,
            TXT_DischargePressure.TextChanged, TXT_PDCompressorRPM.TextChanged, TXT_NumberOfHeads.TextChanged, TXT_Pulsation_MinSamples.TextChanged,
            TXT_CutoffFrequency.TextChanged, TXT_CutoffFreqPumpSpeed.TextChanged, TXT_CutoffFreqNumHeads.TextChanged, TXT_CutoffFreqSpeedBuffer.TextChanged,
            TXT_PulseStartTime.TextChanged, TXT_ToleranceAvgPressure_Absolute.TextChanged, TXT_ToleranceAvgPressure_Relative.TextChanged,
            TXT_MaxNumberOfBlocks.TextChanged, TXT_SuccessiveBlocksRequired.TextChanged, TXT_RevsOrStepsPerBlock.TextChanged,
            CMB_AvgPressure_ToleranceType.SelectedIndexChanged
        If LoadFlag Then Exit Sub
        Check_Pulsation_Parameters()
        If OPT_EstimateCutOffFreq.Checked And Not OPT_Mode_None.Checked Then
            Dim Estimate = localPFAData.localPFAParameters.PFACutoffFrequency
            TXT_CutoffFrequency.Text = If(Estimate = -1, "", Estimate.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Marks each input of the chosen mode that does not hold an acceptable value with the
    ''' undefined icon (its tip says what is wanted) and clears the mark from every other input.
    ''' The limits are those the pulsation data must meet to be defined.
    ''' </summary>
    Private Sub ValidateInput()
        Dim Natural = OPT_Mode_NaturalFreqEval.Checked
        Dim Steady = OPT_Mode_SSPulsation.Checked
        Dim Estimate = OPT_EstimateCutOffFreq.Checked
        Dim PumpSource = Natural And FRM_ExcitationRPMScenarios.AFTChecked
        Dim Recip = Steady And OPT_RecipCompressor.Checked
        Dim Tolerances = PumpSource Or (Steady And CHK_UsePulsationResolution.Checked)
        Dim ToleranceType = CMB_AvgPressure_ToleranceType.AFTListSelectedValue
        Dim Whole = ValidationDataType.Integer, Real = ValidationDataType.Float

        CheckInput(TXT_Pulsation_MinSamples, Natural Or Steady, 1, True, Whole)
        CheckInput(TXT_CutoffFrequency, (Natural Or Steady) And OPT_CutoffFreqUser.Checked, 0, False, Real)
        CheckInput(TXT_CutoffFreqNumHeads, Natural And Estimate, 1, True, Whole)
        CheckInput(TXT_CutoffFreqPumpSpeed, Natural And Estimate, 1, True, Real)
        CheckInput(TXT_CutoffFreqSpeedBuffer, (Natural Or Steady) And Estimate, 0, True, Real, 100)

        CheckInput(TXT_MinPumpRPM, PumpSource, 0, False, Real)
        CheckInput(TXT_ExcitationRPMNumberOfHeads, PumpSource, 1, True, Whole)
        CheckInput(TXT_Bore, PumpSource, 0, False, Real)
        CheckInput(TXT_Stroke, PumpSource, 0, False, Real)
        CheckInput(TXT_RodLength, PumpSource, 0, False, Real)
        CheckInput(TXT_Clearance, PumpSource, 0, True, Real)
        CheckInput(TXT_SuctionPressure, PumpSource, 0, False, Real)
        CheckInput(TXT_DischargePressure, PumpSource, 0, False, Real)
        CheckInput(TXT_PulseMagUserValue, Natural And OPT_PulseMagUser.Checked, 0, False, Real)
        CheckInput(TXT_PulseStartTime, Natural, 0, True, Real)

        CheckInput(TXT_PDCompressorRPM, Recip Or (Steady And Estimate), If(Estimate, 1, 0), Estimate, Real)
        CheckInput(TXT_NumberOfHeads, Recip Or (Steady And Estimate), 1, True, Whole)

        CheckInput(TXT_ToleranceAvgPressure_Absolute, Tolerances AndAlso Not Object.Equals(ToleranceType, AllowedMismatch_ToleranceTypeEnum.RelativeTolerance), 0, False, Real)
        CheckInput(TXT_ToleranceAvgPressure_Relative, Tolerances AndAlso Not Object.Equals(ToleranceType, AllowedMismatch_ToleranceTypeEnum.AbsoluteTolerance), 0, False, Real)
        CheckInput(TXT_MaxNumberOfBlocks, Tolerances, 1, True, Whole)
        CheckInput(TXT_SuccessiveBlocksRequired, Tolerances, 1, True, Whole)
        CheckInput(TXT_RevsOrStepsPerBlock, Tolerances, 1, True, Whole)
    End Sub

    ''' <summary>
    ''' Marks Box when it is in use (Applies) and does not hold a number of the kind DataType from
    ''' Low (included or not) up to High; otherwise clears its mark.
    ''' </summary>
    Private Sub CheckInput(Box As TextBox, Applies As Boolean, Low As Double, LowIncluded As Boolean, DataType As ValidationDataType, Optional High As Double = Double.MaxValue)
        If Applies AndAlso Not ValueOK(Box.Text, Low, LowIncluded, High, True, DataType) Then
            Dim Wanted = If(DataType = ValidationDataType.Integer, "a whole number", "a number")
            Dim Bound = If(LowIncluded, $"at least {Low}", $"greater than {Low}") & If(High < Double.MaxValue, $" and at most {High}", "")
            ShowControlUndefinedIcon(Box, ArrowDirection.Right, ToolTip1, $"Enter {Wanted} {Bound}.")
        Else
            HideControlUndefinedIcon(Box)
        End If
    End Sub

#End Region

End Class
