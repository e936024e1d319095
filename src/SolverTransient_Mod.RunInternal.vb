Option Compare Text

Partial Module SolverTransient_Mod

    Friend Sub RunSolverTransient_Internal()

        'Reset halted transient errors
        HaltingTransientError = SolverErrorEnum.NO_ERRORS

        'Check model for potentially time consuming conditions
        LongRuntimeChecks = CheckModelForCommonSourcesOfLongRuntime()

        'Link connectors together if physically connected
        ConnectorLinks = IdentifyConnectorLinks()

        'Check connector link configurations for zero-length connectors.
        If CheckAllowedConnectorLinks(ConnectorLinks) = False Then
            'If any configurations are not allowed display error dialog.
            Dim FRM_Info As New General_Info_Form
            ' Connector link problems stop the run before any setting is changed.
            FRM_Info.Text = "Zero-Length Connector Issues"
            FRM_Info.LBL_Header.Text = "Zero-Length Connector configurations that are Not allowed for transient simulation exist: "
            FRM_Info.HelpTopic = HelpSource.HelpEnum.ZeroLengthConnectorRestrictions
            For Each ConLink In ConnectorLinks
                For Each Item In ConLink.ProblemMessages
                    AddStringArrayToListBox(FRM_Info.LST_Info, Item, True)
                Next
            Next

            'If batch run, print to batch output file
            If Not BatchMode Then
                ' A modal dialog is only shown interactively. A batch run logs the problem and
                ' flags BatchFileError instead, so it does not wait on input.
                FRM_Info.ShowData(0, 0, True)
                FRM_Info.ShowDialog()
            Else
                FRM_Info.PrintFormToBatchLog(True)
                BatchFileError = True
            End If

            SolverError = SolverErrorEnum.TRANSIENT_INVALID_JUNCTION_CONNECTOR_LINKS
            ' The early validation failures delete the transient output file, so no partial
            ' results remain.
            TransOutFile.CloseAndDeleteFile()
            Exit Sub
        End If

        'Check for unsupported case where PATs are decoupled using ECV in steady state
        If PumpAsTurbineDecoupledInSteadyState() Then
            SolverError = SolverErrorEnum.PAT_DECOUPLED_STEADY_STATE_ERROR
            TransientSolverError = SolverErrorEnum.PAT_DECOUPLED_STEADY_STATE_ERROR
            TransOutFile.CloseAndDeleteFile()
            Exit Sub
        End If

        'Check to see if all infinite pipes are in lines that
        'can support infinite pipes for a transient event
        If InfinitePipeValidCheck() = False Then
            SolverError = SolverErrorEnum.INFINITE_PIPE_ERROR
            TransientSolverError = SolverErrorEnum.INFINITE_PIPE_ERROR
            TransOutFile.CloseAndDeleteFile()
            Exit Sub
        End If

        'Store current user autosave setting so we can set it back at end of solve.
        UserAutoSaveSetting = GeneralPref.AutoSave

        'Disable auto-save during a transient run due to potential memory, stack, time, file size issues.
        GeneralPref.AutoSave = 0

        'Disable checkpoint for pfa use scenarios
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse AndAlso (ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation) Then
            ' Checkpoints are disabled for pfa read-only scenarios and steady-state pulsation
            ' runs.
            CheckpointDisable = True
        Else
            CheckpointDisable = False
        End If

        PipeAndSections = New PipeAndSectionTable
        Dim pipeAndSectionsArray As String() = PipeAndSections.ToString.Split(CChar(vbCrLf))

        If UseThreads Then
            Solver3.AddMessageToIterateForm("")
            Solver3.AddMessageToIterateForm("Using multi-threading")
        Else
            Solver3.AddMessageToIterateForm("")
            Solver3.AddMessageToIterateForm("Multi-threading not used")
        End If

        'Reset the Solver Timer and Start it
        SolverTimeElapsed.Restart()

        'Initialize the transient implicitness of the momentum equation.
        PSI = TransientControl.PSI
        ' Out-of-range implicitness values fall back to 0.5 instead of stopping the run.
        If PSI < 0 Or PSI > 1 Then PSI = 0.5

        If CheckpointIsActive Then
            Solver3.AddMessageToIterateForm("Continuing transient simulation from checkpoint...")
            MessageManager.addMessage(MessageMgr.messageTypeEnum.msgTypeSOfDACheckpoint, New List(Of String), -1, False)
        Else
            Solver3.AddMessageToIterateForm("Steady-State converged...")
            'Clear messages saved during initial steady state iterations.
            Solver3.ClearTransientMessagesByTime()
            'Clear errors saved on pipes from last solve, done specifically for event pipes where a TIME BASED rule needs to start at time of the event.
            ClearSavedErrorMessages()
        End If

        Solver3.AddMessageToIterateForm("")
        Solver3.AddMessageToIterateForm("Setting up transient parameters...")

        If FORMSolutionProgress.FRM_Transient.Enabled = False Then
            FORMSolutionProgress.FRM_Transient.Enabled = True
        End If

        Application.DoEvents()

        SolutionStage = SolutionStageEnum.TransientRunning


        ' For example, a 0 s start, a 10 s stop and a 0.01 s time step give 1000 steps.
        TransientControl.TotalTimeSteps = NearLong((TransientControl.StopTimeSeconds - TransientControl.StartTimeSeconds) / SectioningData.TimeStep, False)


        SetupTransientInput(True)

        ' SetupTransientInput reports problems through SolverError.
        If SolverError <> SolverErrorEnum.NO_ERRORS Then Exit Sub


        Dim StartStep, StopStep As Long


        'Initialize the step
        If CheckpointIsActive Then
            ' The checkpoint's own step is already solved, so the run resumes at the next step.
            StartStep = GlobalDeclarations.Checkpoint.AnalysisData.CurrentStep + 1   '' Step begins 1 step after the the checkpoint step
            GlobalDeclarations.Checkpoint.Load()
            ' In append mode StopStep is counted from the original start time, so step numbers
            ' continue those of the first run. For example, a 0 s start, a 5 s checkpoint stop and
            ' a 0.01 s step give 500. Otherwise it is StartStep plus the steps left after the
            ' checkpoint time, minus one: checkpoint step 200 at 2 s gives StartStep 201 and
            ' StopStep 201 + 300 - 1 = 500.
            If CheckpointAppendMode Then
                StopStep = NearLong((CheckpointStopTimeSeconds - ComponentData.TransientControl.StartTimeSeconds) / ComponentData.TransientControl.TimeStepSeconds, False)
                TransOutFile.SetupForCheckpointContinuation()
            Else
                'Need an additional step to call outfile write routine
                StopStep = StartStep + NearLong((CheckpointStopTimeSeconds - GlobalDeclarations.Checkpoint.AnalysisData.CurrentTime) / ComponentData.TransientControl.TimeStepSeconds, False) - 1
                TransOutFile.WriteTransWHOutput()
            End If

        Else
            StartStep = 1
            StopStep = ComponentData.TransientControl.TotalTimeSteps
        End If

        ' Starting one step back makes CurrentTime the time of the last completed step. A fresh
        ' run therefore begins at step 0, at TransientStartTimeSeconds.
        CurrentStep = StartStep - 1
        CurrentTime = TransientStartTimeSeconds + CurrentStep * DeltaTimeSingleStep

        'Need to keep track of the last step written to a point
        LastTimeWritten = CurrentTime
        LastStepWritten = CurrentStep

        ' This error can be set during SetupTransientInput.
        If TransientSolverError = SolverErrorEnum.GAS_ACCUMULATOR_INITIAL_LIQUID_HEIGHT_CONVERGENCE_ERROR Then Exit Sub

        If GasAccumulatorsGasVolumeIsOutOfBounds() Then
            TransientSolverError = SolverErrorEnum.GAS_ACCUMULATOR_GAS_VOLUME_OUT_OF_BOUNDS
            Exit Sub
        End If

        If CheckpointIsActive = False Then

            ' Event pipes are checked only on a fresh run.
            If Solver3.CheckEventPipes() = False Then
                SolverError = SolverErrorEnum.TRANSIENT_INPUT_ERROR
                Exit Sub
            End If

        End If

        ' The SSL output variables are saved here with False and restored with True once the loop
        ' has finished.
        If IsSettlingSlurryMode() Then
            For P = 1 To MaxPipeIndex
                PipeObj(P).SaveRestoreSSLOutVariables(False)
            Next P
        End If

        ' This is the exact negation of the CheckpointDisable condition, so the message shows only
        ' when checkpoints are allowed.
        If FORMMDI.pfaAccess <> pfaAccessEnum.pfaAccessUse OrElse (ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag <> 1 AndAlso PFAParameters.PulsationFrequencyAnalysisMode <> pulsationFreqAnalysisModeEnum.SteadyStatePulsation) Then
            Solver3.AddMessageToIterateForm("Running Transient Solver...")
        End If

        If BatchRunTypeSelected = GlobalDeclarations.BatchRunTypeEnum.AutomaticVariation And BatchMode = True Then

            Solver3.AddMessageToIterateForm("Running auto vary cycle time - maximum cycle time is: " & FormattedNumber(AutoVaryValveSearchMaxTime_ms, AutoVaryValveSearchMaxTime_ms, AutoVaryValveSearchMaxTime_ms, 4) & " milliseconds...")
            Solver3.AddMessageToIterateForm("Running auto vary cycle time - current cycle time is: " & FormattedNumber(AutoVaryCurrentCycleTime_ms, AutoVaryCurrentCycleTime_ms, AutoVaryCurrentCycleTime_ms, 4) & " milliseconds...")

        End If

        FORMSolutionProgress.Text = "Running Transient..."
        Application.DoEvents()

        If SystemData.VariableGExists Then
            ' The variable-gravity table lookup starts again from the first entry for each run.
            SystemData.StartIndex = 1
        End If

        Dim I As Integer

        ' Only a fresh run solves and writes time zero. A checkpoint run takes its starting state
        ' from the loaded checkpoint.
        If Not CheckpointIsActive Then

            If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
                If PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation AndAlso ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 0 Then
                    ' The natural-frequency pulse is applied only to a scenario that is not
                    ' read-only.
                    PFA_Mod.ApplyPulse(PFAParameters, -1, True)
                End If
            End If

            'initialize allJctTeeWyes class flow split parameters
            For I = 1 To ComponentData.NumberOfComponentTypes(ComponentData.ComponentTypeEnum.comp_JctTeeWye)
                ' The tee/wye flow splits must be initialized before the first pipe and junction
                ' update below.
                JctTeeWye(I).JTeeWye.InitializeFlowSplitParams(True)
            Next

            UpdateAllPipesAndJcts(0, 0.0)

            ' The filling/draining model resolves artificial transients first. Max/min values are
            ' then reset to step zero so that resolution does not count in the results.
            If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelFillingDraining Then
                RunArtificialTransientResolution()
                If TransientSolverError <> SolverErrorEnum.NO_ERRORS Then Exit Sub
                For P = 1 To MaxPipeIndex
                    PipeObj(P).ResetMaxMinToStepZero()
                Next P
            Else
                'Perform a regular transient resolution
                SolverTransient(TransientStartTimeSeconds, 0)

                If ArtificialTransientExists() Then
                    Solver3.AddMessageToIterateForm("")
                    Solver3.AddMessageToIterateForm("Warning - Artificial transients exist...")
                    ' With StopOnArtificialTransient set, the run ends before time zero is written
                    ' to the output file.
                    If TransientControl.StopOnArtificialTransient Then Exit Sub
                End If

                SetupTransientInput(False)

                'Need to call update again after setting the saved inlets and outlets for the transient start.
                UpdateAllPipesAndJcts(0, 0.0)
            End If

            'If running transient with pipes in SSL mode
            'must check the output file's transient section previously
            'written for an entire pipe being VSM
            If SSLEnabled Then Solver3.TransientPipeVsmWarningChecks(0)

            'Timing Code - Start 
            If DebugOutput Then dbgOutputClip(0.0!, True, True)

            If DebugDetails Then dbgDetailClip(0.0!, True, True)

            'Timing Code - End

            If TransientSolverError <> SolverErrorEnum.NO_ERRORS Then Exit Sub

            'Determine force values for time 0
            Pipe_Mod.ForceSetManager.SetAllForceSetFlowPaths()
            ' Force flow paths must be set before the time-zero forces are calculated.
            CalcForceOutputValuesForCurrentTimeStep(CurrentStep, CurrentTime)

            'For pfa steady state pulsation or read-only scenarios do not write output file
            If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
                ' This uses the same condition as CheckpointDisable: pfa read-only or steady-state
                ' pulsation runs skip the time-zero write.
                If ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then
                    'do not write output file
                Else
                    TransOutFile.WriteTransWHOutput()
                End If
            Else
                TransOutFile.WriteTransWHOutput()
            End If

            ' WriteCount sets the phase of output writes against TransientControl.Frequency. A
            ' fresh run with Frequency 10 writes at steps 10, 20 and so on. A checkpoint run
            ' starting at step 201 gets 200 Mod 10 = 0, so it keeps the same phase.
            WriteCount = 0
        Else
            UpdateAllPipesAndJcts(StartStep, 0.0)

            'Set the display step index to the step on which we first started writing points to the output file
            WriteCount = (StartStep - 1) Mod TransientControl.Frequency
        End If

        Dim StepCount As Long = 0
        Dim StepsSinceParametricUpdate As Long = 0
        Dim NextUpdate As Long
        Dim NextErrCheck As Long
        SetupOutputFrequencies(NextUpdate, NextErrCheck)

        ' Events at the start time are only started on a fresh run. A checkpoint continuation
        ' starts later.
        If EventsExist And StartStep <= 1 Then
            UpdateEvents(TransientStartTimeSeconds)
        End If

        Dim pfaSolutionIterated As Boolean = False
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
            ' AndAlso binds tighter than OrElse, so this reads as ReadOnly = 1 OrElse
            ' (SteadyStatePulsation AndAlso UsePulsationSteadying). A read-only scenario takes
            ' this branch whatever the steadying setting is.
            If ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation AndAlso PFAParameters.UsePulsationSteadying Then
                ForceInterfaceRefreshTimer = New Stopwatch
                pfaSolutionIterated = RunPFASolverTransient_Impulse()

                If pfaSolutionIterated = True Then
                    'Update StepsSinceParametricUpdate, Note: calculation makes app unresponsive for longer period
                    StepsSinceParametricUpdate = 0
                    If CancelSolver() = True Then
                        RunSolverTransient_Cancelled()
                        Exit Sub
                    End If
                End If

                ' After the pulsation pre-run, the output is written and max/min values are reset.
                ' The timer is restarted so Trans_Exec_Time covers only the main loop.
                TransOutFile.WriteTransWHOutput()
                For P = 1 To MaxPipeIndex
                    PipeObj(P).ResetMaxMinToStepZero()
                Next P
                SolverTimeElapsed.Restart()
            End If

            If PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation AndAlso PFAParameters.UsePulsationSteadying = False Then
                'For pfa steady state post processing just write whole system output and skip artificial transient resolution
                TransOutFile.WriteTransWHOutput()
            End If
        End If

        FORMSolutionProgress.TXT_EstimatedTimeToDone.Text = "Calculating..."
        ' These thresholds are in seconds (5 and 20 minutes). Estimates above them show the
        ' slow-run icon and the long-runtime flyout.
        Dim longTransientTime As Double = 5 * 60
        Dim veryLongTransientTime As Double = 20 * 60
        Dim estimator As New TimeRemainingEstimator(CInt(StopStep - StartStep), 1.0, 60.0, 5.0)
        estimator.RestartTimers()
        Dim flgRestartCommentOut As Boolean = False
        Dim Package As New Dictionary(Of String, DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object)))
        If flgRestartCommentOut = True Then
            For P = 1 To MaxPipeIndex
                Dim fieldsExpanded As New HashSet(Of Object)
                Package.Add("P" & P.ToString, DbgGetFieldDictionary(PipeObj(P), fieldsExpanded, 0))
            Next
            For J = 1 To MaxJctIndex
                Dim fieldsExpanded As New HashSet(Of Object)
                Package.Add("J" & J.ToString, DbgGetFieldDictionary(JctObj(J), fieldsExpanded, 0))
            Next
            Package.Add("SolvTran", DbgGetModuleFieldDictionary("CodeBase." & NameOf(SolverTransient_Mod)))
            Package.Add("Solver", DbgGetModuleFieldDictionary("CodeBase." & NameOf(SolveMod)))
            Package.Add("GlobalDec", DbgGetModuleFieldDictionary("CodeBase." & NameOf(GlobalDeclarations)))
            If CheckpointIsActive Then
                DbgAfterCheckpoint = Package
            End If
        End If

        'Set the time needed to create a output checkpoint at a time
        Dim NextCheckpointTimeStep As Integer
        ' Picks the step whose time is at or just before the requested checkpoint time. For
        ' example, StartStep 1, a 0 s start, a 2.5 s request and a 0.01 s step give step 250,
        ' whose time is 2.5 s.
        If TransientControl.CheckpointCreateAtTimeOpt = CheckpointDiagFreq.Always OrElse TransientControl.CheckpointCreateAtTimeOpt = CheckpointDiagFreq.OnError Then
            Dim timeSec As Single = Units_Mod.Convert_To_seconds(TransientControl.CheckpointSpecifiedTimeUnits) * TransientControl.CheckpointSpecifiedTime
            'Identify the step covering the next output checkpoint time
            NextCheckpointTimeStep = CInt(StartStep + Math.Floor((timeSec - TransientStartTimeSeconds) / DeltaTimeSingleStep) - 1)
        End If

        'Clear and set the checkpoint structures
        CheckpointCache.Clear()
        ' The checkpoint caches are emptied at every run so no entries carry over from an earlier
        ' solve.
        CheckpointFinalStepsCache.Clear()
        CheckpointStepsCached.Clear()
        LastTimeWritten = TransientStartTimeSeconds

        LastStepWritten = StartStep

        ' CurrentStep is the module-level variable, so routines called inside the loop see the
        ' step being solved. Each step runs solve, forces, max/min, events and output first, then
        ' checkpoint caching, and UpdateAllPipesAndJcts comes last.
        For CurrentStep = StartStep To StopStep

            ' For example, a 0 s start, a 0.01 s step and step 150 give 1.5 s.
            CurrentTime = TransientStartTimeSeconds + CurrentStep * DeltaTimeSingleStep
            WriteCount += 1

            StepCount += 1
            StepsSinceParametricUpdate += 1

            ' SystemData.StartIndex, reset to 1 before the loop, is passed as the table search
            ' start for each lookup.
            If SystemData.VariableGExists Then SolveMod.G = SystemData.VariableGTable.GetInterpolatedValue(CurrentTime, 1, True, False, SystemData.StartIndex) * 32.17404

            'Solves for the state change at inlet and outlet boundary conditions
            'Applies this change to find new state vectors
            'Updates pressure, flow, and dV/dt transient line vectors
            SolverTransient(CurrentTime, CurrentStep)

            'Timing Code - Start  
            If DebugDetails Then dbgDetailClip(CurrentTime, True, False)       'Send the detailed time of day to timing output
            'Timing Code - End 

            'calculate the intermediate force values at time CurrentTime
            CalcForceOutputValuesForCurrentTimeStep(CurrentStep, CurrentTime)

            'PartiallyFull Lines
            'If the line is a partially full line and it is not the first time step, Update the partially full line parameters
            If PipesSupportPartiallyFull Then
                For P = 1 To MaxPipeIndex
                    With PipeObj(P)
                        If .SupportsPartiallyFull And CurrentStep > 0 Then .UpdatePartiallyFullPipe(DeltaTime, CurrentTime)
                    End With
                Next P
            End If

            'Save the max/min values found during this simulation
            UpdateMaxMin(CurrentTime)

            'If running transient with pipes in SSL mode
            'check the output file's transient section previously written for an entire pipe being VSM
            If SSLEnabled Then Solver3.TransientPipeVsmWarningChecks(CurrentStep)

            'Update events if there are any
            If EventsExist Then UpdateEvents(CurrentTime)

            'Control the frequency of writing to output file
            If WriteCount >= TransientControl.Frequency Then
                ' The last written time and step are recorded here, and WriteCount restarts the
                ' write phase.
                TransOutFile.WriteTransWHOutput()
                LastTimeWritten = CurrentTime
                LastStepWritten = CurrentStep
                WriteCount = 0

                'Collect static pressures of all pipe sections for API 618 evaluation
                If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
                    ' AndAlso binds tighter than OrElse here too, so read-only scenarios always
                    ' collect static pressures, while the other case also needs EvaluatingAPI618.
                    If ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation AndAlso PFAParameters.EvaluatingAPI618 Then
                        If CurrentStep - StartStep < Math.Max(TransientControl.Frequency, 1) Then StaticPressureOfAllSectionsAcrossAllTime.Clear()
                        StaticPressuresOfAllPipesSections.Clear()
                        For iPipe As Integer = 1 To MaxPipeIndex
                            StaticPressuresOf1PipesSections.Clear()
                            With PipeObj(iPipe)
                                For iSection As Integer = 0 To .NSections
                                    ' The static pressure is the stagnation pressure minus AP
                                    ' times flow squared. It is raised to .vp(1) only when .vp(1)
                                    ' is positive.
                                    Dim StaticPressure As Single = .PStagSecNew(iSection) - .AP * .FlowSecNew(iSection) ^ 2
                                    If .vp(1) > 0 AndAlso StaticPressure < .vp(1) Then StaticPressure = .vp(1)
                                    StaticPressuresOf1PipesSections.Add(StaticPressure)
                                Next
                            End With
                            ' New List copies the reused buffers, because they are cleared again
                            ' for the next pipe and the next write.
                            StaticPressuresOfAllPipesSections.Add(New List(Of Single)(StaticPressuresOf1PipesSections))
                        Next
                        ' This copies the per-pipe list for the same reason, so each stored time
                        ' point keeps its own values.
                        StaticPressureOfAllSectionsAcrossAllTime.Add(New List(Of List(Of Single))(StaticPressuresOfAllPipesSections))
                    End If
                End If
            End If

            'Check to see if the DA conditions have been met
            ComponentData.DesignAlertMgr.CheckDAHitStatus(CurrentStep)

            'Check for event triggers that stop the simulation
            If ComponentData.TransientControl.SimulationEndType = simEndTypeEnum.simEndOnEvent Then
                ' This only sets the error. The rest of this step still runs up to the error check
                ' further down, which then leaves the sub before the summary output is written.
                If SolveMod.StartNewEventsMulti(0, 1, ComponentData.TransientControl.EventOrDesignAlertID, CurrentTime, 0) Then TransientSolverError = SolverErrorEnum.SIMULATION_END_ON_EVENT
            End If

            'Update the progress bar periodically
            If StepCount >= NextErrCheck Or CurrentStep = StopStep Then
                'Update the call periodically so we have something to see happening
                SolveMod.UpdateFormIterateTimeStep(CInt(Math.Floor(CurrentStep / StopStep * 100)), CInt(CurrentStep))
                ' The percentage passed above is floor(CurrentStep / StopStep * 100), so step 250
                ' of 1000 shows 25.
                StepCount = 0
            End If

            'Update the time remaining estimate in certain time intervals
            If estimator.PeriodicUpdate(CurrentStep - StartStep) = True Then
                ' The estimate only shows once the estimator reports it is ready.
                If estimator.EstimateIsReady Then
                    FORMSolutionProgress.TXT_EstimatedTimeToDone.Text = estimator.EstimatedTimeRemainingFormatted
                    If (estimator.EstimatedTotalSeconds > longTransientTime) Then
                        FORMSolutionProgress.IMG_SlowRunWarning.Visible = True

                        'Very Long Transient Time Fly-Out
                        If estimator.EstimatedTotalSeconds > veryLongTransientTime Then FORMSolutionProgress.ShowLongRuntimeFlyout()
                    End If
                    'More time consuming calculations have been done...
                    If estimator.CurrentOverInitialRate < 0.5 Then
                        ' A current rate below half the initial rate means later steps have become
                        ' costlier. This also flags LongRuntimeChecks so the log messages say so.
                        FORMSolutionProgress.IMG_SlowRunWarning.Visible = True

                        'Set flag for improved log messages
                        LongRuntimeChecks.MoreTimeConsumingCalculations = True
                    End If
                End If
                ' DoEvents lets a cancel click be processed. Cancel is only checked when the
                ' estimator updates.
                Application.DoEvents()
                If CancelSolver() = True Then
                    ' When output is kept, the end-of-run checkpoint is cached first, then the
                    ' output file is truncated to the last complete written step.
                    If SolverError = SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT Then
                        If TransientControl.CheckpointWriteAtEndOfRun = True Then
                            AddCheckpointToCache(CheckpointDiagFreq.Always)
                        End If
                        'Revert to last written complete step time
                        FileIO_Mod.TruncateOUTFileToCurrentTimeStep()
                    End If
                    RunSolverTransient_Cancelled()
                    Exit Sub
                End If
            End If

            'Update the parametric form status label
            If StepsSinceParametricUpdate >= NextUpdate Then

                'Call to the parametric transient form status update function
                If ComponentData.SolutionUtilitiesData IsNot Nothing AndAlso ComponentData.SolutionUtilitiesData.ParametricStudyManager IsNot Nothing Then

                    'Try and allow user to cancel parametric run in the middle of a run
                    ComponentData.SolutionUtilitiesData.ParametricStudyManager.ParametricCancel()

                    ComponentData.SolutionUtilitiesData.ParametricStudyManager.ParametricTransientFormStatusUpdate(CInt(CurrentStep), CInt(StopStep), False)

                End If

                ' The timers are paused so time spent in the parametric form is not counted in the
                ' remaining-time estimate.
                estimator.PauseTimers()

                'The user can cancel the parametric study within the updating of the parametric window or at any time during the solver engine.
                If CancelSolver() = True Then
                    If SolverError = SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT Then
                        If TransientControl.CheckpointWriteAtEndOfRun = True Then
                            AddCheckpointToCache(CheckpointDiagFreq.Always)
                        End If
                        'Revert to last written complete step time
                        FileIO_Mod.TruncateOUTFileToCurrentTimeStep()
                    End If
                    RunSolverTransient_Cancelled()
                    Exit Sub
                End If

                ' StepsSinceParametricUpdate counts steps since the last parametric update.
                StepsSinceParametricUpdate = 0
                estimator.ResumeTimers()

            End If


            If DebugOutput Then
                dbgOutputClip(CurrentTime, True, False)
            End If

            'End the solver when a transient error occurred.
            If TransientSolverError <> SolverErrorEnum.NO_ERRORS Then
                Exit Sub
            End If

            ' This debug batch path stops halfway, for example at step 500 of 1000. It writes a
            ' checkpoint, keeps the output and restores autosave before leaving.
            If BatchMode AndAlso BatchFlagDebugCreateCheckpointFiles AndAlso CurrentStep = Math.Floor(StopStep / 2) Then
                'Create the output checkpoint file
                Dim newCheckpoint As New Checkpoint
                newCheckpoint.Generate()
                Checkpoint.WriteCheckpointFile(newCheckpoint)
                'Revert to last written complete step time
                FileIO_Mod.TruncateOUTFileToCurrentTimeStep()

                SolverError = SolverErrorEnum.CANCEL_SOLVER_KEEP_OUTPUT
                GeneralPref.AutoSave = UserAutoSaveSetting
                Exit Sub
            End If

            'Final Steps Checkpoint
            If TransientControl.CheckpointCreateForFinalStepsOpt = CheckpointDiagFreq.Always OrElse _
               TransientControl.CheckpointCreateForFinalStepsOpt = CheckpointDiagFreq.OnError Then

                ' Add checkpoint data to a separate data store that can later be written to checkpoint files all at once
                AddCheckpointToFinalStepsCache(TransientControl.CheckpointCreateForFinalStepsOpt)

            End If

            'Periodic Step Checkpoint
            If TransientControl.CheckpointCreateAtPeriodicStepOpt = CheckpointDiagFreq.Always OrElse _
               TransientControl.CheckpointCreateAtPeriodicStepOpt = CheckpointDiagFreq.OnError Then

                ' Periodic checkpoints count from StartStep, not from step zero. For example, with
                ' an interval of 100 and StartStep 201 they fall at steps 300, 400 and so on.
                If CurrentStep >= 0 AndAlso ((CurrentStep - StartStep + 1) Mod TransientControl.CheckpointSpecifiedStepInterval) = 0 Then
                    AddCheckpointToCache(TransientControl.CheckpointCreateAtPeriodicStepOpt)
                End If
            End If
            'On Step Checkpoint
            If TransientControl.CheckpointCreateAtStepOpt = CheckpointDiagFreq.Always OrElse TransientControl.CheckpointCreateAtStepOpt = CheckpointDiagFreq.OnError Then
                ' This compares the absolute step number, so a checkpoint run that starts past
                ' CheckpointSpecifiedStep never creates this checkpoint.
                If CurrentStep = TransientControl.CheckpointSpecifiedStep Then
                    AddCheckpointToCache(TransientControl.CheckpointCreateAtStepOpt)
                End If
            End If


            'On Time Checkpoint
            If TransientControl.CheckpointCreateAtTimeOpt = CheckpointDiagFreq.Always OrElse TransientControl.CheckpointCreateAtTimeOpt = CheckpointDiagFreq.OnError Then
                If CurrentStep = NextCheckpointTimeStep Then
                    AddCheckpointToCache(TransientControl.CheckpointCreateAtTimeOpt)
                End If
            End If

            ' The end-of-run checkpoint is cached on the final step, before that step's pipe and
            ' junction update.
            If TransientControl.CheckpointWriteAtEndOfRun = True AndAlso CurrentStep = StopStep Then
                AddCheckpointToCache(CheckpointDiagFreq.Always)
            End If

            'update all pipe and junction values using new input values
            UpdateAllPipesAndJcts(CurrentStep, CurrentTime)
        Next CurrentStep


        If flgRestartCommentOut Then
            DbgIsSimpleTypeCache.Clear()
            Dim temp As New Dictionary(Of String, DevExpress.XtraRichEdit.Utils.SortedList(Of Tuple(Of String, Object)))
            For P = 1 To MaxPipeIndex
                Dim fieldsExpanded As New HashSet(Of Object)
                temp.Add("P" & P.ToString, DbgGetFieldDictionary(PipeObj(P), fieldsExpanded, 0))
            Next

            For J = 1 To MaxJctIndex
                Dim fieldsExpanded As New HashSet(Of Object)
                temp.Add("J" & J.ToString, DbgGetFieldDictionary(JctObj(J), fieldsExpanded, 0))
            Next

            temp.Add("SolvTran", DbgGetModuleFieldDictionary("CodeBase." & NameOf(SolverTransient_Mod)))
            temp.Add("Solver", DbgGetModuleFieldDictionary("CodeBase." & NameOf(SolveMod)))
            temp.Add("GlobalDec", DbgGetModuleFieldDictionary("CodeBase." & NameOf(GlobalDeclarations)))


            If Not CheckpointIsActive Then
                DbgPriorToCheckpoint = temp
            End If
