''' <summary>
''' The main window: the menus, the scenario manager at the left and the workspace window inside.
''' </summary>
Partial Public Class MDI_Form
    Inherits Form

    ''' <summary>The workspace's layers (pipes, junctions, labels) that the user can show or hide.</summary>
    Public Class WorkspaceLayersType
        Public ReadOnly Nodes As New List(Of String)
        Public Sub LoadNodes()
            Nodes.Clear()
            Nodes.AddRange({"Pipes", "Junctions", "Labels"})
        End Sub
    End Class

    Public ReadOnly WorkspaceLayers As New WorkspaceLayersType
    Public WithEvents ScenarioMgrControl1 As New ScenarioMgrControl
    Public ReadOnly MainMenu As New MenuStrip

    Public pfaAccess As pfaAccessEnum = pfaAccessEnum.pfaAccessUnavailable
    Public SlurryModulesAccess As slurrymodulesAccessEnum = slurrymodulesAccessEnum.slurrymodulesUnavailable
    Public AnalysisType As analysisTypeEnum = analysisTypeEnum.analysisTypeTransientWH
    Public RunSolverFlag As Boolean

    ' Menus
    Public ReadOnly tb_File As New ToolStripMenuItem("&File")
    Public ReadOnly tb_File_Open As New ToolStripMenuItem("&Open...")
    Public ReadOnly tb_File_SmartPlant As New ToolStripMenuItem("Import SmartPlant...")
    Public ReadOnly tb_File_Exit As New ToolStripMenuItem("E&xit")
    Public ReadOnly tb_Analysis As New ToolStripMenuItem("&Analysis")
    Public ReadOnly tb_Analysis_Setup As New ToolStripMenuItem("Analysis &Setup...")
    Public ReadOnly tb_Analysis_Run As New ToolStripMenuItem("&Run")
    Public ReadOnly tb_Analysis_OptimizationControl As New ToolStripMenuItem("&Optimization Control...")
    Public ReadOnly tb_Analysis_CostSettings As New ToolStripMenuItem("&Cost Settings...")
    Public ReadOnly tb_Output As New ToolStripMenuItem("O&utput")
    Public ReadOnly tb_Output_Graph As New ToolStripMenuItem("&Graph Results...")
    Public ReadOnly tb_Help As New ToolStripMenuItem("&Help")
    Public ReadOnly tb_Help_About As New ToolStripMenuItem("&About...")
    Public ReadOnly tb_Help_HowtoOrder As New ToolStripMenuItem("&How to Order...")
    Public ReadOnly tb_Help_WebLatest_Release As New ToolStripMenuItem("&Latest Release...")
    Public ReadOnly TB_DEVELOPER_SOLVERERRORTRAPPING As New ToolStripMenuItem("Solver Error Trapping")

    ' The status of each item of the model's checklist (2 is the fluid).
    Private ReadOnly Checklist(10) As Boolean

    ''' <summary>Whether an item of the model's checklist is complete; 2 is the fluid.</summary>
    Default Public Property ChecklistItem(Index As Integer) As Boolean
        Get
            Return Checklist(Index)
        End Get
        Set(value As Boolean)
            Checklist(Index) = value
        End Set
    End Property

    Public Sub New()
        Text = RENVEVIAAppName
        IsMdiContainer = True
        Size = New Size(1000, 700)
        StartPosition = FormStartPosition.CenterScreen
        tb_File.DropDownItems.AddRange({tb_File_Open, tb_File_SmartPlant, tb_File_Exit})
        tb_Analysis.DropDownItems.AddRange({tb_Analysis_Setup, tb_Analysis_Run, tb_Analysis_OptimizationControl, tb_Analysis_CostSettings})
        tb_Help.DropDownItems.AddRange({tb_Help_About, tb_Help_HowtoOrder, tb_Help_WebLatest_Release, TB_DEVELOPER_SOLVERERRORTRAPPING})
        tb_Output.DropDownItems.Add(tb_Output_Graph)
        MainMenu.Items.AddRange({tb_File, tb_Analysis, tb_Output, tb_Help})
        ScenarioMgrControl1.Dock = DockStyle.Left
        ScenarioMgrControl1.Width = 180
        Controls.Add(ScenarioMgrControl1)
        Controls.Add(MainMenu)
        MainMenuStrip = MainMenu
        AddHandler tb_Analysis_Run.Click, Sub() RunTransient()
        AddHandler tb_Analysis_Setup.Click, Sub() ShowAnalysisSetup()
        AddHandler tb_Output_Graph.Click, Sub() ShowGraphResults()
        AddHandler tb_File_Open.Click, Sub() ChooseAndOpenProject()
        AddHandler tb_File_Exit.Click, Sub() Close()
        AddHandler tb_Help_About.Click, Sub() ShowMessage($"{RENVEVIAAppName} {GetAppVersionString(AppVersionInfoEnum.versioninfoRelease8)}{vbCrLf}{GetCopyrightInfo(True)}", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
    End Sub

    ''' <summary>Creates the workspace window inside the main window.</summary>
    Public Sub Initiialize()
        FORMWorkspace = New Workspace_Form With {.MdiParent = Me}
    End Sub

    ''' <summary>File > Open: the user chooses a project file, which opens as at start.</summary>
    Private Sub ChooseAndOpenProject()
        Using Dialog As New OpenFileDialog With {.Filter = "Projects (*.imp)|*.imp|All files (*.*)|*.*", .InitialDirectory = Environment.CurrentDirectory}
            If Dialog.ShowDialog(Me) = DialogResult.OK Then OpenProject(Dialog.FileName)
        End Using
    End Sub

    ''' <summary>Opens a project file through OldProject, with the project's folder as the current directory.</summary>
    Public Sub OpenProject(FileName As String)
        ProjectPathName = FileName
        Environment.CurrentDirectory = GetFolderPathOnly(FileName)
        OldProject()
        PrimaryWindowTools.ChangeMenus(1)
        ' An open graph window follows the project, as Output > Graph Results sets it up.
        If FORMMDIControls.Visible Then ShowGraphResults()
    End Sub

    ''' <summary>Analysis > Analysis Setup: the open project's analysis settings, in a dialog.</summary>
    Public Sub ShowAnalysisSetup()
        Using Setup As New AnalysisSetup_Form
            Setup.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>Lets the user work in the window (True) or holds it while the program is busy.</summary>
    Public Sub SetAppEnabled(Enabled As Boolean)
        MainMenu.Enabled = Enabled
        ScenarioMgrControl1.Enabled = Enabled
    End Sub

    ''' <summary>Shows the primary windows: the workspace.</summary>
    Public Sub ShowMainForms()
        FORMWorkspace.Show()
    End Sub

    ''' <summary>Brings one of the primary windows to the front.</summary>
    Public Sub SetActiveForm(Frm As Form)
        Frm.Show()
        Frm.BringToFront()
        Frm.Activate()
    End Sub

    Private Sub MDI_Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If FORMWorkspace IsNot Nothing AndAlso Not FORMWorkspace.IsDisposed Then Write_INI_Layout()
    End Sub

End Class

''' <summary>The scenario manager: the project's scenarios as a tree.</summary>
Public Class ScenarioMgrControl
    Inherits UserControl

    Public ReadOnly TRV_Scenarios As New TreeView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(TRV_Scenarios)
    End Sub

    ''' <summary>Shows the project's base scenario.</summary>
    Public Sub initialize()
        TRV_Scenarios.Nodes.Clear()
        TRV_Scenarios.Nodes.Add("Base Scenario")
        TRV_Scenarios.ExpandAll()
    End Sub
End Class
