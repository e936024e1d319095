''' <summary>
''' The graph window and its controls: the window itself (FORMGraph) holds the chart and the
''' animation's buttons; the controls at the main window's right (FORMMDIControls) choose what the
''' chart shows: pipe stations or force sets, and below them the pulsation panel (FORMMDI.PulsationMgrControl1),
''' which PFA_Mod shows and hides.
''' </summary>
Partial Public Module GlobalDeclarations

    Private mvarFORMGraph As Graph_Form
    Private mvarFORMMDIControls As MdiControls

    ''' <summary>
    ''' The graph window. The solver reads its animation mode on every run, so there is always
    ''' one: it is made when first asked for (and again if it was disposed).
    ''' </summary>
    Public ReadOnly Property FORMGraph As Graph_Form
        Get
            If mvarFORMGraph Is Nothing OrElse mvarFORMGraph.IsDisposed Then mvarFORMGraph = New Graph_Form
            Return mvarFORMGraph
        End Get
    End Property

    ''' <summary>
    ''' The graph's controls, docked at the right of the main window (hidden until the graph window
    ''' opens); made when first asked for.
    ''' </summary>
    Public ReadOnly Property FORMMDIControls As MdiControls
        Get
            If mvarFORMMDIControls Is Nothing OrElse mvarFORMMDIControls.IsDisposed Then
                mvarFORMMDIControls = New MdiControls With {.Visible = False}
                If FORMMDI IsNot Nothing AndAlso Not FORMMDI.IsDisposed Then FORMMDI.Controls.Add(mvarFORMMDIControls)
            End If
            Return mvarFORMMDIControls
        End Get
    End Property

End Module

Partial Public Class MDI_Form

    ''' <summary>The pulsation panel of the graph's controls (in MdiControlsGraph1.pnlPFA, or floating in frmPFAFloat).</summary>
    Public ReadOnly PulsationMgrControl1 As New PulsationMgrControl With {.Dock = DockStyle.Fill, .Visible = False}

    ''' <summary>
    ''' Output > Graph Results: opens the graph window beside its controls. The output is there
    ''' when the run's output file holds steps; the pulsation panel shows with it in a pulsation
    ''' mode, behind the licence check.
    ''' </summary>
    Public Sub ShowGraphResults()
        IsThereOutput()
        FORMMDIControls.MdiControlsGraph1.LoadStations()
        FORMMDIControls.Visible = True
        If FORMGraph.MdiParent Is Nothing Then
            FORMGraph.MdiParent = Me
            ' The window fills the room the main window leaves inside.
            Dim Client = Controls.OfType(Of MdiClient).FirstOrDefault
            If Client IsNot Nothing Then FORMGraph.Size = New Size(Math.Max(Client.ClientSize.Width - 20, 400), Math.Max(Client.ClientSize.Height - 20, 300))
        End If
        SetActiveForm(FORMGraph)

        ' ShowFreqSelectPanel leaves the panel as it is where it has nothing to show.
        PFA_Mod.HideFreqSelectPanel()
        If pfaAccess = pfaAccessEnum.pfaAccessUse AndAlso
           ComponentData.PFAParameters.PulsationFrequencyAnalysisMode <> pulsationFreqAnalysisModeEnum.None Then
            PFA_Mod.ShowFreqSelectPanel()
        End If
    End Sub

    ''' <summary>Whether the run's output file holds steps; kept in OutputData.IsThereOutput.</summary>
    Public Function IsThereOutput() As Boolean
        TransOutFile.OpenFile(False, -1, True, True)
        ComponentData.OutputData.IsThereOutput = If(TransOutFile.FileIsOpen AndAlso TransOutFile.RecordCount > 0, 1, 0)
        TransOutFile.CloseFile(False)
        Return ComponentData.OutputData.IsThereOutput = 1
    End Function

End Class

''' <summary>The graph's controls at the right of the main window.</summary>
Public Class MdiControls
    Inherits Panel

    Public ReadOnly MdiControlsGraph1 As New MdiControlsGraph With {.Dock = DockStyle.Fill}

    Public Sub New()
        Dock = DockStyle.Right
        Width = 280
        Controls.Add(MdiControlsGraph1)
    End Sub