#If DEBUG Then
            'After checkpoint (still shows initial values for cp variables)
            For Each entityItem In DbgAfterCheckpoint
                For I = 0 To entityItem.Value.Count - 1
                    Dim comparison1 = DbgPriorToCheckpoint(entityItem.Key)(I).Item2
                    Dim comparison2 = entityItem.Value(I).Item2
                    If comparison1 IsNot Nothing AndAlso comparison2 IsNot Nothing Then
                        If comparison1 <> comparison2 Then

                            Debug.Print($"{entityItem.Key} {entityItem.Value(I).Item1} had differences, Initial Value: [{comparison1.ToString}] Final Value: [{comparison2.ToString}]")
                        End If
                    End If
                Next I
            Next
#End If
        End If

        'Clear the timing label in the progress form
        FORMSolutionProgress.TXT_EstimatedTimeToDone.Text = "0.0"

        'Finalize any remaining force calculations
        FinalizeAllForceCalcs()

        TransOutFile.WriteWHSummaryOutput()
        TransOutFile.WriteWHDesignAlertStatus()
        TransOutFile.WriteForceSetInfo()

        'Check the static pressures collected for the pulsation evaluation against the API 674 limit
        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse AndAlso (ScenarioMgr.ActiveScenario.ReadOnlyScenarioFlag = 1 OrElse PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation AndAlso PFAParameters.EvaluatingAPI618) Then
            PFA_Mod.CheckAPI674()
        End If

        ' The execution time is taken after the summary output has been written.
        Trans_Exec_Time = GetElapsedRunTimeSeconds(SolverTimeElapsed)

        If DebugSummary Then
            dbgSummaryClip(True)                                        '--Output for Timing dump
        End If

        ' The user's autosave setting, turned off before the run, is restored here.
        GeneralPref.AutoSave = UserAutoSaveSetting

        ' The output file is only closed here when UseOutputFileOnly is False.
        If UseOutputFileOnly = False Then
            TransOutFile.CloseFile(False)
        End If

        If IsSettlingSlurryMode() Then
            For P = 1 To MaxPipeIndex
                PipeObj(P).SaveRestoreSSLOutVariables(True)
            Next P
        End If

        'Restore the solver special condition for check valves and controlled pumps
        For I = 1 To MaxJctIndex
            ' The solver's special condition goes back to the user setting only for check valves
            ' and for pumps with specified speed or a control loop. Other pump controls keep the
            ' solver's value.
            Select Case JctObj(I).JctType
                Case JctEnum.CHECK_VALVE
                    JctObj(I).SpecialConditionSolver = JctObj(I).SpecialCondition

                Case JctEnum.Pump
                    Select Case JctObj(I).JPump.ControlType
                        Case PumpControlEnum.SPECIFIED_N
                            JctObj(I).SpecialConditionSolver = JctObj(I).SpecialCondition
                        Case PumpControlEnum.FLOW_CONTROL_LOOP, PumpControlEnum.PRESSURE_CONTROL_LOOP
                            JctObj(I).SpecialConditionSolver = JctObj(I).SpecialCondition
                    End Select
            End Select
        Next

    End Sub


End Module
