' Handles transient checks on tanks, infinite-pipe junctions and partially full pipe setup. The
' tank check reads each tank's surge level history from TransOutFile. It sets drained and overflow
' flags and times, then reports pipe connections that become uncovered while flow crosses them.
' The infinite-pipe check flags assigned flow or pressure junctions with the infinite pipe
' condition when cavitation was reached or the adjacent pipe section fell below vapor pressure.
' The partially full check validates each such pipe's high-end junction, leg and section count,
' then shows a dialog or writes to the batch log. The debug routine rebuilds the shared
' PipeIndexFromRow mapping that other routines iterate over.
Option Compare Text
Option Strict Off
Option Explicit On

Imports FTGLib
Imports System.Math
Imports System.IO

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Checks whether junctions have been drained
    ''' or have overflowed.
    ''' </summary>
    Friend Sub ChkTankEmptyAndPipeElev(Optional CheckArchive As Boolean = False)

        Dim JIndex As Integer
        Dim CurrentJunctionTag As Integer
        Dim JctIndex As Integer
        Dim tempstring As String

        Dim LastRecordIndex As Long
        Dim TimeOfMinimum As Long
        Dim MinimumValue As Single
        Dim TimeOfMaximum As Long
        Dim MaximumValue As Single
        Dim TimeDataArray() As Single

        Dim PipeIsEmpty() As Boolean
        Dim PipeTag() As Integer
        Dim SectionsToUse() As Integer
        Dim ElevationAtFirstEmpty As Single
        Dim TransientOutputWasOpen As Boolean

        Dim RecordIndex As Long
        Dim CurrentTimeStep As Integer

        Dim PipeNumber As Integer
        Dim PipeFlow As Single
        Dim PipeSecNum As Long

        Dim PipeCounter As Integer

        ' Only archive mode reads the output file. Otherwise the loop just reports drained and
        ' overflow flags already set on each tank.
        If CheckArchive Then
            TransientOutputWasOpen = TransOutFile.FileIsOpen
            TransOutFile.OpenFile(False, -1, False, False)
            ' Without the file, no tank message is posted at all.
            If Not TransOutFile.FileIsOpen Then GoTo Exit_Sub
        End If

        JIndex = -1

        For JctIndex = 1 To MaxJctIndex

            If CheckArchive Then
                ' Archive mode walks internal indices; otherwise junctions are visited in
                ' display-row order through JctIndexFromRow.
                CurrentJunctionTag = JctIndex
            Else
                CurrentJunctionTag = JctIndexFromRow(JctIndex)
            End If

            ' Only tanks are checked, excluding those acting as booster pumps.
            If JctObj(CurrentJunctionTag).JctType = junctionEnum.Tank And Not JctObj(CurrentJunctionTag).SpecialConditionSolver = tankSpecialConditionEnum.TankBoosterPump Then

                With JctObj(CurrentJunctionTag).JTank

                    If CheckArchive Then

                        ' Only junctions with transient output have a recorded level history to
                        ' read.
                        If JctObj(CurrentJunctionTag).TransientOutput Then

                            ' The range read fills this array with the level series and sets
                            ' LastRecordIndex.
                            ReDim TimeDataArray(1)

                            '   Determine if tank is drained.

                            TransOutFile.GetRangeJunctionWHValues(transJctOutEnum.eTransSurgeTankLevel, JctObj(CurrentJunctionTag).Number, LastRecordIndex, TimeDataArray, 0, -1, 0, TransientControl.TotalTimeSteps, "None", True, False, Nothing, False, , -1, -1)

                            ' MaxMinSet returns the extreme level and, through its last argument,
                            ' the record index where it occurs.
                            MinimumValue = MaxMinSet(TimeDataArray, MaxMinEnum.MinFlag, TimeOfMinimum)

                            MaximumValue = MaxMinSet(TimeDataArray, MaxMinEnum.MaxFlag, TimeOfMaximum)

                            ' A level at or below zero counts as drained, except for infinite
                            ' tanks.
                            If MinimumValue <= 0 AndAlso Not .TankType = tankBaseTypeEnum.InfiniteTank Then

                                '   Tank is drained.

                                .TankDrainedFlag = True

                                ' Record index × output frequency × time step gives seconds; for
                                ' example, record 40, frequency 5 and step 0.001 give 0.2 s.
                                .TankDrainedTime = TimeOfMinimum * TransientControl.Frequency * SectioningData.TimeStep

                            End If

                            '   Determine if tank overflows

                            If .TankType = tankBaseTypeEnum.StandpipeTank Then
                                '       Only standpipe overflows.
                                If MaximumValue >= .TankHeightFt Then
                                    '       it overflowed
                                    .TankOverflowFlag = True
                                    ' Same conversion, using the record of the highest level, once
                                    ' it reaches the tank height.
                                    .TankOverflowTime = TimeOfMaximum * TransientControl.Frequency * SectioningData.TimeStep
                                End If
                            End If

                            '   Check if any pipe is empty.


                            ReDim PipeIsEmpty(JctObj(CurrentJunctionTag).NumberOfPipes)
                            ' Arrays are indexed 1 to NumberOfPipes, matching the junction's pipe
                            ' list.
                            ReDim PipeTag(JctObj(CurrentJunctionTag).NumberOfPipes)
                            ReDim SectionsToUse(JctObj(CurrentJunctionTag).NumberOfPipes)

                            PipeCounter = 0

                            For PipeNumber = 1 To JctObj(CurrentJunctionTag).NumberOfPipes
                                ' The sign of the connection tag picks the pipe end. A positive
                                ' tag reads the last section (NSections) and a negative or zero
                                ' tag reads section 0.
                                PipeTag(PipeNumber) = JctObj(CurrentJunctionTag).PipeNumber(PipeNumber)

                                If PipeTag(PipeNumber) > 0 Then

                                    SectionsToUse(PipeNumber) = PipeObj(PipeIndexFromTag(PipeTag(PipeNumber))).NSections

                                Else

                                    SectionsToUse(PipeNumber) = 0

                                End If

                            Next

                            ' The search runs only up to the LastRecordIndex left by the range
                            ' read. If that stays 0, no pipe is checked.
                            For RecordIndex = 1 To LastRecordIndex

                                Select Case .TankType

                                    Case tankBaseTypeEnum.InfiniteTank

                                        ' An infinite tank's recorded value is used as the
                                        ' elevation directly. Other tanks add their bottom
                                        ' elevation to the level.
                                        ElevationAtFirstEmpty = TimeDataArray(RecordIndex)

                                    Case Else

                                        ElevationAtFirstEmpty = TimeDataArray(RecordIndex) + .BottomTankElevationFt

                                End Select

                                '   Check all pipes.

                                For PipeNumber = 1 To JctObj(CurrentJunctionTag).NumberOfPipes

                                    '   Check if each pipe not yet empty is above the liquid level.

                                    If Not PipeIsEmpty(PipeNumber) Then

                                        ' Only a connection above the liquid surface at this
                                        ' record is tested.
                                        If .PipeElevFt(PipeNumber, -1, False) > ElevationAtFirstEmpty Then

                                            ' Abs of the tag gives the pipe number for the read,
                                            ' and the section chosen earlier gives the pipe end.
                                            PipeFlow = TransOutFile.GetSinglePipeTransWHValue(transFilePipeEnum.transFilePipeMassFlow, Abs(PipeTag(PipeNumber)), SectionsToUse(PipeNumber), 0, RecordIndex, "None", False)

                                            '   If the flow is toward the tank, print a message.

                                            If PipeFlow * PipeTag(PipeNumber) < 0 Then
                                                ' Converts the output record back to a solver time
                                                ' step for the time text.
                                                CurrentTimeStep = RecordIndex * TransientControl.Frequency
                                                Dim FlowMessageStrings As New List(Of String)
                                                FlowMessageStrings.Add(JctObj(CurrentJunctionTag).NumberAndName(False, 1, True))
                                                FlowMessageStrings.Add(FORMOutput.CurrentTimeText(CurrentTimeStep, False))
                                                FlowMessageStrings.Add(PipeObj(PipeIndexFromTag(PipeTag(PipeNumber))).NumberAndName(True, 1, False))
                                                MessageManager.addMessage(MessageMgr.messageTypeEnum.TankFlowIntoSystemTrans, FlowMessageStrings, JctObj(CurrentJunctionTag).Number, False)
                                                ' Marks the pipe so each connection is reported at
                                                ' most once.
                                                PipeIsEmpty(PipeNumber) = True
                                                PipeCounter += 1
                                            End If

                                        End If

                                    End If

                                Next

                                '   Check if all pipes empty.  If so, it will never
                                '       be "overfilled" again.

                                If PipeCounter >= JctObj(CurrentJunctionTag).NumberOfPipes Then Exit For

                            Next

                        End If

                    End If

                    ' Reported in both modes, since the flags stay on the tank object once set.
                    If .TankDrainedFlag Then

                        Dim DrainedStrings As New List(Of String)
                        DrainedStrings.Add(JctObj(CurrentJunctionTag).NumberAndName(False, 1, True))
                        ' The time is stored in seconds, so the unit is appended as text.
                        DrainedStrings.Add(.TankDrainedTime & " seconds")
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.TankDrained, DrainedStrings, JctObj(CurrentJunctionTag).Number, False)

                    End If

                    If .TankOverflowFlag Then

                        Dim OverflowStrings As New List(Of String)
                        OverflowStrings.Add(JctObj(CurrentJunctionTag).NumberAndName(False, 1, True))
                        OverflowStrings.Add(.TankOverflowTime & " seconds")
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.TankOverflow, OverflowStrings, JctObj(CurrentJunctionTag).Number, False)

                    End If

                End With

            End If

        Next

        If CheckArchive And Not TransientOutputWasOpen Then

            ' Don't close the file because the closing table
            '   needs to be selected.

        End If