End Class

''' <summary>
''' What the graph shows: the pipe stations (and the animation) in tabs at the top, and below them
''' the pulsation panel pnlPFA with FORMMDI.PulsationMgrControl1, shown in a pulsation mode.
''' </summary>
Public Class MdiControlsGraph
    Inherits UserControl

    Public ReadOnly TabTop As New TabControl With {.Dock = DockStyle.Fill}
    Public ReadOnly Splitter2 As New Splitter With {.Dock = DockStyle.Bottom, .Visible = False}
    Public ReadOnly pnlPFA As New Panel With {.Dock = DockStyle.Bottom, .Height = 160, .Visible = False}

    Public ReadOnly TAB_Stations As New TabPage("Pipe Stations")
    ''' <summary>The pipe stations; each item is a Station.</summary>
    Public ReadOnly LST_Stations As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
    Public ReadOnly CMB_PressureUnits As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Public ReadOnly CHK_API674 As New CheckBox With {.Text = "API 674 limit", .AutoSize = True}
    Public ReadOnly BTN_Graph As New Button With {.Text = "Graph Frequency", .AutoSize = True}

    Public ReadOnly TAB_ForceSets As New TabPage("Force Sets")
    ''' <summary>The model's force sets; each item is a ForceSetItem.</summary>
    Public ReadOnly LST_ForceSets As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False}
    Public ReadOnly CMB_ForceUnits As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Public ReadOnly CHK_Momentum As New CheckBox With {.Text = "Momentum", .AutoSize = True, .Checked = True}
    Public ReadOnly CHK_Friction As New CheckBox With {.Text = "Friction", .AutoSize = True, .Checked = True}
    Public ReadOnly BTN_GraphForces As New Button With {.Text = "Graph Frequency", .AutoSize = True}

    Public ReadOnly TAB_Animation As New TabPage("Animation")
    Public ReadOnly BTN_Animate As New Button With {.Text = "Start", .Width = 70}
    Public ReadOnly BTN_Step As New Button With {.Text = "Step", .Width = 70}
    Public ReadOnly BTN_Play As New Button With {.Text = "Play", .Width = 70}
    Public ReadOnly BTN_Stop As New Button With {.Text = "Stop", .Width = 70}

    ''' <summary>A pipe station as the list shows it; Key is the "pipe,station" form PFA_Mod takes.</summary>
    Public Class Station
        Public PipeNumber As Integer
        Public Section As Integer
        Public Label As String
        Public ReadOnly Property Key As String
            Get
                Return $"{PipeNumber},{Section}"
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class

    ''' <summary>A force set as the list shows it.</summary>
    Public Class ForceSetItem
        Public ID As Integer
        Public Label As String
        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class

    Public Sub New()
        CMB_PressureUnits.Items.AddRange({"psia", "psig", "kPa", "bar"})
        CMB_PressureUnits.SelectedIndex = 0
        Dim Options As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 64, .FlowDirection = FlowDirection.LeftToRight}
        Options.Controls.AddRange({New Label With {.Text = "Pressure", .AutoSize = True, .Margin = New Padding(3, 6, 0, 0)}, CMB_PressureUnits, CHK_API674, BTN_Graph})
        TAB_Stations.Controls.Add(LST_Stations)
        TAB_Stations.Controls.Add(Options)

        CMB_ForceUnits.Items.AddRange({"lbf", "N", "kN", "kgf"})
        CMB_ForceUnits.SelectedIndex = 0
        Dim ForceOptions As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 64, .FlowDirection = FlowDirection.LeftToRight}
        ForceOptions.Controls.AddRange({New Label With {.Text = "Force", .AutoSize = True, .Margin = New Padding(3, 6, 0, 0)}, CMB_ForceUnits, CHK_Momentum, CHK_Friction, BTN_GraphForces})
        TAB_ForceSets.Controls.Add(LST_ForceSets)
        TAB_ForceSets.Controls.Add(ForceOptions)

        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown}
        Buttons.Controls.AddRange({BTN_Animate, BTN_Step, BTN_Play, BTN_Stop})
        TAB_Animation.Controls.Add(Buttons)

        TabTop.TabPages.AddRange({TAB_Stations, TAB_ForceSets, TAB_Animation})
        pnlPFA.Controls.Add(FORMMDI.PulsationMgrControl1)
        Controls.Add(TabTop)
        Controls.Add(Splitter2)
        Controls.Add(pnlPFA)

        AddHandler BTN_Graph.Click, Sub() GraphFrequency()
        AddHandler BTN_GraphForces.Click, Sub() GraphForceFrequency()
        AddHandler BTN_Animate.Click, Sub() FORMGraph.StartAnimation()
        AddHandler BTN_Step.Click, Sub() FORMGraph.StepAnimation()
        AddHandler BTN_Play.Click, Sub() FORMGraph.PlayAnimation()
        AddHandler BTN_Stop.Click, Sub() FORMGraph.StopAnimation()
    End Sub

    ''' <summary>Lists the open project's pipe stations (0 to each pipe's section count) and enables what the project allows.</summary>
    Public Sub LoadStations()
        LST_Stations.Items.Clear()
        For i = 1 To MaxPipeIndex
            Dim Pipe = PipeObj(i)
            For s = 0 To Pipe.NSections
                LST_Stations.Items.Add(New Station With {.PipeNumber = Pipe.Number, .Section = s, .Label = $"P{Pipe.Number} {If(Pipe.Name <> "", "(" & Pipe.Name & ") ", "")}station {s}"})
            Next
        Next
        LST_ForceSets.Items.Clear()
        For i = 1 To ForceSetManager.Count
            Dim F = ForceSetManager(i)
            LST_ForceSets.Items.Add(New ForceSetItem With {.ID = F.ID, .Label = $"F{F.ID} {F.ForceSetName}"})
        Next
        ' The frequency content is a licensed result; an animation needs a project's pipes.
        BTN_Graph.Enabled = FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse
        BTN_GraphForces.Enabled = BTN_Graph.Enabled
        For Each Button In {BTN_Animate, BTN_Step, BTN_Play, BTN_Stop}
            Button.Enabled = MaxPipeIndex >= 1
        Next
    End Sub

    ''' <summary>The "pipe,station" keys of the checked stations.</summary>
    Public Function CheckedStations() As List(Of String)
        Return LST_Stations.CheckedItems.Cast(Of Station).Select(Function(S) S.Key).ToList
    End Function

    ''' <summary>
    ''' Graphs the checked stations against frequency: with the pulsation panel showing, the
    ''' response to the pulse in its flow units; otherwise the pressure amplitude, with the API 674
    ''' limit over it when asked for.
    ''' </summary>
    Public Sub GraphFrequency()
        Dim FlowUnits As String = "None"
        If pnlPFA.Visible OrElse frmPFAFloat.Visible Then FlowUnits = FORMMDI.PulsationMgrControl1.FlowUnits
        FORMGraph.GraphFrequency(CheckedStations(), CStr(CMB_PressureUnits.SelectedItem), FlowUnits, CHK_API674.Checked)
        FORMMDI.SetActiveForm(FORMGraph)
    End Sub

    ''' <summary>Graphs the checked force sets' force amplitudes against frequency.</summary>
    Public Sub GraphForceFrequency()
        FORMGraph.GraphForceFrequency(LST_ForceSets.CheckedItems.Cast(Of ForceSetItem).Select(Function(F) F.ID).ToList, CStr(CMB_ForceUnits.SelectedItem), CHK_Momentum.Checked, CHK_Friction.Checked)
        FORMMDI.SetActiveForm(FORMGraph)
    End Sub

