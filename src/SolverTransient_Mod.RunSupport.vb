' Support routines for the transient solver: error and cancel shutdown, a steady-state check on
' the initial pipe conditions, per-step max/min tracking, output-rate selection, a debug summary
' dump, and junction event triggering. The module shares its state through module-level globals
' such as TransientSolverError, CurrentTime, PipeObj and JctObj, and it reports through
' MessageManager. ArtificialTransientExists compares each pipe's old and new end-section pressures
' and flows against the transient control tolerances. StartNewEvents chooses between a simple
' comparison (CheckNewSimpleEvent) and an expression path (StartNewEventsMulti). It records the
' event number, start time and message on the junction.
Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

    ' if solver reaches an internal error (not caused by bad input), this code traps the error and ends gracefully.
    Private Sub RunSolverTransient_Error()
        'errors contained in this routine do not close down the solver, but prevent the Output file and other important files from being saved.
        Dim ErrorMessage As New System.Text.StringBuilder
        Dim MessageOwner As Object
        Dim StringArray As List(Of String)


        ' CInt(True) is -1 in VB, so negating gives 1 when the user's auto-save setting is on and
        ' 0 when it is off, which restores the preference the run had suspended.
        ComponentData.GeneralPref.AutoSave = -CInt(UserAutoSaveSetting)
        Try
            ' Truncation is wrapped in its own Try so that a failure there is only logged, and the
            ' halt message, dialogs and state reset below still run.
            TruncateOUTFileToCurrentTimeStep()
        Catch ex As Exception
            WriteLog(ex)
        End Try

        ' The code is copied before TransientSolverError may be reset at the end of this routine,
        ' so callers can still see why the run halted.
        HaltingTransientError = TransientSolverError
        StringArray = New List(Of String)
        StringArray.Add(CurrentTime.ToString & " seconds")
        StringArray.Add(CurrentStep.ToString)
        StringArray.Add(GetErrorMessage(HaltingTransientError))
        ' This halted-on-error message is posted for every code, including CANCEL_SOLVER. The
        ' three strings fill the message in order: time in seconds, step number, then the error
        ' text.
        MessageManager.addMessage(MessageMgr.messageTypeEnum.TransientSolverHaltedOnError, StringArray, -1, False)
        ' A cancel skips the timing, dialog, progress-form and SolutionStage updates. Cleanup for
        ' a cancel is done in RunSolverTransient_Cancelled.
        If TransientSolverError <> SolverErrorEnum.CANCEL_SOLVER Then
            Trans_Exec_Time = GetElapsedRunTimeSeconds(SolverTimeElapsed)
            ErrorMessage.AppendLine("Error occurred while running Transient Solver.")
            ErrorMessage.AppendLine(GetErrorMessage(TransientSolverError))

            If TransientSolverError <> SolverErrorEnum.NO_ERRORS Then
                ' GENERAL_TRANSIENT_ERROR is shown together with InternalException. Every other
                ' nonzero code gets a plain OK/exclamation box.
                If TransientSolverError = SolverErrorEnum.GENERAL_TRANSIENT_ERROR Then
                    ShowMessage(InternalException, MessageOwner, ErrorMessage.ToString)
                Else
                    ShowMessage(ErrorMessage, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageOwner, HelpSource.HelpEnum.None, MessageBoxDefaultButton.Button1, Nothing)
                End If
                AddMessageToIterateForm("Error occurred running transient solver. " & GetErrorMessage(TransientSolverError))
            End If
            ' The progress form is retitled and Pause is disabled. DoEvents lets the form repaint
            ' before control returns to the solver loop.
            With FORMSolutionProgress
                .Text = "Error"
                .BTN_Pause.Enabled = False
                System.Windows.Forms.Application.DoEvents()
            End With
            SolutionStage = SolutionStageEnum.SolutionError
        End If
        ' ARTIFICIAL_TRANSIENT_ERROR is left in place so later code can tell a halt caused by
        ' unsteady initial conditions apart from other errors. All other codes are cleared to
        ' NO_ERRORS.
        If TransientSolverError <> SolverErrorEnum.ARTIFICIAL_TRANSIENT_ERROR Then
            TransientSolverError = SolverErrorEnum.NO_ERRORS
        End If
    End Sub

    Private Sub RunSolverTransient_Cancelled()
        'we do not attempt to save files when the solver is cancelled

        ComponentData.GeneralPref.AutoSave = -CInt(UserAutoSaveSetting)
        ' The partial OUT file is closed and deleted only when SolverError holds CANCEL_SOLVER.
        If SolverError = SolverErrorEnum.CANCEL_SOLVER Then TransOutFile.CloseAndDeleteFile()

        ' This clears the legacy Err object so that no leftover error number is seen by later On
        ' Error checks.
        Err.Number = 0 'reset, do not trap errors
    End Sub

    ''' <summary>
    ''' Returns True when at least one pipe end fails the steady-state test and
    ''' AllJctTypeObj.WSLabelDefaultLocation is True. NumArtificialTransient is set to the number of
    ''' failed checks, and a message is posted for each failure. Each pipe end can add up to two:
    ''' one for pressure and one for flow.
    ''' </summary>
    Private Function ArtificialTransientExists() As Boolean
        ' look for initial flow or pressures that are unsteady
        ' if unsteady initial conditions exist, the transient solver ends gracefully
        ' pressure error output is % of initial P
        ' flow error output is % of initial Flow
        ' error code:  zero = no error, -1 = error
        Dim iPipes(1) As Integer
        Dim PipeIndex As Integer
        Dim SortedPipe As Integer
        Dim absError As Single
        Dim StrError As String
        Dim Mode As Integer
        Dim BatchMessage As String
        Dim SNumber As Long
        Dim TestFlow As Single
        Dim CancellationCriteria As Single
        Dim PressureAbsTol As Single
        Dim ErrorCode As Integer
        Dim TestVolumeFlow As Single

        ' In the distribution build with error trapping on, runtime errors are skipped line by
        ' line instead of stopping the check.
        If EXE_Mode And ErrorTrap Then On Error Resume Next
        ArtificialTransientExists = False
        ' The criterion is entered as a percent. For example, 5 becomes 0.05, so an old pressure
        ' of 100 and a new one of 94 give 0.06 and are flagged as "6%".
        CancellationCriteria = 0.01 * TransientControl.ArtificialTransientCriteria 'test percent error
        ' PressureAbsTol is an absolute threshold on the nonzero pressure when the other
        ' pressure is exactly zero, not a fraction.
        PressureAbsTol = 0.01
        With TransientControl
            ' When the criterion is not positive, TestFlow is fixed at 0.01 and
            ' TestVolumeFlow is made negative so the per-pipe override below never runs.
            ' Otherwise TestFlow is recomputed for each pipe from its .rho.
            If .ArtificialTransientMinFlowCriteria <= 0 Then
                TestFlow = 0.01
                TestVolumeFlow = -1.0
            Else
                ' The minimum-flow criterion is scaled by the factor for its units. Multiplying by
                ' each pipe's .rho below turns it into the flow threshold that is compared against
                ' FlowUpSecOld/New.
                TestVolumeFlow = .ArtificialTransientMinFlowCriteria * Convert_To_CFS(.ArtificialTransientMinFlowCriteriaUnits)
            End If
        End With

        ' The loop reads iPipes(1) through iPipes(MaxPipeIndex), so the sort must leave pipe
        ' indices in those slots. Messages are then posted in sorted pipe order.
        CommonSort.SortedObjects(objtypesEnum.objtypePipe, CommonSort.sortsetEnum.sortsetAll, 0, iPipes, 0)
        ' The count is reset here because it is a module-level value that callers read after this
        ' function returns.
        NumArtificialTransient = 0
        For PipeIndex = 1 To MaxPipeIndex
            SortedPipe = iPipes(PipeIndex)
            With PipeObj(SortedPipe)
                If TestVolumeFlow > 0 Then TestFlow = TestVolumeFlow * .rho
                'test both branches and also section zero nodes
                For Mode = 1 To 2
                    ' Mode 1 checks section 0 (the upstream end) and Mode 2 checks section
                    ' NSections (the downstream end). StrError is cleared so text from the
                    ' previous end is not reused.
                    StrError = ""
                    If Mode = 1 Then
                        SNumber = 0
                    Else
                        SNumber = .NSections
                    End If
                    'check to see if pipe is part of a pump with sudden start model - if so then continue to next pipe
                    If Mode = 1 Then
                        ' Continue For here moves to the next Mode, so only this end of the pipe
                        ' is skipped when its junction is a sudden-start pump. The other end is
                        ' still checked.
                        If JctObj(PipeObj(SortedPipe).UpstreamJctIndex).JctType = JunctionCommon.JctTypeEnum.jtBCPUMP Then
                            If JctObj(PipeObj(SortedPipe).UpstreamJctIndex).JPump.PumpType = BasePump.PumpTypeEnum.ptSuddenStart Then
                                Continue For
                            End If
                        End If
                    Else
                        If JctObj(PipeObj(SortedPipe).DownstreamJctIndex).JctType = JunctionCommon.JctTypeEnum.jtBCPUMP Then
                            If JctObj(PipeObj(SortedPipe).DownstreamJctIndex).JPump.PumpType = BasePump.PumpTypeEnum.ptSuddenStart Then
                                Continue For
                            End If
                        End If
                    End If
                    ErrorCode = 0
                    ' When both pressures are zero there is no error. When only one is zero, a
                    ' relative error cannot be formed, so the other value is tested against the
                    ' absolute PressureAbsTol of 0.01.
                    If .PStagSecOld(SNumber) = 0.0 And .PStagSecNew(SNumber) = 0.0 Then
                        'both pressures are zero
                    ElseIf .PStagSecOld(SNumber) = 0.0 Then
                        absError = Math.Abs(.PStagSecNew(SNumber))
                        If absError > PressureAbsTol Then
                            ErrorCode = -1
                            StrError = LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Zero Pressure")
                        End If
                    ElseIf .PStagSecNew(SNumber) = 0.0 Then
                        absError = Math.Abs(.PStagSecOld(SNumber))
                        If absError > PressureAbsTol Then
                            ErrorCode = -1
                            StrError = LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Zero Pressure")
                        End If
                    Else
                        ' The relative change is measured against the old pressure. For example,
                        ' old 200 and new 203 give 0.015, which passes a 2% criterion (0.02) and
                        ' fails a 1% one.
                        absError = Math.Abs((.PStagSecOld(SNumber) - .PStagSecNew(SNumber)) / .PStagSecOld(SNumber))
                        If absError > CancellationCriteria Then
                            ErrorCode = -1
                            StrError = Trim(100 * absError) & "%"
                        End If
                    End If
                    If ErrorCode = -1 Then
                        NumArtificialTransient = NumArtificialTransient + 1
                        If BatchMode Then
                            BatchMessage = LanguageObj.GetLangString(LangGroupEnum.langgroupSYSTEM_CHECKS, "Artificial Transient - Initial pressure conditions at Pipe xxxx Station yyyy are not steady (Error = zzzz)", .NumberAndName(False, 1, True), CStr(SNumber), StrError)
                            AddStringToBatchErrorArray("***" & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "CRITICAL WARNING") & "*** " & BatchMessage)
                        End If
                        ' The message always goes to MessageManager with the pipe's number. In
                        ' batch mode it is also added to the batch error list as a critical
                        ' warning.
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.ImpArtificialTransPipeUnsteadyInitialPressure, New List(Of String)({.NumberAndName(False, 1, True), CStr(SNumber), StrError}), .Number, False)
                        StrError = ""
                    End If
                    ErrorCode = 0
                    ' If both flows are below the threshold, the flow is treated as effectively
                    ' zero and the flow check is skipped for this end. Because the pressure check
                    ' has already run, any pressure message for this end still stands.
                    If Math.Abs(.FlowUpSecOld(SNumber)) < TestFlow And Math.Abs(.FlowUpSecNew(SNumber)) < TestFlow Then
                        'check if initial flow rate is essentially zero
                        Continue For
                    End If
                    ' Reaching this point means at least one flow is at or above TestFlow. A zero
                    ' old or new flow is therefore judged on the absolute size of the other flow,
                    ' not on a ratio.
                    If .FlowUpSecOld(SNumber) = 0.0 Then
                        absError = Math.Abs(.FlowUpSecNew(SNumber))
                        If absError > TestFlow Then
                            ErrorCode = -1
                            StrError = LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Zero Flow")
                        End If
                    ElseIf .FlowUpSecNew(SNumber) = 0.0 Then
                        absError = Math.Abs(.FlowUpSecOld(SNumber))
                        If absError > TestFlow Then
                            ErrorCode = -1
                            StrError = LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Zero Flow")
                        End If
                    Else
                        ' The ratio uses the old flow, the same way as the pressure test. For
                        ' example, old 10 and new 10.5 give 0.05, which is reported as "5%" if
                        ' that exceeds the criterion.
                        absError = Math.Abs((.FlowUpSecOld(SNumber) - .FlowUpSecNew(SNumber)) / .FlowUpSecOld(SNumber))
                        If absError > CancellationCriteria Then
                            ErrorCode = -1
                            StrError = Trim(100 * absError) & "%"
                        End If
                    End If
                    If ErrorCode = -1 Then
                        NumArtificialTransient = NumArtificialTransient + 1
                        If BatchMode Then
                            BatchMessage = LanguageObj.GetLangString(LangGroupEnum.langgroupSYSTEM_CHECKS, "Artificial Transient - Initial flow conditions at Pipe xxxx Station yyyy are not steady (Error = zzzz)", .NumberAndName(False, 1, True), CStr(SNumber), StrError)
                            AddStringToBatchErrorArray("***" & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "CRITICAL WARNING") & "*** " & BatchMessage)
                        End If
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.ImpArtificialTransPipeUnsteadyInitialFlow, New List(Of String)({.NumberAndName(False, 1, True), CStr(SNumber), StrError}), .Number, False)
                    End If
                Next Mode
            End With
        Next PipeIndex

        ' A nonzero count alone does not return True. The AllJctTypeObj flag must also be True.
        If NumArtificialTransient > 0 And AllJctTypeObj.WSLabelDefaultLocation = True Then
            ArtificialTransientExists = True
        End If
    End Function

    ''' <summary>
    ''' Pipes are indexed 1 to MaxPipeIndex. Each pipe compares the current step against its own
    ''' stored extremes and records CurrentTime.
    ''' </summary>
    Private Sub UpdateMaxMin(ByRef CurrentTime As Single)
        Dim PipeIndex As Integer
        For PipeIndex = 1 To MaxPipeIndex 'both max and min compared in SUBROUTINE Pipe.UpdateTransientMaxMin
            PipeObj(PipeIndex).UpdateTransientMaxMin(CurrentTime)
        Next PipeIndex
    End Sub

    ''' <summary>
    ''' Ct grows with the square of Cv and linearly with rho. Doubling Cv quadruples Ct, and
    ''' doubling rho doubles it.
    ''' </summary>
    Private Function Ct_From_Cv(ByVal Cv As Single, ByVal rho As Single) As Double
        ' Cv and rho in consistent units
        ' return Ct in slug/(ft*sec)
        Ct_From_Cv = 0.5 * (Cv ^ 2) * rho * 62.375 * 0.0000049640285601
    End Function

    ''' <summary>
    ''' Both rates are picked once from the total step count. For example, 3000 total steps fall in
    ''' the 4000 band, giving a refresh every 20 steps and a cancel check every 10. Above 100 steps,
    ''' the cancel check always runs at half the refresh interval.
    ''' </summary>
    Private Sub SetupOutputFrequencies(ByRef CancelCheckFrequency As Long, ByRef RefreshFrequency As Long)
        'Solver progressively slows down writing the OUT file or refreshing plot/profiles as the % complete approaches 100%
        'Frequency = number of steps between io events

        Select Case TransientControl.TotalTimeSteps
            Case Is <= 100
                RefreshFrequency = 1 : CancelCheckFrequency = 1
            Case Is <= 400
                RefreshFrequency = 4 : CancelCheckFrequency = 2
            Case Is <= 1000
                RefreshFrequency = 10 : CancelCheckFrequency = 5
            Case Is <= 4000
                RefreshFrequency = 20 : CancelCheckFrequency = 10
            Case Is <= 10000
                RefreshFrequency = 40 : CancelCheckFrequency = 20
            Case Else
                RefreshFrequency = 50 : CancelCheckFrequency = 25
        End Select
    End Sub

    ''' <summary>
    ''' Starts from 0, so the result is 0 when there are no pipes. It sets how many section columns
    ''' the debug summary header needs.
    ''' </summary>
    Private Function MaxNumberOfSections() As Long
        ' determine the maximum number of sections of any pipe (labeled as NSections).
        ' Note that Sections is defined as array(0 to NSections,1 to max_pipe_index)
        Dim Index As Integer
        MaxNumberOfSections = 0
        For Index = 1 To MaxPipeIndex
            MaxNumberOfSections = CommonNumbers.Maximum(PipeObj(Index).NSections, MaxNumberOfSections)
        Next Index
    End Function

    ''' <summary>
    ''' Builds a tab-separated table of each pipe's section maxima and minima. When PrintDebug is
    ''' False, the text is built but not written, so it can only be inspected in the debugger.
    ''' </summary>
    Private Sub dbgSummaryClip(Optional ByRef PrintDebug As Boolean = False)
        ' if global variable EXE_Mode (True for distribution, False for debugging *.exe's), exit immediately
        ' when the value of MaxNumberOfSections() changes, update "summary" code here
        ' all code in dbgSummaryClip is important for debugging in "debug" mode.  This important code is included when
        ' EXE_Mode = False.
        ' The important code output can be printed to file Debug_Sum.txt by setting PrintDebug = True
        Dim DebugString As String
        Dim I As Integer
        Dim SNumber As Long
        Dim filenum As Integer
        Dim FullPathFileName As String

        If EXE_Mode = True Then Exit Sub
        If PrintDebug = True Then
            ' FreeFile supplies an unused file number, which the Print and FileClose calls at the
            ' end must use.
            filenum = FreeFile()
            FullPathFileName = CommonFiles.BuildFilePath("debug_sum.txt", 7, 0)
            FileOpen(filenum, FullPathFileName, OpenMode.Output)
        End If

        DebugString = "Pipe" & vbTab & "Parameter"
        ' The header has columns for sections 0 through the largest NSections of any pipe. Pipes
        ' with fewer sections therefore write shorter rows under the same header.
        For SNumber = 0 To MaxNumberOfSections()
            DebugString = DebugString & vbTab & SNumber
        Next SNumber
        DebugString = DebugString & vbCrLf
        For I = 1 To MaxPipeIndex
            With PipeObj(I)
                DebugString = DebugString & CStr(.Number) & vbTab & "Pressure Max"
                For SNumber = 0 To .NSections
                    DebugString = DebugString & vbTab & FormattedNumber(.PStagSecMax(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next SNumber
                DebugString = DebugString & vbCrLf
                DebugString = DebugString & CStr(.Number) & vbTab & "Pressure Min"
                For SNumber = 0 To .NSections
                    DebugString = DebugString & vbTab & FormattedNumber(.PStagSecMin(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next SNumber
                DebugString = DebugString & vbCrLf

                ' When cavitation is modelled, upstream and downstream flows are tracked
                ' separately. The label gains "Up", and the downstream and vapour-volume rows are
                ' added further down.
                If ModelCavitation = False Then
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Max"
                Else
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Up Max"
                End If
                For SNumber = 0 To .NSections
                    DebugString = DebugString & vbTab & FormattedNumber(.FlowUpSecMax(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next SNumber
                DebugString = DebugString & vbCrLf

                If ModelCavitation = False Then
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Min"
                Else
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Up Min"
                End If
                For SNumber = 0 To .NSections
                    DebugString = DebugString & vbTab & FormattedNumber(.FlowUpSecMin(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                Next SNumber
                DebugString = DebugString & vbCrLf

                If ModelCavitation = True Then
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Down Max"
                    For SNumber = 0 To .NSections
                        DebugString = DebugString & vbTab & FormattedNumber(.FlowDnSecMax(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                    Next SNumber
                    DebugString = DebugString & vbCrLf
                    DebugString = DebugString & CStr(.Number) & vbTab & "MassFlow Down Min"
                    For SNumber = 0 To .NSections
                        DebugString = DebugString & vbTab & FormattedNumber(.FlowDnSecMin(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                    Next SNumber
                    DebugString = DebugString & vbCrLf
                    DebugString = DebugString & CStr(.Number) & vbTab & "Vapor Volume Max"
                    For SNumber = 0 To .NSections
                        DebugString = DebugString & vbTab & FormattedNumber(.VVSecMax(SNumber), OutputData.Digits, OutputData.Digits, OutputData.Digits)
                    Next SNumber
                    DebugString = DebugString & vbCrLf
                End If
            End With
        Next I
        ' The whole table is written in one Print call and the file is closed right away, so the
        ' file only exists when PrintDebug is True.
        If PrintDebug = True Then
            Print(filenum, DebugString)
            FileClose(filenum)
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the junction's next event (passed as a 1-based number) should start at
    ''' CurrentTime. When it starts, the routine records the event number, an adjusted start time
    ''' and a log message on the junction. At most one event is started per call.
    ''' </summary>
    Friend Sub StartNewEvents(ByRef JctIndex As Integer, ByVal NextIndex As Integer, ByRef CurrentTime As Single)
        ' examine selected junctions to see if Event start conditions are met
        ' assume that only one Event per junction can start at time = CurrentTime
        Dim NewEvent As Boolean
        Dim WithEventMessage As String
        ' NextIndex is passed ByVal, so converting it to a 0-based array index here does not
        ' change the caller's value. TransEventFlag is later set back to the 1-based number.
        NextIndex = NextIndex - 1
        With JctObj(JctIndex)
            ' Junctions without events, or with TransientSpecialCondition equal to 1, never start
            ' events here.
            If .JctHasEvents = False Then Exit Sub
            If .TransientSpecialCondition = 1 Then Exit Sub
            If .JctType = JunctionCommon.JctTypeEnum.jtBCVALVE Then
                If .JValve.GroveFlexflowUsed Then
                    ' For a valve with this flag, once event 1 is running, later events wait until
                    ' the time since EventStartTime reaches
                    ' TransientData0.LastValidSolverXValue(1).
                    If .TransEventFlag = 1 Then  'the first event is already Started (no subsequent events for modulate using Grove Flexflow)
                        ' wait until the event is completed before initiating subsequent events
                        ' Grove Flexflow needs a minimum of elapsed time to allow time for flow to change (it has already been solved)
                        If (CurrentTime - .EventStartTime) < .TransientData0.LastValidSolverXValue(1) Then Exit Sub
                    End If
                End If
            End If
            ' Non-expression events are copied into a single TransientEvent and tested by
            ' CheckNewSimpleEvent. Expression events are handed to StartNewEventsMulti with the
            ' operator for this index.
            If .EventParameter(NextIndex) <> GlobalDeclarations.eventEnum.eventEXPR Then
                Dim singleEvent As TransientEvent
                singleEvent = New TransientEvent(.EventParameter(NextIndex), .EventOperator(NextIndex), 0F, "", -1, -1, -1, -1)
                singleEvent.EventValueSolver = .EventValueSolver(NextIndex)
                singleEvent.EventFirstObjectIndex = .EventFirstObjectIndex(NextIndex)
                singleEvent.EventFirstLocation = .EventFirstLocation(NextIndex)
                singleEvent.EventSecondObjectIndex = .EventSecondObjectIndex(NextIndex)
                singleEvent.EventSecondLocation = .EventSecondLocation(NextIndex)
                NewEvent = CheckNewSimpleEvent(JctIndex, singleEvent, CurrentTime)

                ' EventStartTime is shifted back by the offset from GetEventStartTime, so it can
                ' lie before CurrentTime. TimeLastEvent keeps the actual trigger time.
                If (NewEvent = True) Then
                    ' flag start of new event
                    .TransEventFlag = NextIndex + 1
                    .EventStartTime = CurrentTime - GetEventStartTime(JctIndex, NextIndex)
                    .TimeLastEvent = CurrentTime
                    ' add new message to transient message list
                    If .TransEventFlag = 1 Then 'this event is a start event
                        ' Message wording depends on the pump model. For an ideal or coupled-speed
                        ' pump that is not a generator, event 1 reads "tripped" and event 2
                        ' "restarted". For starting or stopping models, event 1 reads "started"
                        ' and event 2 "tripped".
                        If .JctType <> JunctionCommon.JctTypeEnum.jtBCPUMP Then
                            WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "first event started")
                        Else
                            Select Case .JPump.TransientModel
                                Case PumpModel.pmCoupled
                                    WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "first event started")
                                Case PumpModel.pmCoupledSPEED, PumpModel.pmIDEAL
                                    If .JPump.PumpCategory = PumpCategoryEnum.pcGenerator Then
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "decoupled from generator")
                                    Else
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "tripped")
                                    End If
                                Case PumpModel.pmStarting, PumpModel.pmStopping, PumpModel.pmSTARTSTOP
                                    WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "started")
                            End Select
                        End If
                    ElseIf .TransEventFlag = 2 Then 'the second event is a stop event
                        If .JctType <> JunctionCommon.JctTypeEnum.jtBCPUMP Then
                            WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "second event started")
                        Else
                            Select Case .JPump.TransientModel
                                Case PumpModel.pmCoupled
                                    WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "second event started")
                                Case PumpModel.pmCoupledSPEED, PumpModel.pmIDEAL
                                    WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "restarted")
                                Case PumpModel.pmStarting, PumpModel.pmStopping, PumpModel.pmSTARTSTOP
                                    WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "tripped")
                            End Select
                        End If
                    End If
                    .AddTransientMessage(WithEventMessage, CurrentTime)
                End If

            Else
                ' This follows the same bookkeeping and message rules as the simple-event branch
                ' above. Only the trigger test differs.
                NewEvent = StartNewEventsMulti(JctIndex, NextIndex, .EventOperator(NextIndex), CurrentTime, 0)

                If (NewEvent = True) Then
                    With JctObj(JctIndex)
                        ' flag start of new event
                        .TransEventFlag = NextIndex + 1
                        .EventStartTime = CurrentTime - GetEventStartTime(JctIndex, NextIndex)
                        .TimeLastEvent = CurrentTime
                        ' add new message to transient message list
                        If .TransEventFlag = 1 Then 'this event is a start event
                            If .JctType <> JunctionCommon.JctTypeEnum.jtBCPUMP Then
                                WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "first event started")
                            Else
                                Select Case .JPump.TransientModel
                                    Case PumpModel.pmCoupled
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "first event started")
                                    Case PumpModel.pmCoupledSPEED, PumpModel.pmIDEAL
                                        If .JPump.PumpCategory = PumpCategoryEnum.pcGenerator Then
                                            WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "decoupled from generator")
                                        Else
                                            WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "tripped")
                                        End If
                                    Case PumpModel.pmStarting, PumpModel.pmStopping, PumpModel.pmSTARTSTOP
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "started")
                                End Select
                            End If
                        ElseIf .TransEventFlag = 2 Then 'the second event is a stop event
                            If .JctType <> JunctionCommon.JctTypeEnum.jtBCPUMP Then
                                WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "second event started")
                            Else
                                Select Case .JPump.TransientModel
                                    Case PumpModel.pmCoupled
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "second event started")
                                    Case PumpModel.pmCoupledSPEED, PumpModel.pmIDEAL
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "restarted")
                                    Case PumpModel.pmStarting, PumpModel.pmStopping, PumpModel.pmSTARTSTOP
                                        WithEventMessage = BuildEventMessage(JctIndex, CurrentTime, "tripped")
                                End Select
                            End If
                        End If
                        .AddTransientMessage(WithEventMessage, CurrentTime)
                    End With
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns False for any operator not listed below. The comparison is always CurrentValue
    ''' against ThresholdValue, in that order.
    ''' </summary>
    Private Function TestEvent(ByRef CurrentValue As Single, ByRef ThresholdValue As Single, ByRef CurrentOperator As Integer) As Boolean
        TestEvent = False
        Select Case CurrentOperator
            Case Block.Event.OperatorEnum.greaterThan
                If CurrentValue > ThresholdValue Then
                    TestEvent = True
                End If
            Case Block.Event.OperatorEnum.greaterOrEqualTo
                If CurrentValue >= ThresholdValue Then
                    TestEvent = True
                End If
            ' Exact equality is used, relying on both values having been rounded to six digits
            ' beforehand.
            Case Block.Event.OperatorEnum.equalTo
                'MATH: the numbers have been rounded to six digits, so test for equality
                If CurrentValue = ThresholdValue Then
                    TestEvent = True
                End If
            Case Block.Event.OperatorEnum.lessOrEqualTo
                If CurrentValue <= ThresholdValue Then
                    TestEvent = True
                End If
            Case Block.Event.OperatorEnum.lessThan
                If CurrentValue < ThresholdValue Then
                    TestEvent = True
                End If
            Case Block.Event.OperatorEnum.modulus
                ' CLng rounds to the nearest whole number, with ties going to the even number. For
                ' example, 2.4 and 1.6 both become 2 and pass, while 2.5 becomes 2 and 3.5 becomes
                ' 4.
                If CLng(CurrentValue) = CLng(ThresholdValue) Then 'modulus boolean is true when long integer part of both args are equal
                    TestEvent = True
                End If
        End Select
    End Function

End Module
