''' <summary>Analysis > Run: the transient run of the open project.</summary>
Partial Public Class MDI_Form

    ''' <summary>
    ''' Runs the transient solver on the open project with the solution progress window and a new
    ''' output file beside the project, then tells how it ended: the end message with the output
    ''' file, or the message of the error that stopped it.
    ''' </summary>
    Public Sub RunTransient()
        If MaxPipeIndex < 1 OrElse PipeObj Is Nothing Then
            ShowMessage("Open a project to run.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
            Exit Sub
        End If
        ' A pulsation run needs its data whole and its pulse still as applied (licensed module only).
        If pfaAccess = pfaAccessEnum.pfaAccessUse AndAlso PFAParameters.PulsationFrequencyAnalysisMode <> pulsationFreqAnalysisModeEnum.None Then
            If Not PFA_Mod.CheckPFADataIsConsistent() Then Exit Sub
        End If
        RunSolverFlag = True
        AnalysisRunFlag = True
        SolveMod.SolverError = SolveMod.SolverErrorEnum.NO_ERRORS
        SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.NO_ERRORS
        SolutionStage = SolutionStageEnum.SolutionNone
        MessageManager.Messages.Clear()
        FORMSolutionProgress = New SolutionProgress_Form With {.Text = "Solution Progress"}
        FORMSolutionProgress.Show(Me)
        SetAppEnabled(False)
        Try
            TransOutFile = New TransientOutputFile
            ' A run continued from a checkpoint in append mode keeps the output file written so far.
            If Not (CheckpointIsActive AndAlso CheckpointAppendMode) Then TransOutFile.OpenFile(True)
            RunPreTransientChecks()
            If SolveMod.SolverError = SolveMod.SolverErrorEnum.NO_ERRORS Then SolverTransient_Mod.RunSolverTransient() Else TransOutFile.CloseAndDeleteFile()
        Finally
            SetAppEnabled(True)
            RunSolverFlag = False
            ' However the run ended, its output file is left closed for the reader.
            If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)
            ' A checkpoint is continued from once; the next run starts afresh.
            CheckpointIsActive = False
        End Try

        Dim Message As String
        If HaltingTransientError = SolveMod.SolverErrorEnum.GENERAL_ERROR Then
            ' An exception halted the run; the solver put its text in the messages.
            Dim Halt = MessageManager.Messages.LastOrDefault(Function(m) m.MessageType = MessageMgr.messageTypeEnum.TransientSolverHaltedOnError)
            Message = "The transient solver halted on an error." & If(Halt Is Nothing, "", vbCrLf & Halt.Text)
            FORMSolutionProgress.Text = "Error"
            Solver3.AddMessageToIterateForm(Message)
            ShowMessage(Message, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
        ElseIf SolutionStage = SolutionStageEnum.SolutionError OrElse SolutionStage = SolutionStageEnum.SolutionTerminated Then
            ' The solver has shown its message.
        ElseIf SolveMod.SolverError = SolveMod.SolverErrorEnum.CANCEL_SOLVER OrElse SolveMod.SolverError = SolveMod.SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT Then
            Message = $"{GetErrorMessage(SolveMod.SolverError)} Time {FormattedNumber(SolverTransient_Mod.CurrentTime)} seconds, step {SolverTransient_Mod.CurrentStep}."
            FORMSolutionProgress.Text = "Cancelled"
            Solver3.AddMessageToIterateForm(Message)
            If Not BatchMode Then ShowMessage(Message, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        ElseIf SolveMod.SolverError <> SolveMod.SolverErrorEnum.NO_ERRORS Then
            Message = "The transient run could not start. " & GetErrorMessage(SolveMod.SolverError)
            FORMSolutionProgress.Text = "Error"
            Solver3.AddMessageToIterateForm(Message)
            ShowMessage(Message, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
        Else
            RunPostTransientChecks()
            SolutionStage = SolutionStageEnum.SolutionDone
            Message = $"Transient run complete: {FormattedNumber(TransientControl.StopTimeSeconds)} seconds in {TransientControl.TotalTimeSteps} time steps. Output: {TransOutFile.FileName}"
            FORMSolutionProgress.Text = "Done"
            FORMSolutionProgress.PRG_Transient.Value = 100
            FORMSolutionProgress.LBL_PercentComplete.Text = "100 %"
            Solver3.AddMessageToIterateForm(Message)
            If Not BatchMode Then ShowMessage(Message, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        AnalysisRunFlag = False
    End Sub

End Class
