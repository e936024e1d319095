' Runs two post-simulation checks that post warnings through MessageManager. The junction check
' counts junctions whose transient message total exceeds OutputData.MaxMesagesPerJct and reports
' them sorted by junction number. The friction check, for the constant friction factor model,
' compares each pipe's steady-state friction factor with the factor at the largest mass flow
' magnitude read from TransOutFile. It flags pipes where the two differ by more than a factor of
' two, or where a zero-flow pipe shows real flow. Both rely on the shared JctObj, PipeObj and
' TransOutFile state, and the friction check opens the output file before reading it.
Option Strict Off
Option Explicit On

Imports FTGLib
Imports System.Math

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Checks pipes and junctions to see if
    ''' the maximum number of messages has been
    ''' exceeded.
    ''' </summary>
    Friend Sub CheckForMaxMessages()

        Dim JctIndex As Integer

        ' Sized for every junction, because all of them could exceed the limit; entries are filled
        ' from slot 1 and slot 0 stays unused.
        Dim JTagArray(MaxJctIndex) As Integer
        Dim JctIndexArray(MaxJctIndex) As Integer
        Dim MaxMsgJCount As Integer
        Dim ListOfMessages As List(Of String)

        ' A limit of -1 turns this check off.
        If OutputData.MaxMesagesPerJct = -1 Then Exit Sub

        '   Loop through junctions.

        MaxMsgJCount = 0

        For JctIndex = 1 To MaxJctIndex

            ' Strictly greater: a junction with exactly the limit is not reported.
            If JctObj(JctIndex).NumTransientMessages > OutputData.MaxMesagesPerJct Then

                MaxMsgJCount += 1
                JTagArray(MaxMsgJCount) = JctObj(JctIndex).Number
                JctIndexArray(MaxMsgJCount) = JctIndex

            End If

        Next

        ' Leaving here also avoids shrinking the arrays to a single unused slot.
        If MaxMsgJCount = 0 Then Exit Sub

        ' Shrinks both arrays to the filled count so the sort only sees collected entries.
        ReDim Preserve JTagArray(MaxMsgJCount)
        ReDim Preserve JctIndexArray(MaxMsgJCount)
        ' Sorts the junction numbers and carries the matching indices with them, so the messages
        ' below come out ordered by junction number rather than by internal index.
        Sort_Integer_Array_With_IntegerData(JTagArray, JctIndexArray, MaxMsgJCount, False)

        For JctIndex = 1 To MaxMsgJCount
            ListOfMessages = New List(Of String)
            ListOfMessages.Add(JctObj(JctIndexArray(JctIndex)).NumberAndName(False, 1, False))
            ' The message is keyed to the junction number, with its number and name as the only
            ' text argument.
            MessageManager.addMessage(MessageMgr.messageTypeEnum.JctMaxMsgs, ListOfMessages, JctObj(JctIndexArray(JctIndex)).Number, False)
        Next


    End Sub

    ''' <summary>
    ''' Checks the transient simulation to see if fluctuation
    ''' in the flowrate or an extreme flowrate might be
    ''' causing the problem of a steady-state friction
    ''' factor being reported as a transient friction factor.
    ''' </summary>
    ''' <remarks>
    ''' This is relevant only for the constant friction 
    ''' factor model.
    ''' </remarks>
    Friend Sub CheckSteadyResistance()

        Dim SSfactor As Double
        Dim ExtremeFrictionFactor As Double

        Dim PipeIndex As Integer
        Dim PipeRow As Integer
        Dim UsingWave As Boolean
        Dim BadFrictionFactor As Boolean
        Dim WaveFlowIsSignificant As Boolean
        Dim ReportFrictionFactor As Boolean

        Dim FullFlowrate As Double
        Dim MinFlow, MaxFlow As Double
        Dim ExtremeFlowrate As Double


        Dim TimeOfMax As Long
        ' The ratio of steady to extreme factor must stay within 0.5 to 2; for example 0.02 /
        ' 0.045 ≈ 0.44 is below 0.5 and is flagged.
        Const FrictionFactorLimit As Single = 2
        ' Velocity threshold applied to mass flow / (area × density) when the steady flow was
        ' zero.
        Const AverageVelLimit As Double = 0.0001


        ' In EXE mode, runtime errors are skipped so the check cannot stop the run.
        If EXE_Mode Then On Error Resume Next

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Return

        ' Models whose friction varies during the transient have nothing to compare.
        If TransientControl.TransientFrictionModel = transientFrictionModelEnum.TV_Simple Or TransientControl.TransientFrictionModel = transientFrictionModelEnum.TV_Brunone Then Return

        TimeOfMax = 0
        TransOutFile.OpenFile(False, -1, False, False)
        ' Without the transient output there are no flow extremes, so no pipe is checked.
        If Not TransOutFile.FileIsOpen Then Return

        For PipeRow = 1 To MaxPipeIndex

            ' Visits pipes in display-row order, so messages follow that order.
            PipeIndex = PipeIndexFromRow(PipeRow)

            ' Flags are reset for each pipe so that one pipe's result cannot carry into the next.
            UsingWave = False
            ReportFrictionFactor = False
            BadFrictionFactor = False
            WaveFlowIsSignificant = False

            With PipeObj(PipeIndex)

                Select Case .RoughnessType

                    ' Pipes given their own transient friction choice are skipped.
                    Case frictionChoiceEnum.TV_Simple, frictionChoiceEnum.TV_Brunone

                    Case Else

                        '   Get SS friction factor.

                        FullFlowrate = Abs(.OutputFlowPipe)

                        ' A zero steady flow would give no usable friction factor.
                        If FullFlowrate = 0 Then

                            UsingWave = True

                            ' Substitutes a nominal mass flow equal to density × area × 5. For
                            ' example, density 62.4 and area 0.1 give 31.2.
                            FullFlowrate = .rho * .Area(diaChangeEnum.diaSolverReduced) * 5

                        End If

                        SSfactor = f_factor(PipeIndex, FullFlowrate, -1, False, -1, True, -1)

                        '   Get system flow extremes.

                        If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelNone Then

                            ' Overall maximum and minimum mass flow over the whole run. TimeOfMax
                            ' is passed to the read but is not used afterwards.
                            MaxFlow = TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlow, .Number, TimeOfMax, MaxMinEnum.MaxFlag, "None", True)

                            MinFlow = TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlow, .Number, TimeOfMax, MaxMinEnum.MinFlag, "None", True)

                        Else

                            ' With cavitation, both the upstream and downstream flow series are
                            ' recorded, so the extremes are taken across both.
                            MaxFlow = Maximum(TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlowUp, .Number, TimeOfMax, MaxMinEnum.MaxFlag, "None", True), TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlowDown, .Number, TimeOfMax, MaxMinEnum.MaxFlag, "None", True))
                            MinFlow = Minimum(TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlowUp, .Number, TimeOfMax, MaxMinEnum.MinFlag, "None", True), TransOutFile.GetMaxMinWHValueOverall(transFilePipeEnum.transFilePipeMassFlowDown, .Number, TimeOfMax, MaxMinEnum.MinFlag, "None", True))

                        End If

                        ' Largest magnitude in either direction; for example, max 10 and min -25
                        ' give 25.
                        ExtremeFlowrate = Maximum(MaxFlow, Abs(MinFlow))

                        ExtremeFrictionFactor = f_factor(PipeIndex, ExtremeFlowrate, -1, False, -1, False, -1)

                        '   Check if the ratio of ExtremeFrictionFactor to SSfactor is
                        '       extreme.

                        If SSfactor / ExtremeFrictionFactor > FrictionFactorLimit Then
                            BadFrictionFactor = True
                        ElseIf SSfactor / ExtremeFrictionFactor < 1 / FrictionFactorLimit Then
                            BadFrictionFactor = True
                        End If

                        ' Turns the extreme mass flow into a velocity. This only matters when the
                        ' steady flow was zero and a nominal flow was used.
                        If UsingWave And (ExtremeFlowrate / (.Area(diaChangeEnum.diaSolverReduced) * .rho)) > AverageVelLimit Then
                            WaveFlowIsSignificant = True
                        End If

                        ' A zero-flow pipe that moves during the transient is always reported. A
                        ' flowing pipe is reported only when the ratio test failed.
                        If WaveFlowIsSignificant Then

                            '   Don't care what the extreme friction factor
                            '       ratio is.

                            ReportFrictionFactor = True

                        ElseIf BadFrictionFactor And Not UsingWave Then

                            '   Rely only on FF flow values rather than
                            '       wave.

                            ReportFrictionFactor = True

                        Else

                            ReportFrictionFactor = False

                        End If

                        '   If the friction factor is "extreme",
                        '       or we are using wave and the velocity exceeds the limit,
                        '       print a message.

                        If ReportFrictionFactor Then
                            Dim MessageStrings As New List(Of String)
                            MessageStrings.Add(PipeObj(PipeIndex).NumberAndName(False, 1, True))
                            Dim tmessage As MessageMgr.messageTypeEnum
                            If UsingWave Then
                                ' The message type tells whether the steady factor came from the
                                ' nominal flow or from the actual steady flow.
                                tmessage = MessageMgr.messageTypeEnum.ConstFrictionFactorsUsedInTransAnalysisFrictionEstimated
                            Else
                                tmessage = MessageMgr.messageTypeEnum.ConstFrictionFactorsUsedInTransAnalysisSteadyStFriction
                            End If
                            MessageStrings.Add(FormattedNumber(SSfactor, SSfactor, SSfactor, 3))
                            MessageStrings.Add(FormattedNumber(ExtremeFrictionFactor, ExtremeFrictionFactor, ExtremeFrictionFactor, 3))
                            MessageManager.addMessage(tmessage, MessageStrings, PipeObj(PipeIndex).Number, False)
                        End If

                End Select

            End With

        Next

        ' The file stays open when the program works from the output file alone.
        If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)

    End Sub


End Module
