''' <summary>
''' The dialog at start: go to the workspace, open a model, or fast-track a new model with its
''' modules and working fluid.
''' </summary>
Public Class StartupControl_Form
    Inherits Form

    ''' <summary>
    ''' Which button closed the dialog; Finish stores the chosen value in FormExitType.
    ''' </summary>
    Public Enum FormExitOptions
        startupWorkspace = 0
        startupOpenModel = 1
        startupFastTrackModel = 2
    End Enum

    ''' <summary>The choices for a fast-tracked new model.</summary>
    Public Class FastTrackOptionsType
        Public UseSSL As Boolean
        Public UsePFA As Boolean
        ''' <summary>1 a fluid by name, 2 one of the recent fluids.</summary>
        Public WorkingFluidOption As Integer
        Public WorkingFluidName As String = ""
        Public WorkingFluidIndex As Integer
        ''' <summary>1 or 5 the fluid's own data, 2 or 3 Chempak, 4 steam tables, 6 or 7 RefProp.</summary>
        Public WorkingFluidDB As Integer = 1
        Public FluidTemperature As Double, FluidTemperatureUnits As String = "deg. F"
        Public FluidPressure As Double, FluidPressureUnits As String = "psia"
        Public ModelHeatTransfer As Boolean
    End Class

    ''' <summary>
    ''' Stays startupWorkspace unless a button handler calls Finish with another value, so closing
    ''' the form any other way still leaves this default.
    ''' </summary>
    Public FormExitType As FormExitOptions = FormExitOptions.startupWorkspace
    Public FileToOpen As String = ""
    ''' <summary>
    ''' The instance never changes; FastTrack fills its fields in place, and they only carry the
    ''' user's choices when FormExitType is startupFastTrackModel.
    ''' </summary>
    Public ReadOnly FastTrackOptions As New FastTrackOptionsType

    Public ReadOnly BTN_Workspace As New Button With {.Text = "Go to the &Workspace", .Location = New Point(12, 12), .Size = New Size(200, 30)}
    Public ReadOnly BTN_OpenModel As New Button With {.Text = "&Open a Model...", .Location = New Point(12, 48), .Size = New Size(200, 30)}
    Public ReadOnly BTN_FastTrack As New Button With {.Text = "&Fast-Track a New Model", .Location = New Point(12, 84), .Size = New Size(200, 30)}
    Public ReadOnly CHK_UseSSL As New CheckBox With {.Text = "Use the SSL module", .Location = New Point(230, 12), .Width = 220}
    Public ReadOnly CHK_UsePFA As New CheckBox With {.Text = "Use the PFA module", .Location = New Point(230, 36), .Width = 220}
    Public ReadOnly CMB_Fluid As New ComboBox With {.Location = New Point(230, 62), .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList}
    Public ReadOnly CMB_FluidDB As New ComboBox With {.Location = New Point(230, 90), .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The defaults are in the units FastTrackOptionsType names, deg. F and psia; the dialog offers
    ''' no way to change those units.
    ''' </summary>
    Public ReadOnly TXT_Temperature As New TextBox With {.Location = New Point(230, 118), .Width = 100, .Text = "70"}
    Public ReadOnly TXT_Pressure As New TextBox With {.Location = New Point(340, 118), .Width = 110, .Text = "14.696"}
    Public ReadOnly CHK_HeatTransfer As New CheckBox With {.Text = "Model heat transfer", .Location = New Point(230, 146), .Width = 220}
    Public ReadOnly CHK_DontShowAgain As New CheckBox With {.Text = "Don't show this again", .Location = New Point(12, 176), .Width = 200}

    Public Sub New()
        Text = $"{RENVEVIAAppName} Startup"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(466, 206)
        Controls.AddRange({BTN_Workspace, BTN_OpenModel, BTN_FastTrack, CHK_UseSSL, CHK_UsePFA, CMB_Fluid, CMB_FluidDB, TXT_Temperature, TXT_Pressure, CHK_HeatTransfer, CHK_DontShowAgain})
        CMB_Fluid.Items.Add("Water")
        For I = 1 To NumRecentFluids
            CMB_Fluid.Items.Add(RecentFluidList(I).Name)
        Next
        CMB_Fluid.SelectedIndex = 0
        ' The item order must match the code array in FastTrack: for example, "Steam tables" at
        ' index 2 maps to code 4.
        CMB_FluidDB.Items.AddRange({"Fluid's own data", "Chempak", "Steam tables", "RefProp"})
        CMB_FluidDB.SelectedIndex = 0
        AddHandler BTN_Workspace.Click, Sub() Finish(FormExitOptions.startupWorkspace)
        AddHandler BTN_OpenModel.Click, AddressOf OpenModel
        AddHandler BTN_FastTrack.Click, AddressOf FastTrack
    End Sub

    ''' <summary>
    ''' Setting DialogResult on the modal form closes it, and ShowDialog returns OK to the caller.
    ''' </summary>
    Private Sub Finish(ExitType As FormExitOptions)
        FormExitType = ExitType
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' A cancelled file dialog exits early, so the startup form stays open and FileToOpen keeps its
    ''' value.
    ''' </summary>
    Private Sub OpenModel(sender As Object, e As EventArgs)
        Using Dlg As New OpenFileDialog With {.Filter = "Projects (*.imp)|*.imp|All files|*.*"}
            If Dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            FileToOpen = Dlg.FileName
        End Using
        Finish(FormExitOptions.startupOpenModel)
    End Sub

    Private Sub FastTrack(sender As Object, e As EventArgs)
        With FastTrackOptions
            .UseSSL = CHK_UseSSL.Checked
            .UsePFA = CHK_UsePFA.Checked
            ' Index 0 (Water) is a fluid by name (1); any recent fluid is option 2 and is
            ' identified by its index.
            .WorkingFluidOption = If(CMB_Fluid.SelectedIndex = 0, 1, 2)
            .WorkingFluidName = CMB_Fluid.Text
            .WorkingFluidIndex = CMB_Fluid.SelectedIndex
            .WorkingFluidDB = {1, 2, 4, 6}(CMB_FluidDB.SelectedIndex)
            ' Val reads only the leading number: "72F" gives 72 and "abc" gives 0, so bad input
            ' becomes 0 without raising an error.
            .FluidTemperature = Val(TXT_Temperature.Text)
            .FluidPressure = Val(TXT_Pressure.Text)
            .ModelHeatTransfer = CHK_HeatTransfer.Checked
        End With
        Finish(FormExitOptions.startupFastTrackModel)
    End Sub
End Class
