''' <summary>
''' The Analysis Setup window: a list of the setup's sections at the left and the chosen section's
''' panel at the right. Each section's data is built with New from the model and given to its
''' panel, which edits a copy; OK has every panel transfer its screen and hands each section's
''' data on to the model (TransferDataToExternalObjects); Cancel drops the edits.
''' </summary>
Friend Class AnalysisSetup_Form
    Inherits Form

    ''' <summary>One section of the window: its name, the data it started from, its panel and how to get the panel's edits.</summary>
    Friend Class SetupSection
        Public Name As String
        Public Data As AnalysisSetup.DataSection
        Public Panel As UserControl
        Public TransferData As Action
        Public EditedData As Func(Of AnalysisSetup.DataSection)
    End Class

    ''' <summary>How many pipe joins the sectioning panel has queued.</summary>
    Friend CombinePipesQueued As Integer

    ' The sections' data that more than one panel reads.
    Friend ReadOnly TransientSetupData As New AnalysisSetup.TransientData
    Friend ReadOnly MiscSetupData As New AnalysisSetup.MiscData
    Friend ReadOnly FluidSetupData As New AnalysisSetup.FluidPropertiesData

    Friend ReadOnly Sections As New List(Of SetupSection)
    Friend ReadOnly LST_Sections As New ListBox With {.Dock = DockStyle.Left, .Width = 190, .IntegralHeight = False, .DrawMode = DrawMode.OwnerDrawFixed, .ItemHeight = 20}
    Friend ReadOnly PNL_Section As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    Friend ReadOnly BTN_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Size = New Size(80, 26)}
    Friend ReadOnly BTN_Cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Size = New Size(80, 26)}

    Public Sub New()
        Text = "Analysis Setup"
        Size = New Size(1100, 760)
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        MinimizeBox = False
        Dim Buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36, .Padding = New Padding(4)}
        Buttons.Controls.AddRange({BTN_Cancel, BTN_OK})
        Controls.Add(PNL_Section)
        Controls.Add(New Splitter With {.Dock = DockStyle.Left, .Width = 4})
        Controls.Add(LST_Sections)
        Controls.Add(Buttons)
        AcceptButton = BTN_OK
        CancelButton = BTN_Cancel
        AddHandler LST_Sections.SelectedIndexChanged, Sub() ShowSection(LST_Sections.SelectedIndex)
        AddHandler LST_Sections.DrawItem, AddressOf DrawSectionItem
        AddHandler BTN_OK.Click, Sub() ApplyChanges()

        ' One line per section; a section's panel is built from the section's data. A panel that reads
        ' another section's data gets it from the fields above or SectionData(Of T).
        AddSection("Cavitation", TransientSetupData, Function(Data) New AS_CavitationUC(Data), Sub(Panel) Panel.TransferData(), Function(Panel) Panel.CavitationData)
        AddSection("Artificial Transients", MiscSetupData, Function(Data) New AS_ArtificialTransientUC(Data), Sub(Panel) Panel.TransferData(), Function(Panel) Panel.ArtificialTransientData)
        ' The pulsation section is the licensed PFA module's; OK also applies its pulse.
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
            AddSection("Pulsation", New AnalysisSetup.PulsationData, Function(Data) New AS_Pulsation(Data, FluidSetupData, TransientSetupData, If(SectionData(Of AnalysisSetup.PipeSectioningData)(), New AnalysisSetup.PipeSectioningData), MiscSetupData),
                       Sub(Panel)
                           Panel.TransferData()
                           Panel.ApplyForcingFunction()
                       End Sub, Function(Panel) Panel.localPFAData)
        End If

        If Sections.Count > 0 Then LST_Sections.SelectedIndex = 0
        UpdateFileSizeEstimation()
    End Sub

    ''' <summary>
    ''' Adds a section: MakePanel builds its panel from Data; Transfer has the panel write its
    ''' screen; Edited is the panel's edited data, which OK hands on to the model.
    ''' </summary>
    Friend Sub AddSection(Of TData As AnalysisSetup.DataSection, TPanel As UserControl)(Name As String, Data As TData, MakePanel As Func(Of TData, TPanel), Transfer As Action(Of TPanel), Edited As Func(Of TPanel, TData))
        Dim Panel = MakePanel(Data)
        Panel.Visible = False
        PNL_Section.Controls.Add(Panel)
        Sections.Add(New SetupSection With {.Name = Name, .Data = Data, .Panel = Panel, .TransferData = Sub() Transfer(Panel), .EditedData = Function() Edited(Panel)})
        LST_Sections.Items.Add(Name)
    End Sub

    ''' <summary>The data of the first section whose data is a TData (for panels that read another section's data); Nothing when none.</summary>
    Friend Function SectionData(Of TData As AnalysisSetup.DataSection)() As TData
        Return Sections.Select(Function(s) TryCast(s.Data, TData)).FirstOrDefault(Function(d) d IsNot Nothing)
    End Function

    ''' <summary>Shows one section's panel.</summary>
    Friend Sub ShowSection(Index As Integer)
        For i = 0 To Sections.Count - 1
            Sections(i).Panel.Visible = (i = Index)
        Next
        If Index >= 0 And Index < Sections.Count Then LST_Sections.SelectedIndex = Index
    End Sub

    ''' <summary>The status the window shows for a section: that of the data it was opened with.</summary>
    Friend Function SectionStatus(Index As Integer) As AnalysisSetup.Status
        Return Sections(Index).Data.Status()
    End Function

    ' Each section's name with its status in colour (red when undefined).
    Private Sub DrawSectionItem(sender As Object, e As DrawItemEventArgs)
        If e.Index < 0 Then Exit Sub
        e.DrawBackground()
        Dim State = SectionStatus(e.Index)
        Dim Selected = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim Colour = If(Selected, SystemColors.HighlightText, If(State = AnalysisSetup.Status.Undefined, Color.Red, Color.DarkGreen))
        TextRenderer.DrawText(e.Graphics, $"{Sections(e.Index).Name} ({StatusText(State)})", e.Font, e.Bounds, Colour, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>A status as the window shows it.</summary>
    Friend Shared Function StatusText(State As AnalysisSetup.Status) As String
        Select Case State
            Case AnalysisSetup.Status.Defined : Return "Defined"
            Case AnalysisSetup.Status.Undefined : Return "Undefined"
            Case AnalysisSetup.Status.OptionalDefault : Return "Optional, Default"
            Case AnalysisSetup.Status.OptionalUserDefined : Return "Optional, User Defined"
            Case Else : Return "Blank"
        End Select
    End Function

    ''' <summary>
    ''' Refreshes the estimate of the output file's size, which the cavitation panel shows: the
    ''' time steps of the run (from the sectioning's time step) times the values written per step
    ''' (OutputValuesPerTimeStep, given by the section that knows the output stations), 4 bytes each.
    ''' It stays "Not Determined Yet" until both are known.
    ''' </summary>
    Friend Sub UpdateFileSizeEstimation()
        Dim Estimate = "Not Determined Yet"
        Dim TimeStep = ComponentData.SectioningData.TimeStep
        With TransientSetupData.LocalTransientControl
            If TimeStep > 0 And .StopTimeSeconds > .StartTimeSeconds And OutputValuesPerTimeStep IsNot Nothing Then
                Dim Steps = Math.Ceiling((.StopTimeSeconds - .StartTimeSeconds) / TimeStep) + 1
                Estimate = FormatFileSize(Steps * OutputValuesPerTimeStep() * 4)
            End If
        End With
        For Each Panel In Sections.Select(Function(s) TryCast(s.Panel, AS_CavitationUC)).Where(Function(p) p IsNot Nothing)
            Panel.LBL_OutputFileSize.Text = Estimate
        Next
    End Sub

    ''' <summary>The number of values the run writes per time step; Nothing until a section that knows the output stations sets it.</summary>
    Friend OutputValuesPerTimeStep As Func(Of Integer)

    Friend Shared Function FormatFileSize(Bytes As Double) As String
        If Bytes >= 1024 ^ 3 Then Return $"{Bytes / 1024 ^ 3:0.0} GB"
        If Bytes >= 1024 ^ 2 Then Return $"{Bytes / 1024 ^ 2:0.0} MB"
        Return $"{Bytes / 1024:0.0} KB"
    End Function

    ''' <summary>
    ''' OK: every panel writes its screen, then each section's edited data goes to the model; the
    ''' project is marked unsaved when any section changed.
    ''' </summary>
    Friend Sub ApplyChanges()
        For Each Section In Sections
            Section.TransferData()
        Next
        For Each Section In Sections
            Dim Edited = Section.EditedData()
            If Not Edited.IsEquivalentTo(Section.Data) Then ModelSavedFlag = ModelSaveFlagEnum.modelNotSaved
            Edited.TransferDataToExternalObjects()
        Next
    End Sub

End Class
