''' <summary>The start of the program, from the splash to the main window.</summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartOnAFreshUserFolderReachesTheMainWindowAndTheSecondReadsItsINI()
        Dim UserFolder = ProgramProcess.NewUserFolder()
        ProgramProcess.Run(GetType(StartTests), NameOf(FirstStart), UserFolder:=UserFolder)
        ProgramProcess.Run(GetType(StartTests), NameOf(SecondStart), UserFolder:=UserFolder)
    End Sub

    Public Shared Sub FirstStart()
        Using Program As New ProgramHarness
            Program.StartupDialogAnswer = Function(Dlg)
                                              Dlg.CHK_DontShowAgain.Checked = True
                                              Return Dlg.BTN_Workspace
                                          End Function
            Program.Start()

            Assert.Empty(Program.Messages)
            Assert.True(Program.StartupDialogSeen)
            Assert.True(FORMMDI.Visible)
            Assert.True(FORMMDI.MainMenu.Enabled)
            Assert.True(FORMWorkspace.Visible)
            Assert.Equal("RENVEVIA Impulse - Untitled", FORMMDI.Text)
            Assert.False(Program.Splash.Visible)
            Assert.StartsWith(Environment.GetEnvironmentVariable("HOME"), INI_FileName)
            Assert.Contains("ShowStartUpWindow= 0", File.ReadAllText(INI_FileName))
        End Using
    End Sub

    ' The INI the first start wrote turns the startup dialog off.
    Public Shared Sub SecondStart()
        Using Program As New ProgramHarness
            Program.Start()
            Assert.Empty(Program.Messages)
            Assert.False(Program.StartupDialogSeen)
            Assert.True(FORMMDI.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TheLicenceServiceRefusesAndNothingIsLicensed()
        ProgramProcess.Run(GetType(StartTests), NameOf(UnlicensedStart))
    End Sub

    Public Shared Sub UnlicensedStart()
        Using Program As New ProgramHarness
            Program.Start()

            Assert.Equal(protectmodeEnum.protectmodeNoProtection, ProtectionMode)
            Assert.False(SSLEnabled)
            Assert.False(PFAEnabled)
            Assert.Equal(pfaAccessEnum.pfaAccessUnavailable, FORMMDI.pfaAccess)
            Assert.False(File.Exists(BuildFilePath("Parametric.paralicense", 8)))
        End Using
    End Sub

End Class
