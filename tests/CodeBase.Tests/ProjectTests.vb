''' <summary>Opening a project: from the command line, File > Open, and the startup dialog's exits.</summary>
Public Class ProjectTests

    <Fact>
    Public Sub TheProjectOnTheCommandLineOpensInTheMainWindow()
        ' The path is quoted so that it stays a single argument on the command line.
        ProgramProcess.Run(GetType(ProjectTests), NameOf(CommandLineStart), $"""{Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp")}""")
    End Sub

    Public Shared Sub CommandLineStart()
        Using Program As New ProgramHarness
            Program.Start()

            ' A project given on the command line opens with no message box and no startup dialog.
            Assert.Empty(Program.Messages)
            Assert.False(Program.StartupDialogSeen)
            AssertExampleIsOpen()
        End Using
    End Sub

    Private Shared Sub AssertExampleIsOpen()
        ' The title joins the program's name and the project's file name without its extension.
        Assert.Equal("RENVEVIA Impulse - ReservoirPipeValve", FORMMDI.Text)
        Assert.Equal(1, MaxPipeIndex)
        Assert.Equal(2, MaxJctIndex)
        Assert.Equal(62.3, SystemData.Density)
        Assert.Equal(10.0F, TransientControl.StopTimeSeconds)
        Assert.Contains("Pipe 1 Supply line: junction 1 to 2", FORMWorkspace.LST_Model.Items.Cast(Of String))
        ' Junction 2, the valve, is listed last, after the pipes.
        Assert.Equal("Junction 2 Valve (Valve)", FORMWorkspace.LST_Model.Items.Cast(Of String).Last)
    End Sub

    <Fact>
    Public Sub FileOpenOpensAProjectAndABrokenFileLeavesTheOpenProject()
        ProgramProcess.Run(GetType(ProjectTests), NameOf(OpenFromTheMenu))
    End Sub

    Public Shared Sub OpenFromTheMenu()
        Using Program As New ProgramHarness
            Program.Start()
            FORMMDI.OpenProject(Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp"))
            AssertExampleIsOpen()

            Dim Good = File.ReadAllText(Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp"))
            ' One file is rewritten for each fault, so each open sees only that fault.
            Dim Broken = Path.Combine(Path.GetTempPath(), "Broken.imp")
            ' Each entry pairs a text replacement on the good example with a fragment its error
            ' message must contain. Changing DownstreamJctIndex to 3 points the pipe at a junction
            ' the model does not have.
            For Each Fault In {
                    ({"[SYSTEM]", "[SYS]"}, "the section [SYSTEM] is missing"),
                    ({"Name= Valve", "Colour= Blue"}, "[JUNCTION 2] Colour= Blue: unknown key Colour"),
                    ({"Density= 62.3", "Density= heavy"}, """heavy"" is not a number"),
                    ({"DownstreamJctIndex= 2", "DownstreamJctIndex= 3"}, "connects to junction 3")}
                File.WriteAllText(Broken, Good.Replace(Fault.Item1(0), Fault.Item1(1)))
                ' Clearing the messages lets Assert.Single see only the message from this open.
                Program.Messages.Clear()
                FORMMDI.OpenProject(Broken)
                Assert.Contains(Fault.Item2, Assert.Single(Program.Messages))
                ' After a failed open, the example opened before is still the open project.
                AssertExampleIsOpen()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TheStartupDialogOpensAModel()
        ProgramProcess.Run(GetType(ProjectTests), NameOf(StartupOpenModel))
    End Sub

    Public Shared Sub StartupOpenModel()
        Using Program As New ProgramHarness
            ' Nothing is returned, so no button is pressed. Setting DialogResult closes the dialog
            ' with the open-model exit and the file chosen here.
            Program.StartupDialogAnswer = Function(Dlg)
                                              Dlg.FileToOpen = Path.Combine(ProgramHarness.Examples, "ReservoirPipeValve.imp")
                                              Dlg.FormExitType = StartupControl_Form.FormExitOptions.startupOpenModel
                                              Dlg.DialogResult = DialogResult.OK
                                              Return Nothing
                                          End Function
            Program.Start()

            Assert.True(Program.StartupDialogSeen)
            AssertExampleIsOpen()
        End Using
    End Sub

    <Fact>
    Public Sub TheStartupDialogFastTracksAModelWithoutTheLicensedModules()
        Dim UserFolder = ProgramProcess.NewUserFolder()
        ' ProgramProcess points XDG_CONFIG_HOME at this .config folder, so the program reads this
        ' INI as its own and finds a recent fluid listed.
        Dim INIFolder = Path.Combine(UserFolder, ".config", "Mimerix", "Impulse", "9")
        Directory.CreateDirectory(INIFolder)
        File.WriteAllLines(Path.Combine(INIFolder, "Impulse9.ini"), {"RENVEVIA IMPULSE 9 INI FILE", "[RECENT FLUIDS]", "Fluid1= Water; 1921; 0; Water"})
        ProgramProcess.Run(GetType(ProjectTests), NameOf(StartupFastTrack), UserFolder:=UserFolder)
    End Sub

    Public Shared Sub StartupFastTrack()
        ' Each fluid database is tried in turn, each with a new start inside the same process.
        For Each Source In {0, 1, 2}
            Using Program As New ProgramHarness
                Program.StartupDialogAnswer = Function(Dlg)
                                                  Dlg.CHK_UsePFA.Checked = True
                                                  Dlg.CMB_Fluid.SelectedIndex = If(Source = 1, 1, 0)
                                                  Dlg.CMB_FluidDB.SelectedIndex = Source
                                                  Return Dlg.BTN_FastTrack
                                              End Function
                Program.Start()

                ' Although the PFA box is checked, the module stays unavailable after the fast
                ' track.
                Assert.False(PFAEnabled)
                Assert.Equal(pfaAccessEnum.pfaAccessUnavailable, FORMMDI.pfaAccess)
                ' Water at 70 deg. F, from the fluid's own data, Chempak and the steam tables.
                Assert.InRange(SystemData.Density, 62.2, 62.4)
                Assert.InRange(SystemData.Viscosity, 0.00063, 0.00069)
                Assert.InRange(SystemData.VaporPressure, 0.35, 0.38)
                Assert.InRange(SystemData.BulkModulus, 300000, 330000)
            End Using
        Next
    End Sub

End Class
