Imports System.IO

''' <summary>Runs a list of projects one after the other, optionally without showing messages.</summary>
Public Class BatchManager_Form
    Inherits Form

    Public ReadOnly CHK_SilentRun As New CheckBox With {.Text = "Silent run", .Dock = DockStyle.Top}
    Public ReadOnly LST_Files As New ListBox With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Batch Run"
        Controls.Add(LST_Files)
        Controls.Add(CHK_SilentRun)
    End Sub

    ''' <summary>Lists the project files of the current folder, for a run from the command line.</summary>
    Public Sub LoadFileListCL()
        LST_Files.Items.Clear()
        LST_Files.Items.AddRange(Directory.GetFiles(CurDir(), "*.imp").OrderBy(Function(f) f).ToArray)
    End Sub

    ''' <summary>
    ''' Runs each listed project through the main window's Run (its output file beside it) and
    ''' logs how each ended, with the messages it gave, in BatchRun.log in the current folder.
    ''' A silent run shows no message boxes: their text goes to the log.
    ''' </summary>
    Public Sub BTN_Start_Click(sender As Object, e As EventArgs)
        Dim LogFile = Path.Combine(CurDir(), "BatchRun.log")
        Dim BatchFolder = CurDir()
        BatchMode = True
        Try
            For Each FileName As String In LST_Files.Items
                BatchErrors.Clear()
                BatchFileError = False
                FORMMDI.OpenProject(FileName)
                File.AppendAllText(LogFile, $"{Now:s} {FileName}{vbCrLf}")
                If ProjectPathName <> FileName Then
                    BatchFileError = True
                Else
                    FORMMDI.RunTransient()
                    If BatchFlagDebugCreateCheckpointFiles AndAlso SolveMod.SolverError = SolveMod.SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT Then
                        ' The debug run stopped half way on a checkpoint: the rest of the run continues from it.
                        AddStringToBatchErrorArray("Checkpoint written at step " & SolverTransient_Mod.CurrentStep & "; continuing from it.")
                        ContinueFromCheckpoint(Checkpoint.CheckpointFileName(SolverTransient_Mod.CurrentStep), TransientControl.StopTimeSeconds, True)
                        FORMMDI.RunTransient()
                    End If
                    If SolutionStage <> SolutionStageEnum.SolutionDone Then BatchFileError = True
                    ' The run's last word in the progress window: its end message or its error.
                    Dim Items = FORMSolutionProgress.LST_Message.Items
                    If Items.Count > 0 Then AddStringToBatchErrorArray(CStr(Items(Items.Count - 1)))
                End If
                ' Each line once (an error is both shown and put in the progress window).
                For Each Line In BatchErrors.Select(Function(l) l.Replace(vbCrLf, " ").Replace(vbLf, " ").Trim).Distinct
                    File.AppendAllText(LogFile, "   " & Line & vbCrLf)
                Next
                File.AppendAllText(LogFile, If(BatchFileError, "   FAILED", "   OK") & vbCrLf)
                FORMSolutionProgress?.Close()
            Next
        Finally
            BatchMode = False
            Environment.CurrentDirectory = BatchFolder
        End Try
    End Sub
End Class
