<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AS_Sectioning_bUC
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
        Me.TXT_MaxAllowedAbsPercentVariance = New System.Windows.Forms.TextBox()
        Me.TTP_InputInvalid = New System.Windows.Forms.ToolTip(Me.components)
        Me.GRP_Mode = New System.Windows.Forms.GroupBox()
        Me.CHK_ShowDetails = New System.Windows.Forms.CheckBox()
        Me.TXT_FixedTimeStepVariance = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_FixedCountVariance = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_AutoMaxVariance = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_AutoSectionCount = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_FixedCountSectionCount = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_FixedTimeStepSectionCount = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_AutoTimeStep = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_FixedCountTimeStep = New DevExpress.XtraEditors.TextEdit()
        Me.TXT_FixedTimeStepTimeStep = New DevExpress.XtraEditors.TextEdit()
        Me.LBL_SectionCounts = New System.Windows.Forms.Label()
        Me.LBL_Note = New DevExpress.XtraEditors.LabelControl()
        Me.LBL_Variances = New System.Windows.Forms.Label()
        Me.LBL_TimeSteps = New System.Windows.Forms.Label()
        Me.OPT_ModeSpecifiedTimeStep = New System.Windows.Forms.RadioButton()
        Me.PIC_HelpModes = New System.Windows.Forms.PictureBox()
        Me.OPT_ModeAutomatic = New System.Windows.Forms.RadioButton()
        Me.OPT_ModeSpecifiedSectioning = New System.Windows.Forms.RadioButton()
        Me.GRP_Variance = New System.Windows.Forms.GroupBox()
        Me.OPT_VarianceUserDefined = New System.Windows.Forms.RadioButton()
        Me.OPT_Variance10Percent = New System.Windows.Forms.RadioButton()
        Me.PIC_HelpVariance = New System.Windows.Forms.PictureBox()
        Me.LBL_MaxAllowVarianceUnits = New System.Windows.Forms.Label()
        Me.BTN_ImpulseDefault = New System.Windows.Forms.Button()
        Me.BTN_UserDefault = New System.Windows.Forms.Button()
        Me.BTN_SetAsDefault = New System.Windows.Forms.Button()
        Me.GRP_JoinPipesJunctions = New System.Windows.Forms.GroupBox()
        Me.PIC_HelpJoin = New System.Windows.Forms.PictureBox()
        Me.BTN_JoinPipesJunctions = New System.Windows.Forms.Button()
        Me.LBL_NumberOfJoinableJunctions = New System.Windows.Forms.Label()
        Me.LayoutControl = New DevExpress.XtraLayout.LayoutControl()
        Me.GRD_Detail = New DevExpress.XtraGrid.GridControl()
        Me.VIEW_Detail = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.Root = New DevExpress.XtraLayout.LayoutControlGroup()
        Me.LAY_DetailGrid = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_Mode = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_Variance = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_Join = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_TopSpace = New DevExpress.XtraLayout.EmptySpaceItem()
        Me.LAY_ImpulseDefaults = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_UserDefaults = New DevExpress.XtraLayout.LayoutControlItem()
        Me.LAY_SetAsDefaults = New DevExpress.XtraLayout.LayoutControlItem()
        Me.GRP_Mode.SuspendLayout()
        CType(Me.TXT_FixedTimeStepVariance.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_FixedCountVariance.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_AutoMaxVariance.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_AutoSectionCount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_FixedCountSectionCount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_FixedTimeStepSectionCount.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_AutoTimeStep.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_FixedCountTimeStep.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TXT_FixedTimeStepTimeStep.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PIC_HelpModes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GRP_Variance.SuspendLayout()
        CType(Me.PIC_HelpVariance, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GRP_JoinPipesJunctions.SuspendLayout()
        CType(Me.PIC_HelpJoin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LayoutControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.LayoutControl.SuspendLayout()
        CType(Me.GRD_Detail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.VIEW_Detail, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Root, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_DetailGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_Mode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_Variance, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_Join, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_TopSpace, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_ImpulseDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_UserDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LAY_SetAsDefaults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TXT_MaxAllowedAbsPercentVariance
        '
        Me.TXT_MaxAllowedAbsPercentVariance.Location = New System.Drawing.Point(206, 18)
        Me.TXT_MaxAllowedAbsPercentVariance.Name = "TXT_MaxAllowedAbsPercentVariance"
        Me.TXT_MaxAllowedAbsPercentVariance.Size = New System.Drawing.Size(33, 20)
        Me.TXT_MaxAllowedAbsPercentVariance.TabIndex = 42
        Me.TXT_MaxAllowedAbsPercentVariance.Text = "10"
        '
        'GRP_Mode
        '
        Me.GRP_Mode.Controls.Add(Me.CHK_ShowDetails)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedTimeStepVariance)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedCountVariance)
        Me.GRP_Mode.Controls.Add(Me.TXT_AutoMaxVariance)
        Me.GRP_Mode.Controls.Add(Me.TXT_AutoSectionCount)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedCountSectionCount)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedTimeStepSectionCount)
        Me.GRP_Mode.Controls.Add(Me.TXT_AutoTimeStep)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedCountTimeStep)
        Me.GRP_Mode.Controls.Add(Me.TXT_FixedTimeStepTimeStep)
        Me.GRP_Mode.Controls.Add(Me.LBL_SectionCounts)
        Me.GRP_Mode.Controls.Add(Me.LBL_Note)
        Me.GRP_Mode.Controls.Add(Me.LBL_Variances)
        Me.GRP_Mode.Controls.Add(Me.LBL_TimeSteps)
        Me.GRP_Mode.Controls.Add(Me.OPT_ModeSpecifiedTimeStep)
        Me.GRP_Mode.Controls.Add(Me.PIC_HelpModes)
        Me.GRP_Mode.Controls.Add(Me.OPT_ModeAutomatic)
        Me.GRP_Mode.Controls.Add(Me.OPT_ModeSpecifiedSectioning)
        Me.GRP_Mode.Location = New System.Drawing.Point(12, 62)
        Me.GRP_Mode.Name = "GRP_Mode"
        Me.GRP_Mode.Size = New System.Drawing.Size(706, 116)
        Me.GRP_Mode.TabIndex = 57
        Me.GRP_Mode.TabStop = False
        Me.GRP_Mode.Text = "Sectioning Mode"
        '
        'CHK_ShowDetails
        '
        Me.CHK_ShowDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CHK_ShowDetails.AutoSize = True
        Me.CHK_ShowDetails.Checked = True
        Me.CHK_ShowDetails.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CHK_ShowDetails.Location = New System.Drawing.Point(591, 12)
        Me.CHK_ShowDetails.Name = "CHK_ShowDetails"
        Me.CHK_ShowDetails.Size = New System.Drawing.Size(88, 17)
        Me.CHK_ShowDetails.TabIndex = 67
        Me.CHK_ShowDetails.Text = "Show Details"
        Me.CHK_ShowDetails.UseVisualStyleBackColor = True
        '
        'TXT_FixedTimeStepVariance
        '
        Me.TXT_FixedTimeStepVariance.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedTimeStepVariance.EditValue = "10"
        Me.TXT_FixedTimeStepVariance.Location = New System.Drawing.Point(315, 86)
        Me.TXT_FixedTimeStepVariance.Name = "TXT_FixedTimeStepVariance"
        Me.TXT_FixedTimeStepVariance.Properties.DisplayFormat.FormatString = "P4"
        Me.TXT_FixedTimeStepVariance.Properties.ReadOnly = True
        Me.TXT_FixedTimeStepVariance.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedTimeStepVariance.TabIndex = 198
        '
        'TXT_FixedCountVariance
        '
        Me.TXT_FixedCountVariance.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedCountVariance.EditValue = "10"
        Me.TXT_FixedCountVariance.Location = New System.Drawing.Point(315, 63)
        Me.TXT_FixedCountVariance.Name = "TXT_FixedCountVariance"
        Me.TXT_FixedCountVariance.Properties.DisplayFormat.FormatString = "P4"
        Me.TXT_FixedCountVariance.Properties.ReadOnly = True
        Me.TXT_FixedCountVariance.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedCountVariance.TabIndex = 197
        '
        'TXT_AutoMaxVariance
        '
        Me.TXT_AutoMaxVariance.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_AutoMaxVariance.EditValue = "10"
        Me.TXT_AutoMaxVariance.Location = New System.Drawing.Point(315, 40)
        Me.TXT_AutoMaxVariance.Name = "TXT_AutoMaxVariance"
        Me.TXT_AutoMaxVariance.Properties.DisplayFormat.FormatString = "P4"
        Me.TXT_AutoMaxVariance.Properties.ReadOnly = True
        Me.TXT_AutoMaxVariance.Size = New System.Drawing.Size(90, 20)
        Me.TXT_AutoMaxVariance.TabIndex = 196
        '
        'TXT_AutoSectionCount
        '
        Me.TXT_AutoSectionCount.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_AutoSectionCount.EditValue = "1"
        Me.TXT_AutoSectionCount.Location = New System.Drawing.Point(115, 40)
        Me.TXT_AutoSectionCount.Name = "TXT_AutoSectionCount"
        Me.TXT_AutoSectionCount.Properties.MaskSettings.Set("MaskManagerType", GetType(DevExpress.Data.Mask.NumericMaskManager))
        Me.TXT_AutoSectionCount.Properties.MaskSettings.Set("mask", "d")
        Me.TXT_AutoSectionCount.Properties.ReadOnly = True
        Me.TXT_AutoSectionCount.Size = New System.Drawing.Size(90, 20)
        Me.TXT_AutoSectionCount.TabIndex = 195
        '
        'TXT_FixedCountSectionCount
        '
        Me.TXT_FixedCountSectionCount.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedCountSectionCount.EditValue = "1"
        Me.TXT_FixedCountSectionCount.Location = New System.Drawing.Point(115, 63)
        Me.TXT_FixedCountSectionCount.Name = "TXT_FixedCountSectionCount"
        Me.TXT_FixedCountSectionCount.Properties.MaskSettings.Set("MaskManagerType", GetType(DevExpress.Data.Mask.NumericMaskManager))
        Me.TXT_FixedCountSectionCount.Properties.MaskSettings.Set("MaskManagerSignature", "allowNull=False")
        Me.TXT_FixedCountSectionCount.Properties.MaskSettings.Set("mask", "d")
        Me.TXT_FixedCountSectionCount.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedCountSectionCount.TabIndex = 194
        '
        'TXT_FixedTimeStepSectionCount
        '
        Me.TXT_FixedTimeStepSectionCount.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedTimeStepSectionCount.EditValue = "1"
        Me.TXT_FixedTimeStepSectionCount.Location = New System.Drawing.Point(115, 86)
        Me.TXT_FixedTimeStepSectionCount.Name = "TXT_FixedTimeStepSectionCount"
        Me.TXT_FixedTimeStepSectionCount.Properties.MaskSettings.Set("MaskManagerType", GetType(DevExpress.Data.Mask.NumericMaskManager))
        Me.TXT_FixedTimeStepSectionCount.Properties.MaskSettings.Set("MaskManagerSignature", "allowNull=False")
        Me.TXT_FixedTimeStepSectionCount.Properties.MaskSettings.Set("mask", "d")
        Me.TXT_FixedTimeStepSectionCount.Properties.ReadOnly = True
        Me.TXT_FixedTimeStepSectionCount.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedTimeStepSectionCount.TabIndex = 193
        '
        'TXT_AutoTimeStep
        '
        Me.TXT_AutoTimeStep.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_AutoTimeStep.EditValue = "1"
        Me.TXT_AutoTimeStep.Location = New System.Drawing.Point(215, 40)
        Me.TXT_AutoTimeStep.Name = "TXT_AutoTimeStep"
        Me.TXT_AutoTimeStep.Properties.ReadOnly = True
        Me.TXT_AutoTimeStep.Size = New System.Drawing.Size(90, 20)
        Me.TXT_AutoTimeStep.TabIndex = 192
        '
        'TXT_FixedCountTimeStep
        '
        Me.TXT_FixedCountTimeStep.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedCountTimeStep.EditValue = "1"
        Me.TXT_FixedCountTimeStep.Location = New System.Drawing.Point(215, 63)
        Me.TXT_FixedCountTimeStep.Name = "TXT_FixedCountTimeStep"
        Me.TXT_FixedCountTimeStep.Properties.ReadOnly = True
        Me.TXT_FixedCountTimeStep.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedCountTimeStep.TabIndex = 191
        '
        'TXT_FixedTimeStepTimeStep
        '
        Me.TXT_FixedTimeStepTimeStep.Cursor = System.Windows.Forms.Cursors.Default
        Me.TXT_FixedTimeStepTimeStep.EditValue = "0.0001"
        Me.TXT_FixedTimeStepTimeStep.Location = New System.Drawing.Point(215, 86)
        Me.TXT_FixedTimeStepTimeStep.Name = "TXT_FixedTimeStepTimeStep"
        Me.TXT_FixedTimeStepTimeStep.Properties.MaskSettings.Set("MaskManagerType", GetType(DevExpress.Data.Mask.NumericMaskManager))
        Me.TXT_FixedTimeStepTimeStep.Properties.MaskSettings.Set("MaskManagerSignature", "allowNull=False")
        Me.TXT_FixedTimeStepTimeStep.Size = New System.Drawing.Size(90, 20)
        Me.TXT_FixedTimeStepTimeStep.TabIndex = 190
        '
        'LBL_SectionCounts
        '
        Me.LBL_SectionCounts.AutoSize = True
        Me.LBL_SectionCounts.Location = New System.Drawing.Point(115, 12)
        Me.LBL_SectionCounts.Name = "LBL_SectionCounts"
        Me.LBL_SectionCounts.Size = New System.Drawing.Size(80, 26)
        Me.LBL_SectionCounts.TabIndex = 188
        Me.LBL_SectionCounts.Text = "Control (P9999)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Section Count"
        '
        'LBL_Note
        '
        Me.LBL_Note.AllowHtmlString = True
        Me.LBL_Note.Appearance.ForeColor = System.Drawing.Color.Black
        Me.LBL_Note.Appearance.Options.UseForeColor = True
        Me.LBL_Note.Appearance.Options.UseTextOptions = True
        Me.LBL_Note.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Top
        Me.LBL_Note.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        Me.LBL_Note.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.LBL_Note.Location = New System.Drawing.Point(415, 33)
        Me.LBL_Note.Name = "LBL_Note"
        Me.LBL_Note.Size = New System.Drawing.Size(285, 71)
        Me.LBL_Note.TabIndex = 187
        Me.LBL_Note.Text = "The selected time step results in a run time <b>8.92x</b> longer than Automatic se" & _
    "lection." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The selected t" & _
    "ime step results in a variance of <b>100.00%</b>, which exceeds the specified lim" & _
    "it."
        '
        'LBL_Variances
        '
        Me.LBL_Variances.AutoSize = True
        Me.LBL_Variances.Location = New System.Drawing.Point(315, 12)
        Me.LBL_Variances.Name = "LBL_Variances"
        Me.LBL_Variances.Size = New System.Drawing.Size(93, 26)
        Me.LBL_Variances.TabIndex = 180
        Me.LBL_Variances.Text = "Maximum " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Absolute Variance"
        '
        'LBL_TimeSteps
        '
        Me.LBL_TimeSteps.AutoSize = True
        Me.LBL_TimeSteps.Location = New System.Drawing.Point(215, 12)
        Me.LBL_TimeSteps.Name = "LBL_TimeSteps"
        Me.LBL_TimeSteps.Size = New System.Drawing.Size(55, 26)
        Me.LBL_TimeSteps.TabIndex = 176
        Me.LBL_TimeSteps.Text = "Time Step" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(seconds)"
        '
        'OPT_ModeSpecifiedTimeStep
        '
        Me.OPT_ModeSpecifiedTimeStep.AutoSize = True
        Me.OPT_ModeSpecifiedTimeStep.Location = New System.Drawing.Point(10, 88)
        Me.OPT_ModeSpecifiedTimeStep.Name = "OPT_ModeSpecifiedTimeStep"
        Me.OPT_ModeSpecifiedTimeStep.Size = New System.Drawing.Size(104, 17)
        Me.OPT_ModeSpecifiedTimeStep.TabIndex = 162
        Me.OPT_ModeSpecifiedTimeStep.Text = "Fixed Time Step:"
        Me.OPT_ModeSpecifiedTimeStep.UseVisualStyleBackColor = True
        '
        'PIC_HelpModes
        '
        Me.PIC_HelpModes.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PIC_HelpModes.BackColor = System.Drawing.SystemColors.Control
        Me.PIC_HelpModes.Image = My.Resources.Resources.ti_tb_Help_OptAssistant
        Me.PIC_HelpModes.Location = New System.Drawing.Point(686, 10)
        Me.PIC_HelpModes.Name = "PIC_HelpModes"
        Me.PIC_HelpModes.Size = New System.Drawing.Size(16, 16)
        Me.PIC_HelpModes.TabIndex = 160
        Me.PIC_HelpModes.TabStop = False
        '
        'OPT_ModeAutomatic
        '
        Me.OPT_ModeAutomatic.AutoSize = True
        Me.OPT_ModeAutomatic.Checked = True
        Me.OPT_ModeAutomatic.Location = New System.Drawing.Point(10, 42)
        Me.OPT_ModeAutomatic.Name = "OPT_ModeAutomatic"
        Me.OPT_ModeAutomatic.Size = New System.Drawing.Size(75, 17)
        Me.OPT_ModeAutomatic.TabIndex = 2
        Me.OPT_ModeAutomatic.TabStop = True
        Me.OPT_ModeAutomatic.Text = "Automatic:"
        Me.OPT_ModeAutomatic.UseVisualStyleBackColor = True
        '
        'OPT_ModeSpecifiedSectioning
        '
        Me.OPT_ModeSpecifiedSectioning.AutoSize = True
        Me.OPT_ModeSpecifiedSectioning.Location = New System.Drawing.Point(10, 65)
        Me.OPT_ModeSpecifiedSectioning.Name = "OPT_ModeSpecifiedSectioning"
        Me.OPT_ModeSpecifiedSectioning.Size = New System.Drawing.Size(84, 17)
        Me.OPT_ModeSpecifiedSectioning.TabIndex = 1
        Me.OPT_ModeSpecifiedSectioning.Text = "Fixed Count:"
        Me.OPT_ModeSpecifiedSectioning.UseVisualStyleBackColor = True
        '
        'GRP_Variance
        '
        Me.GRP_Variance.Controls.Add(Me.OPT_VarianceUserDefined)
        Me.GRP_Variance.Controls.Add(Me.OPT_Variance10Percent)
        Me.GRP_Variance.Controls.Add(Me.PIC_HelpVariance)
        Me.GRP_Variance.Controls.Add(Me.LBL_MaxAllowVarianceUnits)
        Me.GRP_Variance.Controls.Add(Me.TXT_MaxAllowedAbsPercentVariance)
        Me.GRP_Variance.Location = New System.Drawing.Point(12, 12)
        Me.GRP_Variance.Name = "GRP_Variance"
        Me.GRP_Variance.Size = New System.Drawing.Size(296, 46)
        Me.GRP_Variance.TabIndex = 58
        Me.GRP_Variance.TabStop = False
        Me.GRP_Variance.Text = "Maximum Allowed Absolute Variance"
        '
        'OPT_VarianceUserDefined
        '
        Me.OPT_VarianceUserDefined.AutoSize = True
        Me.OPT_VarianceUserDefined.Location = New System.Drawing.Point(113, 20)
        Me.OPT_VarianceUserDefined.Name = "OPT_VarianceUserDefined"
        Me.OPT_VarianceUserDefined.Size = New System.Drawing.Size(90, 17)
        Me.OPT_VarianceUserDefined.TabIndex = 165
        Me.OPT_VarianceUserDefined.Text = "User Defined:"
        Me.OPT_VarianceUserDefined.UseVisualStyleBackColor = True
        '
        'OPT_Variance10Percent
        '
        Me.OPT_Variance10Percent.AutoSize = True
        Me.OPT_Variance10Percent.Checked = True
        Me.OPT_Variance10Percent.Location = New System.Drawing.Point(10, 20)
        Me.OPT_Variance10Percent.Name = "OPT_Variance10Percent"
        Me.OPT_Variance10Percent.Size = New System.Drawing.Size(97, 17)
        Me.OPT_Variance10Percent.TabIndex = 164
        Me.OPT_Variance10Percent.TabStop = True
        Me.OPT_Variance10Percent.Text = "10% (Standard)"
        Me.OPT_Variance10Percent.UseVisualStyleBackColor = True
        '
        'PIC_HelpVariance
        '
        Me.PIC_HelpVariance.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PIC_HelpVariance.BackColor = System.Drawing.SystemColors.Control
        Me.PIC_HelpVariance.Image = My.Resources.Resources.ti_tb_Help_OptAssistant
        Me.PIC_HelpVariance.Location = New System.Drawing.Point(276, 10)
        Me.PIC_HelpVariance.Name = "PIC_HelpVariance"
        Me.PIC_HelpVariance.Size = New System.Drawing.Size(16, 16)
        Me.PIC_HelpVariance.TabIndex = 163
        Me.PIC_HelpVariance.TabStop = False
        '
        'LBL_MaxAllowVarianceUnits
        '
        Me.LBL_MaxAllowVarianceUnits.AutoSize = True
        Me.LBL_MaxAllowVarianceUnits.Location = New System.Drawing.Point(245, 22)
        Me.LBL_MaxAllowVarianceUnits.Name = "LBL_MaxAllowVarianceUnits"
        Me.LBL_MaxAllowVarianceUnits.Size = New System.Drawing.Size(15, 13)
        Me.LBL_MaxAllowVarianceUnits.TabIndex = 50
        Me.LBL_MaxAllowVarianceUnits.Text = "%"
        '
        'BTN_ImpulseDefault
        '
        Me.BTN_ImpulseDefault.Location = New System.Drawing.Point(12, 522)
        Me.BTN_ImpulseDefault.Name = "BTN_ImpulseDefault"
        Me.BTN_ImpulseDefault.Size = New System.Drawing.Size(96, 26)
        Me.BTN_ImpulseDefault.TabIndex = 61
        Me.BTN_ImpulseDefault.Text = "Impulse Defaults"
        Me.BTN_ImpulseDefault.UseVisualStyleBackColor = True
        '
        'BTN_UserDefault
        '
        Me.BTN_UserDefault.Location = New System.Drawing.Point(112, 522)
        Me.BTN_UserDefault.Name = "BTN_UserDefault"
        Me.BTN_UserDefault.Size = New System.Drawing.Size(96, 26)
        Me.BTN_UserDefault.TabIndex = 62
        Me.BTN_UserDefault.Text = "User Defaults"
        Me.BTN_UserDefault.UseVisualStyleBackColor = True
        '
        'BTN_SetAsDefault
        '
        Me.BTN_SetAsDefault.Location = New System.Drawing.Point(212, 522)
        Me.BTN_SetAsDefault.Name = "BTN_SetAsDefault"
        Me.BTN_SetAsDefault.Size = New System.Drawing.Size(96, 26)
        Me.BTN_SetAsDefault.TabIndex = 63
        Me.BTN_SetAsDefault.Text = "Set As Default"
        Me.BTN_SetAsDefault.UseVisualStyleBackColor = True
        '
        'GRP_JoinPipesJunctions
        '
        Me.GRP_JoinPipesJunctions.Controls.Add(Me.PIC_HelpJoin)
        Me.GRP_JoinPipesJunctions.Controls.Add(Me.BTN_JoinPipesJunctions)
        Me.GRP_JoinPipesJunctions.Controls.Add(Me.LBL_NumberOfJoinableJunctions)
        Me.GRP_JoinPipesJunctions.Location = New System.Drawing.Point(392, 12)
        Me.GRP_JoinPipesJunctions.Name = "GRP_JoinPipesJunctions"
        Me.GRP_JoinPipesJunctions.Size = New System.Drawing.Size(326, 46)
        Me.GRP_JoinPipesJunctions.TabIndex = 64
        Me.GRP_JoinPipesJunctions.TabStop = False
        Me.GRP_JoinPipesJunctions.Text = "Join Pipes/Junctions"
        '
        'PIC_HelpJoin
        '
        Me.PIC_HelpJoin.BackColor = System.Drawing.SystemColors.Control
        Me.PIC_HelpJoin.Image = My.Resources.Resources.ti_tb_Help_OptAssistant
        Me.PIC_HelpJoin.Location = New System.Drawing.Point(306, 10)
        Me.PIC_HelpJoin.Name = "PIC_HelpJoin"
        Me.PIC_HelpJoin.Size = New System.Drawing.Size(16, 16)
        Me.PIC_HelpJoin.TabIndex = 166
        Me.PIC_HelpJoin.TabStop = False
        '
        'BTN_JoinPipesJunctions
        '
        Me.BTN_JoinPipesJunctions.Location = New System.Drawing.Point(167, 14)
        Me.BTN_JoinPipesJunctions.Name = "BTN_JoinPipesJunctions"
        Me.BTN_JoinPipesJunctions.Size = New System.Drawing.Size(126, 23)
        Me.BTN_JoinPipesJunctions.TabIndex = 65
        Me.BTN_JoinPipesJunctions.Text = "Join Pipes/Junctions..."
        Me.BTN_JoinPipesJunctions.UseVisualStyleBackColor = True
        '
        'LBL_NumberOfJoinableJunctions
        '
        Me.LBL_NumberOfJoinableJunctions.AutoSize = True
        Me.LBL_NumberOfJoinableJunctions.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBL_NumberOfJoinableJunctions.Location = New System.Drawing.Point(10, 19)
        Me.LBL_NumberOfJoinableJunctions.Name = "LBL_NumberOfJoinableJunctions"
        Me.LBL_NumberOfJoinableJunctions.Size = New System.Drawing.Size(151, 13)
        Me.LBL_NumberOfJoinableJunctions.TabIndex = 66
        Me.LBL_NumberOfJoinableJunctions.Text = "9999 Junctions Can Be Joined"
        '
        'LayoutControl
        '
        Me.LayoutControl.Controls.Add(Me.GRP_JoinPipesJunctions)
        Me.LayoutControl.Controls.Add(Me.GRP_Variance)
        Me.LayoutControl.Controls.Add(Me.GRP_Mode)
        Me.LayoutControl.Controls.Add(Me.GRD_Detail)
        Me.LayoutControl.Controls.Add(Me.BTN_SetAsDefault)
        Me.LayoutControl.Controls.Add(Me.BTN_UserDefault)
        Me.LayoutControl.Controls.Add(Me.BTN_ImpulseDefault)
        Me.LayoutControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutControl.Location = New System.Drawing.Point(0, 0)
        Me.LayoutControl.Name = "LayoutControl"
        Me.LayoutControl.Root = Me.Root
        Me.LayoutControl.Size = New System.Drawing.Size(730, 560)
        Me.LayoutControl.TabIndex = 66
        Me.LayoutControl.Text = "LayoutControl1"
        '
        'GRD_Detail
        '
        Me.GRD_Detail.Location = New System.Drawing.Point(12, 182)
        Me.GRD_Detail.MainView = Me.VIEW_Detail
        Me.GRD_Detail.Name = "GRD_Detail"
        Me.GRD_Detail.Size = New System.Drawing.Size(706, 336)
        Me.GRD_Detail.TabIndex = 65
        Me.GRD_Detail.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.VIEW_Detail})
        '
        'VIEW_Detail
        '
        Me.VIEW_Detail.GridControl = Me.GRD_Detail
        Me.VIEW_Detail.Name = "VIEW_Detail"
        '
        'Root
        '
        Me.Root.EnableIndentsWithoutBorders = DevExpress.Utils.DefaultBoolean.[True]
        Me.Root.GroupBordersVisible = False
        Me.Root.Items.AddRange(New DevExpress.XtraLayout.BaseLayoutItem() {Me.LAY_DetailGrid, Me.LAY_Mode, Me.LAY_Variance, Me.LAY_Join, Me.LAY_TopSpace, Me.LAY_ImpulseDefaults, Me.LAY_UserDefaults, Me.LAY_SetAsDefaults})
        Me.Root.Name = "Root"
        Me.Root.Size = New System.Drawing.Size(730, 560)
        Me.Root.TextVisible = False
        '
        'LAY_DetailGrid
        '
        Me.LAY_DetailGrid.Control = Me.GRD_Detail
        Me.LAY_DetailGrid.Location = New System.Drawing.Point(0, 170)
        Me.LAY_DetailGrid.MinSize = New System.Drawing.Size(104, 24)
        Me.LAY_DetailGrid.Name = "LAY_DetailGrid"
        Me.LAY_DetailGrid.Size = New System.Drawing.Size(710, 340)
        Me.LAY_DetailGrid.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_DetailGrid.Text = "Sectioning to be Applied"
        Me.LAY_DetailGrid.TextAlignMode = DevExpress.XtraLayout.TextAlignModeItem.CustomSize
        Me.LAY_DetailGrid.TextLocation = DevExpress.Utils.Locations.Right
        Me.LAY_DetailGrid.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_DetailGrid.TextToControlDistance = 0
        Me.LAY_DetailGrid.TextVisible = False
        '
        'LAY_Mode
        '
        Me.LAY_Mode.Control = Me.GRP_Mode
        Me.LAY_Mode.Location = New System.Drawing.Point(0, 50)
        Me.LAY_Mode.MaxSize = New System.Drawing.Size(0, 120)
        Me.LAY_Mode.MinSize = New System.Drawing.Size(104, 120)
        Me.LAY_Mode.Name = "LAY_Mode"
        Me.LAY_Mode.Size = New System.Drawing.Size(710, 120)
        Me.LAY_Mode.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_Mode.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_Mode.TextVisible = False
        '
        'LAY_Variance
        '
        Me.LAY_Variance.Control = Me.GRP_Variance
        Me.LAY_Variance.Location = New System.Drawing.Point(0, 0)
        Me.LAY_Variance.MaxSize = New System.Drawing.Size(300, 50)
        Me.LAY_Variance.MinSize = New System.Drawing.Size(300, 50)
        Me.LAY_Variance.Name = "LAY_Variance"
        Me.LAY_Variance.Size = New System.Drawing.Size(300, 50)
        Me.LAY_Variance.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_Variance.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_Variance.TextVisible = False
        '
        'LAY_Join
        '
        Me.LAY_Join.Control = Me.GRP_JoinPipesJunctions
        Me.LAY_Join.Location = New System.Drawing.Point(380, 0)
        Me.LAY_Join.MaxSize = New System.Drawing.Size(330, 50)
        Me.LAY_Join.MinSize = New System.Drawing.Size(330, 50)
        Me.LAY_Join.Name = "LAY_Join"
        Me.LAY_Join.Size = New System.Drawing.Size(330, 50)
        Me.LAY_Join.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_Join.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_Join.TextVisible = False
        '
        'LAY_TopSpace
        '
        Me.LAY_TopSpace.AllowHotTrack = False
        Me.LAY_TopSpace.Location = New System.Drawing.Point(300, 0)
        Me.LAY_TopSpace.Name = "LAY_TopSpace"
        Me.LAY_TopSpace.Size = New System.Drawing.Size(80, 50)
        Me.LAY_TopSpace.TextSize = New System.Drawing.Size(0, 0)
        '
        'LAY_ImpulseDefaults
        '
        Me.LAY_ImpulseDefaults.Control = Me.BTN_ImpulseDefault
        Me.LAY_ImpulseDefaults.Location = New System.Drawing.Point(0, 510)
        Me.LAY_ImpulseDefaults.MaxSize = New System.Drawing.Size(100, 30)
        Me.LAY_ImpulseDefaults.MinSize = New System.Drawing.Size(100, 30)
        Me.LAY_ImpulseDefaults.Name = "LAY_ImpulseDefaults"
        Me.LAY_ImpulseDefaults.Size = New System.Drawing.Size(100, 30)
        Me.LAY_ImpulseDefaults.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_ImpulseDefaults.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_ImpulseDefaults.TextVisible = False
        '
        'LAY_UserDefaults
        '
        Me.LAY_UserDefaults.Control = Me.BTN_UserDefault
        Me.LAY_UserDefaults.Location = New System.Drawing.Point(100, 510)
        Me.LAY_UserDefaults.MaxSize = New System.Drawing.Size(100, 30)
        Me.LAY_UserDefaults.MinSize = New System.Drawing.Size(100, 30)
        Me.LAY_UserDefaults.Name = "LAY_UserDefaults"
        Me.LAY_UserDefaults.Size = New System.Drawing.Size(100, 30)
        Me.LAY_UserDefaults.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_UserDefaults.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_UserDefaults.TextVisible = False
        '
        'LAY_SetAsDefaults
        '
        Me.LAY_SetAsDefaults.Control = Me.BTN_SetAsDefault
        Me.LAY_SetAsDefaults.Location = New System.Drawing.Point(200, 510)
        Me.LAY_SetAsDefaults.MaxSize = New System.Drawing.Size(100, 30)
        Me.LAY_SetAsDefaults.MinSize = New System.Drawing.Size(100, 30)
        Me.LAY_SetAsDefaults.Name = "LAY_SetAsDefaults"
        Me.LAY_SetAsDefaults.Size = New System.Drawing.Size(510, 30)
        Me.LAY_SetAsDefaults.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom
        Me.LAY_SetAsDefaults.TextSize = New System.Drawing.Size(0, 0)
        Me.LAY_SetAsDefaults.TextVisible = False
        '
        'AS_Sectioning_bUC
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.LayoutControl)
        Me.ForeColor = System.Drawing.SystemColors.WindowText
        Me.MinimumSize = New System.Drawing.Size(730, 560)
        Me.Name = "AS_Sectioning_bUC"
        Me.Size = New System.Drawing.Size(730, 560)
        Me.GRP_Mode.ResumeLayout(False)
        Me.GRP_Mode.PerformLayout()
        CType(Me.TXT_FixedTimeStepVariance.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_FixedCountVariance.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_AutoMaxVariance.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_AutoSectionCount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_FixedCountSectionCount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_FixedTimeStepSectionCount.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_AutoTimeStep.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_FixedCountTimeStep.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TXT_FixedTimeStepTimeStep.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PIC_HelpModes, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GRP_Variance.ResumeLayout(False)
        Me.GRP_Variance.PerformLayout()
        CType(Me.PIC_HelpVariance, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GRP_JoinPipesJunctions.ResumeLayout(False)
        Me.GRP_JoinPipesJunctions.PerformLayout()
        CType(Me.PIC_HelpJoin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LayoutControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.LayoutControl.ResumeLayout(False)
        CType(Me.GRD_Detail, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.VIEW_Detail, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Root, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_DetailGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_Mode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_Variance, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_Join, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_TopSpace, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_ImpulseDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_UserDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LAY_SetAsDefaults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TXT_MaxAllowedAbsPercentVariance As System.Windows.Forms.TextBox
    Friend WithEvents TTP_InputInvalid As System.Windows.Forms.ToolTip
    Friend WithEvents GRP_Mode As System.Windows.Forms.GroupBox
    Friend WithEvents OPT_ModeAutomatic As System.Windows.Forms.RadioButton
    Friend WithEvents OPT_ModeSpecifiedSectioning As System.Windows.Forms.RadioButton
    Friend WithEvents PIC_HelpModes As System.Windows.Forms.PictureBox
    Friend WithEvents GRP_Variance As System.Windows.Forms.GroupBox
    Friend WithEvents BTN_ImpulseDefault As System.Windows.Forms.Button
    Friend WithEvents BTN_UserDefault As System.Windows.Forms.Button
    Friend WithEvents BTN_SetAsDefault As System.Windows.Forms.Button
    Friend WithEvents OPT_ModeSpecifiedTimeStep As System.Windows.Forms.RadioButton
    Friend WithEvents LBL_MaxAllowVarianceUnits As System.Windows.Forms.Label
    Friend WithEvents PIC_HelpVariance As System.Windows.Forms.PictureBox
    Friend WithEvents GRP_JoinPipesJunctions As System.Windows.Forms.GroupBox
    Friend WithEvents BTN_JoinPipesJunctions As System.Windows.Forms.Button
    Friend WithEvents LBL_NumberOfJoinableJunctions As System.Windows.Forms.Label
    Friend WithEvents LayoutControl As DevExpress.XtraLayout.LayoutControl
    Friend WithEvents Root As DevExpress.XtraLayout.LayoutControlGroup
    Friend WithEvents LAY_ImpulseDefaults As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LAY_UserDefaults As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LAY_SetAsDefaults As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents GRD_Detail As DevExpress.XtraGrid.GridControl
    Friend WithEvents VIEW_Detail As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents LAY_DetailGrid As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents PIC_HelpJoin As System.Windows.Forms.PictureBox
    Friend WithEvents OPT_Variance10Percent As RadioButton
    Friend WithEvents OPT_VarianceUserDefined As RadioButton
    Friend WithEvents LAY_Mode As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LAY_Variance As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LAY_Join As DevExpress.XtraLayout.LayoutControlItem
    Friend WithEvents LBL_Variances As Label
    Friend WithEvents LBL_TimeSteps As Label
    Friend WithEvents LBL_Note As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LAY_TopSpace As DevExpress.XtraLayout.EmptySpaceItem
    Friend WithEvents LBL_SectionCounts As Label
    Friend WithEvents TXT_FixedTimeStepTimeStep As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_AutoTimeStep As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_FixedCountTimeStep As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_FixedTimeStepSectionCount As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_AutoSectionCount As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_FixedCountSectionCount As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_FixedTimeStepVariance As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_FixedCountVariance As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TXT_AutoMaxVariance As DevExpress.XtraEditors.TextEdit
    Friend WithEvents CHK_ShowDetails As CheckBox
End Class
