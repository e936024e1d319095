<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AS_ArtificialTransientUC
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.FRM_ArtificialTransient = New System.Windows.Forms.GroupBox()
        Me.TXT_TransientFlowCriteria = New System.Windows.Forms.TextBox()
        Me.TXT_TransientCriteria = New System.Windows.Forms.TextBox()
        Me.CHK_StopOnArtificalTransient = New System.Windows.Forms.CheckBox()
        Me.LBL_TransientFlowCriteria = New System.Windows.Forms.Label()
        Me.LBL_TransientCriteria = New System.Windows.Forms.Label()
        Me.BTN_Defaults = New System.Windows.Forms.Button()
        Me.CMB_TransientFlowCriteriaUnits = New AFTUnitComboBox()
        Me.FRM_ArtificialTransient.SuspendLayout()
        Me.SuspendLayout()
        '
        'FRM_ArtificialTransient
        '
        Me.FRM_ArtificialTransient.BackColor = System.Drawing.SystemColors.Control
        Me.FRM_ArtificialTransient.Controls.Add(Me.CMB_TransientFlowCriteriaUnits)
        Me.FRM_ArtificialTransient.Controls.Add(Me.TXT_TransientFlowCriteria)
        Me.FRM_ArtificialTransient.Controls.Add(Me.TXT_TransientCriteria)
        Me.FRM_ArtificialTransient.Controls.Add(Me.CHK_StopOnArtificalTransient)
        Me.FRM_ArtificialTransient.Controls.Add(Me.LBL_TransientFlowCriteria)
        Me.FRM_ArtificialTransient.Controls.Add(Me.LBL_TransientCriteria)
        Me.FRM_ArtificialTransient.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FRM_ArtificialTransient.Location = New System.Drawing.Point(8, 8)
        Me.FRM_ArtificialTransient.Name = "FRM_ArtificialTransient"
        Me.FRM_ArtificialTransient.Padding = New System.Windows.Forms.Padding(0)
        Me.FRM_ArtificialTransient.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FRM_ArtificialTransient.Size = New System.Drawing.Size(235, 109)
        Me.FRM_ArtificialTransient.TabIndex = 6
        Me.FRM_ArtificialTransient.TabStop = False
        Me.FRM_ArtificialTransient.Text = "Artificial Transients"
        '
        'TXT_TransientFlowCriteria
        '
        Me.TXT_TransientFlowCriteria.AcceptsReturn = True
        Me.TXT_TransientFlowCriteria.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_TransientFlowCriteria.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_TransientFlowCriteria.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_TransientFlowCriteria.Location = New System.Drawing.Point(65, 76)
        Me.TXT_TransientFlowCriteria.MaxLength = 0
        Me.TXT_TransientFlowCriteria.Name = "TXT_TransientFlowCriteria"
        Me.TXT_TransientFlowCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_TransientFlowCriteria.Size = New System.Drawing.Size(62, 20)
        Me.TXT_TransientFlowCriteria.TabIndex = 4
        '
        'TXT_TransientCriteria
        '
        Me.TXT_TransientCriteria.AcceptsReturn = True
        Me.TXT_TransientCriteria.BackColor = System.Drawing.SystemColors.Window
        Me.TXT_TransientCriteria.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TXT_TransientCriteria.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TXT_TransientCriteria.Location = New System.Drawing.Point(159, 38)
        Me.TXT_TransientCriteria.MaxLength = 0
        Me.TXT_TransientCriteria.Name = "TXT_TransientCriteria"
        Me.TXT_TransientCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TXT_TransientCriteria.Size = New System.Drawing.Size(62, 20)
        Me.TXT_TransientCriteria.TabIndex = 2
        '
        'CHK_StopOnArtificalTransient
        '
        Me.CHK_StopOnArtificalTransient.BackColor = System.Drawing.SystemColors.Control
        Me.CHK_StopOnArtificalTransient.Cursor = System.Windows.Forms.Cursors.Default
        Me.CHK_StopOnArtificalTransient.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CHK_StopOnArtificalTransient.Location = New System.Drawing.Point(11, 17)
        Me.CHK_StopOnArtificalTransient.Name = "CHK_StopOnArtificalTransient"
        Me.CHK_StopOnArtificalTransient.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CHK_StopOnArtificalTransient.Size = New System.Drawing.Size(215, 23)
        Me.CHK_StopOnArtificalTransient.TabIndex = 0
        Me.CHK_StopOnArtificalTransient.Text = "Stop &Run if Artificial Transient Detected"
        Me.CHK_StopOnArtificalTransient.UseVisualStyleBackColor = False
        '
        'LBL_TransientFlowCriteria
        '
        Me.LBL_TransientFlowCriteria.BackColor = System.Drawing.SystemColors.Control
        Me.LBL_TransientFlowCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_TransientFlowCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_TransientFlowCriteria.Location = New System.Drawing.Point(11, 62)
        Me.LBL_TransientFlowCriteria.Name = "LBL_TransientFlowCriteria"
        Me.LBL_TransientFlowCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_TransientFlowCriteria.Size = New System.Drawing.Size(125, 13)
        Me.LBL_TransientFlowCriteria.TabIndex = 3
        Me.LBL_TransientFlowCriteria.Text = "&Ignore Flows Less Than:"
        '
        'LBL_TransientCriteria
        '
        Me.LBL_TransientCriteria.BackColor = System.Drawing.SystemColors.Control
        Me.LBL_TransientCriteria.Cursor = System.Windows.Forms.Cursors.Default
        Me.LBL_TransientCriteria.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LBL_TransientCriteria.Location = New System.Drawing.Point(11, 42)
        Me.LBL_TransientCriteria.Name = "LBL_TransientCriteria"
        Me.LBL_TransientCriteria.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LBL_TransientCriteria.Size = New System.Drawing.Size(149, 14)
        Me.LBL_TransientCriteria.TabIndex = 1
        Me.LBL_TransientCriteria.Text = "&Artificial Transient Criteria (%):"
        '
        'BTN_Defaults
        '
        Me.BTN_Defaults.AutoSize = True
        Me.BTN_Defaults.BackColor = System.Drawing.SystemColors.Control
        Me.BTN_Defaults.Cursor = System.Windows.Forms.Cursors.Default
        Me.BTN_Defaults.ForeColor = System.Drawing.SystemColors.ControlText
        Me.BTN_Defaults.Location = New System.Drawing.Point(8, 125)
        Me.BTN_Defaults.Name = "BTN_Defaults"
        Me.BTN_Defaults.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.BTN_Defaults.Size = New System.Drawing.Size(101, 26)
        Me.BTN_Defaults.TabIndex = 10
        Me.BTN_Defaults.Text = "Load &Defaults"
        Me.BTN_Defaults.UseVisualStyleBackColor = False
        '
        'CMB_TransientFlowCriteriaUnits
        '
        Me.CMB_TransientFlowCriteriaUnits.BackColor = System.Drawing.SystemColors.Window
        Me.CMB_TransientFlowCriteriaUnits.Cursor = System.Windows.Forms.Cursors.Default
        Me.CMB_TransientFlowCriteriaUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CMB_TransientFlowCriteriaUnits.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CMB_TransientFlowCriteriaUnits.Location = New System.Drawing.Point(133, 76)
        Me.CMB_TransientFlowCriteriaUnits.Name = "CMB_TransientFlowCriteriaUnits"
        Me.CMB_TransientFlowCriteriaUnits.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CMB_TransientFlowCriteriaUnits.Size = New System.Drawing.Size(91, 21)
        Me.CMB_TransientFlowCriteriaUnits.TabIndex = 5
        '
        'AS_ArtificialTransientUC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.BTN_Defaults)
        Me.Controls.Add(Me.FRM_ArtificialTransient)
        Me.MinimumSize = New System.Drawing.Size(400, 125)
        Me.Name = "AS_ArtificialTransientUC"
        Me.Size = New System.Drawing.Size(400, 154)
        Me.FRM_ArtificialTransient.ResumeLayout(False)
        Me.FRM_ArtificialTransient.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents FRM_ArtificialTransient As System.Windows.Forms.GroupBox
    Public WithEvents CMB_TransientFlowCriteriaUnits As AFTUnitComboBox
    Public WithEvents TXT_TransientFlowCriteria As System.Windows.Forms.TextBox
    Public WithEvents TXT_TransientCriteria As System.Windows.Forms.TextBox
    Public WithEvents CHK_StopOnArtificalTransient As System.Windows.Forms.CheckBox
    Public WithEvents LBL_TransientFlowCriteria As System.Windows.Forms.Label
    Public WithEvents LBL_TransientCriteria As System.Windows.Forms.Label
    Public WithEvents BTN_Defaults As Button
End Class
