Imports System.IO

''' <summary>The command-line test battery, and a run continued from its checkpoint.</summary>
Public Class BatteryTests

    ''' <summary>A new folder holding copies of the named examples.</summary>
    Private Shared Function FolderOf(ParamArray Names As String()) As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        For Each Name In Names
            File.Copy(Path.Combine(ProgramHarness.Examples, Name), Path.Combine(Folder, Name))
        Next
        Return Folder
    End Function

    ''' <summary>Runs the program with "-testbattery Folder" (and Switches after it) as a user would, until it exits.</summary>
    Private Shared Sub Battery(Folder As String, Optional Switches As String = "")
        Dim Program = New Uri(GetType(Start_Form).Assembly.CodeBase).LocalPath
        Using Proc = Process.Start(ProgramProcess.UserProcess(Program, $"-testbattery ""{Folder}"" {Switches}", ProgramProcess.NewUserFolder()))
            If Not Proc.WaitForExit(120000) Then Proc.Kill() : Assert.Fail("The battery did not exit.")
        End Using
    End Sub

    <Fact>
    Public Sub TheTestBatteryRunsEachProjectOfTheFolderWritesTheirOutputsAndALogAndExits()
        Dim Folder = FolderOf("ReservoirPipeValve.imp", "PumpTripCheckValve.imp")
        Battery(Folder)
        Dim Log = File.ReadAllLines(Path.Combine(Folder, "BatchRun.log"))
        For Each Name In {"PumpTripCheckValve", "ReservoirPipeValve"}
            Assert.True(New FileInfo(Path.Combine(Folder, Name & ".out")).Length > 10000)
            Dim At = Array.FindIndex(Log, Function(l) l.EndsWith(Name & ".imp"))
            Assert.StartsWith("   Transient run complete", Log(At + 1))
            Assert.Equal("   OK", Log(At + 2))
        Next
    End Sub

    <Fact>
    Public Sub ARunContinuedFromItsCheckpointGivesTheOutputOfTheWholeRun()
        ProgramProcess.Run(GetType(BatteryTests), NameOf(CheckpointContinuation))
    End Sub

    ''' <summary>
    ''' The battery's debug run (-debugcheckpoints) stops half way on a checkpoint and continues
    ''' from it; its output is that of the uninterrupted run, step for step.
    ''' </summary>
    Public Shared Sub CheckpointContinuation()
        Using Program As New ProgramHarness
            Program.Start()
            ' The pump's 2 s at 0.001 s steps give a quotient just under 2000 steps.
            Dim Whole = FolderOf("ReservoirPipeValve.imp", "ReciprocatingPumpPulsation.imp")
            Dim Halves = FolderOf("ReservoirPipeValve.imp", "ReciprocatingPumpPulsation.imp")
            Battery(Halves, "-debugcheckpoints")
            Assert.True(File.Exists(Path.Combine(Halves, "ReservoirPipeValve_step 50.chk")))
            Dim Log = File.ReadAllText(Path.Combine(Halves, "BatchRun.log"))
            Assert.Contains("Checkpoint written at step 50", Log)
            Assert.Contains("Transient run complete", Log)
            Dim Steps = Function(Folder As String, Name As String) File.ReadAllLines(Path.Combine(Folder, Name & ".out")).Where(Function(l) l.StartsWith("STEP")).ToArray
            For Each Name In {"ReservoirPipeValve", "ReciprocatingPumpPulsation"}
                FORMMDI.OpenProject(Path.Combine(Whole, Name & ".imp"))
                FORMMDI.tb_Analysis_Run.PerformClick()
                Assert.Equal(Steps(Whole, Name), Steps(Halves, Name))
            Next
            Assert.Equal(101, Steps(Halves, "ReservoirPipeValve").Length)
            Assert.Equal(2001, Steps(Halves, "ReciprocatingPumpPulsation").Length)
            ' A run told to keep a checkpoint at step 30; the run continued from it writes the rest again.
            Dim Again = FolderOf("ReservoirPipeValve.imp")
            Dim Project = Path.Combine(Again, "ReservoirPipeValve.imp")
            File.WriteAllText(Project, File.ReadAllText(Project).Replace("Frequency= 1", "Frequency= 1" & vbLf & "CheckpointCreateAtStepOpt= Always" & vbLf & "CheckpointSpecifiedStep= 30"))
            FORMMDI.OpenProject(Project)
            FORMMDI.tb_Analysis_Run.PerformClick()
            ContinueFromCheckpoint(Path.Combine(Again, "ReservoirPipeValve_step 30.chk"), 10, True)
            FORMMDI.tb_Analysis_Run.PerformClick()
            Assert.StartsWith("Transient run complete", Program.Messages.Last)
            Assert.Equal(Steps(Whole, "ReservoirPipeValve"), Steps(Again, "ReservoirPipeValve"))
        End Using
    End Sub

    <Fact>
    Public Sub APipeWithoutSectionsIsRefusedBeforeTheRunWithTheChecksList()
        ProgramProcess.Run(GetType(BatteryTests), NameOf(PipeWithoutSections))
    End Sub

    ''' <summary>The check before the run lists the pipe; the batch log gets the list and no output is left.</summary>
    Public Shared Sub PipeWithoutSections()
        Using Program As New ProgramHarness
            Program.Start()
            Dim Folder = FolderOf("ReservoirPipeValve.imp")
            Dim Project = Path.Combine(Folder, "ReservoirPipeValve.imp")
            File.WriteAllText(Project, File.ReadAllText(Project).Replace("NSections= 10", "NSections= 0"))
            FormBatchManager = New BatchManager_Form
            FormBatchManager.CHK_SilentRun.Checked = True
            FormBatchManager.LST_Files.Items.Add(Project)
            Environment.CurrentDirectory = Folder
            FormBatchManager.BTN_Start_Click(Nothing, EventArgs.Empty)
            Dim Log = File.ReadAllText(Path.Combine(Folder, "BatchRun.log"))
            Assert.Contains("The following pipes have zero sections:", Log)
            Assert.Contains("Pipe 1 (Supply line) - There are no pipe sections.", Log)
            Assert.Contains("FAILED", Log)
            Assert.False(File.Exists(Path.ChangeExtension(Project, ".out")))
        End Using
    End Sub

End Class
