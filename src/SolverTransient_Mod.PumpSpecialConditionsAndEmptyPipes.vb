Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Acts only on pump junctions whose pump has a transient special condition set. The branch
    ''' taken is chosen by the junction's SpecialCondition, not the pump's.
    ''' </summary>
    Private Sub PumpCalcTransSpecialConditions(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim CP1 As Double, BM2 As Double, CM2 As Double, BP1 As Double
        Dim Upipe2 As Integer, Usec2 As Long, Dpipe2 As Integer, Dsec2 As Long
        Dim Q As Double
        Dim KnownSpeed As Single
        Dim DeltaP As Single


        'we have to have an initialized pump for this to work
        If JctObj(jct).JctType <> JunctionCommon.JctIndex.PumpJct Then Exit Sub
        If JctObj(jct).JPump.TransientSpecialCondition = PumpCommon.TransWhatIfSpecialCondition.None Then Exit Sub

        Select Case JctObj(jct).SpecialCondition
            Case PumpCommon.TransWhatIfSpecialCondition.PumpActive
                Select Case JctObj(jct).JPump.TransientModel
                    ' Transient models 3, 4, 6 and 7 are treated as inertia-enabled. The same list
                    ' appears again in the known-flow branch, so both lists must stay in step.
                    Case 3, 4, 6, 7 'inertia enabled
                        PumpCalcInertia(jct, CurrentTime)
                    Case Else 'inertia not enabled
                        PumpCalcNoInertia(jct, CurrentTime)
                End Select
            Case PumpCommon.TransWhatIfSpecialCondition.KnownFlowRate
                GetConnectingPipeSectionNums(jct, Upipe2, Usec2, Dpipe2, Dsec2)
                GetCharacteristicConstants(Upipe2, Usec2, Dpipe2, Dsec2, CP1, CM2, BP1, BM2)
                With JctObj(jct).JPump
                    ' A submerged pump has no upstream pipe. Upipe2 stays 0 when it is passed to
                    ' PumpVaporCalculations, and the upstream pressure comes from the submerged
                    ' pressure.
                    If .SubmergedPump Then
                        BP1 = 0
                        Upipe2 = 0
                        If ComponentData.SystemData.VariableGExists And .SubmergedPumpSurfaceType = SubmergedPumpSurfaceTypeEnum.Head Then
                            'pressure at the centerline for vertical discharge
                            CP1 = (.SubmergedPressureSolver - JctObj(jct).JctElevation(1)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(1), 0)
                        Else
                            CP1 = .SubmergedPressureSolver
                        End If
                    End If
                End With
                Select Case JctObj(jct).JPump.TransientModel
                    Case 3, 4, 6, 7 'inertia
                        ' KnownSpeed is reset before each iteration. The resulting flow is rebuilt
                        ' from MR, V and the number of parallel pumps, e.g. MR 0.5, V 2 and 3
                        ' pumps give Q = 3.
                        KnownSpeed = 0.0!
                        PumpFourQuadIteration(jct, CurrentTime, CP1, CM2, BP1, BM2, True, KnownSpeed)
                        Q = JctObj(jct).JPump.MR * JctObj(jct).JPump.V * JctObj(jct).JPump.NumberParallelPumps
                    Case Else
                        Q = InteriorPipeFlow(CP1, CM2, BP1, BM2, DP_JctHydro(jct))
                End Select
                'Add check valve
                With JctObj(jct).JPump
                    ' The check valve has hysteresis. It closes when Q drops below
                    ' CloseFlowrateSolver and reopens only when the pressure rise exceeds
                    ' DeltaPressureSolver. Q stays zero on the step where it reopens, so flow
                    ' returns on the next step at the earliest.
                    If .IntegralCheckValve Then
                        If Not .IntegralCheckValveClosed Then
                            If Q < .CloseFlowrateSolver Then
                                Q = 0
                                .IntegralCheckValveClosed = True
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                            End If
                        Else
                            Q = 0.0!
                            'check to see if the pressure rise is high enough to re-open
                            If .SubmergedPump Then
                                ' With no upstream pipe, the submerged pressure stands in for the
                                ' upstream stagnation pressure.
                                DeltaP = .SubmergedPressureSolver - PipeObj(Dpipe2).PStagSecNew(Dsec2)
                            Else
                                DeltaP = PipeObj(Upipe2).PStagSecNew(Usec2) - PipeObj(Dpipe2).PStagSecNew(Dsec2)
                            End If
                            If DeltaP > .DeltaPressureSolver Then
                                .IntegralCheckValveClosed = False
                                JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                            End If
                        End If
                    End If
                End With
                ' This runs after the check valve logic so that a closed valve imposes zero flow.
                UpdateData_KnownFlow(jct, Q, False, 0, 0, False, True)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then PumpVaporCalculations(jct, 0, Upipe2, Dpipe2, CP1, CM2, BP1, BM2, CurrentTime)
                ' This stores the flow actually imposed, including the zero from a closed valve.
                JctObj(jct).JPump.LastPumpFlow = Q
            Case PumpCommon.TransWhatIfSpecialCondition.StaticHead
                GetConnectingPipeSectionNums(jct, Upipe2, Usec2, Dpipe2, Dsec2)
                Q = 0.0!
                UpdateData_KnownFlow(jct, Q, False, 0, 0, False, False)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    If JctObj(jct).JPump.SubmergedPump Then Upipe2 = 0 'force to use Dv to calc
                    KnownFlowJctVaporCalculations(jct, Q, Upipe2, Usec2, Dpipe2, Dsec2)
                End If
                JctObj(jct).JPump.LastPumpFlow = Q
        End Select
    End Sub

    Friend Function PartiallyFullPipeConnectedToJct(ByRef JctIndex As Integer, Optional ByRef JctMustBeAtUpperElev As Boolean = False, Optional ByRef JctMustBeAtLowerElev As Boolean = False) As Boolean

        'Returns True if the junction has a partially full or empty pipe connected to it (but not one that it crosses at the high point
        'If the junction number is the upper end of the partially full pipe then returns True only if FromEndAtUpperElev is True
        'If the junction number is the lower end of the partially full pipe then returns True only if FromEndAtUpperElev is False
        'If FromEndAtUpperElev is set and the JxnNum is not the partially full pipe then it returns False

        If PipesSupportPartiallyFull = False Then Return False
        PartiallyFullPipeConnectedToJct = False
        With JctObj(JctIndex)
            ' This depends on enum order. Statuses at or below FlIPartiallyFull give False, and
            ' anything beyond counts. If both elevation flags are set, the upper one wins.
            If .PartialConnectedPipeStatus <= Pipe.ePartialPipeStatus.FlIPartiallyFull Then
                PartiallyFullPipeConnectedToJct = False
                Exit Function
            Else
                If JctMustBeAtUpperElev Then
                    If JctIndex = PipeObj(.PartialPipeIndex).JctIndexHighElevation Then
                        PartiallyFullPipeConnectedToJct = True
                    Else
                        PartiallyFullPipeConnectedToJct = False
                    End If
                ElseIf JctMustBeAtLowerElev Then
                    If JctIndex = PipeObj(.PartialPipeIndex).JctIndexLowElevation Then
                        PartiallyFullPipeConnectedToJct = True
                    Else
                        PartiallyFullPipeConnectedToJct = False
                    End If
                Else
                    PartiallyFullPipeConnectedToJct = True
                End If
            End If
        End With
    End Function

    Private Sub dbgPipeDrain(ByRef CurrentTime As Single, Optional ByRef CreateFile As Boolean = False)
    End Sub

    ''' <summary>
    ''' Unlike PartiallyFullPipeConnectedToJct, this does not test PipesSupportPartiallyFull. It
    ''' counts only statuses at or above Empty, and the upper elevation flag wins over the lower.
    ''' </summary>
    Friend Function EmptyPipeConnectedToJct(ByRef JctIndex As Integer, Optional ByRef JctMustBeAtUpperElev As Boolean = False, Optional ByRef JctMustBeAtLowerElev As Boolean = False) As Boolean

        'Returns True If the junction has an empty pipe connected to it (but not one that it crosses at the high point)
        'If the junction number is the upper end of the partially full pipe then returns True only if FromEndAtUpperElev is True
        'If the junction number is the lower end of the partially full pipe then returns True only if FromEndAtUpperElev is False
        'If FromEndAtUpperElev is set And the JxnNum is Not the partially full pipe then it returns false

        EmptyPipeConnectedToJct = False
        With JctObj(JctIndex)
            If .PartialConnectedPipeStatus < Pipe.ePartialPipeStatus.Empty Then
                EmptyPipeConnectedToJct = False
            Else
                If JctMustBeAtUpperElev Then
                    If JctIndex = PipeObj(.PartialPipeIndex).JctIndexHighElevation Then
                        EmptyPipeConnectedToJct = True
                    Else
                        EmptyPipeConnectedToJct = False
                    End If
                ElseIf JctMustBeAtLowerElev Then
                    If JctIndex = PipeObj(.PartialPipeIndex).JctIndexLowElevation Then
                        EmptyPipeConnectedToJct = True
                    Else
                        EmptyPipeConnectedToJct = False
                    End If
                Else
                    EmptyPipeConnectedToJct = True
                End If
            End If
        End With
    End Function

    Friend Function GetTotalGasBubbleRecords() As Integer
        'get the number of records in the gas bubble results block for the out file
        Dim kb As GasBubble
        ' The count is a base of 2, plus 2 per bubble, plus 5 per segment. Two bubbles with 1 and
        ' 3 segments give 2 + 7 + 17 = 26.
        GetTotalGasBubbleRecords = 2
        For Each kb In GasBubbleObject
            GetTotalGasBubbleRecords += 2 'mult gas bubble Flags
            ' The 5 per segment must match the five values read per segment in
            ' GetAllGasBubbleObjsForStep.
            GetTotalGasBubbleRecords += 5 * kb.NumGasSegments 'PN id, PS Start and end cut, and 2 gas heights for each gas Segment
        Next
    End Function

    Friend Function GetNumGasBubbles() As Integer
        Return GasBubbleObject.Count
    End Function

    Friend Sub GetBubbleInfoForOutFile(ByVal GBNumber As Integer, ByRef GBID As Integer, ByRef NumSegments As Integer, ByRef GasBubbleInfo As List(Of Single))
        Dim thisBubbleInfo As List(Of Single)
        ' GBNumber is a zero-based position in GasBubbleObject, not a bubble ID.
        Dim GB As GasBubble = GasBubbleObject(GBNumber)
        GBID = GB.Bubble_ID
        NumSegments = GB.NumGasSegments
        ' The output list is replaced, not appended to. Segment values are flattened in segment
        ' order.
        GasBubbleInfo = New List(Of Single)
        For i As Integer = 0 To GB.NumGasSegments - 1
            thisBubbleInfo = Nothing
            GB.GetGasSegInfoForOutFile(i, thisBubbleInfo)
            GasBubbleInfo.AddRange(thisBubbleInfo)
        Next
        GB = Nothing
    End Sub

    Public Sub GetAllGasBubbleObjsForStep(TimeStep As Integer, ByRef GasBubbleList As List(Of GasBubble))
        ' Any exception ends the read silently. Bubbles already added stay in GasBubbleList, which
        ' must exist before the call and is appended to.
        Try
            Dim NumBubbles As Integer = TransOutFile.GetNumGasBubblesForTimeStep(TimeStep)
            ' Bubble numbers here run from 1, unlike the zero-based GBNumber in
            ' GetBubbleInfoForOutFile.
            For i As Integer = 1 To NumBubbles
                'create a new gas bubble
                Dim bubbleInfo As New List(Of Single)
                Dim bubbleSegs As New List(Of GasBubble.GasSegment)
                Dim bubbleid As Integer
                Dim NumSegs As Integer
                TransOutFile.GetGasBubbleInfoForTimeStep(TimeStep, i, bubbleid, NumSegs, bubbleInfo)
                Dim countSegs As Integer = 0
                ' bubbleInfo is flat, with five values per segment: pipe tag, start cut, end cut,
                ' up height and down height. The tag is mapped to a pipe index before the segment
                ' is built.
                For j As Integer = 1 To NumSegs
                    Dim upPipe As Integer = CInt(bubbleInfo(countSegs))
                    Dim startCut As Single = bubbleInfo(countSegs + 1)
                    Dim endcut As Single = bubbleInfo(countSegs + 2)
                    Dim UpHeight As Single = bubbleInfo(countSegs + 3)
                    Dim DnHeight As Single = bubbleInfo(countSegs + 4)
                    countSegs += 5
                    Dim gs As New GasBubble.GasSegment(PipeIndexFromTag(upPipe), startCut, endcut, UpHeight, DnHeight)
                    bubbleSegs.Add(gs)
                Next
                Dim tgb As New GasBubble(bubbleid, bubbleSegs)
                GasBubbleList.Add(tgb)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub JctCalcEmptyPipe(ByRef jct As Integer, Optional ByRef GetJctFlowRate As Boolean = False, Optional ByRef JctFlowRate As Double = 0.0#)

        Dim DPipe As Integer, Jx As Integer, P As Double

        ' PartialPipeIndex is the empty pipe. The junction takes that pipe's moving-boundary
        ' pressure so both sides agree.
        DPipe = JctObj(jct).PartialPipeIndex

        'this is the value computed by CalcEmptySection... we need to set the junction pressure to be the same
        P = PipeObj(DPipe).PressureAtMovingBoundary

        UpdateData_KnownPressure(jct, P, True, 0, False, True, False, 0, 0, 0, 0, Nothing)
        'for adjacent junctions still need to calculate the flowrate in the junction along this pipe
        If GetJctFlowRate Then
            With JctObj(jct)
                ' The empty pipe's own connection sign picks which of its ends, the one at this
                ' junction, is read.
                For Jx = 1 To .NumberOfPipes
                    If .PipeIndex(Jx) = DPipe Then
                        If .PipeIndexSigned(Jx) > 0 Then
                            With PipeObj(DPipe)
                                'flow at downstream end
                                JctFlowRate = .FlowDnSecNew(.NSections)
                            End With
                        Else
                            With PipeObj(DPipe)
                                'flow at upstream end
                                JctFlowRate = .FlowUpSecNew(0)
                            End With
                        End If
                        Exit For
                    End If
                Next
            End With
        End If
    End Sub

    Friend Function GetFlowIntoJct(ByVal jct As Integer, Optional ByVal localpipe As Integer = 0) As Double
        'used to get the total inflow at a junction used when a flow or flow event
        'is used at the junction to adjust results (only from the junction and not the pipe)
        'return the sum of flow from all connected pipes 
        'if localpipe >0 then return only the total flow from that pipe connected to the junction
        Dim Jx, DPipe As Integer
        Dim Dsec As Long
        GetFlowIntoJct = 0.0#
        Dim PJx1, PJx2 As Integer
        ' localpipe is a pipe index. It is converted to this junction's connection slot, so the
        ' loop runs once.
        If localpipe = 0 Then
            PJx1 = 1
            PJx2 = JctObj(jct).NumberOfPipes
        Else
            'if local pipe is non zero then just get that flow adjustment
            PJx1 = JctObj(jct).GetPipeConnectIndexFromPipeIndex(localpipe)
            PJx2 = PJx1
        End If
        With JctObj(jct)
            For Jx = PJx1 To PJx2
                DPipe = .PipeIndex(Jx)
                ' A positive signed index reads the pipe's last section at its downstream end.
                ' Otherwise section 0 at the upstream end is read.
                If .PipeIndexSigned(Jx) > 0 Then
                    With PipeObj(DPipe)
                        ' Pipes whose status is beyond FlIPartiallyFull, such as empty ones, add
                        ' nothing to the sum.
                        If .PartialPipeStatus <= Pipe.ePartialPipeStatus.FlIPartiallyFull Then
                            'flow at downstream end
                            Dsec = .NSections
                            GetFlowIntoJct += .FlowDnSecNew(Dsec)
                        End If
                    End With

                Else
                    With PipeObj(DPipe)
                        If .PartialPipeStatus <= Pipe.ePartialPipeStatus.FlIPartiallyFull Then
                            'flow at upstream end
                            Dsec = 0
                            GetFlowIntoJct += .FlowUpSecNew(Dsec)
                        End If
                    End With
                End If
            Next Jx
        End With
    End Function

End Module
