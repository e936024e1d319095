<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AS_Pulsation
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.OPT_Mode_None = New System.Windows.Forms.RadioButton()
        Me.OPT_Mode_NaturalFreqEval = New System.Windows.Forms.RadioButton()
        Me.OPT_Mode_SSPulsation = New System.Windows.Forms.RadioButton()
        Me.FRM_PulseLocation = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.CMB_PulseLocation = New AFTComboBox()
        Me.FRM_ExcitationRPMScenarios = New AFTCheckGroupBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TXT_MinPumpRPM = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.LBL_ExcitationRPMNumberOfHeads = New System.Windows.Forms.Label()
        Me.TXT_ExcitationRPMNumberOfHeads = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TXT_Bore = New System.Windows.Forms.TextBox()
        Me.CMB_BoreUnits = New AFTUnitComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TXT_Stroke = New System.Windows.Forms.TextBox()
        Me.CMB_StrokeUnits = New AFTUnitComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TXT_RodLength = New System.Windows.Forms.TextBox()
        Me.CMB_RodLengthUnits = New AFTUnitComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TXT_Clearance = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TXT_SuctionPressure = New System.Windows.Forms.TextBox()
        Me.CMB_SuctionPressureUnits = New AFTUnitComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TXT_DischargePressure = New System.Windows.Forms.TextBox()
        Me.CMB_DischargePressureUnits = New AFTUnitComboBox()
        Me.FRM_PulseSource = New System.Windows.Forms.GroupBox()
        Me.OPT_RecipCompressor = New System.Windows.Forms.RadioButton()
        Me.OPT_Other = New System.Windows.Forms.RadioButton()
        Me.LBL_Compressor = New System.Windows.Forms.Label()
        Me.CMB_Compressor = New AFTComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TXT_PDCompressorRPM = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.TXT_NumberOfHeads = New System.Windows.Forms.TextBox()
        Me.CHK_EvaluateWithAPI618 = New System.Windows.Forms.CheckBox()
        Me.CHK_UsePulsationResolution = New System.Windows.Forms.CheckBox()
        Me.FRM_Pulsation_FrequencyAnalysis = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.TXT_Pulsation_MinSamples = New System.Windows.Forms.TextBox()
        Me.OPT_CutoffFreqUser = New System.Windows.Forms.RadioButton()
        Me.TXT_CutoffFrequency = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.OPT_EstimateCutOffFreq = New System.Windows.Forms.RadioButton()
        Me.LBL_CutoffFreqPumpSpeed = New System.Windows.Forms.Label()
        Me.TXT_CutoffFreqPumpSpeed = New System.Windows.Forms.TextBox()
        Me.LBL_CutoffFreqPumpSpeedUnits = New System.Windows.Forms.Label()
        Me.LBL_CutoffFreqPDPumpHeads = New System.Windows.Forms.Label()
        Me.TXT_CutoffFreqNumHeads = New System.Windows.Forms.TextBox()
        Me.LBL_CutoffFreqSpeedBuffer = New System.Windows.Forms.Label()
        Me.TXT_CutoffFreqSpeedBuffer = New System.Windows.Forms.TextBox()
        Me.LBL_CutoffFreqSpeedBufferUnits = New System.Windows.Forms.Label()
        Me.FRM_PulsationSummary = New System.Windows.Forms.GroupBox()
        Me.FRM_MinSections = New System.Windows.Forms.GroupBox()
        Me.LBL_Pulsation_CurrentSections = New System.Windows.Forms.Label()
        Me.LBL_Pulsation_CurrentMaxFreq = New System.Windows.Forms.Label()
        Me.LBL_Pulsation_ReqForCutoff = New System.Windows.Forms.Label()
        Me.FRM_MinSimulationDuration = New System.Windows.Forms.GroupBox()
        Me.LBL_Pulsation_CurrentDuration = New System.Windows.Forms.Label()
        Me.LBL_Pulsation_CurrentMaxSamples = New System.Windows.Forms.Label()
        Me.LBL_Pulsation_ReqForMinSamples = New System.Windows.Forms.Label()
        Me.BTN_Pulsation_UpdateSectionsAndDuration = New System.Windows.Forms.Button()
        Me.LBL_Pulsation_UpdateSummaryInfo = New System.Windows.Forms.Label()
        Me.FRM_RecipPumpSummaryReadOnly = New System.Windows.Forms.GroupBox()
        Me.LBL_ReadOnlyBore = New System.Windows.Forms.Label()
        Me.LBL_ReadOnlyStroke = New System.Windows.Forms.Label()
        Me.LBL_ReadOnlyRodLength = New System.Windows.Forms.Label()
        Me.LBL_ReadOnlyClearance = New System.Windows.Forms.Label()
        Me.LBL_ReadOnlySuctionPressure = New System.Windows.Forms.Label()
        Me.LBL_ReadOnlyDischargePressure = New System.Windows.Forms.Label()
        Me.PNL_Advanced = New AFTPanelXpand()
        Me.FRM_AdvancedPulseProperties = New System.Windows.Forms.GroupBox()
        Me.OPT_PulseMagAuto = New System.Windows.Forms.RadioButton()
        Me.OPT_PulseMagUser = New System.Windows.Forms.RadioButton()
        Me.TXT_PulseMagUserValue = New System.Windows.Forms.TextBox()
        Me.LBL_PulseMagUnits = New System.Windows.Forms.Label()
        Me.LBL_PeakMagValue = New System.Windows.Forms.Label()
        Me.LBL_PulseStartTime = New System.Windows.Forms.Label()
        Me.TXT_PulseStartTime = New System.Windows.Forms.TextBox()
        Me.CMB_PulseStartTimeUnits = New AFTUnitComboBox()
        Me.FRM_AvgPressureTolerance = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.CMB_AvgPressure_ToleranceType = New AFTComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.TXT_ToleranceAvgPressure_Absolute = New System.Windows.Forms.TextBox()
        Me.CMB_ToleranceAvgPressure_Absolute_Units = New AFTUnitComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.TXT_ToleranceAvgPressure_Relative = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.FRM_BlockIterLimits = New System.Windows.Forms.GroupBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.TXT_MaxNumberOfBlocks = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.TXT_SuccessiveBlocksRequired = New System.Windows.Forms.TextBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.TXT_RevsOrStepsPerBlock = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.FRM_PulseLocation.SuspendLayout()
        Me.FRM_ExcitationRPMScenarios.SuspendLayout()
        Me.FRM_PulseSource.SuspendLayout()
        Me.FRM_Pulsation_FrequencyAnalysis.SuspendLayout()
        Me.FRM_PulsationSummary.SuspendLayout()
        Me.FRM_MinSections.SuspendLayout()
        Me.FRM_MinSimulationDuration.SuspendLayout()
        Me.FRM_RecipPumpSummaryReadOnly.SuspendLayout()
        Me.PNL_Advanced.SuspendLayout()
        Me.FRM_AdvancedPulseProperties.SuspendLayout()
        Me.FRM_AvgPressureTolerance.SuspendLayout()
        Me.FRM_BlockIterLimits.SuspendLayout()
        Me.SuspendLayout()
        '
        'OPT_Mode_None
        '
        Me.OPT_Mode_None.AutoSize = True
        Me.OPT_Mode_None.Location = New System.Drawing.Point(8, 6)
        Me.OPT_Mode_None.Name = "OPT_Mode_None"
        Me.OPT_Mode_None.Size = New System.Drawing.Size(70, 22)
        Me.OPT_Mode_None.Text = "None"
        Me.OPT_Mode_None.TabStop = True
        '
        'OPT_Mode_NaturalFreqEval
        '
        Me.OPT_Mode_NaturalFreqEval.AutoSize = True
        Me.OPT_Mode_NaturalFreqEval.Location = New System.Drawing.Point(90, 6)
        Me.OPT_Mode_NaturalFreqEval.Name = "OPT_Mode_NaturalFreqEval"
        Me.OPT_Mode_NaturalFreqEval.Size = New System.Drawing.Size(200, 22)
        Me.OPT_Mode_NaturalFreqEval.Text = "Natural Frequency Evaluation"
        Me.OPT_Mode_NaturalFreqEval.TabStop = True
        '
        'OPT_Mode_SSPulsation
        '
        Me.OPT_Mode_SSPulsation.AutoSize = True
        Me.OPT_Mode_SSPulsation.Location = New System.Drawing.Point(300, 6)
        Me.OPT_Mode_SSPulsation.Name = "OPT_Mode_SSPulsation"
        Me.OPT_Mode_SSPulsation.Size = New System.Drawing.Size(180, 22)
        Me.OPT_Mode_SSPulsation.Text = "Steady-State Pulsation"
        Me.OPT_Mode_SSPulsation.TabStop = True
        '
        'FRM_PulseLocation
        '
        Me.FRM_PulseLocation.Controls.Add(Me.Label1)
        Me.FRM_PulseLocation.Controls.Add(Me.CMB_PulseLocation)
        Me.FRM_PulseLocation.Location = New System.Drawing.Point(8, 34)
        Me.FRM_PulseLocation.Name = "FRM_PulseLocation"
        Me.FRM_PulseLocation.Size = New System.Drawing.Size(370, 54)
        Me.FRM_PulseLocation.Text = "Pulse Location"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(70, 17)
        Me.Label1.Text = "Junction:"
        '
        'CMB_PulseLocation
        '
        Me.CMB_PulseLocation.Location = New System.Drawing.Point(90, 20)
        Me.CMB_PulseLocation.Name = "CMB_PulseLocation"
        Me.CMB_PulseLocation.Size = New System.Drawing.Size(265, 21)
        Me.CMB_PulseLocation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'FRM_ExcitationRPMScenarios
        '
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label2)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_MinPumpRPM)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label3)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.LBL_ExcitationRPMNumberOfHeads)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_ExcitationRPMNumberOfHeads)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label4)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_Bore)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.CMB_BoreUnits)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label5)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_Stroke)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.CMB_StrokeUnits)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label6)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_RodLength)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.CMB_RodLengthUnits)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label7)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_Clearance)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label8)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label9)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_SuctionPressure)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.CMB_SuctionPressureUnits)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.Label10)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.TXT_DischargePressure)
        Me.FRM_ExcitationRPMScenarios.Controls.Add(Me.CMB_DischargePressureUnits)
        Me.FRM_ExcitationRPMScenarios.Location = New System.Drawing.Point(8, 94)
        Me.FRM_ExcitationRPMScenarios.Name = "FRM_ExcitationRPMScenarios"
        Me.FRM_ExcitationRPMScenarios.Size = New System.Drawing.Size(370, 244)
        Me.FRM_ExcitationRPMScenarios.Text = "Excitation RPM Scenarios (PD Pump)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 27)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(126, 17)
        Me.Label2.Text = "Minimum Speed:"
        '
        'TXT_MinPumpRPM
        '
        Me.TXT_MinPumpRPM.Location = New System.Drawing.Point(140, 24)
        Me.TXT_MinPumpRPM.Name = "TXT_MinPumpRPM"
        Me.TXT_MinPumpRPM.Size = New System.Drawing.Size(80, 20)
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(240, 27)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 17)
        Me.Label3.Text = "RPM"
        '
        'LBL_ExcitationRPMNumberOfHeads
        '
        Me.LBL_ExcitationRPMNumberOfHeads.AutoSize = True
        Me.LBL_ExcitationRPMNumberOfHeads.Location = New System.Drawing.Point(10, 53)
        Me.LBL_ExcitationRPMNumberOfHeads.Name = "LBL_ExcitationRPMNumberOfHeads"
        Me.LBL_ExcitationRPMNumberOfHeads.Size = New System.Drawing.Size(126, 17)
        Me.LBL_ExcitationRPMNumberOfHeads.Text = "Number of Heads:"
        '
        'TXT_ExcitationRPMNumberOfHeads
        '
        Me.TXT_ExcitationRPMNumberOfHeads.Location = New System.Drawing.Point(140, 50)
        Me.TXT_ExcitationRPMNumberOfHeads.Name = "TXT_ExcitationRPMNumberOfHeads"
        Me.TXT_ExcitationRPMNumberOfHeads.Size = New System.Drawing.Size(80, 20)
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(10, 79)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(126, 17)
        Me.Label4.Text = "Bore:"
        '
        'TXT_Bore
        '
        Me.TXT_Bore.Location = New System.Drawing.Point(140, 76)
        Me.TXT_Bore.Name = "TXT_Bore"
        Me.TXT_Bore.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_BoreUnits
        '
        Me.CMB_BoreUnits.Location = New System.Drawing.Point(240, 76)
        Me.CMB_BoreUnits.Name = "CMB_BoreUnits"
        Me.CMB_BoreUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_BoreUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(10, 105)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(126, 17)
        Me.Label5.Text = "Stroke:"
        '
        'TXT_Stroke
        '
        Me.TXT_Stroke.Location = New System.Drawing.Point(140, 102)
        Me.TXT_Stroke.Name = "TXT_Stroke"
        Me.TXT_Stroke.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_StrokeUnits
        '
        Me.CMB_StrokeUnits.Location = New System.Drawing.Point(240, 102)
        Me.CMB_StrokeUnits.Name = "CMB_StrokeUnits"
        Me.CMB_StrokeUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_StrokeUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(10, 131)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(126, 17)
        Me.Label6.Text = "Rod Length:"
        '
        'TXT_RodLength
        '
        Me.TXT_RodLength.Location = New System.Drawing.Point(140, 128)
        Me.TXT_RodLength.Name = "TXT_RodLength"
        Me.TXT_RodLength.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_RodLengthUnits
        '
        Me.CMB_RodLengthUnits.Location = New System.Drawing.Point(240, 128)
        Me.CMB_RodLengthUnits.Name = "CMB_RodLengthUnits"
        Me.CMB_RodLengthUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_RodLengthUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(10, 157)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(126, 17)
        Me.Label7.Text = "Clearance:"
        '
        'TXT_Clearance
        '
        Me.TXT_Clearance.Location = New System.Drawing.Point(140, 154)
        Me.TXT_Clearance.Name = "TXT_Clearance"
        Me.TXT_Clearance.Size = New System.Drawing.Size(80, 20)
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(240, 157)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(60, 17)
        Me.Label8.Text = "%"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(10, 183)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(126, 17)
        Me.Label9.Text = "Suction Pressure:"
        '
        'TXT_SuctionPressure
        '
        Me.TXT_SuctionPressure.Location = New System.Drawing.Point(140, 180)
        Me.TXT_SuctionPressure.Name = "TXT_SuctionPressure"
        Me.TXT_SuctionPressure.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_SuctionPressureUnits
        '
        Me.CMB_SuctionPressureUnits.Location = New System.Drawing.Point(240, 180)
        Me.CMB_SuctionPressureUnits.Name = "CMB_SuctionPressureUnits"
        Me.CMB_SuctionPressureUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_SuctionPressureUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(10, 209)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(126, 17)
        Me.Label10.Text = "Discharge Pressure:"
        '
        'TXT_DischargePressure
        '
        Me.TXT_DischargePressure.Location = New System.Drawing.Point(140, 206)
        Me.TXT_DischargePressure.Name = "TXT_DischargePressure"
        Me.TXT_DischargePressure.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_DischargePressureUnits
        '
        Me.CMB_DischargePressureUnits.Location = New System.Drawing.Point(240, 206)
        Me.CMB_DischargePressureUnits.Name = "CMB_DischargePressureUnits"
        Me.CMB_DischargePressureUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_DischargePressureUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'FRM_PulseSource
        '
        Me.FRM_PulseSource.Controls.Add(Me.OPT_RecipCompressor)
        Me.FRM_PulseSource.Controls.Add(Me.OPT_Other)
        Me.FRM_PulseSource.Controls.Add(Me.LBL_Compressor)
        Me.FRM_PulseSource.Controls.Add(Me.CMB_Compressor)
        Me.FRM_PulseSource.Controls.Add(Me.Label11)
        Me.FRM_PulseSource.Controls.Add(Me.TXT_PDCompressorRPM)
        Me.FRM_PulseSource.Controls.Add(Me.Label12)
        Me.FRM_PulseSource.Controls.Add(Me.Label13)
        Me.FRM_PulseSource.Controls.Add(Me.TXT_NumberOfHeads)
        Me.FRM_PulseSource.Controls.Add(Me.CHK_EvaluateWithAPI618)
        Me.FRM_PulseSource.Controls.Add(Me.CHK_UsePulsationResolution)
        Me.FRM_PulseSource.Location = New System.Drawing.Point(8, 34)
        Me.FRM_PulseSource.Name = "FRM_PulseSource"
        Me.FRM_PulseSource.Size = New System.Drawing.Size(370, 186)
        Me.FRM_PulseSource.Text = "Pulse Source"
        '
        'OPT_RecipCompressor
        '
        Me.OPT_RecipCompressor.AutoSize = True
        Me.OPT_RecipCompressor.Location = New System.Drawing.Point(10, 20)
        Me.OPT_RecipCompressor.Name = "OPT_RecipCompressor"
        Me.OPT_RecipCompressor.Size = New System.Drawing.Size(200, 22)
        Me.OPT_RecipCompressor.Text = "Reciprocating Compressor"
        Me.OPT_RecipCompressor.TabStop = True
        '
        'OPT_Other
        '
        Me.OPT_Other.AutoSize = True
        Me.OPT_Other.Location = New System.Drawing.Point(220, 20)
        Me.OPT_Other.Name = "OPT_Other"
        Me.OPT_Other.Size = New System.Drawing.Size(120, 22)
        Me.OPT_Other.Text = "Other"
        Me.OPT_Other.TabStop = True
        '
        'LBL_Compressor
        '
        Me.LBL_Compressor.AutoSize = True
        Me.LBL_Compressor.Location = New System.Drawing.Point(10, 51)
        Me.LBL_Compressor.Name = "LBL_Compressor"
        Me.LBL_Compressor.Size = New System.Drawing.Size(135, 17)
        Me.LBL_Compressor.Text = "Compressor:"
        '
        'CMB_Compressor
        '
        Me.CMB_Compressor.Location = New System.Drawing.Point(150, 48)
        Me.CMB_Compressor.Name = "CMB_Compressor"
        Me.CMB_Compressor.Size = New System.Drawing.Size(205, 21)
        Me.CMB_Compressor.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(10, 79)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(126, 17)
        Me.Label11.Text = "Speed:"
        '
        'TXT_PDCompressorRPM
        '
        Me.TXT_PDCompressorRPM.Location = New System.Drawing.Point(140, 76)
        Me.TXT_PDCompressorRPM.Name = "TXT_PDCompressorRPM"
        Me.TXT_PDCompressorRPM.Size = New System.Drawing.Size(80, 20)
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(240, 79)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(60, 17)
        Me.Label12.Text = "RPM"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(10, 105)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(126, 17)
        Me.Label13.Text = "Number of Heads:"
        '
        'TXT_NumberOfHeads
        '
        Me.TXT_NumberOfHeads.Location = New System.Drawing.Point(140, 102)
        Me.TXT_NumberOfHeads.Name = "TXT_NumberOfHeads"
        Me.TXT_NumberOfHeads.Size = New System.Drawing.Size(80, 20)
        '
        'CHK_EvaluateWithAPI618
        '
        Me.CHK_EvaluateWithAPI618.AutoSize = True
        Me.CHK_EvaluateWithAPI618.Location = New System.Drawing.Point(10, 130)
        Me.CHK_EvaluateWithAPI618.Name = "CHK_EvaluateWithAPI618"
        Me.CHK_EvaluateWithAPI618.Size = New System.Drawing.Size(330, 22)
        Me.CHK_EvaluateWithAPI618.Text = "Evaluate with API 618"
        '
        'CHK_UsePulsationResolution
        '
        Me.CHK_UsePulsationResolution.AutoSize = True
        Me.CHK_UsePulsationResolution.Location = New System.Drawing.Point(10, 154)
        Me.CHK_UsePulsationResolution.Name = "CHK_UsePulsationResolution"
        Me.CHK_UsePulsationResolution.Size = New System.Drawing.Size(330, 22)
        Me.CHK_UsePulsationResolution.Text = "Use Pulsation Steadying"
        '
        'FRM_Pulsation_FrequencyAnalysis
        '
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.Label14)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.TXT_Pulsation_MinSamples)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.OPT_CutoffFreqUser)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.TXT_CutoffFrequency)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.Label15)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.OPT_EstimateCutOffFreq)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.LBL_CutoffFreqPumpSpeed)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.TXT_CutoffFreqPumpSpeed)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.LBL_CutoffFreqPumpSpeedUnits)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.LBL_CutoffFreqPDPumpHeads)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.TXT_CutoffFreqNumHeads)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.LBL_CutoffFreqSpeedBuffer)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.TXT_CutoffFreqSpeedBuffer)
        Me.FRM_Pulsation_FrequencyAnalysis.Controls.Add(Me.LBL_CutoffFreqSpeedBufferUnits)
        Me.FRM_Pulsation_FrequencyAnalysis.Location = New System.Drawing.Point(386, 34)
        Me.FRM_Pulsation_FrequencyAnalysis.Name = "FRM_Pulsation_FrequencyAnalysis"
        Me.FRM_Pulsation_FrequencyAnalysis.Size = New System.Drawing.Size(360, 200)
        Me.FRM_Pulsation_FrequencyAnalysis.Text = "Frequency Analysis"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(10, 25)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(156, 17)
        Me.Label14.Text = "Min. Frequency Samples:"
        '
        'TXT_Pulsation_MinSamples
        '
        Me.TXT_Pulsation_MinSamples.Location = New System.Drawing.Point(170, 22)
        Me.TXT_Pulsation_MinSamples.Name = "TXT_Pulsation_MinSamples"
        Me.TXT_Pulsation_MinSamples.Size = New System.Drawing.Size(80, 20)
        '
        'OPT_CutoffFreqUser
        '
        Me.OPT_CutoffFreqUser.AutoSize = True
        Me.OPT_CutoffFreqUser.Location = New System.Drawing.Point(10, 50)
        Me.OPT_CutoffFreqUser.Name = "OPT_CutoffFreqUser"
        Me.OPT_CutoffFreqUser.Size = New System.Drawing.Size(160, 22)
        Me.OPT_CutoffFreqUser.Text = "Cutoff Frequency:"
        Me.OPT_CutoffFreqUser.TabStop = True
        '
        'TXT_CutoffFrequency
        '
        Me.TXT_CutoffFrequency.Location = New System.Drawing.Point(170, 50)
        Me.TXT_CutoffFrequency.Name = "TXT_CutoffFrequency"
        Me.TXT_CutoffFrequency.Size = New System.Drawing.Size(80, 20)
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(255, 53)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(40, 17)
        Me.Label15.Text = "Hz"
        '
        'OPT_EstimateCutOffFreq
        '
        Me.OPT_EstimateCutOffFreq.AutoSize = True
        Me.OPT_EstimateCutOffFreq.Location = New System.Drawing.Point(10, 76)
        Me.OPT_EstimateCutOffFreq.Name = "OPT_EstimateCutOffFreq"
        Me.OPT_EstimateCutOffFreq.Size = New System.Drawing.Size(300, 22)
        Me.OPT_EstimateCutOffFreq.Text = "Estimate from PD Pump Speed"
        Me.OPT_EstimateCutOffFreq.TabStop = True
        '
        'LBL_CutoffFreqPumpSpeed
        '
        Me.LBL_CutoffFreqPumpSpeed.AutoSize = True
        Me.LBL_CutoffFreqPumpSpeed.Location = New System.Drawing.Point(30, 105)
        Me.LBL_CutoffFreqPumpSpeed.Name = "LBL_CutoffFreqPumpSpeed"
        Me.LBL_CutoffFreqPumpSpeed.Size = New System.Drawing.Size(136, 17)
        Me.LBL_CutoffFreqPumpSpeed.Text = "Pump Speed:"
        '
        'TXT_CutoffFreqPumpSpeed
        '
        Me.TXT_CutoffFreqPumpSpeed.Location = New System.Drawing.Point(170, 102)
        Me.TXT_CutoffFreqPumpSpeed.Name = "TXT_CutoffFreqPumpSpeed"
        Me.TXT_CutoffFreqPumpSpeed.Size = New System.Drawing.Size(80, 20)
        '
        'LBL_CutoffFreqPumpSpeedUnits
        '
        Me.LBL_CutoffFreqPumpSpeedUnits.AutoSize = True
        Me.LBL_CutoffFreqPumpSpeedUnits.Location = New System.Drawing.Point(255, 105)
        Me.LBL_CutoffFreqPumpSpeedUnits.Name = "LBL_CutoffFreqPumpSpeedUnits"
        Me.LBL_CutoffFreqPumpSpeedUnits.Size = New System.Drawing.Size(60, 17)
        Me.LBL_CutoffFreqPumpSpeedUnits.Text = "RPM"
        '
        'LBL_CutoffFreqPDPumpHeads
        '
        Me.LBL_CutoffFreqPDPumpHeads.AutoSize = True
        Me.LBL_CutoffFreqPDPumpHeads.Location = New System.Drawing.Point(30, 131)
        Me.LBL_CutoffFreqPDPumpHeads.Name = "LBL_CutoffFreqPDPumpHeads"
        Me.LBL_CutoffFreqPDPumpHeads.Size = New System.Drawing.Size(136, 17)
        Me.LBL_CutoffFreqPDPumpHeads.Text = "Number of Heads:"
        '
        'TXT_CutoffFreqNumHeads
        '
        Me.TXT_CutoffFreqNumHeads.Location = New System.Drawing.Point(170, 128)
        Me.TXT_CutoffFreqNumHeads.Name = "TXT_CutoffFreqNumHeads"
        Me.TXT_CutoffFreqNumHeads.Size = New System.Drawing.Size(80, 20)
        '
        'LBL_CutoffFreqSpeedBuffer
        '
        Me.LBL_CutoffFreqSpeedBuffer.AutoSize = True
        Me.LBL_CutoffFreqSpeedBuffer.Location = New System.Drawing.Point(30, 157)
        Me.LBL_CutoffFreqSpeedBuffer.Name = "LBL_CutoffFreqSpeedBuffer"
        Me.LBL_CutoffFreqSpeedBuffer.Size = New System.Drawing.Size(136, 17)
        Me.LBL_CutoffFreqSpeedBuffer.Text = "Speed Buffer:"
        '
        'TXT_CutoffFreqSpeedBuffer
        '
        Me.TXT_CutoffFreqSpeedBuffer.Location = New System.Drawing.Point(170, 154)
        Me.TXT_CutoffFreqSpeedBuffer.Name = "TXT_CutoffFreqSpeedBuffer"
        Me.TXT_CutoffFreqSpeedBuffer.Size = New System.Drawing.Size(80, 20)
        '
        'LBL_CutoffFreqSpeedBufferUnits
        '
        Me.LBL_CutoffFreqSpeedBufferUnits.AutoSize = True
        Me.LBL_CutoffFreqSpeedBufferUnits.Location = New System.Drawing.Point(255, 157)
        Me.LBL_CutoffFreqSpeedBufferUnits.Name = "LBL_CutoffFreqSpeedBufferUnits"
        Me.LBL_CutoffFreqSpeedBufferUnits.Size = New System.Drawing.Size(60, 17)
        Me.LBL_CutoffFreqSpeedBufferUnits.Text = "%"
        '
        'FRM_PulsationSummary
        '
        Me.FRM_PulsationSummary.Controls.Add(Me.FRM_MinSections)
        Me.FRM_PulsationSummary.Controls.Add(Me.FRM_MinSimulationDuration)
        Me.FRM_PulsationSummary.Location = New System.Drawing.Point(386, 240)
        Me.FRM_PulsationSummary.Name = "FRM_PulsationSummary"
        Me.FRM_PulsationSummary.Size = New System.Drawing.Size(360, 190)
        Me.FRM_PulsationSummary.Text = "Simulation Summary"
        '
        'FRM_MinSections
        '
        Me.FRM_MinSections.Controls.Add(Me.LBL_Pulsation_CurrentSections)
        Me.FRM_MinSections.Controls.Add(Me.LBL_Pulsation_CurrentMaxFreq)
        Me.FRM_MinSections.Controls.Add(Me.LBL_Pulsation_ReqForCutoff)
        Me.FRM_MinSections.Location = New System.Drawing.Point(8, 18)
        Me.FRM_MinSections.Name = "FRM_MinSections"
        Me.FRM_MinSections.Size = New System.Drawing.Size(344, 82)
        Me.FRM_MinSections.Text = "Sections"
        '
        'LBL_Pulsation_CurrentSections
        '
        Me.LBL_Pulsation_CurrentSections.AutoSize = True
        Me.LBL_Pulsation_CurrentSections.Location = New System.Drawing.Point(8, 18)
        Me.LBL_Pulsation_CurrentSections.Name = "LBL_Pulsation_CurrentSections"
        Me.LBL_Pulsation_CurrentSections.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_CurrentSections.Text = "Current Number of Sections:"
        '
        'LBL_Pulsation_CurrentMaxFreq
        '
        Me.LBL_Pulsation_CurrentMaxFreq.AutoSize = True
        Me.LBL_Pulsation_CurrentMaxFreq.Location = New System.Drawing.Point(8, 38)
        Me.LBL_Pulsation_CurrentMaxFreq.Name = "LBL_Pulsation_CurrentMaxFreq"
        Me.LBL_Pulsation_CurrentMaxFreq.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_CurrentMaxFreq.Text = "Max Detectable Frequency:"
        '
        'LBL_Pulsation_ReqForCutoff
        '
        Me.LBL_Pulsation_ReqForCutoff.AutoSize = True
        Me.LBL_Pulsation_ReqForCutoff.Location = New System.Drawing.Point(8, 58)
        Me.LBL_Pulsation_ReqForCutoff.Name = "LBL_Pulsation_ReqForCutoff"
        Me.LBL_Pulsation_ReqForCutoff.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_ReqForCutoff.Text = "Required For Cutoff Frequency:"
        '
        'FRM_MinSimulationDuration
        '
        Me.FRM_MinSimulationDuration.Controls.Add(Me.LBL_Pulsation_CurrentDuration)
        Me.FRM_MinSimulationDuration.Controls.Add(Me.LBL_Pulsation_CurrentMaxSamples)
        Me.FRM_MinSimulationDuration.Controls.Add(Me.LBL_Pulsation_ReqForMinSamples)
        Me.FRM_MinSimulationDuration.Location = New System.Drawing.Point(8, 102)
        Me.FRM_MinSimulationDuration.Name = "FRM_MinSimulationDuration"
        Me.FRM_MinSimulationDuration.Size = New System.Drawing.Size(344, 82)
        Me.FRM_MinSimulationDuration.Text = "Duration"
        '
        'LBL_Pulsation_CurrentDuration
        '
        Me.LBL_Pulsation_CurrentDuration.AutoSize = True
        Me.LBL_Pulsation_CurrentDuration.Location = New System.Drawing.Point(8, 18)
        Me.LBL_Pulsation_CurrentDuration.Name = "LBL_Pulsation_CurrentDuration"
        Me.LBL_Pulsation_CurrentDuration.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_CurrentDuration.Text = "Current Duration:"
        '
        'LBL_Pulsation_CurrentMaxSamples
        '
        Me.LBL_Pulsation_CurrentMaxSamples.AutoSize = True
        Me.LBL_Pulsation_CurrentMaxSamples.Location = New System.Drawing.Point(8, 38)
        Me.LBL_Pulsation_CurrentMaxSamples.Name = "LBL_Pulsation_CurrentMaxSamples"
        Me.LBL_Pulsation_CurrentMaxSamples.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_CurrentMaxSamples.Text = "Actual Frequency Samples:"
        '
        'LBL_Pulsation_ReqForMinSamples
        '
        Me.LBL_Pulsation_ReqForMinSamples.AutoSize = True
        Me.LBL_Pulsation_ReqForMinSamples.Location = New System.Drawing.Point(8, 58)
        Me.LBL_Pulsation_ReqForMinSamples.Name = "LBL_Pulsation_ReqForMinSamples"
        Me.LBL_Pulsation_ReqForMinSamples.Size = New System.Drawing.Size(330, 17)
        Me.LBL_Pulsation_ReqForMinSamples.Text = "Required For Min. Frequency Samples:"
        '
        'BTN_Pulsation_UpdateSectionsAndDuration
        '
        Me.BTN_Pulsation_UpdateSectionsAndDuration.Location = New System.Drawing.Point(386, 434)
        Me.BTN_Pulsation_UpdateSectionsAndDuration.Name = "BTN_Pulsation_UpdateSectionsAndDuration"
        Me.BTN_Pulsation_UpdateSectionsAndDuration.Size = New System.Drawing.Size(230, 26)
        Me.BTN_Pulsation_UpdateSectionsAndDuration.Text = "Update Sections and Duration"
        '
        'LBL_Pulsation_UpdateSummaryInfo
        '
        Me.LBL_Pulsation_UpdateSummaryInfo.AutoSize = True
        Me.LBL_Pulsation_UpdateSummaryInfo.Location = New System.Drawing.Point(386, 462)
        Me.LBL_Pulsation_UpdateSummaryInfo.Name = "LBL_Pulsation_UpdateSummaryInfo"
        Me.LBL_Pulsation_UpdateSummaryInfo.Size = New System.Drawing.Size(360, 17)
        Me.LBL_Pulsation_UpdateSummaryInfo.Text = "Enter the minimum number of frequency samples to evaluate the summary."
        '
        'FRM_RecipPumpSummaryReadOnly
        '
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlyBore)
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlyStroke)
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlyRodLength)
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlyClearance)
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlySuctionPressure)
        Me.FRM_RecipPumpSummaryReadOnly.Controls.Add(Me.LBL_ReadOnlyDischargePressure)
        Me.FRM_RecipPumpSummaryReadOnly.Location = New System.Drawing.Point(386, 34)
        Me.FRM_RecipPumpSummaryReadOnly.Name = "FRM_RecipPumpSummaryReadOnly"
        Me.FRM_RecipPumpSummaryReadOnly.Size = New System.Drawing.Size(360, 160)
        Me.FRM_RecipPumpSummaryReadOnly.Text = "Reciprocating Pump"
        Me.FRM_RecipPumpSummaryReadOnly.Visible = False
        '
        'LBL_ReadOnlyBore
        '
        Me.LBL_ReadOnlyBore.Location = New System.Drawing.Point(10, 20)
        Me.LBL_ReadOnlyBore.Name = "LBL_ReadOnlyBore"
        Me.LBL_ReadOnlyBore.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlyBore.Text = ""
        '
        'LBL_ReadOnlyStroke
        '
        Me.LBL_ReadOnlyStroke.Location = New System.Drawing.Point(10, 42)
        Me.LBL_ReadOnlyStroke.Name = "LBL_ReadOnlyStroke"
        Me.LBL_ReadOnlyStroke.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlyStroke.Text = ""
        '
        'LBL_ReadOnlyRodLength
        '
        Me.LBL_ReadOnlyRodLength.Location = New System.Drawing.Point(10, 64)
        Me.LBL_ReadOnlyRodLength.Name = "LBL_ReadOnlyRodLength"
        Me.LBL_ReadOnlyRodLength.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlyRodLength.Text = ""
        '
        'LBL_ReadOnlyClearance
        '
        Me.LBL_ReadOnlyClearance.Location = New System.Drawing.Point(10, 86)
        Me.LBL_ReadOnlyClearance.Name = "LBL_ReadOnlyClearance"
        Me.LBL_ReadOnlyClearance.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlyClearance.Text = ""
        '
        'LBL_ReadOnlySuctionPressure
        '
        Me.LBL_ReadOnlySuctionPressure.Location = New System.Drawing.Point(10, 108)
        Me.LBL_ReadOnlySuctionPressure.Name = "LBL_ReadOnlySuctionPressure"
        Me.LBL_ReadOnlySuctionPressure.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlySuctionPressure.Text = ""
        '
        'LBL_ReadOnlyDischargePressure
        '
        Me.LBL_ReadOnlyDischargePressure.Location = New System.Drawing.Point(10, 130)
        Me.LBL_ReadOnlyDischargePressure.Name = "LBL_ReadOnlyDischargePressure"
        Me.LBL_ReadOnlyDischargePressure.Size = New System.Drawing.Size(340, 17)
        Me.LBL_ReadOnlyDischargePressure.Text = ""
        '
        'PNL_Advanced
        '
        Me.PNL_Advanced.Controls.Add(Me.FRM_AdvancedPulseProperties)
        Me.PNL_Advanced.Controls.Add(Me.FRM_AvgPressureTolerance)
        Me.PNL_Advanced.Controls.Add(Me.FRM_BlockIterLimits)
        Me.PNL_Advanced.Location = New System.Drawing.Point(8, 486)
        Me.PNL_Advanced.Name = "PNL_Advanced"
        Me.PNL_Advanced.Size = New System.Drawing.Size(738, 300)
        Me.PNL_Advanced.Caption = "Advanced Pulse Properties"
        '
        'FRM_AdvancedPulseProperties
        '
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.OPT_PulseMagAuto)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.OPT_PulseMagUser)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.TXT_PulseMagUserValue)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.LBL_PulseMagUnits)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.LBL_PeakMagValue)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.LBL_PulseStartTime)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.TXT_PulseStartTime)
        Me.FRM_AdvancedPulseProperties.Controls.Add(Me.CMB_PulseStartTimeUnits)
        Me.FRM_AdvancedPulseProperties.Location = New System.Drawing.Point(5, 30)
        Me.FRM_AdvancedPulseProperties.Name = "FRM_AdvancedPulseProperties"
        Me.FRM_AdvancedPulseProperties.Size = New System.Drawing.Size(728, 114)
        Me.FRM_AdvancedPulseProperties.Text = "Pulse"
        '
        'OPT_PulseMagAuto
        '
        Me.OPT_PulseMagAuto.AutoSize = True
        Me.OPT_PulseMagAuto.Location = New System.Drawing.Point(10, 18)
        Me.OPT_PulseMagAuto.Name = "OPT_PulseMagAuto"
        Me.OPT_PulseMagAuto.Size = New System.Drawing.Size(330, 22)
        Me.OPT_PulseMagAuto.Text = "Automatic Magnitude (peak is twice the steady flow)"
        Me.OPT_PulseMagAuto.TabStop = True
        '
        'OPT_PulseMagUser
        '
        Me.OPT_PulseMagUser.AutoSize = True
        Me.OPT_PulseMagUser.Location = New System.Drawing.Point(10, 42)
        Me.OPT_PulseMagUser.Name = "OPT_PulseMagUser"
        Me.OPT_PulseMagUser.Size = New System.Drawing.Size(180, 22)
        Me.OPT_PulseMagUser.Text = "User Specified Increment:"
        Me.OPT_PulseMagUser.TabStop = True
        '
        'TXT_PulseMagUserValue
        '
        Me.TXT_PulseMagUserValue.Location = New System.Drawing.Point(195, 42)
        Me.TXT_PulseMagUserValue.Name = "TXT_PulseMagUserValue"
        Me.TXT_PulseMagUserValue.Size = New System.Drawing.Size(80, 20)
        '
        'LBL_PulseMagUnits
        '
        Me.LBL_PulseMagUnits.Location = New System.Drawing.Point(280, 45)
        Me.LBL_PulseMagUnits.Name = "LBL_PulseMagUnits"
        Me.LBL_PulseMagUnits.Size = New System.Drawing.Size(90, 17)
        Me.LBL_PulseMagUnits.Text = ""
        '
        'LBL_PeakMagValue
        '
        Me.LBL_PeakMagValue.Location = New System.Drawing.Point(380, 45)
        Me.LBL_PeakMagValue.Name = "LBL_PeakMagValue"
        Me.LBL_PeakMagValue.Size = New System.Drawing.Size(300, 17)
        Me.LBL_PeakMagValue.Text = ""
        '
        'LBL_PulseStartTime
        '
        Me.LBL_PulseStartTime.AutoSize = True
        Me.LBL_PulseStartTime.Location = New System.Drawing.Point(10, 78)
        Me.LBL_PulseStartTime.Name = "LBL_PulseStartTime"
        Me.LBL_PulseStartTime.Size = New System.Drawing.Size(180, 17)
        Me.LBL_PulseStartTime.Text = "Pulse Start Time:"
        '
        'TXT_PulseStartTime
        '
        Me.TXT_PulseStartTime.Location = New System.Drawing.Point(195, 75)
        Me.TXT_PulseStartTime.Name = "TXT_PulseStartTime"
        Me.TXT_PulseStartTime.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_PulseStartTimeUnits
        '
        Me.CMB_PulseStartTimeUnits.Location = New System.Drawing.Point(280, 75)
        Me.CMB_PulseStartTimeUnits.Name = "CMB_PulseStartTimeUnits"
        Me.CMB_PulseStartTimeUnits.Size = New System.Drawing.Size(110, 21)
        Me.CMB_PulseStartTimeUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'FRM_AvgPressureTolerance
        '
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.Label16)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.CMB_AvgPressure_ToleranceType)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.Label17)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.TXT_ToleranceAvgPressure_Absolute)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.CMB_ToleranceAvgPressure_Absolute_Units)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.Label18)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.TXT_ToleranceAvgPressure_Relative)
        Me.FRM_AvgPressureTolerance.Controls.Add(Me.Label19)
        Me.FRM_AvgPressureTolerance.Location = New System.Drawing.Point(5, 148)
        Me.FRM_AvgPressureTolerance.Name = "FRM_AvgPressureTolerance"
        Me.FRM_AvgPressureTolerance.Size = New System.Drawing.Size(360, 140)
        Me.FRM_AvgPressureTolerance.Text = "Average Pressure Tolerance"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(10, 25)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(80, 17)
        Me.Label16.Text = "Type:"
        '
        'CMB_AvgPressure_ToleranceType
        '
        Me.CMB_AvgPressure_ToleranceType.Location = New System.Drawing.Point(95, 22)
        Me.CMB_AvgPressure_ToleranceType.Name = "CMB_AvgPressure_ToleranceType"
        Me.CMB_AvgPressure_ToleranceType.Size = New System.Drawing.Size(250, 21)
        Me.CMB_AvgPressure_ToleranceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(10, 55)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(81, 17)
        Me.Label17.Text = "Absolute:"
        '
        'TXT_ToleranceAvgPressure_Absolute
        '
        Me.TXT_ToleranceAvgPressure_Absolute.Location = New System.Drawing.Point(95, 52)
        Me.TXT_ToleranceAvgPressure_Absolute.Name = "TXT_ToleranceAvgPressure_Absolute"
        Me.TXT_ToleranceAvgPressure_Absolute.Size = New System.Drawing.Size(80, 20)
        '
        'CMB_ToleranceAvgPressure_Absolute_Units
        '
        Me.CMB_ToleranceAvgPressure_Absolute_Units.Location = New System.Drawing.Point(195, 52)
        Me.CMB_ToleranceAvgPressure_Absolute_Units.Name = "CMB_ToleranceAvgPressure_Absolute_Units"
        Me.CMB_ToleranceAvgPressure_Absolute_Units.Size = New System.Drawing.Size(110, 21)
        Me.CMB_ToleranceAvgPressure_Absolute_Units.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(10, 83)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(81, 17)
        Me.Label18.Text = "Relative:"
        '
        'TXT_ToleranceAvgPressure_Relative
        '
        Me.TXT_ToleranceAvgPressure_Relative.Location = New System.Drawing.Point(95, 80)
        Me.TXT_ToleranceAvgPressure_Relative.Name = "TXT_ToleranceAvgPressure_Relative"
        Me.TXT_ToleranceAvgPressure_Relative.Size = New System.Drawing.Size(80, 20)
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(195, 83)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(60, 17)
        Me.Label19.Text = "%"
        '
        'FRM_BlockIterLimits
        '
        Me.FRM_BlockIterLimits.Controls.Add(Me.Label20)
        Me.FRM_BlockIterLimits.Controls.Add(Me.TXT_MaxNumberOfBlocks)
        Me.FRM_BlockIterLimits.Controls.Add(Me.Label21)
        Me.FRM_BlockIterLimits.Controls.Add(Me.TXT_SuccessiveBlocksRequired)
        Me.FRM_BlockIterLimits.Controls.Add(Me.Label22)
        Me.FRM_BlockIterLimits.Controls.Add(Me.TXT_RevsOrStepsPerBlock)
        Me.FRM_BlockIterLimits.Location = New System.Drawing.Point(373, 148)
        Me.FRM_BlockIterLimits.Name = "FRM_BlockIterLimits"
        Me.FRM_BlockIterLimits.Size = New System.Drawing.Size(360, 140)
        Me.FRM_BlockIterLimits.Text = "Block Iteration Limits"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(10, 25)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(226, 17)
        Me.Label20.Text = "Maximum Number of Blocks:"
        '
        'TXT_MaxNumberOfBlocks
        '
        Me.TXT_MaxNumberOfBlocks.Location = New System.Drawing.Point(240, 22)
        Me.TXT_MaxNumberOfBlocks.Name = "TXT_MaxNumberOfBlocks"
        Me.TXT_MaxNumberOfBlocks.Size = New System.Drawing.Size(80, 20)
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(10, 53)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(226, 17)
        Me.Label21.Text = "Successive Blocks Required:"
        '
        'TXT_SuccessiveBlocksRequired
        '
        Me.TXT_SuccessiveBlocksRequired.Location = New System.Drawing.Point(240, 50)
        Me.TXT_SuccessiveBlocksRequired.Name = "TXT_SuccessiveBlocksRequired"
        Me.TXT_SuccessiveBlocksRequired.Size = New System.Drawing.Size(80, 20)
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(10, 81)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(226, 17)
        Me.Label22.Text = "Revolutions or Steps per Block:"
        '
        'TXT_RevsOrStepsPerBlock
        '
        Me.TXT_RevsOrStepsPerBlock.Location = New System.Drawing.Point(240, 78)
        Me.TXT_RevsOrStepsPerBlock.Name = "TXT_RevsOrStepsPerBlock"
        Me.TXT_RevsOrStepsPerBlock.Size = New System.Drawing.Size(80, 20)
        '
        'AS_Pulsation
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.OPT_Mode_None)
        Me.Controls.Add(Me.OPT_Mode_NaturalFreqEval)
        Me.Controls.Add(Me.OPT_Mode_SSPulsation)
        Me.Controls.Add(Me.FRM_PulseLocation)
        Me.Controls.Add(Me.FRM_ExcitationRPMScenarios)
        Me.Controls.Add(Me.FRM_PulseSource)
        Me.Controls.Add(Me.FRM_Pulsation_FrequencyAnalysis)
        Me.Controls.Add(Me.FRM_PulsationSummary)
        Me.Controls.Add(Me.BTN_Pulsation_UpdateSectionsAndDuration)
        Me.Controls.Add(Me.LBL_Pulsation_UpdateSummaryInfo)
        Me.Controls.Add(Me.FRM_RecipPumpSummaryReadOnly)
        Me.Controls.Add(Me.PNL_Advanced)
        Me.Name = "AS_Pulsation"
        Me.Size = New System.Drawing.Size(760, 800)
        Me.FRM_BlockIterLimits.ResumeLayout(False)
        Me.FRM_BlockIterLimits.PerformLayout()
        Me.FRM_AvgPressureTolerance.ResumeLayout(False)
        Me.FRM_AvgPressureTolerance.PerformLayout()
        Me.FRM_AdvancedPulseProperties.ResumeLayout(False)
        Me.FRM_AdvancedPulseProperties.PerformLayout()
        Me.PNL_Advanced.ResumeLayout(False)
        Me.PNL_Advanced.PerformLayout()
        Me.FRM_RecipPumpSummaryReadOnly.ResumeLayout(False)
        Me.FRM_RecipPumpSummaryReadOnly.PerformLayout()
        Me.FRM_MinSimulationDuration.ResumeLayout(False)
        Me.FRM_MinSimulationDuration.PerformLayout()
        Me.FRM_MinSections.ResumeLayout(False)
        Me.FRM_MinSections.PerformLayout()
        Me.FRM_PulsationSummary.ResumeLayout(False)
        Me.FRM_PulsationSummary.PerformLayout()
        Me.FRM_Pulsation_FrequencyAnalysis.ResumeLayout(False)
        Me.FRM_Pulsation_FrequencyAnalysis.PerformLayout()
        Me.FRM_PulseSource.ResumeLayout(False)
        Me.FRM_PulseSource.PerformLayout()
        Me.FRM_ExcitationRPMScenarios.ResumeLayout(False)
        Me.FRM_ExcitationRPMScenarios.PerformLayout()
        Me.FRM_PulseLocation.ResumeLayout(False)
        Me.FRM_PulseLocation.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents OPT_Mode_None As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_Mode_NaturalFreqEval As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_Mode_SSPulsation As System.Windows.Forms.RadioButton
    Friend WithEvents FRM_PulseLocation As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CMB_PulseLocation As AFTComboBox
    Friend WithEvents FRM_ExcitationRPMScenarios As AFTCheckGroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TXT_MinPumpRPM As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TXT_Bore As System.Windows.Forms.TextBox
    Friend WithEvents CMB_BoreUnits As AFTUnitComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TXT_Stroke As System.Windows.Forms.TextBox
    Friend WithEvents CMB_StrokeUnits As AFTUnitComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TXT_RodLength As System.Windows.Forms.TextBox
    Friend WithEvents CMB_RodLengthUnits As AFTUnitComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents TXT_Clearance As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents TXT_SuctionPressure As System.Windows.Forms.TextBox
    Friend WithEvents CMB_SuctionPressureUnits As AFTUnitComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TXT_DischargePressure As System.Windows.Forms.TextBox
    Friend WithEvents CMB_DischargePressureUnits As AFTUnitComboBox
    Friend WithEvents FRM_PulseSource As System.Windows.Forms.GroupBox
    Friend WithEvents OPT_RecipCompressor As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_Other As System.Windows.Forms.RadioButton
    Friend WithEvents LBL_Compressor As System.Windows.Forms.Label
    Friend WithEvents CMB_Compressor As AFTComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TXT_PDCompressorRPM As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TXT_NumberOfHeads As System.Windows.Forms.TextBox
    Friend WithEvents CHK_EvaluateWithAPI618 As System.Windows.Forms.CheckBox
    Friend WithEvents CHK_UsePulsationResolution As System.Windows.Forms.CheckBox
    Friend WithEvents FRM_Pulsation_FrequencyAnalysis As System.Windows.Forms.GroupBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents TXT_Pulsation_MinSamples As System.Windows.Forms.TextBox
    Friend WithEvents OPT_CutoffFreqUser As System.Windows.Forms.RadioButton
    Friend WithEvents TXT_CutoffFrequency As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents OPT_EstimateCutOffFreq As System.Windows.Forms.RadioButton
    Friend WithEvents LBL_CutoffFreqPumpSpeed As System.Windows.Forms.Label
    Friend WithEvents TXT_CutoffFreqPumpSpeed As System.Windows.Forms.TextBox
    Friend WithEvents LBL_CutoffFreqPumpSpeedUnits As System.Windows.Forms.Label
    Friend WithEvents LBL_CutoffFreqPDPumpHeads As System.Windows.Forms.Label
    Friend WithEvents TXT_CutoffFreqNumHeads As System.Windows.Forms.TextBox
    Friend WithEvents LBL_CutoffFreqSpeedBuffer As System.Windows.Forms.Label
    Friend WithEvents TXT_CutoffFreqSpeedBuffer As System.Windows.Forms.TextBox
    Friend WithEvents LBL_CutoffFreqSpeedBufferUnits As System.Windows.Forms.Label
    Friend WithEvents FRM_PulsationSummary As System.Windows.Forms.GroupBox
    Friend WithEvents FRM_MinSections As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_Pulsation_CurrentSections As System.Windows.Forms.Label
    Friend WithEvents LBL_Pulsation_CurrentMaxFreq As System.Windows.Forms.Label
    Friend WithEvents LBL_Pulsation_ReqForCutoff As System.Windows.Forms.Label
    Friend WithEvents FRM_MinSimulationDuration As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_Pulsation_CurrentDuration As System.Windows.Forms.Label
    Friend WithEvents LBL_Pulsation_CurrentMaxSamples As System.Windows.Forms.Label
    Friend WithEvents LBL_Pulsation_ReqForMinSamples As System.Windows.Forms.Label
    Friend WithEvents BTN_Pulsation_UpdateSectionsAndDuration As System.Windows.Forms.Button
    Friend WithEvents LBL_Pulsation_UpdateSummaryInfo As System.Windows.Forms.Label
    Friend WithEvents PNL_Advanced As AFTPanelXpand
    Friend WithEvents OPT_PulseMagAuto As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_PulseMagUser As System.Windows.Forms.RadioButton
    Friend WithEvents TXT_PulseMagUserValue As System.Windows.Forms.TextBox
    Friend WithEvents LBL_PulseMagUnits As System.Windows.Forms.Label
    Friend WithEvents LBL_PeakMagValue As System.Windows.Forms.Label
    Friend WithEvents FRM_AvgPressureTolerance As System.Windows.Forms.GroupBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents CMB_AvgPressure_ToleranceType As AFTComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents TXT_ToleranceAvgPressure_Absolute As System.Windows.Forms.TextBox
    Friend WithEvents CMB_ToleranceAvgPressure_Absolute_Units As AFTUnitComboBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents TXT_ToleranceAvgPressure_Relative As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents FRM_BlockIterLimits As System.Windows.Forms.GroupBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents TXT_MaxNumberOfBlocks As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents TXT_SuccessiveBlocksRequired As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents TXT_RevsOrStepsPerBlock As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