' Jump target used when the output file cannot be opened in archive mode.
Exit_Sub:

    End Sub

    ''' <summary>
    ''' Checks whether infinite pipes are used with cavitation
    ''' </summary>
    Friend Sub CheckInfinitePipeCavitation()

        Dim CurrentJunctionTag As Integer

        Dim CavitatesDuringSimulation As Boolean

        Dim adjacentPipeIndex As Integer
        Dim adjacentPipeSection As Long

        Dim MinPressure As Double

        Dim TimeOfMin As Long

        ' In EXE mode, runtime errors are skipped so the check cannot stop the run.
        If EXE_Mode Then On Error Resume Next

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Return

        ' Without a cavitation model there is no vapor-pressure limit to test.
        If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelNone Then Return

        TimeOfMin = 0
        TransOutFile.OpenFile(False, -1, False, False)
        ' Without the transient output the pressure fallback cannot run, so no junction is
        ' checked.
        If Not TransOutFile.FileIsOpen Then Return

        For CurrentJunctionTag = 1 To MaxJctIndex

            CavitatesDuringSimulation = False

            Select Case JctObj(CurrentJunctionTag).JctType

                Case junctionEnum.AssignedFlow, junctionEnum.AssignedPressure

                    ' Only assigned flow or pressure junctions set up as an infinite pipe are
                    ' checked.
                    If JctObj(CurrentJunctionTag).SpecificJunctionType.TransientSpecialCondition = transientSpecConEnums.transientSpecConInfinitePipe Then

                        ' A flag set during the solve settles the case without reading the file.
                        If JctObj(CurrentJunctionTag).SpecificJunctionType.InfinitePipeCavitationReached Then

                            CavitatesDuringSimulation = True

                        Else

                            '   Get minimum pressure at adjacent junctions

                            GetConnectingPipeSectionNums(CurrentJunctionTag, adjacentPipeIndex, adjacentPipeSection, 0, -1)

                            ' Lowest static pressure over the whole run at that section.
                            MinPressure = TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, PipeObj(adjacentPipeIndex).Number, adjacentPipeSection, MaxMinEnum.MinFlag, "None", True)

                            ' Below the pipe's vapor pressure means the junction would have
                            ' cavitated.
                            If MinPressure < PipeObj(adjacentPipeIndex).vp(1) Then CavitatesDuringSimulation = True

                        End If

                        If CavitatesDuringSimulation Then

                            Dim MessageStrings As New List(Of String)
                            MessageStrings.Add(JctObj(CurrentJunctionTag).NumberAndName(False, 1, True))
                            MessageManager.addMessage(MessageMgr.messageTypeEnum.JctCavitatesInfinitePipeUnsupporded, MessageStrings, JctObj(CurrentJunctionTag).Number, False)

                        End If

                    End If

            End Select


        Next

        ' The file stays open when the program works from the output file alone.
        If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)

    End Sub

    ''' <summary>
    ''' Checks if using partially full feature
    ''' </summary>
    Friend Sub CheckPartialFullPipeSetup()

        Dim PipeCounter As Integer
        Dim JctNum As Integer
        Dim ErrorCounter As Long = 0
        Dim WarningCounter As Long = 0
        Dim ErrorStr As String
        Dim tjctnum As Integer
        Dim tpipenum, LegIndex As Integer
        ' Collects one line per problem pipe and is shown only if any error or warning was found.
        Dim frmInfo As General_Info_Form

        frmInfo = New General_Info_Form

        '   Check the junction at the higher end of each partially full pipe
        '       (air valve, spray discharge, assigned pressure or valve).
        '   Also check the leg of a pipe starting partially full.
        '   Also check that the pipe has enough sections.

        For PipeCounter = 1 To MaxPipeIndex

            With PipeObj(PipeCounter)

                ' A negative PartialFullPct means the pipe does not use the partially full
                ' feature.
                If .PartialFullPct >= 0 Then

                    ErrorStr = ""

                    ' The check targets the junction at the higher pipe end. Equal end elevations
                    ' are an error, and JctNum 0 skips the junction test.
                    If .PipeElevationFeet(pipeEndEnum.DownstreamPipeEnd) > .PipeElevationFeet(pipeEndEnum.UpstreamPipeEnd) Then
                        JctNum = .DownstreamJctIndex
                    ElseIf .PipeElevationFeet(pipeEndEnum.UpstreamPipeEnd) > .PipeElevationFeet(pipeEndEnum.DownstreamPipeEnd) Then
                        JctNum = .UpstreamJctIndex
                    Else
                        ErrorCounter += 1
                        JctNum = 0
                        ErrorStr = "Pipe is horizontal."
                    End If

                    If JctNum > 0 And Len(ErrorStr) = 0 Then


                        With JctObj(JctNum)
                            Select Case .JctType

                                Case junctionEnum.AirValve
                                    ' Any Air Valve special condition is an error. Otherwise
                                    ' starting below 100% is rejected unless PipeClosedBy holds
                                    ' text.
                                    If .SpecialCondition > 0 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot use a pipe as partially full with the Air Valve junction" & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), True) & "special condition enabled."
                                    ElseIf PipeObj(PipeCounter).PartialFullPct >= 0 And PipeObj(PipeCounter).PartialFullPct < 100 And Len(PipeObj(PipeCounter).PipeClosedBy) = 0 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot start a pipe as partially full with a Air Valve junction " & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), False) & "."
                                    End If


                                Case junctionEnum.SprayDischarge
                                    ' Spray Discharge, like Assigned Pressure below, allows at
                                    ' most two pipes, and cannot start partially full while closed
                                    ' (SpecialCondition 1).
                                    If .NumberOfPipes > 2 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot use a Spray Discharge junction" & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), True) & "with more than two pipes."

                                    ElseIf PipeObj(PipeCounter).PartialFullPct < 100 And .SpecialCondition = 1 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot start a pipe as partially full with the Spray Discharge junction " & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), True) & "closed."
                                    End If


                                Case junctionEnum.AssignedPressure
                                    If .NumberOfPipes > 2 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot use an Assigned Pressure junction" & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), True) & "with more than two pipes."
                                    End If

                                Case junctionEnum.Valve
                                    ' A Valve at the high end may connect only this pipe.
                                    If .NumberOfPipes > 1 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Outlet is below inlet and inlet is connected to a Valve junction " & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), False) & "."
                                    ElseIf PipeObj(PipeCounter).PartialFullPct < 100 And .SpecialCondition = 1 Then
                                        ErrorCounter += 1
                                        ErrorStr = "Cannot start a pipe as partially full with the Valve junction" & CommonStrings.AddParen(JctObj(JctNum).NumberAndName(True, 1, True), True) & "closed."
                                    End If

                                Case Else
                                    ' Junction types not listed above cannot be the high end.
                                    ErrorCounter += 1
                                    ErrorStr = "Cannot use a " & JunctionTypeText(JctObj(JctNum).JctType) & " as the high elevation junction."

                            End Select
                        End With

                    End If

                    ' The leg test runs only when no earlier error was found and the pipe starts
                    ' below full.
                    If Len(ErrorStr) = 0 And .PartialFullPct < 100 Then
                        LegIndex = .PipeInWhichLeg
                        ' Leg types ordered before closedTank cannot start partially full.
                        If SolverLegObj(LegIndex).LegType < legTypeEnum.closedTank Then
                            ErrorCounter += 1
                            ErrorStr = "Pipe is starting at partially full, and this is only valid during steady-state if the pipe will have zero flowrate such as a closed pipe."
                        End If
                    End If

                    '   Add message for number of sections.
                    If Len(ErrorStr) = 0 Then

                        ' One section is an error; two sections count only as a warning. Both are
                        ' listed in the same way.
                        If .NSections = 1 Then
                            ErrorCounter += 1
                            ErrorStr = "Pipe only has one section, which will not allow tracking of partially full pipe level during transient simulation. You should resection the system using the Section Pipes window with more sections in the controlling pipe."
                        ElseIf .NSections = 2 Then
                            WarningCounter += 1
                            ErrorStr = "Pipe has two sections, which may not be enough to allow tracking of partially full pipe level during transient simulation. You can resection the system using the Section Pipes window with more sections in the controlling pipe."
                        End If

                    End If

                    frmInfo.Text = "Problems With Partially Full Pipe Feature"
                    frmInfo.LBL_Header.Text = "The following pipes have or may have improper use of the partially full pipe feature:"

                    ' Each pipe contributes at most one line, holding whichever problem was
                    ' recorded.
                    If Len(ErrorStr) > 0 Then

                        AddStringArrayToListBox(frmInfo.LST_Info, "Pipe " & .NumberAndName(False, 1, True) & " - " & ErrorStr, False)

                    End If

                End If

            End With

        Next

        ' Warnings alone also show the dialog or write to the log.
        If ErrorCounter + WarningCounter > 0 Then

            If Not BatchMode Then

                frmInfo.LBL_Question.Text = "Continue with run?"

                frmInfo.ShowOKCancel()
                frmInfo.ShowDialog()

                ' Any result other than OK stops the run through SolverError.
                If Not frmInfo.DialogResult = DialogResult.OK Then

                    If ErrorCounter + WarningCounter > 0 Then SolverError = SolverErrorEnum.IMPROPER_PARTIAL_PIPE

                    GoTo Get_Out

                End If

            Else

                '   Print to the batch log.

                frmInfo.PrintFormToBatchLog(True)

                ' In batch mode the run continues, but the batch is marked as having an error.
                BatchFileError = True

            End If

            frmInfo = Nothing

        End If

Get_Out:

    End Sub

    Friend Sub dbgPrintSectioning()

        ' Runs only outside EXE mode.
        If EXE_Mode Then Exit Sub

        If MaxPipeIndex = 0 Then Exit Sub

        Dim DummyIndex As Integer

        Dim UpstreamIndex As Integer

        ' Reallocates the shared PipeTagArray and PipeIndexFromRow, replacing any row mapping
        ' built earlier.
        ReDim PipeTagArray(MaxPipeIndex)
        ReDim PipeIndexFromRow(MaxPipeIndex)

        For DummyIndex = 1 To MaxPipeIndex
            PipeTagArray(DummyIndex) = PipeObj(DummyIndex).Number
            PipeIndexFromRow(DummyIndex) = DummyIndex
        Next

        ' Sorting by pipe number carries the indices along, so rows follow pipe numbers.
        Sort_Integer_Array_With_IntegerData(PipeTagArray, PipeIndexFromRow, MaxPipeIndex, False)

        For DummyIndex = 1 To MaxPipeIndex

            With PipeObj(PipeIndexFromRow(DummyIndex))

                ' Prints each pipe number with its section count to the debug output.
                Debug.Print(.Number, .NSections)

            End With

        Next

    End Sub


End Module
