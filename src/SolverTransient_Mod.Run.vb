' Runs the transient solver and reports how the run ended, whatever happens. An exception is
' caught, the output file is cut back to the current step, a general halting error is recorded and
' an internal-exception message is posted. The Finally block then picks a report from
' TransientSolverError, and cached checkpoints are written last on every path.
' SimulationEndMessage handles an end on an event or design alert: it writes a checkpoint, posts
' messages, updates the progress form and clears the error.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Module SolverTransient_Mod

    Friend Sub RunSolverTransient()

        Dim haltedOnException As Boolean = False

        Try
            RunSolverTransient_Internal()
        Catch ex As Exception
            Try
                FileIO_Mod.TruncateOUTFileToCurrentTimeStep()
            Catch EX_trunc As Exception
                WriteLog(EX_trunc)
            End Try
            HaltingTransientError = SolverErrorEnum.GENERAL_ERROR
            haltedOnException = True
            ' Clearing this keeps the Finally block from also calling RunSolverTransient_Error.
            ' haltedOnException then skips the missed-event branch, so only the internal-exception
            ' message is posted.
            TransientSolverError = SolverErrorEnum.NO_ERRORS

            Dim st As New StackTrace(ex, True)
            ' Frame 0 is where the exception was thrown. GetFileLineNumber returns 0 when no debug
            ' symbols are available.
            Dim sf As StackFrame = st.GetFrame(0)
            Dim lineNumber As Integer = sf.GetFileLineNumber()

            Dim colMsgArgs As New List(Of String)
            colMsgArgs.Add($"{CurrentTime.ToString} seconds")
            colMsgArgs.Add($"{CurrentStep.ToString}")
            colMsgArgs.Add($"INTERNAL EXCEPTION: ""{CommonStrings.RemoveNotesCRLF(ex.Message)}"" on line {lineNumber.ToString} in {ex.TargetSite.Name} in {ex.TargetSite.DeclaringType.FullName}")
            MessageManager.addMessage(messageTypeEnum.TransientSolverHaltedOnError, colMsgArgs, -1, False)
        Finally

            If TransientSolverError = SolverErrorEnum.SIMULATION_END_ON_EVENT Or TransientSolverError = SolverErrorEnum.SIMULATION_END_ON_DESIGN_ALERT Then
                SimulationEndMessage()
            ElseIf TransientSolverError <> SolverErrorEnum.NO_ERRORS Then
                RunSolverTransient_Error()
            ElseIf TransientSolverError = SolverErrorEnum.NO_ERRORS AndAlso Not haltedOnException Then
                ' The run finished with no error, yet it was meant to end on an event or design
                ' alert, so that event or alert never happened.
                Select Case TransientControl.SimulationEndType
                    Case simEndTypeEnum.EventEncountered,
                         simEndTypeEnum.DesignAlertReached
                        Dim colMsgArgs As New List(Of String)
                        colMsgArgs.Add(TransientControl.EventOrDesignAlertName)
                        MessageManager.addMessage(messageTypeEnum.SolverHadNoEventOrDA, colMsgArgs, TransientControl.SimulationEndType, False)
                End Select
            End If

            ' Sits in Finally so checkpoints are flushed after normal ends, errors and exceptions
            ' alike.
            WriteCachedCheckpoints()

        End Try

    End Sub

    Private Sub SimulationEndMessage()

        Dim sbFinish As New StringBuilder

        GeneralPref.AutoSave = UserAutoSaveSetting

        Dim NewCheckpoint As Checkpoint

        Try
            NewCheckpoint = New Checkpoint
            NewCheckpoint.Generate()

            Checkpoint.WriteCheckpointFile(NewCheckpoint)

            'Since the solver ended after the exact desired time step or simulation stop time, we can write the last step to disk
            TruncateOUTFileToCurrentTimeStep() 'right now, it's the only way to ensure there aren't 2 steps that are the same in the file
        Catch ex As Exception
            ' Checkpoint or truncation failures are only logged, and the end-of-run messages below
            ' are still posted.
            WriteLog(ex)
        End Try

        ' Copied here because TransientSolverError is reset at the end, and HaltingTransientError
        ' keeps the end reason.
        HaltingTransientError = TransientSolverError

        Dim colMsgArgs As New List(Of String)
        colMsgArgs.Add($"{(CurrentTime).ToString} seconds")
        colMsgArgs.Add($"{CurrentStep.ToString}")
        colMsgArgs.Add(GetErrorMessage(HaltingTransientError))
        MessageManager.addMessage(messageTypeEnum.TransientSolverTerminated, colMsgArgs, -1, False)

        Trans_Exec_Time = GetElapsedRunTimeSeconds(SolverTimeElapsed)

        sbFinish.AppendLine($"{GetErrorMessage(TransientSolverError)} at time {CurrentTime.ToString} seconds, step {CurrentStep.ToString}")
        ShowMessage(sbFinish, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        Solver3.AddMessageToIterateForm(GetErrorMessage(TransientSolverError))

        'Change the Solution form
        With FORMSolutionProgress
            .Text = "Ended"
            .BTN_Pause.Enabled = False
            System.Windows.Forms.Application.DoEvents()
        End With
        SolutionStage = SolutionStageEnum.SolutionTerminated

        TransientSolverError = SolverErrorEnum.NO_ERRORS

    End Sub

End Module
