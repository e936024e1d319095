<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AS_CavitationUC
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AS_CavitationUC))
        Me.FRM_Cavitation = New System.Windows.Forms.GroupBox()
        Me.LBL_CavitationModel = New System.Windows.Forms.Label()
        Me.FRM_RunTime = New System.Windows.Forms.GroupBox()
        Me.LBL_RunTime = New System.Windows.Forms.Label()
        Me.LBL_RunTimeHeader = New System.Windows.Forms.Label()
        Me.FRM_FileSize = New System.Windows.Forms.GroupBox()
        Me.LBL_OutputFileSizeHeader = New System.Windows.Forms.Label()
        Me.LBL_OutputFileSize = New System.Windows.Forms.Label()
        Me.FRM_FillingDraining = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TXT_FillingDraining_IsentropicExpansionFactor = New System.Windows.Forms.TextBox()
        Me.LBL_FillingDraining_IsentropicExpansionFactor = New System.Windows.Forms.Label()
        Me.TXT_FillingDraining_PolytropicConstant = New System.Windows.Forms.TextBox()
        Me.LBL_FillingDraining_PolytropicConstant = New System.Windows.Forms.Label()
        Me.LBL_FillingDraining_MolecularWeight = New System.Windows.Forms.Label()
        Me.TXT_FillingDraining_MolecularWeight = New System.Windows.Forms.TextBox()
        Me.OPT_FillingDraining_Other = New System.Windows.Forms.RadioButton()
        Me.OPT_FillingDraining_Air = New System.Windows.Forms.RadioButton()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OPT_EnableCavitation = New System.Windows.Forms.RadioButton()
        Me.OPT_NoCavitation = New System.Windows.Forms.RadioButton()
        Me.OPT_EnableFillingDraining = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LBL_FillingDrainingSectioningWarning = New System.Windows.Forms.LinkLabel()
        Me.PNL_ATR = New CodeBase.AFTPanelXpand()
        Me.CHK_ATRHalt = New System.Windows.Forms.CheckBox()
        Me.GRP_PressureTol = New System.Windows.Forms.GroupBox()
        Me.CMB_Pressure_ToleranceType = New CodeBase.AFTComboBox()
        Me.TXT_TolerancePressure_Relative_Unit = New System.Windows.Forms.Label()
        Me.TXT_TolerancePressure_Relative = New System.Windows.Forms.TextBox()
        Me.LBL_TolerancePressure_Absolute = New System.Windows.Forms.Label()
        Me.LBL_TolerancePressure_Relative = New System.Windows.Forms.Label()
        Me.TXT_TolerancePressure_Absolute = New System.Windows.Forms.TextBox()
        Me.CMB_TolerancePressure_Absolute_Units = New CodeBase.AFTUnitComboBox()
        Me.GRP_BlockIterLimits = New System.Windows.Forms.GroupBox()
        Me.LBL_StepsPerBlock = New System.Windows.Forms.Label()
        Me.TXT_StepsPerBlock = New System.Windows.Forms.TextBox()
        Me.LBL_SuccessiveBlocksRequired = New System.Windows.Forms.Label()
        Me.TXT_SuccessiveBlocksRequired = New System.Windows.Forms.TextBox()
        Me.LBL_MaxNumberOfBlocks = New System.Windows.Forms.Label()
        Me.TXT_MaxNumberOfBlocks = New System.Windows.Forms.TextBox()
        Me.CMB_FillingDraining_CompressionProcess = New CodeBase.AFTComboBox()
        Me.Xpand_AdvancedCavitationOpts = New CodeBase.AFTPanelXpand()
        Me.LBL_NumericalInfo = New System.Windows.Forms.Label()
        Me.TXT_Psi = New System.Windows.Forms.TextBox()
        Me.LBL_Psi = New System.Windows.Forms.Label()
        Me.TXT_VoidFraction = New System.Windows.Forms.TextBox()
        Me.LBL_VoidFractionPressure = New System.Windows.Forms.Label()
        Me.TXT_VoidFractionPressure = New System.Windows.Forms.TextBox()
        Me.LBL_VoidFraction = New System.Windows.Forms.Label()
        Me.CMB_VoidFractionPressureUnits = New CodeBase.AFTUnitComboBox()
        Me.CMB_CavitationModel = New CodeBase.AFTComboBox()
        Me.FRM_Cavitation.SuspendLayout()
        Me.FRM_RunTime.SuspendLayout()
        Me.FRM_FileSize.SuspendLayout()
        Me.FRM_FillingDraining.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.PNL_ATR.SuspendLayout()
        Me.GRP_PressureTol.SuspendLayout()
        Me.GRP_BlockIterLimits.SuspendLayout()
        Me.Xpand_AdvancedCavitationOpts.SuspendLayout()
        Me.SuspendLayout()
        '
        'FRM_Cavitation
        '
        Me.FRM_Cavitation.BackColor = System.Drawing.SystemColors.Control
        Me.FRM_Cavitation.Controls.Add(Me.Xpand_AdvancedCavitationOpts)
        Me.FRM_Cavitation.Controls.Add(Me.CMB_CavitationModel)
        Me.FRM_Cavitation.Controls.Add(Me.LBL_CavitationModel)
        Me.FRM_Cavitation.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FRM_Cavitation.Location = New System.Drawing.Point(26, 75)
        Me.FRM_Cavitation.Name = "FRM_Cavitation"
        Me.FRM_Cavitation.Padding = New System.Windows.Forms.Padding(0)
        Me.FRM_Cavitation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FRM_Cavitation.Size = New System.Drawing.Size(261, 251)
        Me.FRM_Cavitation.TabIndex = 5
        Me.FRM_Cavitation.TabStop = False
        Me.FRM_Cavitation.Text = "Cavitation Settings"
        '
        'LBL_CavitationModel
        '
        Me.LBL_CavitationModel.BackColor = System.Drawing.Color.Transparent
        Me.LBL_CavitationModel.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_CavitationModel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_CavitationModel.Location = New System.Drawing.Point(13, 24)
        Me.LBL_CavitationModel.Name = "LBL_CavitationModel"
        Me.LBL_CavitationModel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_CavitationModel.Size = New System.Drawing.Size(52, 13)
        Me.LBL_CavitationModel.TabIndex = 0
        Me.LBL_CavitationModel.Text = "Mo&del:"
        '
        'FRM_RunTime
        '
        Me.FRM_RunTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FRM_RunTime.BackColor = System.Drawing.SystemColors.Control
        Me.FRM_RunTime.Controls.Add(Me.LBL_RunTime)
        Me.FRM_RunTime.Controls.Add(Me.LBL_RunTimeHeader)
        Me.FRM_RunTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FRM_RunTime.Location = New System.Drawing.Point(9, 530)
        Me.FRM_RunTime.Name = "FRM_RunTime"
        Me.FRM_RunTime.Padding = New System.Windows.Forms.Padding(0)
        Me.FRM_RunTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FRM_RunTime.Size = New System.Drawing.Size(226, 48)
        Me.FRM_RunTime.TabIndex = 7
        Me.FRM_RunTime.TabStop = False
        Me.FRM_RunTime.Text = "Estimated Run Time "
        '
        'LBL_RunTime
        '
        Me.LBL_RunTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_RunTime.BackColor = System.Drawing.Color.Transparent
        Me.LBL_RunTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_RunTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_RunTime.Location = New System.Drawing.Point(88, 21)
        Me.LBL_RunTime.Name = "LBL_RunTime"
        Me.LBL_RunTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_RunTime.Size = New System.Drawing.Size(121, 14)
        Me.LBL_RunTime.TabIndex = 1
        Me.LBL_RunTime.Text = "Not Determined Yet"
        '
        'LBL_RunTimeHeader
        '
        Me.LBL_RunTimeHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_RunTimeHeader.BackColor = System.Drawing.Color.Transparent
        Me.LBL_RunTimeHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_RunTimeHeader.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_RunTimeHeader.Location = New System.Drawing.Point(14, 21)
        Me.LBL_RunTimeHeader.Name = "LBL_RunTimeHeader"
        Me.LBL_RunTimeHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_RunTimeHeader.Size = New System.Drawing.Size(89, 14)
        Me.LBL_RunTimeHeader.TabIndex = 0
        Me.LBL_RunTimeHeader.Text = "Run Time:"
        '
        'FRM_FileSize
        '
        Me.FRM_FileSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.FRM_FileSize.BackColor = System.Drawing.SystemColors.Control
        Me.FRM_FileSize.Controls.Add(Me.LBL_OutputFileSizeHeader)
        Me.FRM_FileSize.Controls.Add(Me.LBL_OutputFileSize)
        Me.FRM_FileSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FRM_FileSize.Location = New System.Drawing.Point(9, 476)
        Me.FRM_FileSize.Name = "FRM_FileSize"
        Me.FRM_FileSize.Padding = New System.Windows.Forms.Padding(0)
        Me.FRM_FileSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FRM_FileSize.Size = New System.Drawing.Size(226, 48)
        Me.FRM_FileSize.TabIndex = 6
        Me.FRM_FileSize.TabStop = False
        Me.FRM_FileSize.Text = "Estimated Output File Size"
        '
        'LBL_OutputFileSizeHeader
        '
        Me.LBL_OutputFileSizeHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_OutputFileSizeHeader.BackColor = System.Drawing.Color.Transparent
        Me.LBL_OutputFileSizeHeader.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_OutputFileSizeHeader.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_OutputFileSizeHeader.Location = New System.Drawing.Point(15, 21)
        Me.LBL_OutputFileSizeHeader.Name = "LBL_OutputFileSizeHeader"
        Me.LBL_OutputFileSizeHeader.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_OutputFileSizeHeader.Size = New System.Drawing.Size(58, 14)
        Me.LBL_OutputFileSizeHeader.TabIndex = 0
        Me.LBL_OutputFileSizeHeader.Text = "File Size:"
        '
        'LBL_OutputFileSize
        '
        Me.LBL_OutputFileSize.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBL_OutputFileSize.BackColor = System.Drawing.Color.Transparent
        Me.LBL_OutputFileSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_OutputFileSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_OutputFileSize.Location = New System.Drawing.Point(88, 21)
        Me.LBL_OutputFileSize.Name = "LBL_OutputFileSize"
        Me.LBL_OutputFileSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_OutputFileSize.Size = New System.Drawing.Size(121, 14)
        Me.LBL_OutputFileSize.TabIndex = 1
        Me.LBL_OutputFileSize.Text = "Not Determined Yet"
        '
        'FRM_FillingDraining
        '
        Me.FRM_FillingDraining.Controls.Add(Me.Label1)
        Me.FRM_FillingDraining.Controls.Add(Me.TXT_FillingDraining_IsentropicExpansionFactor)
        Me.FRM_FillingDraining.Controls.Add(Me.LBL_FillingDraining_IsentropicExpansionFactor)
        Me.FRM_FillingDraining.Controls.Add(Me.CMB_FillingDraining_CompressionProcess)
        Me.FRM_FillingDraining.Controls.Add(Me.TXT_FillingDraining_PolytropicConstant)
        Me.FRM_FillingDraining.Controls.Add(Me.LBL_FillingDraining_PolytropicConstant)
        Me.FRM_FillingDraining.Controls.Add(Me.LBL_FillingDraining_MolecularWeight)
        Me.FRM_FillingDraining.Controls.Add(Me.TXT_FillingDraining_MolecularWeight)
        Me.FRM_FillingDraining.Controls.Add(Me.OPT_FillingDraining_Other)
        Me.FRM_FillingDraining.Controls.Add(Me.OPT_FillingDraining_Air)
        Me.FRM_FillingDraining.Location = New System.Drawing.Point(309, 75)
        Me.FRM_FillingDraining.Name = "FRM_FillingDraining"
        Me.FRM_FillingDraining.Size = New System.Drawing.Size(311, 122)
        Me.FRM_FillingDraining.TabIndex = 16
        Me.FRM_FillingDraining.TabStop = False
        Me.FRM_FillingDraining.Text = "Gas Bubble Settings"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 70)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(165, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Compression/Expansion Process:"
        '
        'TXT_FillingDraining_IsentropicExpansionFactor
        '
        Me.TXT_FillingDraining_IsentropicExpansionFactor.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_FillingDraining_IsentropicExpansionFactor.Location = New System.Drawing.Point(248, 41)
        Me.TXT_FillingDraining_IsentropicExpansionFactor.Name = "TXT_FillingDraining_IsentropicExpansionFactor"
        Me.TXT_FillingDraining_IsentropicExpansionFactor.Size = New System.Drawing.Size(55, 20)
        Me.TXT_FillingDraining_IsentropicExpansionFactor.TabIndex = 12
        '
        'LBL_FillingDraining_IsentropicExpansionFactor
        '
        Me.LBL_FillingDraining_IsentropicExpansionFactor.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBL_FillingDraining_IsentropicExpansionFactor.AutoSize = True
        Me.LBL_FillingDraining_IsentropicExpansionFactor.Location = New System.Drawing.Point(93, 44)
        Me.LBL_FillingDraining_IsentropicExpansionFactor.Name = "LBL_FillingDraining_IsentropicExpansionFactor"
        Me.LBL_FillingDraining_IsentropicExpansionFactor.Size = New System.Drawing.Size(141, 13)
        Me.LBL_FillingDraining_IsentropicExpansionFactor.TabIndex = 11
        Me.LBL_FillingDraining_IsentropicExpansionFactor.Text = "Isentropic Expansion Factor:"
        '
        'TXT_FillingDraining_PolytropicConstant
        '
        Me.TXT_FillingDraining_PolytropicConstant.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_FillingDraining_PolytropicConstant.Location = New System.Drawing.Point(248, 94)
        Me.TXT_FillingDraining_PolytropicConstant.Name = "TXT_FillingDraining_PolytropicConstant"
        Me.TXT_FillingDraining_PolytropicConstant.Size = New System.Drawing.Size(55, 20)
        Me.TXT_FillingDraining_PolytropicConstant.TabIndex = 9
        '
        'LBL_FillingDraining_PolytropicConstant
        '
        Me.LBL_FillingDraining_PolytropicConstant.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBL_FillingDraining_PolytropicConstant.AutoSize = True
        Me.LBL_FillingDraining_PolytropicConstant.Location = New System.Drawing.Point(32, 97)
        Me.LBL_FillingDraining_PolytropicConstant.Name = "LBL_FillingDraining_PolytropicConstant"
        Me.LBL_FillingDraining_PolytropicConstant.Size = New System.Drawing.Size(202, 13)
        Me.LBL_FillingDraining_PolytropicConstant.TabIndex = 5
        Me.LBL_FillingDraining_PolytropicConstant.Text = "Compression/Expansion Polytropic Index:"
        '
        'LBL_FillingDraining_MolecularWeight
        '
        Me.LBL_FillingDraining_MolecularWeight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LBL_FillingDraining_MolecularWeight.AutoSize = True
        Me.LBL_FillingDraining_MolecularWeight.Location = New System.Drawing.Point(141, 22)
        Me.LBL_FillingDraining_MolecularWeight.Name = "LBL_FillingDraining_MolecularWeight"
        Me.LBL_FillingDraining_MolecularWeight.Size = New System.Drawing.Size(93, 13)
        Me.LBL_FillingDraining_MolecularWeight.TabIndex = 4
        Me.LBL_FillingDraining_MolecularWeight.Text = "Molecular Weight:"
        '
        'TXT_FillingDraining_MolecularWeight
        '
        Me.TXT_FillingDraining_MolecularWeight.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_FillingDraining_MolecularWeight.Location = New System.Drawing.Point(248, 17)
        Me.TXT_FillingDraining_MolecularWeight.Name = "TXT_FillingDraining_MolecularWeight"
        Me.TXT_FillingDraining_MolecularWeight.Size = New System.Drawing.Size(55, 20)
        Me.TXT_FillingDraining_MolecularWeight.TabIndex = 2
        '
        'OPT_FillingDraining_Other
        '
        Me.OPT_FillingDraining_Other.AutoSize = True
        Me.OPT_FillingDraining_Other.Location = New System.Drawing.Point(19, 42)
        Me.OPT_FillingDraining_Other.Name = "OPT_FillingDraining_Other"
        Me.OPT_FillingDraining_Other.Size = New System.Drawing.Size(51, 17)
        Me.OPT_FillingDraining_Other.TabIndex = 1
        Me.OPT_FillingDraining_Other.TabStop = True
        Me.OPT_FillingDraining_Other.Text = "Other"
        Me.OPT_FillingDraining_Other.UseVisualStyleBackColor = True
        '
        'OPT_FillingDraining_Air
        '
        Me.OPT_FillingDraining_Air.AutoSize = True
        Me.OPT_FillingDraining_Air.Location = New System.Drawing.Point(19, 20)
        Me.OPT_FillingDraining_Air.Name = "OPT_FillingDraining_Air"
        Me.OPT_FillingDraining_Air.Size = New System.Drawing.Size(37, 17)
        Me.OPT_FillingDraining_Air.TabIndex = 0
        Me.OPT_FillingDraining_Air.TabStop = True
        Me.OPT_FillingDraining_Air.Text = "Air"
        Me.OPT_FillingDraining_Air.UseVisualStyleBackColor = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'OPT_EnableCavitation
        '
        Me.OPT_EnableCavitation.AutoSize = True
        Me.OPT_EnableCavitation.Location = New System.Drawing.Point(3, 26)
        Me.OPT_EnableCavitation.Name = "OPT_EnableCavitation"
        Me.OPT_EnableCavitation.Size = New System.Drawing.Size(108, 17)
        Me.OPT_EnableCavitation.TabIndex = 12
        Me.OPT_EnableCavitation.TabStop = True
        Me.OPT_EnableCavitation.Text = "Enable Cavitation"
        Me.OPT_EnableCavitation.UseVisualStyleBackColor = True
        '
        'OPT_NoCavitation
        '
        Me.OPT_NoCavitation.AutoSize = True
        Me.OPT_NoCavitation.Location = New System.Drawing.Point(3, 3)
        Me.OPT_NoCavitation.Name = "OPT_NoCavitation"
        Me.OPT_NoCavitation.Size = New System.Drawing.Size(89, 17)
        Me.OPT_NoCavitation.TabIndex = 11
        Me.OPT_NoCavitation.TabStop = True
        Me.OPT_NoCavitation.Text = "No Cavitation"
        Me.OPT_NoCavitation.UseVisualStyleBackColor = True
        '
        'OPT_EnableFillingDraining
        '
        Me.OPT_EnableFillingDraining.AutoSize = True
        Me.OPT_EnableFillingDraining.Location = New System.Drawing.Point(3, 49)
        Me.OPT_EnableFillingDraining.Name = "OPT_EnableFillingDraining"
        Me.OPT_EnableFillingDraining.Size = New System.Drawing.Size(131, 17)
        Me.OPT_EnableFillingDraining.TabIndex = 13
        Me.OPT_EnableFillingDraining.TabStop = True
        Me.OPT_EnableFillingDraining.Text = "Enable Filling/Draining"
        Me.OPT_EnableFillingDraining.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.OPT_EnableFillingDraining)
        Me.Panel1.Controls.Add(Me.OPT_NoCavitation)
        Me.Panel1.Controls.Add(Me.OPT_EnableCavitation)
        Me.Panel1.Location = New System.Drawing.Point(26, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(185, 67)
        Me.Panel1.TabIndex = 15
        '
        'LBL_FillingDrainingSectioningWarning
        '
        Me.LBL_FillingDrainingSectioningWarning.ForeColor = System.Drawing.Color.Blue
        Me.LBL_FillingDrainingSectioningWarning.LinkArea = New System.Windows.Forms.LinkArea(128, 0)
        Me.LBL_FillingDrainingSectioningWarning.Location = New System.Drawing.Point(308, 201)
        Me.LBL_FillingDrainingSectioningWarning.Name = "LBL_FillingDrainingSectioningWarning"
        Me.LBL_FillingDrainingSectioningWarning.Size = New System.Drawing.Size(303, 113)
        Me.LBL_FillingDrainingSectioningWarning.TabIndex = 41
        Me.LBL_FillingDrainingSectioningWarning.Text = resources.GetString("LBL_FillingDrainingSectioningWarning.Text")
        Me.LBL_FillingDrainingSectioningWarning.UseCompatibleTextRendering = True
        '
        'PNL_ATR
        '
        Me.PNL_ATR.BorderBottom = False
        Me.PNL_ATR.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.PNL_ATR.BorderLeft = False
        Me.PNL_ATR.BorderRight = False
        Me.PNL_ATR.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PNL_ATR.BorderTop = False
        Me.PNL_ATR.BorderUnderHeader = False
        Me.PNL_ATR.Caption = "Artificial Transient Resolution Settings"
        Me.PNL_ATR.CollapsedImage = My.Resources.Resources.chevrondown
        Me.PNL_ATR.Controls.Add(Me.CHK_ATRHalt)
        Me.PNL_ATR.Controls.Add(Me.GRP_PressureTol)
        Me.PNL_ATR.Controls.Add(Me.GRP_BlockIterLimits)
        Me.PNL_ATR.ExpandedHeight = 180
        Me.PNL_ATR.ExpandedImage = My.Resources.Resources.chevronup
        Me.PNL_ATR.ExpandToFillContainer = False
        Me.PNL_ATR.FillHeaderWithButton = True
        Me.PNL_ATR.HasHeader = True
        Me.PNL_ATR.HeaderHeight = 25
        Me.PNL_ATR.HeightMax = 0
        Me.PNL_ATR.HeightMin = 2
        Me.PNL_ATR.IsExpanded = True
        Me.PNL_ATR.Location = New System.Drawing.Point(260, 385)
        Me.PNL_ATR.MinimumSize = New System.Drawing.Size(2, 2)
        Me.PNL_ATR.Name = "PNL_ATR"
        Me.PNL_ATR.Size = New System.Drawing.Size(500, 180)
        Me.PNL_ATR.TabIndex = 40
        Me.PNL_ATR.Text = "AFTPanelXPand"
        '
        'CHK_ATRHalt
        '
        Me.CHK_ATRHalt.AutoSize = True
        Me.CHK_ATRHalt.Location = New System.Drawing.Point(13, 144)
        Me.CHK_ATRHalt.Name = "CHK_ATRHalt"
        Me.CHK_ATRHalt.Size = New System.Drawing.Size(170, 17)
        Me.CHK_ATRHalt.TabIndex = 41
        Me.CHK_ATRHalt.Text = "Halt if Steady State Not Found"
        Me.CHK_ATRHalt.UseVisualStyleBackColor = True
        '
        'GRP_PressureTol
        '
        Me.GRP_PressureTol.Controls.Add(Me.CMB_Pressure_ToleranceType)
        Me.GRP_PressureTol.Controls.Add(Me.TXT_TolerancePressure_Relative_Unit)
        Me.GRP_PressureTol.Controls.Add(Me.TXT_TolerancePressure_Relative)
        Me.GRP_PressureTol.Controls.Add(Me.LBL_TolerancePressure_Absolute)
        Me.GRP_PressureTol.Controls.Add(Me.LBL_TolerancePressure_Relative)
        Me.GRP_PressureTol.Controls.Add(Me.TXT_TolerancePressure_Absolute)
        Me.GRP_PressureTol.Controls.Add(Me.CMB_TolerancePressure_Absolute_Units)
        Me.GRP_PressureTol.Location = New System.Drawing.Point(13, 33)
        Me.GRP_PressureTol.Name = "GRP_PressureTol"
        Me.GRP_PressureTol.Size = New System.Drawing.Size(205, 105)
        Me.GRP_PressureTol.TabIndex = 40
        Me.GRP_PressureTol.TabStop = False
        Me.GRP_PressureTol.Text = "Pressure Tolerance"
        '
        'CMB_Pressure_ToleranceType
        '
        Me.CMB_Pressure_ToleranceType.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_Pressure_ToleranceType.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_Pressure_ToleranceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_Pressure_ToleranceType.FormattingEnabled = True
        Me.CMB_Pressure_ToleranceType.Location = New System.Drawing.Point(14, 23)
        Me.CMB_Pressure_ToleranceType.Name = "CMB_Pressure_ToleranceType"
        Me.CMB_Pressure_ToleranceType.Size = New System.Drawing.Size(153, 21)
        Me.CMB_Pressure_ToleranceType.TabIndex = 10
        '
        'TXT_TolerancePressure_Relative_Unit
        '
        Me.TXT_TolerancePressure_Relative_Unit.AutoSize = True
        Me.TXT_TolerancePressure_Relative_Unit.Location = New System.Drawing.Point(121, 79)
        Me.TXT_TolerancePressure_Relative_Unit.Name = "TXT_TolerancePressure_Relative_Unit"
        Me.TXT_TolerancePressure_Relative_Unit.Size = New System.Drawing.Size(15, 13)
        Me.TXT_TolerancePressure_Relative_Unit.TabIndex = 15
        Me.TXT_TolerancePressure_Relative_Unit.Text = "%"
        '
        'TXT_TolerancePressure_Relative
        '
        Me.TXT_TolerancePressure_Relative.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_TolerancePressure_Relative.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TXT_TolerancePressure_Relative.Location = New System.Drawing.Point(62, 75)
        Me.TXT_TolerancePressure_Relative.Name = "TXT_TolerancePressure_Relative"
        Me.TXT_TolerancePressure_Relative.Size = New System.Drawing.Size(57, 20)
        Me.TXT_TolerancePressure_Relative.TabIndex = 14
        '
        'LBL_TolerancePressure_Absolute
        '
        Me.LBL_TolerancePressure_Absolute.AutoSize = True
        Me.LBL_TolerancePressure_Absolute.Location = New System.Drawing.Point(11, 53)
        Me.LBL_TolerancePressure_Absolute.Name = "LBL_TolerancePressure_Absolute"
        Me.LBL_TolerancePressure_Absolute.Size = New System.Drawing.Size(51, 13)
        Me.LBL_TolerancePressure_Absolute.TabIndex = 9
        Me.LBL_TolerancePressure_Absolute.Text = "Absolute:"
        '
        'LBL_TolerancePressure_Relative
        '
        Me.LBL_TolerancePressure_Relative.AutoSize = True
        Me.LBL_TolerancePressure_Relative.Location = New System.Drawing.Point(11, 78)
        Me.LBL_TolerancePressure_Relative.Name = "LBL_TolerancePressure_Relative"
        Me.LBL_TolerancePressure_Relative.Size = New System.Drawing.Size(49, 13)
        Me.LBL_TolerancePressure_Relative.TabIndex = 13
        Me.LBL_TolerancePressure_Relative.Text = "Relative:"
        '
        'TXT_TolerancePressure_Absolute
        '
        Me.TXT_TolerancePressure_Absolute.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_TolerancePressure_Absolute.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TXT_TolerancePressure_Absolute.Location = New System.Drawing.Point(62, 50)
        Me.TXT_TolerancePressure_Absolute.Name = "TXT_TolerancePressure_Absolute"
        Me.TXT_TolerancePressure_Absolute.Size = New System.Drawing.Size(57, 20)
        Me.TXT_TolerancePressure_Absolute.TabIndex = 11
        '
        'CMB_TolerancePressure_Absolute_Units
        '
        Me.CMB_TolerancePressure_Absolute_Units.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_TolerancePressure_Absolute_Units.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_TolerancePressure_Absolute_Units.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_TolerancePressure_Absolute_Units.FormattingEnabled = True
        Me.CMB_TolerancePressure_Absolute_Units.Location = New System.Drawing.Point(124, 50)
        Me.CMB_TolerancePressure_Absolute_Units.Name = "CMB_TolerancePressure_Absolute_Units"
        Me.CMB_TolerancePressure_Absolute_Units.Size = New System.Drawing.Size(73, 21)
        Me.CMB_TolerancePressure_Absolute_Units.TabIndex = 12
        '
        'GRP_BlockIterLimits
        '
        Me.GRP_BlockIterLimits.Controls.Add(Me.LBL_StepsPerBlock)
        Me.GRP_BlockIterLimits.Controls.Add(Me.TXT_StepsPerBlock)
        Me.GRP_BlockIterLimits.Controls.Add(Me.LBL_SuccessiveBlocksRequired)
        Me.GRP_BlockIterLimits.Controls.Add(Me.TXT_SuccessiveBlocksRequired)
        Me.GRP_BlockIterLimits.Controls.Add(Me.LBL_MaxNumberOfBlocks)
        Me.GRP_BlockIterLimits.Controls.Add(Me.TXT_MaxNumberOfBlocks)
        Me.GRP_BlockIterLimits.Location = New System.Drawing.Point(228, 33)
        Me.GRP_BlockIterLimits.Name = "GRP_BlockIterLimits"
        Me.GRP_BlockIterLimits.Size = New System.Drawing.Size(239, 105)
        Me.GRP_BlockIterLimits.TabIndex = 29
        Me.GRP_BlockIterLimits.TabStop = False
        Me.GRP_BlockIterLimits.Text = "Iteration Limits"
        '
        'LBL_StepsPerBlock
        '
        Me.LBL_StepsPerBlock.AutoSize = True
        Me.LBL_StepsPerBlock.Location = New System.Drawing.Point(14, 46)
        Me.LBL_StepsPerBlock.Name = "LBL_StepsPerBlock"
        Me.LBL_StepsPerBlock.Size = New System.Drawing.Size(108, 13)
        Me.LBL_StepsPerBlock.TabIndex = 12
        Me.LBL_StepsPerBlock.Text = "Time steps per block:"
        '
        'TXT_StepsPerBlock
        '
        Me.TXT_StepsPerBlock.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_StepsPerBlock.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_StepsPerBlock.Location = New System.Drawing.Point(159, 43)
        Me.TXT_StepsPerBlock.Name = "TXT_StepsPerBlock"
        Me.TXT_StepsPerBlock.Size = New System.Drawing.Size(57, 20)
        Me.TXT_StepsPerBlock.TabIndex = 13
        '
        'LBL_SuccessiveBlocksRequired
        '
        Me.LBL_SuccessiveBlocksRequired.AutoSize = True
        Me.LBL_SuccessiveBlocksRequired.Location = New System.Drawing.Point(14, 72)
        Me.LBL_SuccessiveBlocksRequired.Name = "LBL_SuccessiveBlocksRequired"
        Me.LBL_SuccessiveBlocksRequired.Size = New System.Drawing.Size(140, 13)
        Me.LBL_SuccessiveBlocksRequired.TabIndex = 10
        Me.LBL_SuccessiveBlocksRequired.Text = "Successive blocks required:"
        '
        'TXT_SuccessiveBlocksRequired
        '
        Me.TXT_SuccessiveBlocksRequired.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_SuccessiveBlocksRequired.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_SuccessiveBlocksRequired.Location = New System.Drawing.Point(159, 69)
        Me.TXT_SuccessiveBlocksRequired.Name = "TXT_SuccessiveBlocksRequired"
        Me.TXT_SuccessiveBlocksRequired.Size = New System.Drawing.Size(57, 20)
        Me.TXT_SuccessiveBlocksRequired.TabIndex = 11
        '
        'LBL_MaxNumberOfBlocks
        '
        Me.LBL_MaxNumberOfBlocks.AutoSize = True
        Me.LBL_MaxNumberOfBlocks.Location = New System.Drawing.Point(14, 21)
        Me.LBL_MaxNumberOfBlocks.Name = "LBL_MaxNumberOfBlocks"
        Me.LBL_MaxNumberOfBlocks.Size = New System.Drawing.Size(138, 13)
        Me.LBL_MaxNumberOfBlocks.TabIndex = 8
        Me.LBL_MaxNumberOfBlocks.Text = "Maximum number of blocks:"
        '
        'TXT_MaxNumberOfBlocks
        '
        Me.TXT_MaxNumberOfBlocks.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_MaxNumberOfBlocks.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_MaxNumberOfBlocks.Location = New System.Drawing.Point(159, 18)
        Me.TXT_MaxNumberOfBlocks.Name = "TXT_MaxNumberOfBlocks"
        Me.TXT_MaxNumberOfBlocks.Size = New System.Drawing.Size(57, 20)
        Me.TXT_MaxNumberOfBlocks.TabIndex = 9
        '
        'CMB_FillingDraining_CompressionProcess
        '
        Me.CMB_FillingDraining_CompressionProcess.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_FillingDraining_CompressionProcess.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_FillingDraining_CompressionProcess.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_FillingDraining_CompressionProcess.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CMB_FillingDraining_CompressionProcess.Location = New System.Drawing.Point(187, 67)
        Me.CMB_FillingDraining_CompressionProcess.Name = "CMB_FillingDraining_CompressionProcess"
        Me.CMB_FillingDraining_CompressionProcess.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMB_FillingDraining_CompressionProcess.Size = New System.Drawing.Size(116, 21)
        Me.CMB_FillingDraining_CompressionProcess.TabIndex = 10
        '
        'Xpand_AdvancedCavitationOpts
        '
        Me.Xpand_AdvancedCavitationOpts.BorderBottom = False
        Me.Xpand_AdvancedCavitationOpts.BorderColor = System.Drawing.SystemColors.ControlDark
        Me.Xpand_AdvancedCavitationOpts.BorderLeft = False
        Me.Xpand_AdvancedCavitationOpts.BorderRight = False
        Me.Xpand_AdvancedCavitationOpts.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Xpand_AdvancedCavitationOpts.BorderTop = False
        Me.Xpand_AdvancedCavitationOpts.BorderUnderHeader = False
        Me.Xpand_AdvancedCavitationOpts.Caption = "Advanced Cavitation Options"
        Me.Xpand_AdvancedCavitationOpts.CollapsedImage = My.Resources.Resources.chevrondown
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.LBL_NumericalInfo)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.TXT_Psi)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.LBL_Psi)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.TXT_VoidFraction)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.LBL_VoidFractionPressure)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.TXT_VoidFractionPressure)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.LBL_VoidFraction)
        Me.Xpand_AdvancedCavitationOpts.Controls.Add(Me.CMB_VoidFractionPressureUnits)
        Me.Xpand_AdvancedCavitationOpts.ExpandedHeight = 198
        Me.Xpand_AdvancedCavitationOpts.ExpandedImage = My.Resources.Resources.chevronup
        Me.Xpand_AdvancedCavitationOpts.ExpandToFillContainer = False
        Me.Xpand_AdvancedCavitationOpts.FillHeaderWithButton = True
        Me.Xpand_AdvancedCavitationOpts.HasHeader = True
        Me.Xpand_AdvancedCavitationOpts.HeaderHeight = 25
        Me.Xpand_AdvancedCavitationOpts.HeightMax = 0
        Me.Xpand_AdvancedCavitationOpts.HeightMin = 0
        Me.Xpand_AdvancedCavitationOpts.IsExpanded = True
        Me.Xpand_AdvancedCavitationOpts.Location = New System.Drawing.Point(16, 47)
        Me.Xpand_AdvancedCavitationOpts.Name = "Xpand_AdvancedCavitationOpts"
        Me.Xpand_AdvancedCavitationOpts.Size = New System.Drawing.Size(239, 198)
        Me.Xpand_AdvancedCavitationOpts.TabIndex = 8
        Me.Xpand_AdvancedCavitationOpts.Text = "AFTPanelXPand"
        '
        'LBL_NumericalInfo
        '
        Me.LBL_NumericalInfo.BackColor = System.Drawing.Color.Transparent
        Me.LBL_NumericalInfo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LBL_NumericalInfo.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_NumericalInfo.ForeColor = System.Drawing.Color.Red
        Me.LBL_NumericalInfo.Location = New System.Drawing.Point(3, 132)
        Me.LBL_NumericalInfo.Name = "LBL_NumericalInfo"
        Me.LBL_NumericalInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_NumericalInfo.Size = New System.Drawing.Size(225, 59)
        Me.LBL_NumericalInfo.TabIndex = 15
        Me.LBL_NumericalInfo.Text = "CAUTION: These parameters should not be changed unless the user understands their" &
    " purpose. Consult the Help System for information."
        '
        'TXT_Psi
        '
        Me.TXT_Psi.AcceptsReturn = True
        Me.TXT_Psi.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_Psi.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_Psi.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_Psi.Location = New System.Drawing.Point(120, 28)
        Me.TXT_Psi.MaxLength = 0
        Me.TXT_Psi.Name = "TXT_Psi"
        Me.TXT_Psi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_Psi.Size = New System.Drawing.Size(66, 20)
        Me.TXT_Psi.TabIndex = 3
        '
        'LBL_Psi
        '
        Me.LBL_Psi.BackColor = System.Drawing.Color.Transparent
        Me.LBL_Psi.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_Psi.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_Psi.Location = New System.Drawing.Point(6, 33)
        Me.LBL_Psi.Name = "LBL_Psi"
        Me.LBL_Psi.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_Psi.Size = New System.Drawing.Size(110, 19)
        Me.LBL_Psi.TabIndex = 2
        Me.LBL_Psi.Text = "Psi (&weighting factor):"
        '
        'TXT_VoidFraction
        '
        Me.TXT_VoidFraction.AcceptsReturn = True
        Me.TXT_VoidFraction.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_VoidFraction.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_VoidFraction.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_VoidFraction.Location = New System.Drawing.Point(120, 52)
        Me.TXT_VoidFraction.MaxLength = 0
        Me.TXT_VoidFraction.Name = "TXT_VoidFraction"
        Me.TXT_VoidFraction.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_VoidFraction.Size = New System.Drawing.Size(66, 20)
        Me.TXT_VoidFraction.TabIndex = 5
        '
        'LBL_VoidFractionPressure
        '
        Me.LBL_VoidFractionPressure.BackColor = System.Drawing.Color.Transparent
        Me.LBL_VoidFractionPressure.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_VoidFractionPressure.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_VoidFractionPressure.Location = New System.Drawing.Point(6, 78)
        Me.LBL_VoidFractionPressure.Name = "LBL_VoidFractionPressure"
        Me.LBL_VoidFractionPressure.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_VoidFractionPressure.Size = New System.Drawing.Size(173, 19)
        Me.LBL_VoidFractionPressure.TabIndex = 6
        Me.LBL_VoidFractionPressure.Text = "Void Fra&ction Reference Pressure:"
        '
        'TXT_VoidFractionPressure
        '
        Me.TXT_VoidFractionPressure.AcceptsReturn = True
        Me.TXT_VoidFractionPressure.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_VoidFractionPressure.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_VoidFractionPressure.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_VoidFractionPressure.Location = New System.Drawing.Point(20, 100)
        Me.TXT_VoidFractionPressure.MaxLength = 0
        Me.TXT_VoidFractionPressure.Name = "TXT_VoidFractionPressure"
        Me.TXT_VoidFractionPressure.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_VoidFractionPressure.Size = New System.Drawing.Size(66, 20)
        Me.TXT_VoidFractionPressure.TabIndex = 7
        '
        'LBL_VoidFraction
        '
        Me.LBL_VoidFraction.BackColor = System.Drawing.Color.Transparent
        Me.LBL_VoidFraction.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_VoidFraction.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_VoidFraction.Location = New System.Drawing.Point(6, 55)
        Me.LBL_VoidFraction.Name = "LBL_VoidFraction"
        Me.LBL_VoidFraction.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_VoidFraction.Size = New System.Drawing.Size(99, 17)
        Me.LBL_VoidFraction.TabIndex = 4
        Me.LBL_VoidFraction.Text = "I&nitial Void Fraction:"
        '
        'CMB_VoidFractionPressureUnits
        '
        Me.CMB_VoidFractionPressureUnits.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_VoidFractionPressureUnits.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_VoidFractionPressureUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_VoidFractionPressureUnits.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CMB_VoidFractionPressureUnits.Location = New System.Drawing.Point(95, 99)
        Me.CMB_VoidFractionPressureUnits.Name = "CMB_VoidFractionPressureUnits"
        Me.CMB_VoidFractionPressureUnits.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMB_VoidFractionPressureUnits.Size = New System.Drawing.Size(91, 21)
        Me.CMB_VoidFractionPressureUnits.TabIndex = 8
        '
        'CMB_CavitationModel
        '
        Me.CMB_CavitationModel.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_CavitationModel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_CavitationModel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_CavitationModel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CMB_CavitationModel.Location = New System.Drawing.Point(57, 20)
        Me.CMB_CavitationModel.Name = "CMB_CavitationModel"
        Me.CMB_CavitationModel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMB_CavitationModel.Size = New System.Drawing.Size(198, 21)
        Me.CMB_CavitationModel.TabIndex = 1
        '
        'AS_CavitationUC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LBL_FillingDrainingSectioningWarning)
        Me.Controls.Add(Me.PNL_ATR)
        Me.Controls.Add(Me.FRM_FillingDraining)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.FRM_RunTime)
        Me.Controls.Add(Me.FRM_FileSize)
        Me.Controls.Add(Me.FRM_Cavitation)
        Me.MinimumSize = New System.Drawing.Size(400, 275)
        Me.Name = "AS_CavitationUC"
        Me.Size = New System.Drawing.Size(763, 589)
        Me.FRM_Cavitation.ResumeLayout(False)
        Me.FRM_RunTime.ResumeLayout(False)
        Me.FRM_FileSize.ResumeLayout(False)
        Me.FRM_FillingDraining.ResumeLayout(False)
        Me.FRM_FillingDraining.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PNL_ATR.ResumeLayout(False)
        Me.PNL_ATR.PerformLayout()
        Me.GRP_PressureTol.ResumeLayout(False)
        Me.GRP_PressureTol.PerformLayout()
        Me.GRP_BlockIterLimits.ResumeLayout(False)
        Me.GRP_BlockIterLimits.PerformLayout()
        Me.Xpand_AdvancedCavitationOpts.ResumeLayout(False)
        Me.Xpand_AdvancedCavitationOpts.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents FRM_Cavitation As System.Windows.Forms.GroupBox
    Public WithEvents CMB_CavitationModel As AFTComboBox
    Public WithEvents TXT_Psi As System.Windows.Forms.TextBox
    Public WithEvents TXT_VoidFraction As System.Windows.Forms.TextBox
    Public WithEvents TXT_VoidFractionPressure As System.Windows.Forms.TextBox
    Public WithEvents CMB_VoidFractionPressureUnits As AFTUnitComboBox
    Public WithEvents LBL_CavitationModel As System.Windows.Forms.Label
    Public WithEvents LBL_Psi As System.Windows.Forms.Label
    Public WithEvents LBL_VoidFraction As System.Windows.Forms.Label
    Public WithEvents LBL_VoidFractionPressure As System.Windows.Forms.Label
    Public WithEvents FRM_RunTime As System.Windows.Forms.GroupBox
    Public WithEvents LBL_RunTime As System.Windows.Forms.Label
    Public WithEvents LBL_RunTimeHeader As System.Windows.Forms.Label
    Public WithEvents FRM_FileSize As System.Windows.Forms.GroupBox
    Public WithEvents LBL_OutputFileSizeHeader As System.Windows.Forms.Label
    Public WithEvents LBL_OutputFileSize As System.Windows.Forms.Label
    Friend WithEvents Xpand_AdvancedCavitationOpts As AFTPanelXpand
    Public WithEvents LBL_NumericalInfo As System.Windows.Forms.Label
    Friend WithEvents FRM_FillingDraining As System.Windows.Forms.GroupBox
    Friend WithEvents LBL_FillingDraining_PolytropicConstant As System.Windows.Forms.Label
    Friend WithEvents LBL_FillingDraining_MolecularWeight As System.Windows.Forms.Label
    Friend WithEvents TXT_FillingDraining_MolecularWeight As System.Windows.Forms.TextBox
    Friend WithEvents OPT_FillingDraining_Other As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_FillingDraining_Air As System.Windows.Forms.RadioButton
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents TXT_FillingDraining_PolytropicConstant As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TXT_FillingDraining_IsentropicExpansionFactor As System.Windows.Forms.TextBox
    Friend WithEvents LBL_FillingDraining_IsentropicExpansionFactor As System.Windows.Forms.Label
    Public WithEvents CMB_FillingDraining_CompressionProcess As AFTComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents OPT_EnableCavitation As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_NoCavitation As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_EnableFillingDraining As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PNL_ATR As AFTPanelXpand
    Friend WithEvents GRP_PressureTol As System.Windows.Forms.GroupBox
    Friend WithEvents CMB_Pressure_ToleranceType As AFTComboBox
    Friend WithEvents TXT_TolerancePressure_Relative_Unit As Label
    Friend WithEvents TXT_TolerancePressure_Relative As TextBox
    Friend WithEvents LBL_TolerancePressure_Absolute As Label
    Friend WithEvents LBL_TolerancePressure_Relative As Label
    Friend WithEvents TXT_TolerancePressure_Absolute As TextBox
    Friend WithEvents CMB_TolerancePressure_Absolute_Units As AFTUnitComboBox
    Friend WithEvents GRP_BlockIterLimits As GroupBox
    Friend WithEvents LBL_StepsPerBlock As Label
    Friend WithEvents TXT_StepsPerBlock As TextBox
    Friend WithEvents LBL_SuccessiveBlocksRequired As Label
    Friend WithEvents TXT_SuccessiveBlocksRequired As TextBox
    Friend WithEvents LBL_MaxNumberOfBlocks As Label
    Friend WithEvents TXT_MaxNumberOfBlocks As TextBox
    Friend WithEvents CHK_ATRHalt As CheckBox
    Friend WithEvents LBL_FillingDrainingSectioningWarning As LinkLabel
End Class
