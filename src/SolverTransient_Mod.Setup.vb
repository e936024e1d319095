Partial Module SolverTransient_Mod

#Region "Module Scope Variables"

    'Set in SetupTransientInput - constant throughout transient


#End Region

#Region "Module Scope Methods"

    ''' <summary>
    ''' The ByRef CurrentTime parameter hides the module's CurrentTime field inside this routine.
    ''' </summary>
    Private Sub CheckCVOverrideStateChange(ByRef JctIndex As Integer, ByRef CurrentTime As Single, _
                                           ByRef ShowMessages As Boolean, ByRef msg As String)
        '----------------------------------------------------------------------------------------------
        'This subroutine tests the current head (or flow) against the override head (or flow) to see 
        'if the valve's operating state needs to change
        '----------------------------------------------------------------------------------------------
        Dim CVCurrentHead As Double
        Dim OverrideHead As Double

        Dim JInIsPlus As Integer, JOutIsPlus As Integer
        Dim JInSect As Long, JOutSect As Long
        Dim JInPipe As Integer, JOutPipe As Integer
        GetConnectingPipeSectionNums(JctIndex, JInPipe, JInSect, JOutPipe, JOutSect)

        Dim HCV As Double

        With JctObj(JctIndex).JControlValve

            'Determine the current head for the control valve
            If .ValveType = cvValveTypeEnum.cvValveFCV Then
                ' For an FCV the control type goes in the flow-type argument position with -1 for
                ' the pressure type. Other valve types swap the two positions.
                CVCurrentHead = GetControlParameterValue(JctIndex, CurrentTime,
                                                          .FlowControlSolver, .ControlType,
                                                          -1, False, False, False, 1, 0)
            Else
                CVCurrentHead = GetControlParameterValue(JctIndex, CurrentTime,
                                                          .PressureControlSolver, -1,
                                                          .ControlType, False, False, False, 1, 0)
            End If

            'Determine the override head for the control valve
            If .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionHighFlow Then
                ' High-flow override passes its type in the flow-type position; pressure overrides
                ' use the pressure-type position.
                OverrideHead = GetControlParameterValue(JctIndex, CurrentTime,
                                                      .OverrideControlSolver, .OverrideType,
                                                      -1, False, False, False, 2, 0)
            Else
                OverrideHead = GetControlParameterValue(JctIndex, CurrentTime,
                                                      .OverrideControlSolver, -1,
                                                      .OverrideType, False, False, False, 2, 0)
            End If

            ' The valve is tested for entering override only when it is in the normal state with
            ' TransientState 0. Every other combination is treated as being in override and tested
            ' for coming off it.
            If .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal And .TransientState = 0 Then
                'Check if the valve should go to CV override
                Select Case .OverrideFunction

                    Case cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure
                        'Valve in transition from normal operating state to an override state
                        If .OverrideStagnation = 1 Then
                            HCV = GetStaticPressure(JOutPipe, JOutSect, 0, True)
                        Else
                            HCV = PipeObj(JOutPipe).PStagSecNew(JOutSect)
                        End If
                        ' The comparison is strict, so a head exactly equal to the override value
                        ' leaves the state unchanged. The same holds for every switch test below.
                        If HCV > OverrideHead Then
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive
                            .TransientState = solvecontrolcvstatusEnum.CV_OVERRIDE_ACTIVE    'Set state of control valve
                            ' msg is ByRef and changes only when a switch happens, so the caller
                            ' sees the text of the last switch or its own earlier value.
                            msg = "switched to High Outlet Pressure override"
                            If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                        End If

                    Case cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure
                        'Valve in transition from normal operating state to an override state
                        If .OverrideStagnation = 1 Then
                            HCV = GetStaticPressure(JInPipe, JInSect, 0, True)
                        Else
                            HCV = PipeObj(JInPipe).PStagSecNew(JInSect)
                        End If
                        If HCV < OverrideHead Then
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive
                            .TransientState = solvecontrolcvstatusEnum.CV_OVERRIDE_ACTIVE    'Set state of control valve
                            msg = "switched to Low Inlet Pressure override"
                            If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                        End If

                    Case cvoverrideFunctionEnum.cvoverrideFunctionHighFlow
                        'Valve in transition from normal operating state to an override state
                        If PipeObj(JInPipe).FlowSecNew(JInSect) > OverrideHead Then
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive
                            .TransientState = solvecontrolcvstatusEnum.CV_OVERRIDE_ACTIVE    'Set state of control valve
                            msg = "switched to High Flowrate override"
                            If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                        End If

                End Select

            Else
                'Check if the valve should come off CV override and back to normal operation
                Select Case .ValveType

                    Case cvValveTypeEnum.cvValvePRV
                        'Valve in transition from controlling to not controlling - PRV
                        If .Stagnation = 1 Then
                            HCV = GetStaticPressure(JOutPipe, JOutSect, 0, True)
                        Else
                            HCV = PipeObj(JOutPipe).PStagSecNew(JOutSect)
                        End If
                        If HCV > CVCurrentHead Then
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            .TransientState = solvecontrolcvstatusEnum.ControlValveThrottling
                            msg = "came off override and is functioning as a PRV"
                            If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                        End If

                    Case cvValveTypeEnum.cvValvePSV
                        'Valve in transition from controlling to not controlling - PSV
                        If .Stagnation = 1 Then
                            HCV = GetStaticPressure(JInPipe, JInSect, 0, True)
                        Else
                            HCV = PipeObj(JInPipe).PStagSecNew(JInSect)
                        End If
                        If HCV < CVCurrentHead Then
                            .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                            .TransientState = solvecontrolcvstatusEnum.ControlValveThrottling
                            msg = "came off override and is functioning as a PSV"
                            If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                        End If

                    Case cvValveTypeEnum.cvValveFCV
                        'Valve in transition from controlling to not controlling - check for low or high flow
                        If .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionHighOutletPressure Then
                            If PipeObj(JOutPipe).FlowSecNew(JOutSect) > CVCurrentHead Then
                                .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                                .TransientState = solvecontrolcvstatusEnum.ControlValveThrottling
                                msg = "came off override and is functioning as a FCV"
                                If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                            End If
                        ElseIf .OverrideFunction = cvoverrideFunctionEnum.cvoverrideFunctionLowInletPressure Then
                            If PipeObj(JInPipe).FlowSecNew(JInSect) > CVCurrentHead Then
                                .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                                .TransientState = solvecontrolcvstatusEnum.ControlValveThrottling
                                msg = "came off override and is functioning as a FCV"
                                If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                            End If
                        Else
                            'Valve in transition from controlling to not controlling FCV
                            If .Stagnation = 1 Then
                                HCV = GetStaticPressure(JInPipe, JInSect, 0, False)
                            Else
                                HCV = PipeObj(JInPipe).PStagSecNew(JInSect)
                            End If

                            If HCV > CVCurrentHead Then
                                .OverrideState = cvoverrideStateEnum.cvoverrideStateNormal
                                .TransientState = solvecontrolcvstatusEnum.ControlValveThrottling
                                msg = "came off override and is functioning as a FCV"
                                If ShowMessages Then JctObj(JctIndex).AddTransientMessage(BuildEventMessage(JctIndex, CurrentTime, msg), CurrentTime)
                            End If
                        End If

                End Select
            End If
        End With

    End Sub

    Private Sub dbgOutputClip(ByRef CurrentTime As Single, Optional ByRef PrintDebug As Boolean = False, Optional ByRef CreateFile As Boolean = False)
        '----------------------------------------------------------------------
        'This routine is used for debugging.  If flags are set true it will
        'print out transient results to the debug file
        '----------------------------------------------------------------------
        Dim ofh As Integer          'File handler for debug file
        Dim buf As String           'Records to be written to the debug file
        Dim p As Integer            'pipe index
        Dim j1 As Integer           'indexes
        Dim j2 As Long
        Dim ptr(1) As Integer
        Dim i As Integer
        Dim numberOfPipes As Integer
        Dim DebugFileName As String

        ' In EXE mode nothing is built or written.
        If EXE_Mode Then
            Exit Sub
        End If


        If PrintDebug Then

            ofh = 0


            ofh = FreeFile()
            DebugFileName = "debug.txt"
            ' CreateFile starts a new debug file; otherwise results are appended to the existing
            ' one.
            If CreateFile Then
                FileOpen(ofh, BuildFilePath(DebugFileName, FilePathTypeEnum.FileTypeInputDB, 0), OpenMode.Output)
            Else
                FileOpen(ofh, BuildFilePath(DebugFileName, FilePathTypeEnum.FileTypeInputDB, 0), OpenMode.Append)
            End If

        End If

        'Get list of pipes to report on in sorted order
        SortedObjects(objtypesEnum.objtypePipe, CommonSort.sortsetEnum.sortsetAll, numberOfPipes, ptr, 0)

        'Build the print string showing the time and the headings
        buf = "Time=" & vbTab & CurrentTime & vbCrLf
        buf = buf & "Pipe" & vbTab & "Parameter"
        ' The header runs to the largest section count, so pipes with fewer sections have shorter
        ' rows.
        For j2 = 0 To MaxNumberOfSections()
            buf = buf & vbTab & j2
        Next j2
        buf = buf & vbCrLf

        'Loop over each pipe
        For i = 1 To MaxPipeIndex
            p = ptr(i)
            With PipeObj(p)
                'Build the pipe number and the pressures for each section
                buf = buf & .Number & vbTab & "Pressure"
                ' Sections run from 0 to NSections inclusive, so NSections = 4 writes 5 values.
                For j2 = 0 To .NSections
                    buf = buf & vbTab & FormattedNumber(.PStagSecNew(j2), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next j2
                buf = buf & vbCrLf

                'Record mass flows for each section
                If Not ModelCavitation Then
                    buf = buf & .Number & vbTab & "MassFlow"
                Else
                    ' With cavitation modelled this row is the upstream flow, and two more rows
                    ' (downstream flow and vapor volume) follow.
                    buf = buf & .Number & vbTab & "MassFlow Up"
                End If
                For j2 = 0 To .NSections
                    buf = buf & vbTab & FormattedNumber(.FlowUpSecNew(j2), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next j2
                buf = buf & vbCrLf

                'Record more information concerning cavitating pipes
                If ModelCavitation Then
                    buf = buf & .Number & vbTab & "MassFlow Down"
                    For j2 = 0 To .NSections
                        buf = buf & vbTab & FormattedNumber(.FlowDnSecNew(j2), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                    Next j2
                    buf = buf & vbCrLf

                    buf = buf & .Number & vbTab & "Vapor Volume"
                    For j2 = 0 To .NSections
                        buf = buf & vbTab & FormattedNumber(.VVSecNew(j2), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                    Next j2
                    buf = buf & vbCrLf
                End If
            End With
        Next i

        If PrintDebug Then
            ' The whole table for this time is written as one line and the file is closed again on
            ' every call.
            PrintLine(ofh, buf)
            FileClose(ofh)
        End If

    End Sub

    ''' <summary>Initializes variables specific to each transient (i.e. statistic variables, transient times).</summary>
    ''' <remarks>
    ''' This subroutine should be called prior to every transient simulation
    ''' </remarks>
    Friend Sub SetupTransientInput(Optional ByRef ClearMessagesFlag As Boolean = True)
        Dim i As Integer        'Loop index through pipes
        Dim j As Integer        'Loop index through junctions

        ' Errors from any previous transient are reset before setup.
        TransientSolverError = SolverErrorEnum.NO_ERRORS

        'Get constants from TransientControl and TransientStatistics record
        DeltaTimeSingleStep = SectioningData.TimeStep
        Select Case SectioningData.SolutionGridType
            Case SectionGridEnum.GridTypeSingle
                'Single Step Grid - time step is based on the smallest cell
                DeltaTime = DeltaTimeSingleStep
            ' Example: with TimeStep = 0.01 s, the variable grid gives DeltaTime = 0.02 s, while
            ' the single grid gives 0.01 s.
            Case SectionGridEnum.GridTypeVariable
                'Variable Step Grid - time step is 2 * Deltatimesinglestep because the two sided implicit scheme
                DeltaTime = DeltaTimeSingleStep * 2
        End Select


        With TransientControl
            TransientStartTimeSeconds = .StartTimeSeconds
            TransientStopTimeSeconds = .StopTimeSeconds

            'This section of code sets the model cavitation variable.  If the cavitation flag is set in the
            'Transient menu then go ahead and model cavitation - but check to see if there is vapor data to
            'analyze first!  This will initially be used in pipes that have a cavity start as a result of
            'SolveNetwork.
            If .IsCavitationModeled Then
                ' If cavitation is requested but no vapor data exists, the model is forced to None
                ' and PSI keeps its previous value.
                If VaporDataExists(1) Then
                    ActiveCavitationModel = .CavitationModel
                    ModelCavitation = True
                    PSI = TransientControl.PSI
                Else
                    ModelCavitation = False
                    ActiveCavitationModel = cavitationModelEnum.cavitationModelNone
                End If
            Else
                ' The configured model is recorded even though cavitation is off. A non-None
                ' ActiveCavitationModel therefore does not by itself mean cavitation is modelled;
                ' ModelCavitation decides that.
                ActiveCavitationModel = .CavitationModel
                ModelCavitation = False
            End If
            AllowExtrapolation = GeneralPref.ExtrapolateData <> 0
        End With

        'For each pipe in the simulation initialize the transient variables
        'If ClearMessagesFlag = True then bubble messages list will be
        're-initialized to only hold messagess for the current simulation
        'otherwise, messages list will be re-initialized to hold all
        'transient messages from begin of extended period simulaiton to
        'current simulation end
        If ClearMessagesFlag Then ClearTransientMessagesByTime()
        For i = 1 To MaxPipeIndex
            PipeObj(i).SetupTransientData(ClearMessagesFlag)
        Next i
        For j = 1 To MaxJctIndex
            JctObj(j).SetupTransientData(ClearMessagesFlag)
        Next j

        'Perform the same pipe setup tasks for PARTIALLY FULL when the PipesSupportPartiallyFull flag is True
        If PipesSupportPartiallyFull Then
            For i = 1 To MaxPipeIndex
                With PipeObj(i)
                    If .SupportsPartiallyFull Then
                        .SetupTransientData(ClearMessagesFlag)
                    End If
                End With
            Next i
        End If

        ' While a checkpoint is active, the existing bubbles and warning sets are kept. Otherwise
        ' they are always cleared, so no bubble carries over from a previous run.
        If Not CheckpointIsActive Then
            'Setup the gas bubble saved in GasBubbleObject and validate it if enabled
            If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelFillingDraining Then
                GasBubbleObject.Clear()
                FillingDrainingWarningJunctionIndices.Clear()
                BubbleAddedByAirValve.Clear()
                SetupFillingDrainingTransientData()
                ' Leaving here skips the scenario frequency override and the EventsExist update,
                ' so EventsExist keeps its value from the previous call.
                If SolverError = SolverErrorEnum.FILLING_DRAINING_INVALID_BUBBLE Then Exit Sub
            Else
                GasBubbleObject.Clear()
                FillingDrainingWarningJunctionIndices.Clear()
                BubbleAddedByAirValve.Clear()
            End If
        End If

        'If running a scenario check that the variables used in scenarios are correct

        If (ScenarioMgr.ActiveScenario.ScenarioTypeFlag = 1) Then
            ' This overwrites the user's output frequency for type 1 scenarios.
            TransientControl.Frequency = 1  'Write the time increment output to the screen for every iteration
        End If

        'A variable is needed to determine if there are events in the scenario
        EventsExist = CheckEventsExist()
    End Sub

    Private Sub SetupFillingDrainingTransientData()
        '----------------------------------------------------------------------
        'Builds the gas bubbles present at the start of a filling/draining
        'transient and validates them
        '----------------------------------------------------------------------
        Dim GasBubblePipeIndices As New List(Of List(Of Integer))
        Dim ErrorMessage As String = ""
        Dim InvalidBubble As Boolean = False

        'Pipes that hold a liquid/gas interface at the start of the transient
        Dim InterfacePipeIndices As List(Of Integer) = PipeObj.ToList().Where(Function(pipe) pipe IsNot Nothing).Where(Function(pipe) pipe.FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseInterfaceLiquidGas Or pipe.FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseInterfaceGasLiquid).Select(Function(pipe) pipe.PipeIndex).ToList()

        'Pipes that are full of gas at the start of the transient
        Dim GasPipeIndices As List(Of Integer) = PipeObj.ToList().Where(Function(pipe) pipe IsNot Nothing).Where(Function(pipe) pipe.FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseGas).Select(Function(pipe) pipe.PipeIndex).ToList()

        ' The combined sorted list is what the validation checks compare the built bubbles
        ' against.
        Dim AllGasPipeIndices As List(Of Integer) = InterfacePipeIndices.Union(GasPipeIndices).OrderBy(Function(x) x).ToList()
        ' With no gas or interface pipes, no bubbles are built and no error is set.
        If AllGasPipeIndices.Count = 0 Then Exit Sub

        'Bubbles bounded by interface pipes first, then gas pipes not yet part of a bubble
        SetupGasBubble(InterfacePipeIndices, GasBubblePipeIndices)
        ' Gas-only pipes already reached from an interface pipe are skipped, so each gas pipe
        ' starts a walk only if no earlier bubble contains it.
        SetupGasBubble(GasPipeIndices.Except(GasBubblePipeIndices.SelectMany(Function(GasBubblePipes) GasBubblePipes)).ToList(), GasBubblePipeIndices)

        If GasBubblePipeIndices.Count > 0 Then
            ' These two checks cover all bubbles together. If either fails, InvalidBubble is
            ' already True when the loop starts, so the first bubble is checked but no bubble is
            ' added.
            If Not FillingDraining_AllGasPipesAccountedFor(GasBubblePipeIndices, AllGasPipeIndices, ErrorMessage) Then InvalidBubble = True
            If FillingDraining_DuplicatePipesExist(GasBubblePipeIndices, ErrorMessage) Then InvalidBubble = True
            For Each BubblePipeIndices As List(Of Integer) In GasBubblePipeIndices
                If Not FillingDraining_GasPropertiesValid(BubblePipeIndices, ErrorMessage) Then InvalidBubble = True
                If FillingDraining_ContainsLiquidPipes(BubblePipeIndices, ErrorMessage) Then InvalidBubble = True
                If InvalidBubble Then
                    Exit For
                End If
                ' Bubbles are numbered from 1 in the order they are added. Bubbles added before an
                ' invalid one stay in GasBubbleObject, but SolverError still marks the run as
                ' invalid.
                GasBubbleObject.Add(New GasBubble(GasBubbleObject.Count + 1, BubblePipeIndices))
            Next
        Else
            ' Gas pipes exist but no bubble was formed from them.
            InvalidBubble = True
            ErrorMessage = "Unknown error encountered during Gas Bubble Initialization."
        End If

        If InvalidBubble Then
            AddMessageToIterateForm(ErrorMessage)
            SolverError = SolverErrorEnum.FILLING_DRAINING_INVALID_BUBBLE
        End If
    End Sub

    Private Sub SetupGasBubble(List_GasPipeIndices As List(Of Integer), ByRef ListOfLists_GasBubblePipeIndices As List(Of List(Of Integer)))
        'Find the pipes of the bubble that each gas pipe belongs to
        If List_GasPipeIndices.Count > 0 Then
            For Each GasPipeIndex As Integer In List_GasPipeIndices
                Dim BubblePipeIndices As List(Of Integer) = RetrieveInitialGasBubblePipeIndices(GasPipeIndex)
                AddGasBubbleIfNotListed(ListOfLists_GasBubblePipeIndices, BubblePipeIndices)
            Next
        End If
    End Sub

    Private Sub AddGasBubbleIfNotListed(ByRef ListOfLists_GasBubblePipeIndices As List(Of List(Of Integer)), List_TestPipeIndices As List(Of Integer))
        'Add the list of pipes only if the same bubble is not already listed
        Dim AlreadyListed As Boolean

        If ListOfLists_GasBubblePipeIndices.Count > 0 Then
            AlreadyListed = False
            For Each BubblePipeIndices As List(Of Integer) In ListOfLists_GasBubblePipeIndices
                ' SequenceEqual is order-sensitive. It matches only because
                ' RetrieveInitialGasBubblePipeIndices returns sorted lists.
                If BubblePipeIndices.SequenceEqual(List_TestPipeIndices) Then
                    AlreadyListed = True
                    Exit For
                End If
            Next
            If Not AlreadyListed Then ListOfLists_GasBubblePipeIndices.Add(List_TestPipeIndices)
        Else
            ListOfLists_GasBubblePipeIndices.Add(List_TestPipeIndices)
        End If
    End Sub

    Private Function RetrieveInitialGasBubblePipeIndices(StartingPipeIndex As Integer) As List(Of Integer)
        'Walks through the network from the starting pipe and collects the pipes that make up its gas bubble
        Dim BubblePipeIndices As New List(Of Integer)
        Dim Done As Boolean = False
        Dim BranchPipeIndices As New List(Of Integer)
        Dim NextJctIndex As Integer
        Dim SearchOtherEnd As Boolean
        Dim CurrentPipeIndex As Integer = StartingPipeIndex

        Select Case PipeObj(StartingPipeIndex).FillingDrainingInitialState
            Case pipefillingPhaseEnum.pipefillingPhaseInterfaceLiquidGas
                NextJctIndex = PipeObj(StartingPipeIndex).DownstreamJctIndex
            Case pipefillingPhaseEnum.pipefillingPhaseInterfaceGasLiquid
                NextJctIndex = PipeObj(StartingPipeIndex).UpstreamJctIndex
            Case pipefillingPhaseEnum.pipefillingPhaseGas
                NextJctIndex = PipeObj(StartingPipeIndex).UpstreamJctIndex
                SearchOtherEnd = True
        End Select

        Do While Not Done
            Dim EndOfBranch As Boolean = False

            If Not BubblePipeIndices.Contains(CurrentPipeIndex) Then BubblePipeIndices.Add(CurrentPipeIndex)
            ' A liquid pipe ends the whole walk, including any queued branches. It has already
            ' been added above, so the returned list then holds it for
            ' FillingDraining_ContainsLiquidPipes to see.
            If PipeObj(CurrentPipeIndex).FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseLiquid Then
                Exit Do
            End If

            If JctObj(NextJctIndex).NumberOfPipes > 1 Then
                ' VB gives And higher precedence than Or, so this reads as (LiquidGas pipe leaving
                ' by its upstream end) Or (GasLiquid pipe leaving by its downstream end) Or
                ' (special junction with a non-zero pipe state). The first two mean the walk would
                ' cross the liquid side of an interface pipe. And/Or do not short-circuit, so
                ' every term is evaluated.
                If PipeObj(CurrentPipeIndex).FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseInterfaceLiquidGas And NextJctIndex = PipeObj(CurrentPipeIndex).UpstreamJctIndex Or PipeObj(CurrentPipeIndex).FillingDrainingInitialState = pipefillingPhaseEnum.pipefillingPhaseInterfaceGasLiquid And NextJctIndex = PipeObj(CurrentPipeIndex).DownstreamJctIndex Or (JctObj(NextJctIndex).SpecialCondition = 1 AndAlso PipeObj(CurrentPipeIndex).FillingDrainingInitialState <> 0) Then
                    EndOfBranch = True
                Else
                    Dim PreviousPipeIndex As Integer = CurrentPipeIndex
                    With JctObj(NextJctIndex)
                        ' The first connected pipe that is neither the one just left nor already in
                        ' the bubble becomes the next pipe to walk. Every later one goes onto the
                        ' branch queue with its signed index, so its entry direction is kept.
                        For p As Integer = 1 To .NumberOfPipes
                            If Not .PipeIndex(p) = PreviousPipeIndex AndAlso Not BubblePipeIndices.Contains(.PipeIndex(p)) Then
                                If CurrentPipeIndex = PreviousPipeIndex Then
                                    CurrentPipeIndex = .PipeIndexSigned(p)
                                Else
                                    BranchPipeIndices.Add(.PipeIndexSigned(p))
                                End If
                            End If
                        Next
                    End With
                    If CurrentPipeIndex = PreviousPipeIndex Then EndOfBranch = True
                End If
            Else
                ' A junction with only one pipe is a dead end for this branch.
                EndOfBranch = True
            End If

            If EndOfBranch Then
                If BranchPipeIndices.Count <> 0 Then
                    ' The same pipe can be queued from more than one junction, so duplicates are
                    ' removed before the next branch is taken.
                    BranchPipeIndices = BranchPipeIndices.Distinct().ToList()
                    CurrentPipeIndex = BranchPipeIndices(0)
                    BranchPipeIndices.RemoveAt(0)
                ElseIf SearchOtherEnd Then
                    SearchOtherEnd = False
                    CurrentPipeIndex = -StartingPipeIndex
                Else
                    Done = True
                    Exit Do
                End If
            End If

            'A negative index means the pipe is entered from its downstream end
            If CurrentPipeIndex > 0 Then
                NextJctIndex = PipeObj(CurrentPipeIndex).UpstreamJctIndex
            Else
                CurrentPipeIndex = Math.Abs(CurrentPipeIndex)
                NextJctIndex = PipeObj(CurrentPipeIndex).DownstreamJctIndex
            End If
        Loop

        ' The list is sorted so that the same bubble reached from different start pipes gives an
        ' identical sequence. AddGasBubbleIfNotListed compares with the order-sensitive
        ' SequenceEqual.
        Return BubblePipeIndices.OrderBy(Function(val) val).ToList()
    End Function

#End Region

End Module
