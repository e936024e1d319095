' Solves the junction connector links of the transient solver with a damped Newton iteration, and
' dispatches ordinary junctions to their boundary calculations. For each link, UpdateConnectors
' packs connector values and flows from the pipes into a guess vector. CalcFlowErrorsForGuess
' turns that guess into residuals by loading pipe characteristic constants and running
' RunStandardBoundary on each junction of the link. UpdateConnectors then builds a
' finite-difference Jacobian and gets each step from SolveAugmentedMatrix. Failures travel through
' the shared TransientSolverError value, which UpdateConnectors checks after every evaluation.
' CheckWeirOverflowTransient separately scans saved weir results for overflow and posts messages.
Option Strict Off
Option Explicit On

Imports System.Math

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Solves each connector link in turn by Newton iteration on the link's unknowns, then writes
    ''' the solved values back to the pipes. On failure it sets TransientSolverError and returns at
    ''' once, so later links are not solved this step.
    ''' </summary>
    Private Sub UpdateConnectors(ByVal CurrentTime As Single, ByVal CurrentStep As Long)
        Try
            Dim PipeIndex As Integer
            ' Forward-difference step added to one unknown at a time when building the Jacobian;
            ' the same absolute step is used for pressures and flows.
            Dim DeltaX As Double = 0.01
            Dim I As Integer

            For JunctionConnectorCount = 0 To ConnectorLinks.Count - 1
                ' Guess layout: entries 0 to ConnectorCount-1 hold each connector pipe's
                ' ConnectorPressure, and the remaining entries hold ConnectorMassFlow values.
                Dim Guess() As Double = New Double(ConnectorLinks(JunctionConnectorCount).NumberOfVariables - 1) {}
                For I = 0 To ConnectorLinks(JunctionConnectorCount).ConnectorCount - 1
                    PipeIndex = ConnectorLinks(JunctionConnectorCount).PipeIndicies(I)
                    Guess(I) = PipeObj(PipeIndex).ConnectorPressure
                Next
                ' There are NumberOfVariables minus ConnectorCount flow unknowns, read from pipes
                ' 0, 1, ... of the link in PipeIndicies order.
                For I = 0 To ConnectorLinks(JunctionConnectorCount).NumberOfVariables - ConnectorLinks(JunctionConnectorCount).ConnectorCount - 1
                    PipeIndex = ConnectorLinks(JunctionConnectorCount).PipeIndicies(I)
                    Guess(ConnectorLinks(JunctionConnectorCount).ConnectorCount + I) = PipeObj(PipeIndex).ConnectorMassFlow
                Next

                ' Solve a matrix
                Dim JAC(,) As Double = New Double(ConnectorLinks(JunctionConnectorCount).NumberOfVariables - 1, ConnectorLinks(JunctionConnectorCount).NumberOfVariables) {}
                Dim Funct() As Double
                Dim GuessPlusDeltaX() As Double
                ' Convergence means the largest absolute residual falls below NewtonEPS. Each
                ' failed attempt multiplies NewtonEPS by Factor, so the attempts use 0.001, 0.01
                ' and 0.1 before giving up after MaxTries + 1 = 3 attempts.
                Dim NewtonEPS As Double = 0.001
                Dim Iteration As Integer = 0
                Dim MaxIteration As Integer = 5000
                Dim NewtonFlag As Boolean = False
                Dim Tries As Integer = 0
                Dim MaxTries As Integer = 2
                Dim Factor As Double = 10.0
                Dim OutsideBoundLimit As Boolean = True
                ' Each component of the Newton step is clipped to plus or minus BoundLimit; for
                ' example, a step of 40 becomes 25 and a step of -30 becomes -25.
                Dim BoundLimit As Double = 25.0

                ' Outer retry loop. The guess is not reset between tries, so a looser tolerance
                ' continues from where the previous attempt stopped.
                Do
                    Iteration = 0
                    Dim StepDamping As Double = 1.0
                    Do
                        Iteration += 1
                        ' Damping schedule: steps are unscaled for the first 499 iterations and
                        ' enlarged to 1.5 at iteration 500. After that they are multiplied by 0.9
                        ' every further 500 iterations, giving 1.35 at 1000 and 1.215 at 1500.
                        If Iteration = 500 Then
                            StepDamping = 1.5
                        ElseIf Iteration > 10000 Then
                            If Iteration Mod 500 = 0 Then StepDamping *= 0.5
                        ElseIf Iteration > 500 Then
                            If Iteration Mod 500 = 0 Then StepDamping *= 0.9
                        End If
                        ' Residuals for the current guess. This call also loads pipe constants and
                        ' runs the link's junction boundaries, so on a converged exit the most
                        ' recent evaluation used the accepted guess.
                        Funct = CalcFlowErrorsForGuess(Guess, ConnectorLinks(JunctionConnectorCount), CurrentTime, CurrentStep)
                        ' A boundary failure inside the evaluation returns Nothing for Funct, so
                        ' return before Funct is read.
                        If TransientSolverError <> SolverErrorEnum.TRANSIENT_NONE Then Return
                        ' Infinity norm of the residuals. A NaN forces the failure branch, because
                        ' a comparison with NaN is always false.
                        Dim Norm As Double = 0
                        For Each P As Double In Funct
                            If Double.IsNaN(P) Then Norm = Double.NaN : Exit For
                            If Abs(P) > Norm Then Norm = Abs(P)
                        Next
                        If Norm < NewtonEPS Then
                            NewtonFlag = True
                            Exit Do
                        ElseIf Double.IsNaN(Norm) OrElse Iteration > MaxIteration Then
                            NewtonFlag = False
                            Exit Do
                        End If

                        For I = 0 To Guess.Length - 1
                            Guess(I) += DeltaX
                            GuessPlusDeltaX = CalcFlowErrorsForGuess(Guess, ConnectorLinks(JunctionConnectorCount), CurrentTime, CurrentStep)
                            ' The error is already set, so the solve is skipped and control jumps
                            ' to the exit check; the perturbed entry stays in Guess.
                            If TransientSolverError <> SolverErrorEnum.TRANSIENT_NONE Then GoTo Done
                            Guess(I) -= DeltaX
                            For K = 0 To Guess.Length - 1
                                JAC(K, I) = (GuessPlusDeltaX(K) - Funct(K)) / DeltaX
                            Next
                        Next
                        ' Negating F sets up J * dx = -F, the Newton correction.
                        For I = 0 To Funct.Length - 1
                            Funct(I) = -Funct(I)
                        Next
                        ' Migrate function data into Jacobian
                        For I = 0 To Guess.Length - 1
                            ' Column NumberOfVariables of JAC is the augmented right-hand side; it
                            ' is overwritten every iteration together with the Jacobian columns.
                            JAC(I, ConnectorLinks(JunctionConnectorCount).NumberOfVariables) = Funct(I)
                        Next

                        Try
                            ' A False result means the system is singular, which ends this attempt
                            ' as not converged; otherwise the last column of JAC now holds dx.
                            If Not SolveAugmentedMatrix(JAC) Then
                                NewtonFlag = False
                                Exit Do
                            End If
                        Catch ex As Exception
                            ' Exceptions from the solver break into an attached debugger and
                            ' propagate to the outer handler, which records a connector error.
                            Debugger.Break()
                            Throw ex
                        End Try

                        ' Solve Jacobian and Function matrix

                        ' Update solution
                        Dim delta As Double
                        For I = 0 To ConnectorLinks(JunctionConnectorCount).NumberOfVariables - 1
                            ' Damped step: with StepDamping 1.5 and a solved dx of 20, the raw
                            ' step is 30, which is then clipped to 25 below.
                            delta = StepDamping * JAC(I, ConnectorLinks(JunctionConnectorCount).NumberOfVariables)

                            If OutsideBoundLimit Then
                                If Abs(delta) > BoundLimit Then
                                    delta = BoundLimit * Sign(delta)
                                End If
                            End If

                            Guess(I) += delta
                            If Double.IsNaN(Guess(I)) Or Double.IsInfinity(Guess(I)) Then Debugger.Break()
                        Next
                    Loop
' Reached either when the inner loop ends normally or by GoTo when a perturbed evaluation failed.
Done:
                    If TransientSolverError <> SolverErrorEnum.TRANSIENT_NONE Then Exit Do

                    ' The tolerance is loosened and the iteration restarted only when the attempt
                    ' did not converge and tries remain.
                    If NewtonFlag Then Exit Do
                    Tries += 1
                    If Tries > MaxTries Then Exit Do
                    NewtonEPS *= Factor
                Loop

                ' Accumulates signed flows for BranchAllConnectors so that the last pipe's flow
                ' closes the mass balance. CalcFlowErrorsForGuess applies the same rule while
                ' iterating.
                Dim netMassFlow As Double = 0.0R
                ' Results are written back even when the iteration failed, so the pipes carry the
                ' last guess before the error is raised below.
                For I = 0 To ConnectorLinks(JunctionConnectorCount).ConnectorCount - 1
                    Dim PipeIdx As Integer = ConnectorLinks(JunctionConnectorCount).PipeIndicies(I)
                    PipeObj(PipeIdx).ConnectorPressure = Guess(I)
                    Select Case ConnectorLinks(JunctionConnectorCount).LinkType
                        Case ConnectorLink.ConnectorLinkTypes.Series
                            ' A Series link shares one flow unknown across all of its connector
                            ' pipes.
                            PipeObj(PipeIdx).ConnectorMassFlow = Guess(ConnectorLinks(JunctionConnectorCount).ConnectorCount)
                        Case ConnectorLink.ConnectorLinkTypes.BranchMixed
                            ' A BranchMixed link gives each pipe its own flow unknown, stored
                            ' after the pressures.
                            PipeObj(PipeIdx).ConnectorMassFlow = Guess(I + ConnectorLinks(JunctionConnectorCount).ConnectorCount)
                        Case ConnectorLink.ConnectorLinkTypes.BranchAllConnectors
                            Dim BranchJctIndex As Integer = ConnectorLinks(JunctionConnectorCount).InternalBranchJcts(0)
                            Dim JctSide As Integer = -1
                            ' A positive result from GetPipeSectionAtEnd marks the pipe as
                            ' outflow, which decides the sign of its contribution to netMassFlow.
                            Dim OutFlow As Boolean = GetPipeSectionAtEnd(BranchJctIndex, PipeIdx, JctSide) > 0
                            ' Example: pipe 0 with outflow 2.0 and pipe 1 with inflow 0.5 give
                            ' netMassFlow 1.5. The last pipe then gets -1.5 if it is outflow or
                            ' 1.5 if it is inflow, so the signed sum over all three pipes is zero.
                            If I < ConnectorLinks(JunctionConnectorCount).ConnectorCount - 1 Then
                                PipeObj(PipeIdx).ConnectorMassFlow = Guess(I + ConnectorLinks(JunctionConnectorCount).ConnectorCount)
                                If OutFlow Then
                                    netMassFlow += PipeObj(PipeIdx).ConnectorMassFlow
                                Else
                                    netMassFlow -= PipeObj(PipeIdx).ConnectorMassFlow
                                End If
                            Else
                                'This is the last connected pipe, need to set flow up
                                If OutFlow Then
                                    'only set the upstream flow, the downstream flow will look after itself
                                    PipeObj(PipeIdx).ConnectorMassFlow = -netMassFlow
                                Else
                                    PipeObj(PipeIdx).ConnectorMassFlow = netMassFlow
                                End If
                            End If
                        Case Else
                            Debug.Assert(False)
                    End Select
                Next

                ' Failure is reported after the write-back, naming the link's first pipe as the
                ' object in error.
                If Not NewtonFlag Then
                    Debugger.Break()
                    TransientSolverError = SolverErrorEnum.TRANSIENT_JUNCTION_CONNECTOR_ERROR
                    TransientSolverErrorObjID = ConnectorLinks(JunctionConnectorCount).PipeIndicies(0)
                    Return
                End If
            Next
        Catch ex As Exception
            ' Any exception, including one rethrown from the matrix solve, becomes a connector
            ' error without an object ID being set.
            Debugger.Break()
            TransientSolverError = SolverErrorEnum.TRANSIENT_JUNCTION_CONNECTOR_ERROR
        End Try
    End Sub

    ''' <summary>
    ''' Solves, in place, the square system held in the first n columns, with the right-hand side in
    ''' column n. On True the last column holds the solution and the left block is reduced to the
    ''' identity. On False the system is singular and M is left partly reduced.
    ''' </summary>
    Public Function SolveAugmentedMatrix(M As Double(,)) As Boolean
        ' M should be a matrix having n rows and n + 1 columns

        Dim n As Integer = M.GetUpperBound(0) + 1

        ' Shape check: a 3 x 4 matrix has Length 12 = 3 * 4, and any other second dimension fails.
        If (M Is Nothing) _
            OrElse (M.Length <> n * (n + 1)) Then
            Throw New ArgumentException("The algorithm must be provided with a (n x n+1) matrix.")
        End If

        If n < 1 Then
            Throw New ArgumentException("The matrix must at least have one row.")
        End If

        ' Forward solve
        For k As Integer = 0 To n - 2
            ' This pivot pass runs once, before elimination, and only replaces zero diagonal
            ' entries. It swaps in the first lower row with a nonzero entry in that column,
            ' right-hand side included. Zeros that appear later, during elimination, are caught in
            ' the back solve.
            If M(k, k) = 0 Then
                Dim i_max As Integer = k + 1
                While i_max < n AndAlso M(i_max, k) = 0
                    i_max += 1
                End While

                If i_max < n AndAlso M(i_max, k) <> 0 Then
                    ' swap rows i_max and i
                    Dim temp() As Double = New Double(n) {}
                    For i As Integer = 0 To n
                        temp(i) = M(i_max, i)
                        M(i_max, i) = M(k, i)
                        M(k, i) = temp(i)
                    Next
                Else
                    'The matrix is singular
                    Return False
                End If
            End If
        Next

        ' Fraction-free elimination: row i becomes row i times M(k,k) minus row k times M(i,k),
        ' which zeros column k without any division. Example: row k = [2, 1 | 3] and row i = [4, 5
        ' | 6] give [0, 6 | 0]. Rows are scaled rather than normalised, so entries can grow with
        ' n.
        For k As Integer = 0 To n - 2
            For i As Integer = k + 1 To n - 1
                Dim c1 As Double = M(k, k)
                Dim c2 As Double = M(i, k)
                For j As Integer = 0 To n
                    M(i, j) = M(i, j) * c1 - M(k, j) * c2
                Next
            Next
        Next

        ' Backward solve
        For i As Integer = n - 1 To 0 Step -1
            ' Back solve from the bottom row up: scale row i so its diagonal is 1, then subtract
            ' its solved value from the right-hand side of every row above and zero that column
            ' entry. A zero diagonal means the system is singular.
            Dim c As Double = M(i, i)
            If c = 0 Then Return False
            For j As Integer = 0 To n
                M(i, j) = M(i, j) / c
            Next
            For j As Integer = 0 To i - 1
                M(j, n) -= M(j, i) * M(i, n)
                M(j, i) = 0.0R
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Maps a guess onto the link's pipes, runs the boundary calculations of the link's junctions,
    ''' and returns one flow residual per unknown. If a boundary calculation fails, it sets
    ''' TransientSolverError and returns Nothing.
    ''' </summary>
    Private Function CalcFlowErrorsForGuess(ByVal Guess() As Double, ByVal Link As ConnectorLink, ByVal CurrentTime As Single, ByVal CurrentStep As Long) As Double()
        Dim PipeIndex As Integer
        Dim I As Integer
        Dim BranchJctIndex As Integer

        ' Two residuals per connector pipe, one at each end; the array is declared as Object, so
        ' the values are stored as boxed Doubles.
        Dim Errors(2 * Link.ConnectorCount - 1) As Object
        Dim Funct(Link.NumberOfVariables - 1) As Double
        Dim ConnectorMassFlows(Link.ConnectorCount - 1) As Double
        Dim PipeMassFlows(Link.ConnectorCount - 1) As Double

        Dim Outflow As Boolean

        Dim netMassFlow As Double = 0.0R

        If Link.LinkType = ConnectorLink.ConnectorLinkTypes.BranchAllConnectors Then
            BranchJctIndex = Link.InternalBranchJcts(0)
        End If
        For I = 0 To Link.ConnectorCount - 1


            ' ConnectorMassFlows takes the first ConnectorCount guess entries, the slots that
            ' UpdateConnectors loads from ConnectorPressure.
            ConnectorMassFlows(I) = Guess(I)
            ' Pipe flow follows the same per-link-type layout that UpdateConnectors uses when
            ' writing results back.
            If Link.LinkType = ConnectorLink.ConnectorLinkTypes.Series Then
                PipeMassFlows(I) = Guess(Link.ConnectorCount)
            ElseIf Link.LinkType = ConnectorLink.ConnectorLinkTypes.BranchMixed Then
                PipeMassFlows(I) = Guess(I + Link.ConnectorCount)
            ElseIf Link.LinkType = ConnectorLink.ConnectorLinkTypes.BranchAllConnectors Then
                PipeIndex = Link.PipeIndicies(I)
                Dim JctSide As Integer = -1   'Need to find out which side of the center branch point this is, tells us whether or not to invert the flow
                Outflow = GetPipeSectionAtEnd(BranchJctIndex, PipeIndex, JctSide) > 0
                If I < Link.ConnectorCount - 1 Then
                    PipeMassFlows(I) = Guess(I + Link.ConnectorCount)
                    If Outflow Then
                        netMassFlow += PipeMassFlows(I)
                    Else
                        netMassFlow -= PipeMassFlows(I)
                    End If
                Else
                    'This is the last connected pipe, need to set flow up
                    If Outflow Then
                        'only set the upstream flow, the downstream flow will look after itself
                        PipeMassFlows(I) = -netMassFlow
                    Else
                        PipeMassFlows(I) = netMassFlow
                    End If
                End If
            Else
                Debug.Assert(False)
            End If

        Next

        For J = 0 To Link.ConnectorCount - 1
            Dim CAO As Double = 0.5
            ' With CAO 0.5, f1 + F4 equals twice the connector value and f1 - F4 equals the pipe
            ' flow; for example, values 100 and 4 give f1 = 102 and F4 = 98.
            Dim f1 As Double = ConnectorMassFlows(J) + CAO * PipeMassFlows(J)
            Dim F4 As Double = ConnectorMassFlows(J) - CAO * PipeMassFlows(J)
            PipeObj(Link.PipeIndicies(J)).SetCharacteristicConstants(f1, F4, CAO, CAO, 1, 0)
        Next

        For I = 0 To Link.JunctionCount - 1
            ' Each junction of the link runs with UpdateLastStepVals False. This function itself
            ' runs once per Newton iteration plus once per Jacobian column.
            RunStandardBoundary(Link.JctIndicies(I), CurrentTime, CurrentStep, UpdateLastStepVals:=False)
            If TransientSolverError <> SolverErrorEnum.TRANSIENT_NONE Then
                ' Any boundary error is recast as a connector error. The jump skips assigning the
                ' result, so the function returns Nothing.
                TransientSolverError = SolverErrorEnum.TRANSIENT_JUNCTION_CONNECTOR_ERROR
                GoTo CleanUp
            End If
        Next

        ' Residuals compare the guessed pipe flow with FlowUpSecNew(0) and FlowDnSecNew(1) as
        ' computed by the boundary routines, giving entries 2I and 2I+1 for pipe I.
        For I = 0 To Link.ConnectorCount - 1
            'Mass continuity rule. Taken as difference of estimated and calculated flow values
            Errors(2 * I) = PipeMassFlows(I) - PipeObj(Link.PipeIndicies(I)).FlowUpSecNew(0)
            Errors(2 * I + 1) = PipeMassFlows(I) - PipeObj(Link.PipeIndicies(I)).FlowDnSecNew(1)
        Next

        Select Case Link.LinkType
            Case ConnectorLink.ConnectorLinkTypes.Series
                'In this case the true variables are: 2 pipe flows: the first and the last
                Dim SeenJctIndices As New List(Of Integer)
                Dim NewConnectorFlows As New List(Of Double)
                ' Series: keeps only the first residual seen for each junction at a pipe end,
                ' using end 1 for even J and end 2 for odd J. Example: pipes P0 from A to B and P1
                ' from B to C give A, B, C, and P1's residual at B is dropped. Funct then takes
                ' the first NumberOfVariables kept values.
                For J = 0 To Errors.Length - 1
                    PipeIndex = Link.PipeIndicies(J \ 2)
                    Dim JctID As Integer = PipeObj(PipeIndex).JctIndexAtPipeEnd(J Mod 2 + 1)
                    If Not SeenJctIndices.Contains(JctID) Then
                        SeenJctIndices.Add(JctID)
                        NewConnectorFlows.Add(Errors(J))
                    End If
                Next
                For J = 0 To Funct.Length - 1
                    Funct(J) = NewConnectorFlows(J)
                Next

            Case ConnectorLink.ConnectorLinkTypes.BranchMixed, ConnectorLink.ConnectorLinkTypes.BranchAllConnectors
                'In this case the true variables are: mass flow into connector, N pipe flows
                For J = 0 To Funct.Length - 1
                    ' Branch links take the first NumberOfVariables residuals in order, that is,
                    ' both end residuals of the leading pipes.
                    Funct(J) = Errors(J)
                Next
            Case Else
                Throw New NotImplementedException
        End Select


        CalcFlowErrorsForGuess = Funct

CleanUp:
    End Function

    Private Sub RunStandardBoundary(ByVal JctIndex As Integer, ByVal CurrentTime As Single, ByVal CurrentStep As Long, Optional UpdateLastStepVals As Boolean = True)
        'Runs the standard set of boundary conditions at a given time. Assumes that control logic and status of all other components
        'is in a consistent state for the time step (e.g. valve position calculated, or boundary status set for the time)
        'NOTE: This routine does not handle junctions of type JctTypeConnector, JctTypeConnector is handled separately in the connector links
        Dim J As JunctionCommon
        ' The module-wide flag carries this call's choice while the junction routine runs, and it
        ' is set back to True at the end.
        SolverTransient_Mod.UpdateLastStepVals = UpdateLastStepVals

        J = JctObj(JctIndex)

        ' Under the filling-draining model, a drained junction is held at its gas pressure instead
        ' of running its type-specific calculation.
        If ComponentData.TransientControl.CavitationModel = cavitationModelEnum.cavitationModelFillingDraining _
            AndAlso J.FillingDrainingIsJunctionDrained Then
            'Some JCTs need to be checked for the drained condition to ensure that G
            'random values are not calculated

            UpdateData_KnownPressure(JctIndex, J.FillingDrainingGasPressure, True, 0, False, True, False, 0, 0, 0, 0, Nothing)

            Select Case J.JctType
                Case JunctionTypeEnum.JctTypeReservoir, JunctionTypeEnum.JctTypeFlowKnown, JunctionTypeEnum.JctTypePump, JunctionTypeEnum.JctTypeGasAccumulator,
                     JunctionTypeEnum.JctTypeLiquidAccumulator, JunctionTypeEnum.JctTypeSurgeTank, JunctionTypeEnum.JctTypeWeir, JunctionTypeEnum.JctTypeTurbine
                    'These junctions don't allow mass to enter the network because the gas phase will flow to the network
                    FillingDrainingWarningJunctionIndices.Add(JctIndex)
            End Select
        Else
            ' Otherwise the junction is dispatched by type. Several types fall back to DeadEndCalc
            ' for one pipe, or to BranchCalc for more, when SpecialCondition is nonzero.
            Select Case J.JctType
                Case JunctionTypeEnum.JctTypeAir
                    If J.SpecialCondition = 0 Then
                        If CurrentStep = 0 And JctObj(JctIndex).JAirValve.Zone <> 0 Then
                            'Normal operating Airbox at beginning of simulation should have been initialized by GetTransientData()
                        Else
                            AirValveCalc(JctIndex, CurrentTime)
                        End If
                    Else    'Permanently closed, only let air out
                        If J.NumberOfPipes = 1 Then
                            DeadEndCalc(JctIndex)
                        Else
                            BranchCalc(JctIndex, CurrentTime)
                        End If
                    End If
                Case JunctionTypeEnum.JctTypeAreaChange
                    AreaChangeCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeBranch
                    BranchCalc(JctIndex, CurrentTime)
                Case JunctionTypeEnum.JctTypeCheckValve
                    CheckValveCalc(JctIndex, CurrentTime)
                Case JunctionTypeEnum.JctTypeControl
                    With J
                        ' Order matters here: SpecialCondition 6, then 1, then 2 at step 0 take
                        ' precedence over the override and normal control logic.
                        If .SpecialCondition = 6 Then    'If we have a permanently closed control valve then calculate as if it were a ValveJct.
                            ValveCalc(JctIndex, CurrentTime, True)
                        ElseIf .SpecialCondition = 1 Then 'PermanentlyClosed
                            PermanentlyClosedTwoPipeJct(JctIndex)
                            JctObj(JctIndex).JControlValve.LastCv = 0.0!
                        ElseIf .SpecialCondition = 2 And CurrentStep = 0 Then
                            'The test case was to initialize a valve as closed to see if flow would start to flow after it was opened
                            'It messed up the results with the valve acting as a dead end because the valve was full open after the first step
                            ValveCalc(JctIndex, CurrentTime, True)
                        Else
                            Dim CVStateChanged As Boolean
                            Dim FlowResistanceMessage As String
                            ' The override check runs before OverrideState is tested, so the
                            ' branch below acts on whatever state that check leaves.
                            If .JControlValve.OverrideFunction <> cvoverrideFunctionEnum.cvoverrideFunctionNone Then
                                CVStateChanged = True
                                CheckCVOverrideStateChange(JctIndex, CurrentTime, CVStateChanged, FlowResistanceMessage)
                            End If
                            If .JControlValve.OverrideState = cvoverrideStateEnum.cvoverrideStateOverrideActive Then
                                Select Case .JControlValve.OverrideFunction
                                    Case cvoverrideFunctionEnum.cvoverrideFunctionHighPressure, cvoverrideFunctionEnum.cvoverrideFunctionLowPressure
                                        ControlValvePressureCalc(JctIndex, CurrentTime)
                                    Case cvoverrideFunctionEnum.cvoverrideFunctionHighFlow
                                        ControlValveFCVCalc(JctIndex, CurrentTime)
                                End Select
                            ElseIf .JControlValve.TransientState = 10 Then
                                ValveCalc(JctIndex, CurrentTime, True)
                            Else
                                Select Case .JControlValve.ValveType
                                    Case 0 To 2
                                        ControlValveCalc(JctIndex, CurrentTime)
                                    Case 3
                                        ControlValvePDCVCalc(JctIndex, CurrentTime)
                                End Select
                            End If
                        End If
                    End With
                Case JunctionTypeEnum.JctTypeConsumer 'CurrentDemand
                    DeadEndCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeElbow
                    BendCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeFlowKnown
                    ' A TransientSpecialCondition above 1 treats the junction as an infinite pipe,
                    ' computed by InfinitePipeMethod 0 or 1.
                    If JctObj(JctIndex).JFlowKnown.TransientSpecialCondition <= 1 Then
                        Call FlowKnownCalc(JctIndex, CurrentTime)
                    Else
                        Dim InfinitePipeStep As Integer
                        Select Case InfinitePipeMethod
                            Case 0
                                InfinitePipeStep = CurrentStep
                                InfinitePipeCalc_New(JctIndex, InfinitePipeStep)
                                CurrentStep = InfinitePipeStep
                            Case 1
                                InfinitePipeCalc(JctIndex)
                        End Select
                    End If
                Case JunctionTypeEnum.JctTypeGasAccumulator
                    If J.SpecialCondition = 0 And Not J.JGasAccumulator.GACompletelyVented Then
                        GasAccumulatorCalc(JctIndex, CurrentTime)
                    Else    'Let the gas escape one way (one flow direction) the liquid can flow either way at a time
                        If J.NumberOfPipes = 1 Then
                            DeadEndCalc(JctIndex)
                        Else
                            BranchCalc(JctIndex, CurrentTime)
                        End If
                    End If
                Case JunctionTypeEnum.JctTypeGeneralComponent
                    GeneralComponentCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeLiquidAccumulator
                    If J.SpecialCondition = 0 Then
                        LiquidAccumulatorCalc(JctIndex)
                    Else
                        If J.NumberOfPipes = 1 Then
                            DeadEndCalc(JctIndex)
                        Else
                            BranchCalc(JctIndex, CurrentTime)
                        End If
                    End If
                Case JunctionTypeEnum.JctTypePump
                    If J.JPump.PumpCategory = PumpCategoryEnum.PumpCategoryTurbine Then
                        PumpAsTurbineCalc(JctIndex, CurrentTime)
                    ElseIf J.JPump.PumpType = PumpTypeEnum.PumpTypeReciprocating Then
                        ReciprocatingPumpCalc(JctIndex, CurrentTime)
                    Else
                        PumpCalc(JctIndex, CurrentTime)
                    End If
                Case JunctionTypeEnum.JctTypeTurbine
                    TurbineJctCalc(JctIndex, CurrentTime)
                Case JunctionTypeEnum.JctTypePressureKnown
                    If J.JPresKnown.TransientSpecialCondition <= 1 Then
                        PressureKnownCalc(JctIndex, CurrentTime)
                    Else
                        Dim InfinitePipeStep As Integer
                        Select Case InfinitePipeMethod
                            Case 0
                                InfinitePipeStep = CurrentStep
                                InfinitePipeCalc_New(JctIndex, InfinitePipeStep)
                                CurrentStep = InfinitePipeStep
                            Case 1
                                InfinitePipeCalc(JctIndex)
                        End Select
                    End If
                Case JunctionTypeEnum.JctTypeReliefValve
                    ReliefValveCalc(JctIndex, CurrentTime)
                Case JunctionTypeEnum.JctTypeReservoir
                    ReservoirCalc(JctIndex, CurrentTime)
                Case JunctionTypeEnum.JctTypeSprayDevice
                    ' A spray device runs its own calculation when SpecialCondition is 0, or when
                    ' transient data sets its transient special condition to 0 after time zero.
                    ' Otherwise it acts as a dead end or a branch.
                    If J.SpecialCondition = 0 Or (J.TransientDataExists And J.TransientSpecialCondition = 0 And CurrentTime > 0) Then
                        SprayCalc(JctIndex, CurrentTime)
                    ElseIf J.NumberOfPipes = 1 Then
                        DeadEndCalc(JctIndex)
                    Else
                        BranchCalc(JctIndex, CurrentTime)
                    End If
                Case JunctionTypeEnum.JctTypeSurgeTank
                    If J.SpecialCondition = 0 Then
                        If Not JctObj(JctIndex).JSurgeTank.DippingTubeUsed = True Then
                            SurgeTankCalc(JctIndex, CurrentTime)
                        Else
                            DippingTubeCalc(JctIndex, CurrentTime)
                        End If
                    Else    'Let the air escape one way
                        If J.NumberOfPipes = 1 Then
                            DeadEndCalc(JctIndex)
                        Else
                            BranchCalc(JctIndex, CurrentTime)
                        End If
                    End If
                Case JunctionTypeEnum.JctTypeTeeWye
                    TeeWyeCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeValve
                    ValveCalc(JctIndex, CurrentTime, False)
                Case JunctionTypeEnum.JctTypeVolumeBalance
                    VolumeBalanceCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeVenturi
                    VenturiCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeScreen
                    ScreenCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeOrifice
                    OrificeCalc(JctIndex)
                Case JunctionTypeEnum.JctTypeWeir
                    If J.SpecialCondition = 0 Then
                        WeirCalc(JctIndex, CurrentTime, DeltaTime, SolveMod.AllowExtrapolation)
                    Else
                        BranchCalc(JctIndex, CurrentTime)
                    End If
            End Select
        End If

        J = Nothing
        SolverTransient_Mod.UpdateLastStepVals = True
    End Sub

    ''' <summary>
    ''' Check if a Weir is overflowing and send a message
    ''' </summary>
    ''' <param name="CheckArchive">
    ''' False is used for normal operation. 
    ''' True opens the transient output file if it is not open yet and goes through the junctions by their own index.
    ''' </param>
    Friend Sub CheckWeirOverflowTransient(Optional ByVal CheckArchive As Boolean = False)
        Dim J As Integer    'The original index of a junction
        Dim Nominal As Integer  'The order it is processed in the solver routine. not that it can be different from the indicies in scripts etc
        Dim ObjectCount As Integer
        Dim FileIsOpen As Boolean

        Dim tstep As Long
        ' Nothing is done when the model has no weirs.
        If ComponentData.NumberOfComponentTypes(JunctionTypeEnum.JctTypeWeir) > 0 Then
            If CheckArchive Then
                ' Records whether the output file was already open, so that the end of the routine
                ' closes it only if it was opened here.
                FileIsOpen = TransOutFile.FileIsOpen
                TransOutFile.OpenFile(False, -1, False, False)
                ' Archive checks need the output file; if it cannot be opened, the routine returns
                ' without posting messages.
                If Not TransOutFile.FileIsOpen Then Return
            End If
            ObjectCount = -1
            For Nominal = 1 To MaxJctIndex
                If CheckArchive Then
                    J = Nominal
                Else
                    ' Normal mode walks junctions in solver order through JctIndexFromRow; archive
                    ' mode uses the index directly.
                    J = JctIndexFromRow(Nominal)
                End If
                ' Weirs whose solver status is WeirOverflowRoute are skipped.
                If JctObj(J).JctType = JunctionTypeEnum.JctTypeWeir _
                    And JctObj(J).SpecialConditionSolver <> Weir.WeirStatus.WeirOverflowRoute Then
                    With JctObj(J).JWeir
                        If Not CheckArchive AndAlso JctObj(J).TransientOutput Then
                            Dim Data() As Single
                            Array.Resize(Data, 2)
                            ' Reads this weir's saved values for the run; the scan below stops at
                            ' the first step whose value reaches UpAreaHeightFt.
                            TransOutFile.GetRangeJunctionWHValues(36, JctObj(J).Number, tstep, Data, 0, -1, 0, ComponentData.TransientControl.TotalTimeSteps, "None", True, False, Nothing, False, 1, -1, -1)
                            For I = 0 To tstep
                                'The weir is overflowing
                                If Data(I) >= .UpAreaHeightFt Then
                                    .OverflowFlag = True
                                    ' Time equals the saved-step index times the output Frequency
                                    ' times the section time step; for example, index 40 with
                                    ' Frequency 5 and time step 0.01 gives 2.0.
                                    .OverflowTime = I * ComponentData.TransientControl.Frequency * ComponentData.SectioningData.TimeStep
                                    Exit For
                                End If
                            Next
                        End If
                        'If the y_up of the junction is at or above the saved elevation then it has overflowed
                        If .OverflowFlag Then
                            ' In archive mode the flag is not recomputed, so only a flag that is
                            ' already set produces a message.
                            Dim NameAndOverflowTime As New List(Of String)
                            NameAndOverflowTime.Add(JctObj(J).NumberAndName(True, 1, True))
                            NameAndOverflowTime.Add(CStr(.OverflowTime))
                            MessageManager.addMessage(MessageMgr.messageTypeEnum.WeirOverflowTransient, NameAndOverflowTime, JctObj(J).Number, False)
                        End If
                    End With
                End If
            Next
            ' Closes only a file that this call opened.
            If CheckArchive And Not FileIsOpen Then TransOutFile.CloseFile(False)
        End If
        Return
    End Sub
End Module
