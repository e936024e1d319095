''' <summary>The start of the program, from the splash to the main window.</summary>
Public Class StartTests

    <Fact>
    Public Sub FirstStartOnAFreshUserFolderReachesTheMainWindowAndTheSecondReadsItsINI()
        ' Each Run starts a separate process; both get the same user folder, so the second start
        ' reads the INI the first one wrote, and the two calls must run in this order.
        Dim UserFolder = ProgramProcess.NewUserFolder()
        ProgramProcess.Run(GetType(StartTests), NameOf(FirstStart), UserFolder:=UserFolder)
        ProgramProcess.Run(GetType(StartTests), NameOf(SecondStart), UserFolder:=UserFolder)
    End Sub

    Public Shared Sub FirstStart()
        Using Program As New ProgramHarness
            ' Ticking the box before choosing the workspace button is what makes this start write
            ' ShowStartUpWindow= 0 to the INI.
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
            ' The INI file name must begin with the HOME folder's path, so the settings land in
            ' this run's user folder.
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

            ' With no licence, protection mode falls to none, both optional features stay off, and
            ' no parametric licence file is written.
            Assert.Equal(protectmodeEnum.protectmodeNoProtection, ProtectionMode)
            Assert.False(SSLEnabled)
            Assert.False(PFAEnabled)
            Assert.Equal(pfaAccessEnum.pfaAccessUnavailable, FORMMDI.pfaAccess)
            Assert.False(File.Exists(BuildFilePath("Parametric.paralicense", 8)))
        End Using
    End Sub

    <Fact>
    Public Sub AnOlderVersionsINIIsCarriedOverWithItsChanges()
        Dim UserFolder = ProgramProcess.NewUserFolder()
        ' The older INI goes in a folder numbered 8 under .config in the fresh user folder, next
        ' to where the new version keeps its own.
        Dim OldFolder = Path.Combine(UserFolder, ".config", "Mimerix", "Impulse", "8")
        Directory.CreateDirectory(OldFolder)
        ' The old file holds a setting carried over as is, one whose value changes, a whole
        ' section that is dropped, and a workspace label preference.
        File.WriteAllLines(Path.Combine(OldFolder, "Impulse8.ini"), {
            "RENVEVIA IMPULSE 8 INI FILE", "[GENERAL PREFERENCES]", "ShowStartUpWindow= 0", "Elevation Specified= 1",
            "", "[Additional Loss Defaults]", "Loss= 3", "", "[WORKSPACE PREFERENCES]", "ShowNameNumber= 3"})
        ProgramProcess.Run(GetType(StartTests), NameOf(StartAfterAnOlderVersion), UserFolder:=UserFolder)
    End Sub

    Public Shared Sub StartAfterAnOlderVersion()
        Using Program As New ProgramHarness
            Program.Start()

            Dim INI = File.ReadAllLines(INI_FileName)
            ' The carried-over INI gets the new version's header: Elevation Specified goes from 1
            ' to 2, and the Additional Loss Defaults section and its entry are gone.
            Assert.Equal("RENVEVIA IMPULSE 9 INI FILE", INI(0))
            Assert.Contains("Elevation Specified= 2", INI)
            Assert.DoesNotContain("[Additional Loss Defaults]", INI)
            Assert.DoesNotContain("Loss= 3", INI)
            ' The old ShowStartUpWindow= 0 comes across, so the startup dialog stays hidden on
            ' this first start.
            Assert.False(Program.StartupDialogSeen)
            ' ShowNameNumber 3 shows both the number and the name: entries 2 and 1, then 5 (pipes) or 3.
            Assert.Equal({2, 1, 5}, WorkspaceLabelsPref.PipeParameters(OutputParamGroupEnum.paramGroupPipeSpecial).Select(Function(t) t.Item1))
            Assert.Equal({2, 1, 3}, WorkspaceLabelsPref.JctParameters(OutputParamGroupEnum.paramGroupJctSpecial).Select(Function(t) t.Item1))
        End Using
    End Sub

    <Fact>
    Public Sub TheDataFileChecksumIsTheStandardCRC32()
        Dim Bytes = Text.Encoding.ASCII.GetBytes("123456789")
        ' The CRC32 of the ASCII digits 1 to 9, from a start value of 0, must equal the standard
        ' CRC-32 check value.
        Assert.Equal(&HCBF43926, New Checksum_Cls().CRC32(Bytes, Bytes.Length, 0))
    End Sub

End Class
