''' <summary>The transient output file and the checkpoints the transient run writes and reads back.</summary>
Public Class OutputFileTests

    <Fact>
    Public Sub TheOutputFileGivesBackTheStepsWrittenAndTheirExtremes()
        ProgramProcess.Run(GetType(OutputFileTests), NameOf(OutputRoundTrip))
    End Sub

    <Fact>
    Public Sub ACheckpointPutsTheModelBackAsItWasAndTheOutputFileContinuesAfterIt()
        ProgramProcess.Run(GetType(OutputFileTests), NameOf(CheckpointRoundTrip))
    End Sub

    ''' <summary>One pipe of two sections between junctions 10 and 20, in a folder of its own.</summary>
    Private Shared Sub SmallModel()
        ' A fresh random folder for each run keeps the output file, read back below as Valve.out
        ' in ProjectDir, apart from any other run's files.
        ProjectDir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(ProjectDir)
        ProjectName = "Valve"
        MaxPipeIndex = 1 : MaxJctIndex = 2
        ' Pipe slot 0 and junction slot 0 stay Nothing because the model arrays start at 1. The
        ' three-element arrays hold stations 0 to 2 of the two sections. Reads below name the pipe
        ' by its number 7 and the junction by its number 20, not by their slots.
        PipeObj = {Nothing, New Pipe_Cls With {.Number = 7, .NSections = 2, .AP = 0.5,
                   .PStagSecNew = New Double(2) {}, .FlowUpSecNew = New Double(2) {}, .FlowDnSecNew = New Double(2) {}}}
        JctObj = {Nothing, New JunctionCommon With {.Number = 10}, New JunctionCommon With {.Number = 20}}
    End Sub

    ''' <summary>Step k: station s has pressure 100 + 10k - s and flow 4 - k (up) / 2 - k (down).</summary>
    Private Shared Sub SetStep(k As Integer)
        ' At step 1, for example, station 1 gets 100 + 10 - 1 = 109, with flows of 3 up and 1
        ' down.
        For s = 0 To 2
            PipeObj(1).PStagSecNew(s) = 100 + 10 * k - s
            PipeObj(1).FlowUpSecNew(s) = 4 - k
            PipeObj(1).FlowDnSecNew(s) = 2 - k
        Next
        JctObj(2).TransientJctPressure = 50 + k
        JctObj(2).TransientJctNetFlow = -k
    End Sub

    Public Shared Sub OutputRoundTrip()
        SmallModel()
        TransOutFile.OpenFile(True)
        For k = 0 To 3
            SetStep(k)
            ' Steps are stamped 0, 0.1, 0.2 and 0.3 s, so step k sits at k·0.1 s; the time of the
            ' minimum read below relies on this.
            TransOutFile.WriteTransWHOutput(k * 0.1)
        Next
        ' The summary is written before closing, and the max/min summary reads below come from it.
        TransOutFile.WriteWHSummaryOutput()
        TransOutFile.CloseFile(False)
        Assert.StartsWith("TRANSIENT OUTPUT", File.ReadAllLines(Path.Combine(ProjectDir, "Valve.out"))(0))

        TransOutFile.OpenFile(False, -1, False, False)
        Assert.True(TransOutFile.FileIsOpen)
        Dim Data() As Single = Nothing
        ' Data comes back with 0 in element 0 and steps 1 to 3 after it, which at station 1 are
        ' 109, 119 and 129.
        TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipePressureStag, 7, 1, 0, Data, 1, -1, 1, 3, "None", False, False, Nothing)
        Assert.Equal({0F, 109, 119, 129}, Data)
        Dim LastIndex As Long
        ' Steps 0 to 100 are asked for, but only four were written, so LastIndex stops at 3 and
        ' Data holds 50 + k for k = 0 to 3.
        TransOutFile.GetRangeJunctionWHValues(transJctOutEnum.transJctPressure, 20, LastIndex, Data, 0, -1, 0, 100, "None", True, False, Nothing, False, , -1, -1)
        Assert.Equal(3L, LastIndex)
        Assert.Equal({50F, 51, 52, 53}, Data)
        ' Static = stagnation - AP·Q², Q the mean of the up and down flows (3 - k): at station 2 it runs 93.5, 106, 117.5, 128.
        Assert.Equal(128.0F, TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, 7, 2, MaxMinEnum.MaxFlag, "None", True))
        ' The minimum is at step 0: stagnation 98, Q = (4 + 2) / 2 = 3, so 98 - 0.5·9 = 93.5.
        Assert.Equal(98.0F - 0.5F * 9, TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, 7, 2, MaxMinEnum.MinFlag, "None", True))
        Dim TimeOf As Single
        ' The up flow runs 4, 3, 2, 1, so its minimum of 1 falls at step 3, which is 0.3 s.
        Assert.Equal(1.0F, TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlowUp, 7, TimeOf, MaxMinEnum.MinFlag, "None", True))
        Assert.Equal(0.3F, TimeOf)
        Assert.Equal(-1.0F, TransOutFile.GetSinglePipeTransWHValue(transFilePipeEnum.transFilePipeMassFlowDown, 7, 0, 0, 3, "None", False))
        ' The net flow is -k, so the minimum over all steps is -3. With a limit of 2, only steps 0
        ' to 2 count and it is -2.
        Assert.Equal(-3.0F, TransOutFile.GetMaxMinJunctionWHValues(transJctOutEnum.transJctMassIn, 20, MaxMinEnum.MinFlag, 100))
        Assert.Equal(-2.0F, TransOutFile.GetMaxMinJunctionWHValues(transJctOutEnum.transJctMassIn, 20, MaxMinEnum.MinFlag, 2))
        ' Pressures come in other units on request: 129 psia is 129 - 14.6959 psig.
        TransOutFile.GetRangePipeWHValues(transFilePipeEnum.transFilePipePressureStag, 7, 1, 0, Data, 0, -1, 3, 3, "psig", False, False, Nothing)
        ' A single step (3) read into element 0 gives 129 psia at station 1.
        Assert.Equal(129 - 14.6959, Data(0), 2)
        TransOutFile.CloseFile(False)
        Assert.False(TransOutFile.FileIsOpen)
    End Sub

    Public Shared Sub CheckpointRoundTrip()
        SmallModel()
        TransOutFile.OpenFile(True)
        For k = 0 To 2
            SetStep(k)
            TransOutFile.WriteTransWHOutput(k * 0.1)
        Next
        ' The checkpoint is taken at step 1 (t = 0.1): the model as it was then.
        SetStep(1)
        ' Generate records the model as it stands, at step 1, which is what Load must put back
        ' below.
        Dim Taken As New Checkpoint
        Taken.Generate()
        Checkpoint.WriteCheckpointFile(Taken)
        TransOutFile.CloseFile(False)

        ' The model is moved to step 9 and the name changed, so the values after Load can only
        ' have come from the checkpoint.
        SetStep(9)
        PipeObj(1).Name = "changed"
        ContinueFromCheckpoint(Checkpoint.CheckpointFileName(Taken.AnalysisData.CurrentStep), 1.0F, True)
        Assert.True(CheckpointIsActive)
        GlobalDeclarations.Checkpoint.AnalysisData.CurrentTime = 0.1F
        GlobalDeclarations.Checkpoint.Load()
        Assert.Equal({110.0, 109, 108}, PipeObj(1).PStagSecNew)
        Assert.Equal({3.0, 3, 3}, PipeObj(1).FlowUpSecNew)
        Assert.Equal(51.0, JctObj(2).TransientJctPressure)
        ' The name is back to the empty one it had when the checkpoint was taken.
        Assert.Equal("", PipeObj(1).Name)

        ' The run continues: the file keeps the steps up to the checkpoint and appends after them.
        TransOutFile.SetupForCheckpointContinuation()
        SetStep(5)
        ' Step 5 is written at 0.2 s, in place of the old step 2.
        TransOutFile.WriteTransWHOutput(0.2)
        TransOutFile.CloseFile(False)
        TransOutFile.OpenFile(False, -1, False, False)
        Dim Data() As Single = Nothing, LastIndex As Long
        TransOutFile.GetRangeJunctionWHValues(transJctOutEnum.transJctPressure, 20, LastIndex, Data, 0, -1, 0, 100, "None")
        ' The old step 2 (52) is gone: the file keeps steps 0 and 1 up to the checkpoint, then the
        ' new 55.
        Assert.Equal({50F, 51, 55}, Data)
        TransOutFile.CloseFile(False)
    End Sub

End Class
