' Settles a pipe network toward a repeatable state before or during a transient run, then checks
' pipe sections and surge tank results. Both settling routines repeat fixed-length blocks of
' transient steps through SolverTransient and UpdateAllPipesAndJcts. They snapshot section
' stagnation pressures with CacheCurrentModelPressures and compare the snapshots against absolute
' and relative tolerances. A run stops when enough consecutive blocks pass or a block limit is
' hit. The routines share module state: the ForceInterfaceRefreshTimer stopwatch, solver error
' codes and the PipeObj array. Every pressure list is indexed as pipe i+1, section j.
Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Runs settling blocks for pulsation frequency analysis, comparing block-averaged pressures
    ''' between consecutive blocks. Returns True only when the user cancels, after restoring
    ''' autosave. Returns False once settling ends, whether or not it converged, so the caller goes
    ''' on to the real transient.
    ''' </summary>
    Private Function RunPFASolverTransient_Impulse() As Boolean

        Dim Message As String
        Dim Spacer As String = "   "

        Dim ATRIteration As Integer
        Dim ATRSuccessiveMetCount As Integer

        Dim IsCurrentMaxChangePressureAbsMet As Boolean
        Dim IsCurrentMaxChangePressureRelMet As Boolean
        Dim IsCurrentMaxChangeMet As Boolean
        Const MetText As String = "Met"
        Const NotMetText As String = "Not Met"
        Const NotUsedText As String = "Not Used"
        Dim MaxChangeMetStringPressureAbs As String
        Dim MaxChangeMetStringPressureRel As String


        Dim dP As Double
        Dim dPMax As Double
        Dim PipeNMax As Integer = 1
        Dim SecNMax As Integer = 0

        Dim dPRelative As Double
        Dim dPRelativeMax As Double
        Dim PipeNMaxRel As Integer = 1
        Dim SecNMaxRel As Integer = 0

        Dim CurrentBlockResults As List(Of List(Of Double))
        ' Each element is the same list object returned by CacheCurrentModelPressures at step 0,
        ' which builds new lists on each call. Summing into it therefore never touches pipe state.
        Dim AggregateResults As New List(Of List(Of Double)) 'This List will contain the sum of all of the block pressures to average mismatches for convergence as it builds, and then later will become the average
        Dim CurrentBlockAverages As New List(Of List(Of Double))
        Dim SinglePipeResults As List(Of Double)
        ' Holds the previous block's averages and is overwritten in place with the current
        ' averages after each comparison, so block n is always compared with block n-1.
        Dim PreviousBlockResults As New List(Of List(Of Double))

        Dim CurrentModelTime As Single

        Dim ATRIncompleteFlag As Boolean
        Dim IsArtificialTransientResolutionMet As Boolean

        Dim CurrentTimeStep As Single
        CurrentTimeStep = ComponentData.TransientControl.TimeStep

        ' The cutoff frequency is re-estimated from pump heads, scenario RPM and speed buffer only
        ' in natural frequency mode with a PD pump cutoff type; otherwise the stored value is left
        ' as is.
        If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation Then
            If ComponentData.PFAParameters.PFACutoffFequencyType = ComponentData.pfacutofftypeEnum.pfacutofftypePDPump Then
                ComponentData.PFAParameters.PFACutoffFrequency = PFA_Mod.EstimateCutoffFrequency(ComponentData.PFAParameters.PFAPumpNumHeads, ComponentData.PFAParameters.PFAScenarioRPM, ComponentData.PFAParameters.PFAPumpSpeedBuffer)
            End If
        End If

        Dim NumberOfSteadyStateIterationsInSettlingBlock As Integer

        ' For a PD pump source the settling setting counts pump revolutions and is turned into
        ' time steps. For any other source it is already a step count.
        If ComponentData.PFAParameters.PFAPulseSource = ComponentData.PFAPulseSourceEnum.PFAPulseSourcePDPump Then
            Dim NumberOfPumpRevolutionsOrStepsInSettlingBlock As Integer = ComponentData.PFAParameters.RevolutionsOrStepsPerSettlingBlock
            Dim SecondsPerRevolution As Double
            If ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.NaturalFrequencyEvaluation Then
                ' Natural frequency mode uses the scenario RPM and steady pulsation mode uses the
                ' pump speed. For example, 600 RPM gives 0.1 s per revolution.
                SecondsPerRevolution = 60 / ComponentData.PFAParameters.PFAScenarioRPM
            ElseIf ComponentData.PFAParameters.PulsationFrequencyAnalysisMode = GlobalDeclarations.pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then
                SecondsPerRevolution = 60 / ComponentData.PFAParameters.PFAPumpSpeed
            End If
            Dim NumberOfStepsInOnePumpRevolution As Integer
            ' CInt rounds to the nearest whole step. With 0.1 s per revolution and a 0.001 s step
            ' this is 100, so 5 revolutions per block gives 500.
            NumberOfStepsInOnePumpRevolution = CInt(SecondsPerRevolution / CurrentTimeStep)
            NumberOfSteadyStateIterationsInSettlingBlock = NumberOfStepsInOnePumpRevolution * NumberOfPumpRevolutionsOrStepsInSettlingBlock
        Else
            NumberOfSteadyStateIterationsInSettlingBlock = ComponentData.PFAParameters.RevolutionsOrStepsPerSettlingBlock
        End If

        ' The marquee style is used while settling because the number of blocks is not known in
        ' advance; it is set back to Continuous before returning.
        GlobalDeclarations.FORMSolutionProgress.PRG_Transient.Style = ProgressBarStyle.Marquee
        GlobalDeclarations.FORMSolutionProgress.PRG_Transient.MarqueeAnimationSpeed = 1 'Was 0 , seems immobile. Set to 1: default
        GlobalDeclarations.FORMSolutionProgress.LBL_PercentComplete.Visible = False
        GlobalDeclarations.FORMSolutionProgress.FRM_Transient.Text = "Steadying"

        Do
            ATRIteration += 1

            '------------------ start calculations -data loop until steady-state condition is met-------------------------------
            Message = ""
            AddMessageToIterateForm(Message)
            Message = String.Format("Artificial Transient Resolution Block Iteration {0} of {1}", ATRIteration, ComponentData.PFAParameters.MaximumSettlingBlocks)
            AddMessageToIterateForm(Message)
            ForceInterfaceRefreshTimer.Start()
            ' Marks whether the last list box line is a progress line, so the next update can
            ' replace it rather than stack up.
            ATRIncompleteFlag = False

            ' The range is inclusive, so a block of N steps actually runs N+1 solver steps (0..N).
            ' That is why averages below divide by N+1.
            For TimeStep As Integer = 0 To NumberOfSteadyStateIterationsInSettlingBlock

                '============================================================
                'UPDATE INTERFACE WITH PROGRESSION THROUGH ATR BLOCK
                '============================================================
                If ForceInterfaceRefreshTimer.ElapsedMilliseconds > 200 Then

                    ' Removes the previous progress line before adding a fresh one, keeping a
                    ' single live progress line per block. Updates are throttled to about every
                    ' 200 ms.
                    If ATRIncompleteFlag Then GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.RemoveAt(GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.Count - 1)
                    Message = String.Format(Spacer & "{0} of {1} steps done...", TimeStep, NumberOfSteadyStateIterationsInSettlingBlock)
                    AddMessageToIterateForm(Message)
                    ATRIncompleteFlag = True
                    UpdateFormIterateTimeStep(CurrentStep, CurrentStep)
                    ForceInterfaceRefreshTimer.Reset()
                    ForceInterfaceRefreshTimer.Start()

                End If
                '============================================================

                CurrentModelTime = TransientStartTimeSeconds + (DeltaTimeSingleStep * TimeStep)   'we are sweeping through time -t is in sec


                '********************************************************
                'SYSTEM G
                '********************************************************
                If ComponentData.SystemData.VariableGExists Then
                    'Set Local G to value of G table at current t
                    G = CSng(ComponentData.SystemData.VariableGTable.GetInterpolatedValue(CurrentModelTime,
                                1,
                                True,
                                False,
                                ComponentData.SystemData.StartIndex) * 32.17404)
                End If
                '********************************************************

                SolverTransient(CurrentModelTime, TimeStep)

                ' Debug clips are written only when the debug flags are set and do not affect the
                ' averages.
                If DebugDetails Then
                    dbgDetailClip(CurrentModelTime, True, False)
                End If

                UpdateAllPipesAndJcts(TimeStep, CurrentModelTime)

                ' On cancel the user's autosave choice is restored, and the output file is deleted
                ' only for a plain cancel. The error number is cleared before the function reports
                ' cancellation by returning True.
                If CancelSolver() Then
                    ComponentData.GeneralPref.AutoSave = UserAutoSaveSetting
                    If SolverError = SolverErrorEnum.CANCEL_SOLVER Then GlobalDeclarations.TransOutFile.CloseAndDeleteFile()
                    Err.Number = 0
                    Return True
                End If

                If DebugOutput Then dbgOutputClip(CurrentModelTime, True, False)

                CurrentBlockResults = CacheCurrentModelPressures()

                ' Step 0 seeds the running sums with the first snapshot, replacing whatever the
                ' previous block left. Later steps add element-wise, so the sums need the same
                ' pipe and section layout as the first snapshot.
                If TimeStep = 0 Then
                    'For first step, we don't know any convergence criteria yet, so we need to store the first step as the summation to feed into the average
                    AggregateResults.Clear()
                    For i = 0 To CurrentBlockResults.Count - 1
                        AggregateResults.Add(CurrentBlockResults(i))
                    Next
                Else
                    'For all other steps, all time steps have been calculated and steady should be moving along without any unsteady effects, so pressures will become accumulated to be averaged later. This time will later be used to minus from to find max differences with the average
                    For i = 0 To CurrentBlockResults.Count - 1
                        For j = 0 To CurrentBlockResults(i).Count - 1
                            AggregateResults(i)(j) += CurrentBlockResults(i)(j)
                        Next
                    Next
                End If

            Next

            ' After the block ends, any partial progress line is replaced with a final "N of N
            ' steps done" line.
            If ATRIncompleteFlag Then
                GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.RemoveAt(GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.Count - 1)
                Message = String.Format(Spacer & "{0} of {0} steps done...", NumberOfSteadyStateIterationsInSettlingBlock, NumberOfSteadyStateIterationsInSettlingBlock)
                AddMessageToIterateForm(Message)
            End If

            ' Maxima restart at zero each block, and the locating pipe and section indices keep
            ' their last values if nothing exceeds zero.
            dP = 0.0R
            dPRelative = 0.0R
            dPMax = 0.0R
            dPRelativeMax = 0.0R

            IsCurrentMaxChangeMet = False
            IsCurrentMaxChangePressureAbsMet = False
            IsCurrentMaxChangePressureRelMet = False

            ' The first block has no earlier averages to compare with, so it only stores them and
            ' cannot count as met. With MaximumSettlingBlocks set to 1, the loop exits after one
            ' block and reports the warning.
            If ATRIteration = 1 Then
                For i = 0 To AggregateResults.Count - 1
                    SinglePipeResults = New List(Of Double)
                    For j = 0 To AggregateResults(i).Count - 1
                        ' Divides the running sum by the number of steps actually run. For
                        ' example, 501 steps for a 500-step block.
                        SinglePipeResults.Add(AggregateResults(i)(j) / (NumberOfSteadyStateIterationsInSettlingBlock + 1))
                    Next
                    PreviousBlockResults.Add(SinglePipeResults)
                    ' A separate copy is stored so that writing new averages into
                    ' CurrentBlockAverages does not also change PreviousBlockResults. If they
                    ' shared one list, every dP would come out zero.
                    CurrentBlockAverages.Add(New List(Of Double)(SinglePipeResults))
                Next
            Else
                For i = 0 To AggregateResults.Count - 1
                    For j = 0 To AggregateResults(i).Count - 1
                        CurrentBlockAverages(i)(j) = AggregateResults(i)(j) / (NumberOfSteadyStateIterationsInSettlingBlock + 1)
                        ' dP is the absolute change in a section's average pressure between this
                        ' block and the last. The largest change and its pipe and section are
                        ' tracked for reporting.
                        dP = Math.Abs(CurrentBlockAverages(i)(j) - PreviousBlockResults(i)(j))
                        If dP > dPMax Then
                            dPMax = dP
                            PipeNMax = i + 1
                            SecNMax = j
                        End If

                        ' A zero change gives zero relative change without dividing. A nonzero
                        ' change against a zero previous average divides by zero and gives an
                        ' infinite ratio, which fails the relative test.
                        If dP = 0 Then
                            dPRelative = 0.0R
                        Else
                            ' The relative change is a fraction, not a percent. For example, an
                            ' average moving from 50 to 50.5 gives 0.01, which is shown as 1% in
                            ' the message below.
                            dPRelative = Math.Abs(dP / PreviousBlockResults(i)(j))
                        End If

                        If dPRelative > dPRelativeMax Then
                            dPRelativeMax = dPRelative
                            PipeNMaxRel = i + 1
                            SecNMaxRel = j
                        End If
                        PreviousBlockResults(i)(j) = CurrentBlockAverages(i)(j)
                    Next
                Next

                ' The absolute tolerance is converted from its display units to psid before
                ' comparison. The relative tolerance is compared as a fraction, matching
                ' dPRelativeMax.
                IsCurrentMaxChangePressureAbsMet = dPMax < Convert_To_psid(ComponentData.PFAParameters.AllowedMismatchAvgPressure_Absolute_Units) * ComponentData.PFAParameters.AllowedMismatchAvgPressure_Absolute
                MaxChangeMetStringPressureAbs = If(IsCurrentMaxChangePressureAbsMet, MetText, NotMetText)
                IsCurrentMaxChangePressureRelMet = dPRelativeMax < ComponentData.PFAParameters.AllowedMismatchAvgPressure_Relative
                MaxChangeMetStringPressureRel = If(IsCurrentMaxChangePressureRelMet, MetText, NotMetText)

                ' Both requires the absolute and relative tests to pass; Either accepts one of
                ' them. A tolerance type not listed here leaves the block unmet.
                Select Case ComponentData.PFAParameters.AllowedMismatchAvgPressure_ToleranceType
                    Case ComponentData.PFAParamsStruct.ToleranceType.AbsoluteOnly
                        IsCurrentMaxChangeMet = IsCurrentMaxChangePressureAbsMet
                    Case ComponentData.PFAParamsStruct.ToleranceType.RelativeOnly
                        IsCurrentMaxChangeMet = IsCurrentMaxChangePressureRelMet
                    Case ComponentData.PFAParamsStruct.ToleranceType.BothAbsoluteAndRelative
                        IsCurrentMaxChangeMet = IsCurrentMaxChangePressureAbsMet
                        If IsCurrentMaxChangeMet Then IsCurrentMaxChangeMet = IsCurrentMaxChangePressureRelMet
                    Case ComponentData.PFAParamsStruct.ToleranceType.EitherAbsoluteOrRelative
                        IsCurrentMaxChangeMet = If(IsCurrentMaxChangePressureAbsMet, True, IsCurrentMaxChangePressureRelMet)
                End Select

                Message = String.Format("Maximum Changes in Pressure Averages:")
                AddMessageToIterateForm(Spacer & Message)

                ' dPMax is converted back from psid into the tolerance's units for display, and
                ' the relative maximum is multiplied by 100 to show a percent.
                Message = String.Format("Pressure Absolute ({4}): {0:G4} {1} at P{2}-{3}       Relative ({8}): {5:G4}% at P{6}-{7}", _
                                                dPMax * Convert_From_psid(ComponentData.PFAParameters.AllowedMismatchAvgPressure_Absolute_Units),
                                                ComponentData.PFAParameters.AllowedMismatchAvgPressure_Absolute_Units,
                                                PipeObj(PipeNMax).Number,
                                                SecNMax,
                                                MaxChangeMetStringPressureAbs, _
                                                dPRelativeMax * 100,
                                                PipeObj(PipeNMaxRel).Number,
                                                SecNMaxRel, _
                                                MaxChangeMetStringPressureRel)

                AddMessageToIterateForm(Spacer & Message)

                If IsCurrentMaxChangeMet Then
                    ' The count only grows over unbroken runs of passing blocks. With 3 required,
                    ' the pattern pass, pass, fail, pass gives counts 1, 2, 0, 1.
                    ATRSuccessiveMetCount = ATRSuccessiveMetCount + 1
                Else
                    ATRSuccessiveMetCount = 0
                End If

                If IsCurrentMaxChangeMet Then
                    Message = String.Format(Spacer & "Changes are acceptable for {0} of {1} required successive blocks", ATRSuccessiveMetCount, ComponentData.PFAParameters.SuccessiveSettlingBlocksRequired)
                    AddMessageToIterateForm(Message)
                Else
                    Message = Spacer & "Changes are greater than allowed, continue trying"
                    AddMessageToIterateForm(Message)
                End If

                ' Settling is declared resolved only once the consecutive pass count reaches the
                ' required number of blocks.
                If ATRSuccessiveMetCount >= ComponentData.PFAParameters.SuccessiveSettlingBlocksRequired Then
                    IsArtificialTransientResolutionMet = True
                Else
                    IsArtificialTransientResolutionMet = False
                End If

            End If

            ' The loop ends on convergence or when the block count reaches the configured maximum,
            ' whichever comes first.
            If IsArtificialTransientResolutionMet = True Or ATRIteration >= ComponentData.PFAParameters.MaximumSettlingBlocks Then
                Exit Do
            End If

        Loop
        '------------------ end calculations -data loop until steady-state condition is met-------------------------------

        Message = ""
        AddMessageToIterateForm(Message)

        ' When the limit is reached without convergence, the run still continues, but a
        ' MOCSteadyNotSettled message is logged with no variables and no specific item.
        If Not IsArtificialTransientResolutionMet Then
            Message = "WARNING: Block iteration limit reached, continuing with potentially unsteady results"
            AddMessageToIterateForm(Message)
            Message = "It is recommended to stop the solution and diagnose with Artificial Transient Resolution disabled"
            AddMessageToIterateForm(Message)

            Dim Variables As New List(Of String)
            GlobalDeclarations.MessageManager.addMessage(MessageMgr.messageTypeEnum.MOCSteadyNotSettled, Variables, -1, False)
        Else
            Message = "Changes are acceptable for all required blocks - found an acceptable Resolved Solution"
            AddMessageToIterateForm(Message)
        End If

        'Show time elapsed in message and status bar.
        Dim TimeDisplay As String

        ' Uses the global solver stopwatch, so the reported time covers the solver run so far, not
        ' just settling. Under 60 s it is shown with two decimals, and longer times go through
        ' TimeElapsedDisplay.
        If (GlobalDeclarations.SolverTimeElapsed.ElapsedMilliseconds / 1000) < 60 Then
            TimeDisplay = String.Format("{0:F2}", GlobalDeclarations.SolverTimeElapsed.ElapsedMilliseconds / 1000)
        Else
            TimeDisplay = TimeElapsedDisplay(GlobalDeclarations.SolverTimeElapsed.ElapsedMilliseconds / 1000)
        End If

        Message = String.Format("Artificial Transient Resolution took {0} seconds", TimeDisplay)
        AddMessageToIterateForm(Message)

        Message = ""
        AddMessageToIterateForm(Message)
        Message = "Running Transient Solver..."
        AddMessageToIterateForm(Message)

        ' Restores the progress display for the timed transient that follows.
        GlobalDeclarations.FORMSolutionProgress.PRG_Transient.Style = ProgressBarStyle.Continuous
        GlobalDeclarations.FORMSolutionProgress.LBL_PercentComplete.Visible = True
        GlobalDeclarations.FORMSolutionProgress.FRM_Transient.Text = "Transient"

        Return False

    End Function


    ''' <summary>
    ''' Runs settling blocks for filling and draining transients, comparing the pressures at the
    ''' first and last steps of each block rather than block averages. Stops early on any solver
    ''' error or cancel. A failure to converge can set TransientSolverError when the halt option is
    ''' on.
    ''' </summary>
    Private Sub RunArtificialTransientResolution()
        Dim ATRStopwatch_OverallTime As New Stopwatch
        Dim Spacer As String = "   "

        ' A fresh stopwatch replaces any earlier one, so progress timing starts from zero for this
        ' run.
        ForceInterfaceRefreshTimer = New Stopwatch()

        If TransientSolverError <> SolverErrorEnum.OK Then Exit Sub     'Exits if the TransientSolverError<> OK initially

        ATRStopwatch_OverallTime.Restart()


        Dim Message As String

        ' This snapshot of the old-value pressures is used only for its pipe and section counts to
        ' drive the comparison loops. It must match the layout of the step snapshots taken below.
        Dim CurrentBlockResults As List(Of List(Of Double)) = CacheCurrentModelPressures(True)
        Dim PreviousBlockResults As New List(Of List(Of Double))
        Dim EndBlockResults As New List(Of List(Of Double))

        Dim dP As Double
        Dim dPMax As Double
        Dim PipeNMax As Integer = 1
        Dim SecNMax As Integer = 0

        Dim dPPercent As Double
        Dim dPPercentMax As Double
        Dim PipeNMaxPct As Integer = 1
        Dim SecNMaxPct As Integer = 0

        Dim IsCurrentMaxChangePressureAbsMet As Boolean
        Dim IsCurrentMaxChangePressureRelMet As Boolean
        Dim IsCurrentMaxChangeMet As Boolean
        Const MetText As String = "Met"
        Const NotMetText As String = "Not Met"
        Dim MaxChangeMetStringPressureAbs As String
        Dim MaxChangeMetStringPressureRel As String

        Dim ATRSuccessiveMetCount As Integer
        Dim ATRBlockCount As Integer
        Dim ATRMetFlag As Boolean

        ' The run flag is set for the duration of settling, so other solver code can tell settling
        ' steps from normal ones.
        ArtificialTransientResolution_RunFlag = True

        Do

            ATRBlockCount += 1

            Message = ""
            AddMessageToIterateForm(Message)

            Message = String.Format("Artificial Transient Resolution Block Iteration {0} of {1}", ATRBlockCount, ComponentData.TransientControl.FillingATRMaxNumberBlocks)
            AddMessageToIterateForm(Message)
            ForceInterfaceRefreshTimer.Start()
            Dim ATRIncompleteFlag As Boolean = False

            ' Unlike the PFA routine, this range excludes the upper bound, so a block runs exactly
            ' FillingATRTimeStepsPerBlock steps.
            For TimeStep As Integer = 0 To ComponentData.TransientControl.FillingATRTimeStepsPerBlock - 1

                '============================================================
                'UPDATE INTERFACE WITH PROGRESSION THROUGH ATR BLOCK
                '============================================================
                If ForceInterfaceRefreshTimer.ElapsedMilliseconds > 500 Then

                    ' Same single-line progress replacement as the PFA routine, but throttled to
                    ' about every 500 ms.
                    If ATRIncompleteFlag Then GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.RemoveAt(GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.Count - 1)
                    Message = String.Format(Spacer & "{0} of {1} steps done...", TimeStep, ComponentData.TransientControl.FillingATRTimeStepsPerBlock)
                    AddMessageToIterateForm(Message)
                    ATRIncompleteFlag = True
                    UpdateFormIterateTimeStep(CurrentStep, CurrentStep)
                    ForceInterfaceRefreshTimer.Reset()
                    ForceInterfaceRefreshTimer.Start()

                End If
                '============================================================


                SolverTransient(ComponentData.TransientControl.StartTimeSeconds, TimeStep)

                ' Solver errors are checked both after solving and after updating pipes and
                ' junctions, so no snapshot is taken from a failed step.
                If TransientSolverError <> SolverErrorEnum.OK Then Exit Sub

                UpdateAllPipesAndJcts(TimeStep, CurrentTime)

                If CancelSolver() Then
                    ComponentData.GeneralPref.AutoSave = UserAutoSaveSetting
                    If SolverError = SolverErrorEnum.CANCEL_SOLVER Then GlobalDeclarations.TransOutFile.CloseAndDeleteFile()
                    Err.Number = 0
                    Exit Sub
                End If

                If TransientSolverError <> SolverErrorEnum.OK Then Exit Sub

                ' Snapshots after the first and last steps of the block are the only data
                ' compared. Intermediate steps are not cached.
                If TimeStep = 0 Then
                    PreviousBlockResults = CacheCurrentModelPressures()
                ElseIf TimeStep = ComponentData.TransientControl.FillingATRTimeStepsPerBlock - 1 Then
                    EndBlockResults = CacheCurrentModelPressures()
                End If
            Next

            ' Replaces any partial progress line with a final line showing the full step count.
            If ATRIncompleteFlag Then
                GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.RemoveAt(GlobalDeclarations.FORMSolutionProgress.LST_Message.Items.Count - 1)
                Message = String.Format(Spacer & "{0} of {0} steps done...", ComponentData.TransientControl.FillingATRTimeStepsPerBlock)
                AddMessageToIterateForm(Message)
            End If

            dP = 0.0R
            dPPercent = 0.0R
            dPMax = 0.0R
            dPPercentMax = 0.0R
            ATRMetFlag = False

            IsCurrentMaxChangePressureAbsMet = False
            IsCurrentMaxChangePressureRelMet = False
            IsCurrentMaxChangeMet = False


            ' Loops over the layout taken at entry and compares the last-step pressure with the
            ' first-step pressure of the same block.
            For i = 0 To CurrentBlockResults.Count - 1
                For j = 0 To CurrentBlockResults(i).Count - 1
                    dP = Math.Abs(EndBlockResults(i)(j) - PreviousBlockResults(i)(j))
                    If dP > dPMax Then
                        dPMax = dP
                        PipeNMax = i + 1
                        SecNMax = j
                    End If

                    ' The zero test is on the starting pressure, which avoids a division by zero.
                    ' A section starting at zero never raises the percentage maximum.
                    If PreviousBlockResults(i)(j) = 0 Then
                        dPPercent = 0.0R
                    Else
                        ' This value is already a percent. For example, a move from 50 to 50.5
                        ' gives 1.0, and it is compared directly against FillingATRPressureRelTol.
                        dPPercent = 100 * Math.Abs(dP / PreviousBlockResults(i)(j))
                    End If

                    If dPPercent > dPPercentMax Then
                        dPPercentMax = dPPercent
                        PipeNMaxPct = i + 1
                        SecNMaxPct = j
                    End If
                Next
            Next

            ' The absolute tolerance is converted to psid before comparing with the raw pressure
            ' change.
            IsCurrentMaxChangePressureAbsMet = dPMax < Convert_To_psid(ComponentData.TransientControl.FillingATRPressureAbsTolUnits) * ComponentData.TransientControl.FillingATRPressureAbsTol
            MaxChangeMetStringPressureAbs = If(IsCurrentMaxChangePressureAbsMet, MetText, NotMetText)
            IsCurrentMaxChangePressureRelMet = dPPercentMax < ComponentData.TransientControl.FillingATRPressureRelTol
            MaxChangeMetStringPressureRel = If(IsCurrentMaxChangePressureRelMet, MetText, NotMetText)

            ' Same combination rules as the PFA routine. An unlisted tolerance type leaves
            ' ATRMetFlag False.
            Select Case ComponentData.TransientControl.FillingATRPressureTolType
                Case ComponentData.TransientControlStyle.FillingATRToleranceType.AbsoluteOnly
                    ATRMetFlag = IsCurrentMaxChangePressureAbsMet
                Case ComponentData.TransientControlStyle.FillingATRToleranceType.RelativeOnly
                    ATRMetFlag = IsCurrentMaxChangePressureRelMet
                Case ComponentData.TransientControlStyle.FillingATRToleranceType.BothAbsoluteAndRelative
                    ATRMetFlag = IsCurrentMaxChangePressureAbsMet
                    If ATRMetFlag Then ATRMetFlag = IsCurrentMaxChangePressureRelMet
                Case ComponentData.TransientControlStyle.FillingATRToleranceType.EitherAbsoluteOrRelative
                    ATRMetFlag = If(IsCurrentMaxChangePressureAbsMet, True, IsCurrentMaxChangePressureRelMet)
            End Select

            IsCurrentMaxChangeMet = ATRMetFlag

            Message = String.Format("Maximum Changes:")
            AddMessageToIterateForm(Spacer & Message)

            ' Converts the absolute change back to the tolerance units for display. The percent
            ' value is shown as is, since it is already scaled.
            Message = String.Format("Pressure Absolute ({4}): {0:G4} {1} at P{2}-{3}       Relative ({8}): {5:G4}% at P{6}-{7}",
                                                dPMax * Convert_From_psid(ComponentData.TransientControl.FillingATRPressureAbsTolUnits),
                                                ComponentData.TransientControl.FillingATRPressureAbsTolUnits,
                                                PipeObj(PipeNMax).Number,
                                                SecNMax,
                                                MaxChangeMetStringPressureAbs, _
                                                dPPercentMax,
                                                PipeObj(PipeNMaxPct).Number,
                                                SecNMaxPct, _
                                                MaxChangeMetStringPressureRel)

            AddMessageToIterateForm(Spacer & Message)
            ' The consecutive pass count resets to zero on any failing block.
            If IsCurrentMaxChangeMet Then
                ATRSuccessiveMetCount = ATRSuccessiveMetCount + 1
            Else
                ATRSuccessiveMetCount = 0
            End If

            If IsCurrentMaxChangeMet Then
                Message = String.Format(Spacer & "Changes are acceptable for {0} of {1} required successive blocks", ATRSuccessiveMetCount, ComponentData.TransientControl.FillingATRSuccessiveBlocksRequired)
                AddMessageToIterateForm(Message)
            Else
                Message = Spacer & "Changes are greater than allowed, continue trying"
                AddMessageToIterateForm(Message)
            End If
            ' ATRMetFlag is reused here to mean overall convergence, which the loop condition
            ' reads. The per-block result was already saved in IsCurrentMaxChangeMet.
            If ATRSuccessiveMetCount >= ComponentData.TransientControl.FillingATRSuccessiveBlocksRequired Then
                ATRMetFlag = True
            Else
                ATRMetFlag = False
            End If

        Loop Until ATRMetFlag Or ATRBlockCount >= ComponentData.TransientControl.FillingATRMaxNumberBlocks

        ATRStopwatch_OverallTime.Stop()


        Message = ""
        AddMessageToIterateForm(Message)

        If Not ATRMetFlag Then
            Message = "WARNING: Block iteration limit reached, continuing with potentially unsteady results"
            AddMessageToIterateForm(Message)
            ' Without convergence the run continues unless the halt option is set. In that case
            ' the error code is set for the caller to act on.
            If ComponentData.TransientControl.FillingATRHaltIfNoSteadyFound Then TransientSolverError = SolverErrorEnum.FILLING_DRAINING_ATR_NO_RESOLUTION
        Else
            Message = "Changes are acceptable for all required blocks - found an acceptable Resolved Solution"
            AddMessageToIterateForm(Message)
        End If

        Dim TimeDisplay As String

        ' Unlike the PFA routine, the time reported comes from this routine's own stopwatch, so it
        ' covers settling only.
        If ATRStopwatch_OverallTime.ElapsedMilliseconds / 1000 < 60 Then
            TimeDisplay = String.Format("{0:F2}", ATRStopwatch_OverallTime.ElapsedMilliseconds / 1000)
        Else
            TimeDisplay = TimeElapsedDisplay(ATRStopwatch_OverallTime.ElapsedMilliseconds / 1000)
        End If

        Message = String.Format("Artificial Transient Resolution took {0} seconds", TimeDisplay)
        AddMessageToIterateForm(Message)

        ArtificialTransientResolution_RunFlag = False

    End Sub

    ''' <summary>
    ''' Returns a new list per pipe, for pipes 1 to MaxPipeIndex, each holding stagnation pressures
    ''' for sections 0 to NSections inclusive. List index i therefore maps to pipe i+1, and a pipe
    ''' with 10 sections contributes 11 values. UseOldValues reads PStagSecOld instead of
    ''' PStagSecNew.
    ''' </summary>
    Private Function CacheCurrentModelPressures(Optional UseOldValues As Boolean = False) As List(Of List(Of Double))
        Dim CurrentModelSnapshot As New List(Of List(Of Double))
        Dim SinglePipeResults As List(Of Double)

        For CurrentPipeNumber As Integer = 1 To GlobalDeclarations.MaxPipeIndex
            SinglePipeResults = New List(Of Double)

            For CurrentSectionNumber As Integer = 0 To PipeObj(CurrentPipeNumber).NSections
                If UseOldValues Then
                    SinglePipeResults.Add(PipeObj(CurrentPipeNumber).PStagSecOld(CurrentSectionNumber))
                Else
                    SinglePipeResults.Add(PipeObj(CurrentPipeNumber).PStagSecNew(CurrentSectionNumber))
                End If
            Next
            CurrentModelSnapshot.Add(SinglePipeResults)
        Next

        Return CurrentModelSnapshot

    End Function


    ''' <summary>
    ''' Gives the section index at the end of a pipe that meets the given junction. The upstream end
    ''' is 0 and the downstream end is NSections; for example, 10 for a 10-section pipe. Pipe index
    ''' 0, or a junction on neither end, also gives 0, so callers cannot tell those cases from an
    ''' upstream match. Neither ByRef argument is changed.
    ''' </summary>
    Friend Function FindPipeSecNumber(ByRef PipeIndex As Integer, ByRef JctIndex As Integer) As Integer
        Dim n As Integer

        If PipeIndex = 0 Then
            n = 0
        Else
            With PipeObj(PipeIndex)
                If .UpstreamJctIndex = JctIndex Then
                    n = 0
                ElseIf .DownstreamJctIndex = JctIndex Then
                    n = .NSections
                Else
                    n = 0
                End If
            End With
        End If

        Return n
    End Function

    ''' <summary>
    ''' Reports steady cavitation as soon as any pipe's value from MaxMinPipePress falls below that
    ''' pipe's vp(1). Only system 1's vapor data is checked, and with no vapor data the result is
    ''' False.
    ''' </summary>
    Friend Function SteadyCavitationExists() As Boolean
        Dim CurPipeIndex As Integer

        'searches for Steady-State Cavities (if VP <> 0)
        SteadyCavitationExists = False
        Dim SystemNumber As Integer = 1
        If VaporDataExists(SystemNumber) Then
            For CurPipeIndex = 1 To MaxPipeIndex
                If MaxMinPipePress(CurPipeIndex, 6, False, False, False) < PipeObj(CurPipeIndex).vp(1) Then
                    SteadyCavitationExists = True
                    Exit For
                End If
            Next
        End If

    End Function



    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    ' Detects invalid pipe information that can only be known at runtime.
    ' The input file validation can't tell if NSections = 0; it can only tell
    ' if NSectionsCalc = 0, but solve differentiates between the two based on Auto Sectioning.
    '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Friend Sub PipeTransientDataCheck(Optional SuppressMessages As Boolean = False)

        ' The zero-section check is done only for water hammer transient analyses; other analysis
        ' types return without checking.
        If GlobalDeclarations.FORMMDI.AnalysisType <> analysisTypeEnum.analysisTypeTransientWH Then
            Exit Sub
        End If

        Dim Count As Integer

        Dim ErrMsg As String = "There are no pipe sections. Please use the Section Pipes window to resection this model."
        Dim n As Integer

        n = 0
        Dim InfoForm As New General_Info_Form
        With InfoForm
            .Text = "Problem Pipe Data"
            .LBL_Header.Text = "The following pipes have zero sections:"

            ' Every pipe with zero sections is listed, so the user sees all of them at once rather
            ' than only the first.
            For Count = 1 To GlobalDeclarations.MaxPipeIndex
                With PipeObj(Count)
                    If .NSections = 0 Then
                        n = n + 1
                        CommonControls.AddStringArrayToListBox(InfoForm.LST_Info, "Pipe " & .NumberAndName(False, 1, True) & " - " & ErrMsg, False)
                    End If
                End With
            Next

            ' Interactive runs show the dialog unless messages are suppressed. Batch runs print
            ' the form to the batch log and flag a batch error. Whatever the display choice, any
            ' zero-section pipe sets PIPE_SECTION_ERROR and clears both run flags, even with
            ' messages suppressed.
            If n > 0 Then
                If Not BatchMode And Not SuppressMessages Then
                    .ShowData(0, 0, True)
                    .ShowDialog()
                ElseIf Not SuppressMessages Then
                    .PrintFormToBatchLog(True)
                    BatchFileError = True
                End If

                SolverError = SolverErrorEnum.PIPE_SECTION_ERROR
                FORMMDI.RunSolverFlag = False
                FORMMDI.AnalysisRunFlag = False
            End If

        End With

    End Sub

    ''' <summary>
    ''' Sets and reports drained or overflowed surge tanks. In live mode the flags are derived from
    ''' the transient level output. In archive mode the flags already stored on each tank are
    ''' reported from the output file's junction order.
    ''' </summary>
    Friend Sub ChkSurgeTankEmpty(Optional CheckArchive As Boolean = False)
        Dim JctIndex As Integer
        Dim FoundTankIndex As Integer
        Dim n As Integer

        Dim InitialOpenStatus As Boolean
        Dim InitialLevelEndTime As Long

        Dim MinValue As Single
        Dim MinTimeStep As Long
        Dim MaxValue As Single
        Dim MaxTimeStep As Long

        ' Remembers whether the output file was already open so that only a file opened here is
        ' closed at the end. If it cannot be opened, nothing is checked.
        If CheckArchive Then
            InitialOpenStatus = GlobalDeclarations.TransOutFile.FileIsOpen
            GlobalDeclarations.TransOutFile.OpenFile(False, -1, False, False)

            If Not GlobalDeclarations.TransOutFile.FileIsOpen Then
                Exit Sub
            End If
        End If
        FoundTankIndex = -1

        ' Archive mode walks junction indices directly, while live mode maps each row to its
        ' junction index through JctIndexFromRow.
        For n = 1 To GlobalDeclarations.MaxJctIndex
            If CheckArchive Then
                JctIndex = n
            Else
                JctIndex = JctIndexFromRow(n)
            End If

            With GlobalDeclarations.JctObj(JctIndex)
                ' Only surge tanks are checked, and tanks using the BlockMaxMinSteady special
                ' solver are skipped.
                If .JctType = EGIS_MOC_Common.JunctionType.SurgeTank And Not .SpecialConditionSolver = EGIS_MOC_Common.SpecialCondition.SpecialConditionSurgeTank_BlockMaxMinSteady Then
                    With .JSurgeTank
                        'already drained or overflow time equal 0?
                        '(outputs absent or surge tank initially closed for 0 time input cases).
                        If Not CheckArchive Then
                            If GlobalDeclarations.JctObj(JctIndex).TransientOutput Then
                                Dim TimeVal(1) As Single
                                ' Reads the whole stored level series for this junction into
                                ' TimeVal. The minimum and maximum with their time step indices
                                ' are then taken from it.
                                TransientOutputFile.GetRangeJunctionWHValues(GlobalDeclarations.transJctOutEnum.eTransSurgeTankLevel, GlobalDeclarations.JctObj(JctIndex).Number, InitialLevelEndTime, TimeVal, 0, -1, 0, ComponentData.TransientControl.TotalTimeSteps, "None", True, False, Nothing, False, GlobalDeclarations.MaxMinEnum.MinFlag, -1, -1)
                                MinValue = CommonNumbers.MaxMinSet(TimeVal, GlobalDeclarations.MaxMinEnum.MinFlag, MinTimeStep)
                                MaxValue = CommonNumbers.MaxMinSet(TimeVal, GlobalDeclarations.MaxMinEnum.MaxFlag, MaxTimeStep)
                                If MinValue <= 0 Then
                                    .SurgeTankDrainedFlag = True
                                    ' Converts the stored step index to seconds using the output
                                    ' frequency and section time step. For example, step 40 with
                                    ' frequency 5 and a 0.01 s step gives 2 s.
                                    .SurgeTankDrainedTime = (MinTimeStep * ComponentData.TransientControl.Frequency) * (ComponentData.SectioningData.TimeStep)
                                End If

                                ' Levels come from the output in feet and are converted to the
                                ' tank height's units before comparison.
                                MaxValue = MaxValue * Units_Mod.GetConversionFactor(0, "feet", .TankHeightUnits)

                                ' A tank height of zero or less disables the overflow check.
                                If .TankHeight > 0 Then
                                    If MaxValue >= .TankHeight Then
                                        .SurgeTankOverflowFlag = True
                                        .SurgeTankOverflowTime = (MaxTimeStep * ComponentData.TransientControl.Frequency) * (ComponentData.SectioningData.TimeStep)
                                    End If
                                End If
                            End If

                        End If

                        ' Messages are raised from the flags whichever mode set them, so archive
                        ' mode reports results saved from an earlier run.
                        If .SurgeTankDrainedFlag Then
                            GlobalDeclarations.MessageManager.addMessage(MessageMgr.messageTypeEnum.SurgeTankDrained, New List(Of String) From {GlobalDeclarations.JctObj(JctIndex).NumberAndName(False, 1, True), CStr(.SurgeTankDrainedTime)}, GlobalDeclarations.JctObj(JctIndex).Number, False)
                        End If

                        If .SurgeTankOverflowFlag Then
                            GlobalDeclarations.MessageManager.addMessage(MessageMgr.messageTypeEnum.SurgeTankOverflow, New List(Of String) From {GlobalDeclarations.JctObj(JctIndex).NumberAndName(False, 1, True), CStr(.SurgeTankOverflowTime)}, GlobalDeclarations.JctObj(JctIndex).Number, False)
                        End If
                    End With
                End If
            End With
        Next
        ' Closes the output file only if this routine opened it, leaving a caller's open file
        ' untouched.
        If CheckArchive And Not InitialOpenStatus Then
            GlobalDeclarations.TransOutFile.CloseFile(False)
        End If

    End Sub

End Module