End Class

''' <summary>
''' The pulsation panel: the flow units of the response to the natural-frequency pulse ("None" for
''' the pressure amplitude alone) and the frequency resolution of the last spectrum of a PD pump.
''' It can float in a window of its own (PFA_Mod.frmPFAFloat) and come back.
''' </summary>
Public Class PulsationMgrControl
    Inherits UserControl

    Public ReadOnly LBL_FreqRes As New Label With {.AutoSize = True, .Text = "Frequency Resolution:"}
    Public ReadOnly CMB_FlowUnits As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Public ReadOnly BTN_Float As New Button With {.Text = "Float", .AutoSize = True}

    Public Sub New()
        CMB_FlowUnits.Items.AddRange({"None", "gal/min", "ft3/sec", "m3/hr", "L/sec", "lbm/sec", "kg/sec"})
        CMB_FlowUnits.SelectedIndex = 1
        Dim Layout As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        Layout.Controls.AddRange({New Label With {.Text = "Pulsation Frequency Analysis", .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)},
                                  New Label With {.Text = "Response to the pulse, per flow in", .AutoSize = True}, CMB_FlowUnits, LBL_FreqRes, BTN_Float})
        Controls.Add(Layout)
        AddHandler BTN_Float.Click, Sub() SetFloating(Parent IsNot frmPFAFloat)
        AddHandler frmPFAFloat.FormClosing, AddressOf FloatClosing
    End Sub

    ''' <summary>The flow units of the response; "None" for the pressure amplitude.</summary>
    Public ReadOnly Property FlowUnits As String
        Get
            Return CStr(CMB_FlowUnits.SelectedItem)
        End Get
    End Property

    ''' <summary>Moves the panel into the floating window (True) or back under the stations.</summary>
    Public Sub SetFloating(Floating As Boolean)
        With FORMMDIControls.MdiControlsGraph1
            If Floating Then
                frmPFAFloat.Text = "Pulsation Frequency Analysis"
                frmPFAFloat.ClientSize = New Size(260, 170)
                frmPFAFloat.Controls.Add(Me)
                BTN_Float.Text = "Dock"
                .pnlPFA.Visible = False
                .Splitter2.Visible = False
                frmPFAFloat.Show(FORMMDI)
            Else
                frmPFAFloat.Hide()
                .pnlPFA.Controls.Add(Me)
                BTN_Float.Text = "Float"
                .pnlPFA.Visible = Visible
                .Splitter2.Visible = Visible
            End If
        End With
    End Sub

    ' Closing the floating window puts the panel back.
    Private Sub FloatClosing(sender As Object, e As FormClosingEventArgs)
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            SetFloating(False)
        End If
    End Sub

End Class

''' <summary>
''' The graph window: a chart of the chosen pipe stations against frequency (with the API 674
''' limit curve), or the animation of the transient: the pipes' pressures along their length at
''' each step of the solver, which runs one step at a time (InitializeAnimation, then
''' RunAnimationTransient step by step).
''' </summary>
Public Class Graph_Form
    Inherits Form

    ''' <summary>How the solver runs: AnimationModePlay but while the graph animates it.</summary>
    Public AnimationMode As AnimationModeEnum = AnimationModeEnum.AnimationModePlay
    ''' <summary>What the animation shows.</summary>
    Public AnimationType As paramValEnum = paramValEnum.paramValAnimateSolver

    Public ReadOnly Chart As New GraphChart With {.Dock = DockStyle.Fill}
    Public ReadOnly LBL_Status As New Label With {.Dock = DockStyle.Bottom, .Height = 20}
    ''' <summary>The step the animation shows (0 = the start of the transient).</summary>
    Public AnimationStep As Long
    ''' <summary>True between the animation's start and its end (or Stop).</summary>
    Public Animating As Boolean
    Private WithEvents PlayTimer As New Timer With {.Interval = 30}

    Public Sub New()
        Text = "Graph Results"
        StartPosition = FormStartPosition.Manual
        Location = New Point(10, 10)
        Size = New Size(640, 460)
        Controls.Add(Chart)
        Controls.Add(LBL_Status)
    End Sub

    ''' <summary>
    ''' Charts the stations' spectra from PFA_Mod.GetPFAFrequencyData, and the API 674 limit of each
    ''' of their pipes when asked for.
    ''' </summary>
    Public Sub GraphFrequency(Stations As List(Of String), PressureUnits As String, FlowUnits As String, ShowLimit As Boolean)
        If Not BeginFrequencyChart(Stations.Count) Then Return
        Dim View = PFA_Mod.GetPFAFrequencyData(Stations, PressureUnits, FlowUnits)
        If View Is Nothing Then Return
        Chart.Title = If(FlowUnits = "None", "Pressure amplitude (peak to peak)", "Response to the pulse")
        Chart.YTitle = If(FlowUnits = "None", $"Pressure ({PressureUnits})", $"Pressure/Flow ({PressureUnits} per {FlowUnits})")
        For Each Key In Stations
            Dim Parts = Key.Split(","c)
            Dim Rows = View.Cast(Of DataRowView).Where(Function(R) CInt(R("Pipe")) = CInt(Parts(0)) AndAlso CInt(R("Section")) = CInt(Parts(1))).ToList
            Chart.AddSeries($"P{Parts(0)} station {Parts(1)}", Rows.Select(Function(R) CDbl(R("Argument"))), Rows.Select(Function(R) CDbl(R("Value"))))
        Next
        If ShowLimit AndAlso FlowUnits = "None" Then
            For Each Pipe In Stations.Select(Function(K) CInt(K.Split(","c)(0))).Distinct
                Dim Limit = PFA_Mod.CreateAPI674LimitCurveForGraphs(Pipe, PressureUnits)
                If Limit IsNot Nothing AndAlso Limit.Item1 Then
                    Chart.AddSeries($"API 674 limit P{Pipe}", Limit.Item2.Select(Function(F) CDbl(F)), Limit.Item3.Select(Function(V) CDbl(V)), True)
                End If
            Next
        End If
        LBL_Status.Text = FORMMDI.PulsationMgrControl1.LBL_FreqRes.Text
        Chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Charts the force sets' force amplitudes (peak to peak) from PFA_Mod.GetForceVsFrequencyData
    ''' over the same frequencies as the stations' spectra.
    ''' </summary>
    Public Sub GraphForceFrequency(ForceSetIDs As List(Of Integer), ForceUnits As String, IncludeMomentum As Boolean, IncludeFriction As Boolean)
        If Not BeginFrequencyChart(ForceSetIDs.Count) Then Return
        Dim View = PFA_Mod.GetForceVsFrequencyData(ForceSetIDs, ForceUnits, IncludeMomentum, IncludeFriction)
        If View Is Nothing Then Return
        Chart.Title = "Force amplitude (peak to peak)"
        Chart.YTitle = $"Force ({ForceUnits})"
        For Each ID In ForceSetIDs
            Dim Name = ForceSetManager(ForceSetManager.GetForceSetIndexFromID(ID)).ForceSetName
            Dim Rows = View.Cast(Of DataRowView).Where(Function(R) CStr(R("ForceSetName")) = Name).ToList
            Chart.AddSeries($"F{ID} {Name}", Rows.Select(Function(R) CDbl(R("Argument"))), Rows.Select(Function(R) CDbl(R("Value"))))
        Next
        Chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Readies the chart for spectra of Count items over the run's frequencies: from the first
    ''' frequency above 0 up to the cutoff frequency (or half the sample rate). False when there is
    ''' nothing to chart, no output, or the run cannot resolve the frequencies (the last two said in a message).
    ''' </summary>
    Private Function BeginFrequencyChart(Count As Integer) As Boolean
        StopAnimation()
        Chart.Clear()
        If Count = 0 Then Return False
        If Not FORMMDI.IsThereOutput() Then
            ShowMessage("There is no output to graph: run the project first.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
            Return False
        End If
        If Not PFA_Mod.RuntimePulsationSummaryCriteriaCheck() Then
            ShowMessage("The transient cannot resolve the frequencies asked for: its time step must be at most 1/(2 × cutoff frequency) and it must run for the minimum number of frequency samples.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
            Return False
        End If
        Chart.XTitle = "Frequency (Hz)"
        Dim Nyquist = 0.5 / ComponentData.TransientControl.TimeStepSeconds
        Dim Cutoff = ComponentData.PFAParameters.PFACutoffFrequency
        ' From the first bin above 0 Hz: the mean level at 0 Hz is no pulsation.
        Chart.XMin = 1 / (ComponentData.TransientControl.TotalTimeSteps * ComponentData.TransientControl.TimeStepSeconds)
        Chart.XMax = If(Cutoff > 0 AndAlso Cutoff < Nyquist, Cutoff, Nyquist)
        Return True
    End Function

#Region "Animation"

    ''' <summary>Sets the solver up at the start of the transient and shows the pipes' pressures there.</summary>
    Public Sub StartAnimation()
        PlayTimer.Stop()
        Chart.Clear()
        AnimationType = paramValEnum.paramValAnimateSolver
        AnimationMode = AnimationModeEnum.AnimationOnPushButton
        ' The transient's steps, as the run sets them before the solver's set-up.
        With ComponentData.TransientControl
            .TotalTimeSteps = CommonNumbers.NearLong((.StopTimeSeconds - .StartTimeSeconds) / ComponentData.SectioningData.TimeStep, False)
        End With
        SolverTransient_Mod.InitializeAnimation()
        AnimationStep = 0
        Animating = True
        ShowProfile()
    End Sub

    ''' <summary>Solves the next step and shows it; the animation ends at the last step or on an error.</summary>
    Public Sub StepAnimation()
        If Not Animating Then StartAnimation()
        AnimationStep += 1
        Dim ErrorFlag As Boolean
        SolverTransient_Mod.RunAnimationTransient(AnimationStep, ErrorFlag)
        ShowProfile()
        If ErrorFlag OrElse AnimationStep >= ComponentData.TransientControl.TotalTimeSteps Then StopAnimation()
    End Sub

    ''' <summary>Steps on by itself until the end or Stop.</summary>
    Public Sub PlayAnimation()
        If Not Animating Then StartAnimation()
        AnimationMode = AnimationModeEnum.AnimationContinuous
        PlayTimer.Start()
    End Sub

    ''' <summary>Ends the animation; the solver runs as a run again.</summary>
    Public Sub StopAnimation()
        PlayTimer.Stop()
        Animating = False
        AnimationMode = AnimationModeEnum.AnimationModePlay
    End Sub

    Private Sub PlayTimer_Tick(sender As Object, e As EventArgs) Handles PlayTimer.Tick
        StepAnimation()
    End Sub

    ''' <summary>
    ''' Draws each pipe's stagnation pressure along its length at the step the solver holds. The
    ''' pressure axis only widens as the animation goes, so the surge is seen against a still scale.
    ''' </summary>
    Public Sub ShowProfile()
        Dim Y0 = Chart.YMin, Y1 = Chart.YMax
        Chart.SeriesList.Clear()
        Chart.Title = "Pipe pressures"
        Chart.XTitle = "Distance along the pipe (ft)"
        Chart.YTitle = "Stagnation pressure (psia)"
        For i = 1 To MaxPipeIndex
            With PipeObj(i)
                If .PStagSecNew Is Nothing OrElse .NSections <= 0 Then Continue For
                Dim Stations = Enumerable.Range(0, .NSections + 1)
                Dim Length As Double = .LengthTotalFeet
                Chart.AddSeries($"P{ .Number}", Stations.Select(Function(s) s * Length / PipeObj(i).NSections), Stations.Select(Function(s) PipeObj(i).PStagSecNew(s)))
            End With
        Next
        Chart.YMin = Double.NaN : Chart.YMax = Double.NaN
        Dim X0, X1, D0, D1 As Double
        Chart.GetRanges(X0, X1, D0, D1)
        Dim Margin = (D1 - D0) * 0.05
        Chart.YMin = If(Double.IsNaN(Y0), D0 - Margin, Math.Min(Y0, D0 - Margin))
        Chart.YMax = If(Double.IsNaN(Y1), D1 + Margin, Math.Max(Y1, D1 + Margin))
        Dim Time = ComponentData.TransientControl.StartTimeSeconds + AnimationStep * ComponentData.SectioningData.TimeStep
        LBL_Status.Text = $"Step {AnimationStep} of {ComponentData.TransientControl.TotalTimeSteps}, time {Time:0.000} s"
        Chart.Refresh()
    End Sub

#End Region

    ' Closing the window hides it (and its controls); it stays the solver's FORMGraph.
    Private Sub Graph_Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        StopAnimation()
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
            FORMMDIControls.Visible = False
        End If
    End Sub

End Class
