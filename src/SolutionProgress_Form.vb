''' <summary>
''' The window a run shows while it solves: its messages, the transient's progress and estimated
''' time to the end, and Pause and Cancel buttons the solver looks at between steps.
''' </summary>
Public Class SolutionProgress_Form
    Inherits Form

    Public ReadOnly LST_Message As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Public ReadOnly FRM_Transient As New GroupBox With {.Dock = DockStyle.Bottom, .Height = 96, .Text = "Transient"}
    Public ReadOnly PRG_Transient As New ProgressBar With {.Location = New Point(10, 20), .Size = New Size(300, 20), .Minimum = 0, .Maximum = 100}
    Public ReadOnly LBL_PercentComplete As New Label With {.Location = New Point(316, 22), .AutoSize = True, .Text = "0 %"}
    Public ReadOnly LBL_EstimatedTime As New Label With {.Location = New Point(10, 50), .AutoSize = True, .Text = "Estimated time to done:"}
    Public ReadOnly TXT_EstimatedTimeToDone As New TextBox With {.Location = New Point(150, 47), .Width = 120, .ReadOnly = True}
    Public ReadOnly IMG_SlowRunWarning As New PictureBox With {.Location = New Point(280, 47), .Size = New Size(20, 20), .Visible = False,
                                                                .Image = SystemIcons.Warning.ToBitmap, .SizeMode = PictureBoxSizeMode.Zoom}
    Public ReadOnly BTN_Pause As New Button With {.Text = "Pause", .Width = 90}
    Public ReadOnly BTN_Cancel As New Button With {.Text = "Cancel", .Width = 90}
    Private ReadOnly PNL_Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
    Private ReadOnly TIP_LongRuntime As New ToolTip

    ''' <summary>Set by Cancel; the solver ends the run at its next look.</summary>
    Public CancelRequested As Boolean
    ''' <summary>Set and cleared by Pause; the solver waits while it is set.</summary>
    Public PauseRequested As Boolean

    Public Sub New()
        Text = "Solution Progress"
        Size = New Size(460, 420)
        StartPosition = FormStartPosition.CenterParent
        FRM_Transient.Controls.AddRange({PRG_Transient, LBL_PercentComplete, LBL_EstimatedTime, TXT_EstimatedTimeToDone, IMG_SlowRunWarning})
        PNL_Buttons.Controls.AddRange({BTN_Cancel, BTN_Pause})
        Controls.Add(LST_Message)
        Controls.Add(FRM_Transient)
        Controls.Add(PNL_Buttons)
        AddHandler BTN_Pause.Click, AddressOf BTN_Pause_Click
        AddHandler BTN_Cancel.Click, AddressOf BTN_Cancel_Click
    End Sub

    Private Sub BTN_Pause_Click(sender As Object, e As EventArgs)
        PauseRequested = Not PauseRequested
        BTN_Pause.Text = If(PauseRequested, "Resume", "Pause")
    End Sub

    Private Sub BTN_Cancel_Click(sender As Object, e As EventArgs)
        CancelRequested = True
        PauseRequested = False
        BTN_Pause.Text = "Pause"
    End Sub

    ''' <summary>Tells the user, beside the slow-run sign, that the run will take very long.</summary>
    Public Sub ShowLongRuntimeFlyout()
        IMG_SlowRunWarning.Visible = True
        TIP_LongRuntime.Show("This run will take a long time. Fewer pipe sections or a shorter stop time make it faster.",
                             IMG_SlowRunWarning, 0, IMG_SlowRunWarning.Height, 8000)
    End Sub

End Class
