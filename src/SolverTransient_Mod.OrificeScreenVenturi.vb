' Runs the transient solve for orifice, screen and venturi junctions, and checks the network
' before a run: junction status, infinite-pipe setups and groups of zero-length connector pipes.
' The three junction solvers share one sequence. Each first hands off to the empty-pipe handler if
' needed, reads the flow at one end of the area pipe, and turns the loss factor into CV scaled by
' the design factor. It then fetches the characteristic constants of the two adjoining pipe
' sections and solves the junction either as a restriction or as plain pipe flow. All state is
' shared through the module-level JctObj and PipeObj arrays, ActiveCavitationModel and
' DP_JctHydro. IdentifyConnectorLinks groups connector pipes, classifies each group and writes the
' group number back into every pipe; CheckAllowedConnectorLinks then accepts or rejects the list
' it returns.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports NationalInstruments.Analysis.Dsp.Filters
Imports System.Collections.Generic

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Advances one orifice junction by a time step. The order matters: K needs the current flow,
    ''' CV needs K, and the flow solve needs both CV and the characteristic constants, which an exit
    ''' orifice then alters.
    ''' </summary>
    Private Sub OrificeCalc(ByVal jct As Integer)

        Dim dPmn, K, PbackBar As Double
        Dim PipeIndex As Integer
        Dim pipe1 As Integer
        Dim LeftArea As Double
        Dim CV As Single
        Dim CP1, CM2, BP1, BM2, Qnew, pp, FlowForKFactor As Double
        Dim pipe2 As Integer
        Dim sect1, sect2 As Long

        ' A junction touching an empty pipe is handed off whole, so none of the K, CV or
        ' characteristic work below runs for it.
        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0)
            Exit Sub
        End If

        'get link constants
        GetConnectingPipeSectionNums(jct, pipe1, sect1, pipe2, sect2)

        ' With a positive index in slot 2, the flow used for the loss lookup is the new flow at
        ' section 0 of the area pipe. Otherwise it is the new downstream flow at that pipe's last
        ' section, NSections.
        If JctObj(jct).PipeIndexSigned(2) > 0 Then
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowUpSecNew(0)
        Else
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections)
        End If

        ' The loss and flow types come from the orifice settings, and the area used is the
        ' junction's loss area. The flow just read lets FindKFactor pick a K that can vary with
        ' the current flow.
        K = FindKFactor(jct, JctObj(jct).JOrifice.LossType, JctObj(jct).JOrifice.FlowType, FlowForKFactor, pipe1, JctObj(jct).PipeAreaForLossSqFt, False)

        ' Dividing by the square root of DesignFactor scales CV down as that factor grows. For
        ' example, a DesignFactor of 4 halves CV, and a DesignFactor of 1 leaves it unchanged. K
        ' is narrowed to Single for the conversion.
        CV = Cv_From_K_Fathom(pipe1, CSng(K), diaChangeEnum.diaSolverReduced) / Math.Pow(JctObj(jct).DesignFactor, 0.5)

        ' Supplies CP1, BP1 from the upstream section and CM2, BM2 from the downstream section;
        ' every flow solve below uses these four values.
        GetCharacteristicConstants(pipe1, sect1, pipe2, sect2, CP1, CM2, BP1, BM2)

        With JctObj(jct).JOrifice
            ' For an exit orifice, the downstream side is not a pipe, so its characteristic is
            ' replaced before any flow solve reads CM2 and BM2.
            If .ExitType Then

                'exit orifice
                BM2 = 0.0#
                ' A variable back pressure applies only when the system also has variable G. In
                ' that case the stored back-pressure value minus the junction elevation is turned
                ' into a hydrostatic term using rho, G and a fixed factor. The ambient pressure at
                ' the junction elevation is then added.
                If ComponentData.SystemData.VariableGExists And (.BackPressureType = BPType.BPType_Variable) Then
                    PbackBar = (.BackPressureSolver - JctObj(jct).JctElevation(2)) * JctObj(jct).rho * G * 0.0002158399718807119 + GetPAmbientAt(PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(2), 0)
                Else
                    ' In every other case the stored solver back pressure is used as given.
                    PbackBar = .BackPressureSolver
                End If
                ' Replacing CM2 with the back pressure, with BM2 at zero, makes the downstream
                ' side a fixed pressure instead of a pipe characteristic.
                CM2 = PbackBar
            Else
            End If

        End With

        ' A CV of zero or more is solved as a flow restriction, so zero takes this path as well.
        ' Only a negative CV falls to the pipe handling below.
        If (CV >= 0.0#) Then 'valve
            ' Under the DGCM cavitation model the whole valve solve is delegated to ValveCalcDGCM,
            ' which skips the flow update done in the other branch.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ValveCalcDGCM(jct, CV, Qnew, 0, DP_JctHydro(jct), False)
            Else
                ' Flow comes from the upstream and downstream constants, CV, density and the
                ' junction hydrostatic pressure change. For an exit orifice CM2 holds the back
                ' pressure and BM2 is zero.
                Qnew = ValveFlowCalc(CP1, CM2, BP1, BM2, CV, JctObj(jct).rho, DP_JctHydro(jct))

                ' The new flow is stored first, and only then may the DVCM vapor calculations use
                ' the same CV and characteristic constants.
                UpdateData_KnownFlow(jct, Qnew, False, 0, 0.0#, False, False)

                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            End If

        Else 'pipe, use orifice CV to solve for K factor

            ' This path runs only when SteadyCV is exactly -1. Any other negative CV goes to
            ' BranchCalc instead.
            If JctObj(jct).JOrifice.SteadyCV = -1 Then
                'For cases where the pipe is full.
                'The CV is set to -1 one in Solver1 if the line is full.
                'Solve for pressure change where the characteristic velocity is zero.
                Qnew = InteriorPipeFlow(CP1, CM2, BP1, BM2, pp + DP_JctHydro(jct))
                ' Unlike the restriction path, the second and last flags here are True, which
                ' marks this flow as coming from the pipe-style solve.
                UpdateData_KnownFlow(jct, Qnew, True, 0, 0.0#, False, True)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            Else

                ' Any other negative CV is solved with the general branch routine. Note that
                ' BranchCalc here uses none of the K, CV or constants computed above.
                BranchCalc(jct, 0)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Same sequence as OrificeCalc, but every setting is read from JScreen. There is no exit-type
    ''' branch, so CM2 and BM2 always stay as the downstream pipe's values.
    ''' </summary>
    Private Sub ScreenCalc(ByVal jct As Integer)

        Dim dPmn, K, PbackBar As Double
        Dim PipeIndex As Integer
        Dim Area As Double
        Dim pipe1 As Integer
        Dim CV As Single
        Dim CP1, CM2, BP1, BM2, Qnew, pp, FlowForKFactor As Double
        Dim pipe2 As Integer
        Dim sect1, sect2 As Long

        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0)
            Exit Sub
        End If

        GetConnectingPipeSectionNums(jct, pipe1, sect1, pipe2, sect2)

        ' The end section for the K lookup is chosen the same way as for the orifice: section 0
        ' when slot 2 holds a positive index, the last section otherwise.
        If JctObj(jct).PipeIndexSigned(2) > 0 Then
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowUpSecNew(0)
        Else
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections)
        End If

        K = FindKFactor(jct, JctObj(jct).JScreen.LossType, JctObj(jct).JScreen.FlowType, FlowForKFactor, pipe1, JctObj(jct).PipeAreaForLossSqFt, False)

        CV = Cv_From_K_Fathom(pipe1, CSng(K), diaChangeEnum.diaSolverReduced) / Math.Pow(JctObj(jct).DesignFactor, 0.5)

        GetCharacteristicConstants(pipe1, sect1, pipe2, sect2, CP1, CM2, BP1, BM2)

        ' CV is zero or more, so the screen is solved as a restriction using the unchanged
        ' downstream pipe characteristic.
        If CV >= 0.0# Then
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ValveCalcDGCM(jct, CV, Qnew, 0, DP_JctHydro(jct), False)
            Else
                Qnew = ValveFlowCalc(CP1, CM2, BP1, BM2, CV, JctObj(jct).rho, DP_JctHydro(jct))
                UpdateData_KnownFlow(jct, Qnew, False, 0, 0.0#, False, False)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            End If
        Else
            ' Only a SteadyCV of exactly -1 uses the pipe-style flow; any other negative CV is
            ' passed to BranchCalc.
            If JctObj(jct).JScreen.SteadyCV = -1 Then
                'For cases where the pipe is full.
                'The CV is set to -1 one in Solver1 if the line is full.
                'Solve for pressure change where the characteristic velocity is zero.
                Qnew = InteriorPipeFlow(CP1, CM2, BP1, BM2, pp + DP_JctHydro(jct))
                UpdateData_KnownFlow(jct, Qnew, True, 0, 0.0#, False, True)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            Else
                BranchCalc(jct, 0)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Same sequence as ScreenCalc, with every setting read from JVenturi and no exit-type branch,
    ''' so the downstream characteristic is never replaced.
    ''' </summary>
    Private Sub VenturiCalc(ByVal jct As Integer)

        Dim dPmn, K, PbackBar As Double
        Dim PipeIndex As Integer
        Dim Area As Double
        Dim pipe1 As Integer
        Dim CV As Single
        Dim CP1, CM2, BP1, BM2, Qnew, pp, FlowForKFactor As Double
        Dim pipe2 As Integer
        Dim sect1, sect2 As Long

        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0)
            Exit Sub
        End If

        GetConnectingPipeSectionNums(jct, pipe1, sect1, pipe2, sect2)

        If JctObj(jct).PipeIndexSigned(2) > 0 Then
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowUpSecNew(0)
        Else
            FlowForKFactor = PipeObj(GetPipeIndexForArea(jct)).FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections)
        End If

        K = FindKFactor(jct, JctObj(jct).JVenturi.LossType, JctObj(jct).JVenturi.FlowType, FlowForKFactor, pipe1, JctObj(jct).PipeAreaForLossSqFt, False)

        CV = Cv_From_K_Fathom(pipe1, CSng(K), diaChangeEnum.diaSolverReduced) / Math.Pow(JctObj(jct).DesignFactor, 0.5)

        GetCharacteristicConstants(pipe1, sect1, pipe2, sect2, CP1, CM2, BP1, BM2)

        ' The DGCM and DVCM handling is the same as for the orifice: DGCM delegates everything,
        ' and DVCM runs after the flow is stored.
        If CV >= 0.0# Then
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ValveCalcDGCM(jct, CV, Qnew, 0, DP_JctHydro(jct), False)
            Else
                Qnew = ValveFlowCalc(CP1, CM2, BP1, BM2, CV, JctObj(jct).rho, DP_JctHydro(jct))
                UpdateData_KnownFlow(jct, Qnew, False, 0, 0.0#, False, False)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            End If
        Else
            ' A SteadyCV of exactly -1 selects the pipe-style solve; other negative values go to
            ' BranchCalc.
            If JctObj(jct).JVenturi.SteadyCV = -1 Then
                'For cases where the pipe is full.
                'The CV is set to -1 one in Solver1 if the line is full.
                'Solve for pressure change where the characteristic velocity is zero.
                Qnew = InteriorPipeFlow(CP1, CM2, BP1, BM2, pp + DP_JctHydro(jct))
                UpdateData_KnownFlow(jct, Qnew, True, 0, 0.0#, False, True)
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, pipe1, pipe2, CP1, CM2, BP1, BM2)
            Else
                BranchCalc(jct, 0)
            End If
        End If

    End Sub

    Friend Function GasAccumulatorsGasVolumeIsOutOfBounds() As Boolean
        ' derived from "InitialBoundaryCodeCheck" function
        ' returns True if any gas accumulators (TankGeometry not constant) volume is less than the minimum or greater than the maximum
        '   - varibles called from this function are not always updated, this function ensures that they are correctly
        '     set up for processing, especially the current gas volume and location

        Dim jct As Integer

        ' Junction indices run from 1 to MaxJctIndex, so slot 0 of JctObj is never read here.
        For jct = 1 To MaxJctIndex
            With JctObj(jct)
                If .JctType = ComponentData.JunctionType.GasAccumulator Then
                    If .JGasAccumulator.TankGeometry <> VolumeVsElevOpts.Constant Then
                        ' The result rests only on the ModelStatus each gas accumulator already
                        ' carries; no volume is computed here. Only the below-minimum status
                        ' returns True, and the first match ends the scan.
                        If .ModelStatus = ModelRunStatus.GasVolumeBelowMinimumError Then
                            Return True
                        End If
                    End If
                End If
            End With

        Next jct

        Return False

    End Function


    ''' <summary>
    ''' Scans junctions in index order and reports whether any pump matching the category test is
    ''' flagged as invalidly decoupled.
    ''' </summary>
    Friend Function PumpAsTurbineDecoupledInSteadyState() As Boolean
        ' derived from "InitialBoundaryCodeCheck" function
        ' returns True if pump-as-turbine is decoupled in steady-state

        Dim jct As Integer
        Dim IsDecoupled As Boolean = False

        For jct = 1 To MaxJctIndex
            With JctObj(jct)
                If .JctType = ComponentData.JunctionType.Pump Then
                    ' Both the category value and the InvalidlyDecoupled status must hold. Exit
                    ' For stops at the first match, since one decoupled pump is enough for a True
                    ' result.
                    If .JPump.PumpCategory = 4 AndAlso .ModelStatus = ModelRunStatus.InvalidlyDecoupled Then
                        IsDecoupled = True
                        Exit For
                    End If
                End If
            End With
        Next jct

        Return IsDecoupled

    End Function

    ''' <summary>
    ''' Returns True if the infinite pipe model initial setup is valid.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function InfinitePipeValidCheck() As Boolean
        ' Junctions other than assigned pressure and assigned flow, and those not marked as the
        ' beginning of an infinite pipe, pass unchecked. If no junction fails, the result is True,
        ' including when no infinite pipe exists.
        Dim jct As Integer
        Dim pipe As Integer

        For jct = 1 To MaxJctIndex 'check all junctions
            If JctObj(jct).JctType = ComponentData.JunctionType.AssignedPressure Then

                With JctObj(jct).JPresKnown
                    If .TransientSpecialCondition = SpecialCondition.BeginningOfInfinitePipe Then

                        ' An infinite-pipe boundary may have at most one attached pipe of its
                        ' junction type.
                        If .NumJctTypePipes > 1 Then
                            'issue with attached infinite pipe - also attached to standard pipe
                            Return False
                        End If

                        ' Assigned pressure passes only if every loss coefficient is zero. The
                        ' assigned-flow case below checks LossValue instead.
                        If Not JctObj(jct).AllZeroLossCoefficients(True) Then
                            'issue with attached infinite pipe - also attached to a connector
                            Return False
                        End If

                        'get pipe index
                        If JctObj(jct).GetDownstreamPipeIndex > 0 Or JctObj(jct).GetUpstreamPipeIndex(False) > 0 Then
                            ' The downstream pipe is preferred, and the upstream pipe is used only
                            ' when there is no downstream pipe. If neither exists, the elevation
                            ' and segment checks are skipped and the junction passes.
                            pipe = JctObj(jct).GetDownstreamPipeIndex
                            If pipe < 1 Then
                                pipe = JctObj(jct).GetUpstreamPipeIndex(False)
                            End If
                            ' The begin elevation is compared with the end elevation of the last
                            ' length segment, so the pipe must have the same elevation at both
                            ' ends.
                            If PipeObj(pipe).BeginElevation <> PipeObj(pipe).LengthSegmentEndElev(PipeObj(pipe).NumLengthSegments) Then
                                'issue with infinite pipe - begin elevation not equal to end elevation
                                Return False
                            End If
                            If PipeObj(pipe).NumLengthSegments > 1 Then
                                'issue with infinite pipe - number of length segments greater than one
                                Return False
                            End If
                        End If
                    End If
                End With

            ElseIf JctObj(jct).JctType = ComponentData.JunctionType.AssignedFlow Then

                With JctObj(jct).JFlowKnown
                    If .TransientSpecialCondition = SpecialCondition.BeginningOfInfinitePipe Then

                        If .NumJctTypePipes > 1 Then
                            'issue with attached infinite pipe - also attached to standard pipe
                            Return False
                        End If

                        ' Any nonzero loss value, positive or negative, rejects the assigned-flow
                        ' setup.
                        If .LossValue <> 0 Then
                            Return False ' invalid if loss value not equal to zero
                        End If

                        'get pipe index
                        If JctObj(jct).GetDownstreamPipeIndex > 0 Or JctObj(jct).GetUpstreamPipeIndex(False) > 0 Then
                            pipe = JctObj(jct).GetDownstreamPipeIndex
                            If pipe < 1 Then
                                pipe = JctObj(jct).GetUpstreamPipeIndex(False)
                            End If
                            ' These are the same flat-pipe and single-segment rules as in the
                            ' assigned-pressure case, applied to the downstream pipe or, failing
                            ' that, the upstream pipe.
                            If PipeObj(pipe).BeginElevation <> PipeObj(pipe).LengthSegmentEndElev(PipeObj(pipe).NumLengthSegments) Then
                                'issue with infinite pipe - begin elevation not equal to end elevation
                                Return False
                            End If
                            If PipeObj(pipe).NumLengthSegments > 1 Then
                                'issue with infinite pipe - number of length segments greater than one
                                Return False
                            End If
                        End If

                    End If
                End With

            Else
                Continue For
            End If
        Next jct
        Return True
    End Function

#Region "Connector Links"

    ''' <summary>
    ''' Identifies groups of connectors in series and parallel branches connected to junctions.
    ''' </summary>
    ''' <returns></returns>
    Private Function IdentifyConnectorLinks() As List(Of ConnectorLink)

        ' Group numbers start at 1 and group g is stored at Links(g - 1); this holds because a new
        ' group always takes Links.Count + 1 before it is added.
        Dim Links As New List(Of ConnectorLink)
        ' Pipes are visited in ascending index order. That is why the searches below accept only
        ' lower-index connectors: those have already been given a group.
        For pipe As Integer = 1 To MaxPipeIndex
            If PipeObj(pipe).isJctConnector Then
                Dim MatchFound As Boolean = False
                Dim MatchIndex As Integer = 0
                ' The upstream junction is searched first, and the first lower-index connector
                ' found decides the group. The downstream junction is searched only if none is
                ' found upstream.
                For u As Integer = 1 To JctObj(PipeObj(pipe).UpstreamJctIndex).NumberOfPipes
                    Dim upip As Integer = JctObj(PipeObj(pipe).UpstreamJctIndex).PipeIndex(u)
                    If (upip < pipe) AndAlso PipeObj(upip).isJctConnector Then
                        MatchIndex = upip
                        MatchFound = True
                        Exit For
                    End If
                Next

                If Not MatchFound Then
                    For d As Integer = 1 To JctObj(PipeObj(pipe).DownstreamJctIndex).NumberOfPipes
                        Dim dpip As Integer = JctObj(PipeObj(pipe).DownstreamJctIndex).PipeIndex(d)
                        If dpip < pipe AndAlso PipeObj(dpip).isJctConnector Then
                            MatchIndex = dpip
                            Exit For
                        End If
                    Next
                End If

                ' A pipe with a match joins that single group, even if it also touches a connector
                ' in another group. Its end junctions are added without duplicates.
                If MatchIndex <> 0 Then
                    PipeObj(pipe).JctConnectorLinkGroup = PipeObj(MatchIndex).JctConnectorLinkGroup
                    Links(PipeObj(MatchIndex).JctConnectorLinkGroup - 1).PipeIndicies.Add(pipe)
                    If Not Links(PipeObj(MatchIndex).JctConnectorLinkGroup - 1).JctIndicies.Contains(PipeObj(pipe).UpstreamJctIndex) Then
                        Links(PipeObj(MatchIndex).JctConnectorLinkGroup - 1).JctIndicies.Add(PipeObj(pipe).UpstreamJctIndex)
                    End If
                    If Not Links(PipeObj(MatchIndex).JctConnectorLinkGroup - 1).JctIndicies.Contains(PipeObj(pipe).DownstreamJctIndex) Then
                        Links(PipeObj(MatchIndex).JctConnectorLinkGroup - 1).JctIndicies.Add(PipeObj(pipe).DownstreamJctIndex)
                    End If
                Else
                    ' With no earlier connector at either end, the pipe starts a new group holding
                    ' just itself and its two end junctions.
                    Dim NewLink As New ConnectorLink
                    NewLink.GroupNumber = Links.Count + 1
                    NewLink.PipeIndicies = New List(Of Integer) From {pipe}
                    NewLink.JctIndicies = New List(Of Integer) From {PipeObj(pipe).UpstreamJctIndex, PipeObj(pipe).DownstreamJctIndex}
                    NewLink.InternalBranchJcts = New List(Of Integer)
                    NewLink.ProblemMessages = New List(Of String)
                    PipeObj(pipe).JctConnectorLinkGroup = NewLink.GroupNumber
                    Links.Add(NewLink)
                End If
            Else
                ' Zero marks a pipe that belongs to no connector group.
                PipeObj(pipe).JctConnectorLinkGroup = 0
            End If
        Next

        ' Second pass: every junction in a group is classified by how many connector and
        ' non-connector pipes it has. Each group's type and problem messages come from those
        ' counts.
        For link As Integer = 0 To Links.Count - 1
            Dim LeafJcts As Integer = 0
            Dim ConnectorJcts As Integer = 0
            Dim TeeJcts As Integer = 0
            Dim BranchJcts As Integer = 0
            Dim ForbiddenJcts As Integer = 0
            Dim NonForbiddenNodes As Integer = 0

            Links(link).ConnectorCount = Links(link).PipeIndicies.Count
            Links(link).JunctionCount = Links(link).JctIndicies.Count
            For node As Integer = 0 To Links(link).JctIndicies.Count - 1
                Dim jct As Integer = Links(link).JctIndicies(node)
                Dim NonSplittingNonConnectors As Integer = 0
                Dim ConnectorConnections As Integer = 0
                ' Every attached pipe is either a connector or counted as a non-connector, so the
                ' two counts add up to NumberOfPipes.
                For j As Integer = 1 To JctObj(jct).NumberOfPipes
                    If PipeObj(JctObj(jct).PipeIndex(j)).isJctConnector Then
                        ConnectorConnections += 1
                    Else
                        NonSplittingNonConnectors += 1
                    End If
                Next

                'update counts and internal nodes
                If NonSplittingNonConnectors = 0 AndAlso ConnectorConnections = 2 Then
                    ' Exactly two connectors and nothing else is a pass-through node. For example,
                    ' connectors P1 and P2 meeting at a junction with no other pipes count here.
                    ConnectorJcts += 1
                ElseIf ConnectorConnections > 2 AndAlso NonSplittingNonConnectors = 0 Then
                    ' Three or more connectors and no other pipe is a tee made only of connectors.
                    ' It is recorded as an internal branch junction.
                    TeeJcts += 1
                    Links(link).InternalBranchJcts.Add(jct)
                ElseIf ConnectorConnections >= 2 AndAlso NonSplittingNonConnectors > 0 Then
                    ' Two or more connectors plus at least one ordinary pipe is a mixed branch,
                    ' also recorded as internal. For example, two connectors and one pipe land
                    ' here.
                    BranchJcts += 1
                    Links(link).InternalBranchJcts.Add(jct)
                ElseIf ConnectorConnections = 1 Then
                    ' A single connector makes the junction an end of the group, whatever else is
                    ' attached.
                    LeafJcts += 1
                End If

                ' These junction types are rejected only at interior nodes, meaning junctions with
                ' two or more connectors. An infinite tank or boundary-flow branch at a leaf
                ' passes this check.
                If ConnectorConnections >= 2 Then

                    Select Case JctObj(jct).JctType
                        Case ComponentData.JunctionType.Reservoir
                            If JctObj(jct).JTank.TankType = TankOption.Infinite Then
                                ForbiddenJcts += 1
                                Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is an infinite tank located at an interior node.")
                            End If

                        Case ComponentData.JunctionType.AssignedPressure
                            ForbiddenJcts += 1
                            Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is an assigned pressure located at an interior node.")

                        Case ComponentData.JunctionType.Pipeline
                            ForbiddenJcts += 1
                            Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a tee/wye located at an interior node.")

                        Case ComponentData.JunctionType.Spray
                            ForbiddenJcts += 1
                            Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a spray located at an interior node.")

                        Case ComponentData.JunctionType.Branch
                            If JctObj(jct).JBranch.BoundaryFlowSolver <> 0 Or JctObj(jct).JBranch.TransientExists Then
                                ForbiddenJcts += 1
                                Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a branch with boundary flow located at an interior node.")
                            End If

                    End Select

                End If

                ' Unlike the check above, this chain applies to every node in the group, leaves
                ' included, and at most one message is added per junction.
                If JctObj(jct).JctType = ComponentData.JunctionType.Reservoir AndAlso JctObj(jct).JTank.TankType <> TankOption.Infinite Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a finite tank.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.CheckValve AndAlso (JctObj(jct).JCheckValve.ValveInertiaModel = CheckValve.checkvalveInertiaType.SwingCheck OrElse JctObj(jct).JCheckValve.ValveInertiaModel = CheckValve.checkvalveInertiaType.TranslatingDisk) Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is an inertial check valve.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.GasAccumulator Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a gas accumulator.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.SurgeTank Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a surge tank.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.AirValve Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is an air valve.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.LiquidAccumulator Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a liquid accumulator.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.Weir Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a weir.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.Turbine Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a turbine.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.VolumeBalance Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a volume balance.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.PRV AndAlso JctObj(jct).JReliefValve.ValveType <> ReliefValve.reliefValveType.Exit Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a non-exit relief valve.")
                ElseIf (JctObj(jct).JctType = ComponentData.JunctionType.Branch OrElse JctObj(jct).JctType = ComponentData.JunctionType.Pipeline) AndAlso (Not JctObj(jct).AllZeroLossCoefficients(True)) Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a branch, tee, or tank with losses.")
                ElseIf JctObj(jct).JctType = ComponentData.JunctionType.Pump AndAlso (Not (JctObj(jct).JPump.TransientModel <> PumpTransientModelType.AngularMomentum AndAlso JctObj(jct).JPump.TransientModel <> PumpTransientModelType.DimensionlessSynchronous AndAlso JctObj(jct).JPump.TransientModel <> PumpTransientModelType.SingleCurve) OrElse JctObj(jct).JPump.TransientModel = PumpTransientModelType.FourQuadrant) Then
                    NonForbiddenNodes += 1
                    Links(link).ProblemMessages.Add(JctObj(jct).NumberAndName(True, 1, False) & " is a pump with a four quadrant model.")
                End If

            Next

            ' With no tee or branch junctions the group is a series. When internal junctions
            ' exist, a group with pass-through nodes is complex; otherwise it is split by tee-only
            ' versus branch-only, and having both gives Unknown.
            If BranchJcts = 0 AndAlso TeeJcts = 0 Then
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.Series
            ElseIf (BranchJcts > 0 OrElse TeeJcts > 0) AndAlso ConnectorJcts > 0 Then
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.Complex
            ElseIf TeeJcts > 0 AndAlso BranchJcts = 0 AndAlso ConnectorJcts = 0 Then
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.BranchAllConnectors
            ElseIf BranchJcts > 0 AndAlso TeeJcts = 0 AndAlso ConnectorJcts = 0 Then
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.BranchMixed
            Else
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.Unknown
            End If

            ' Any rejected or listed junction overrides the shape and marks the whole group
            ' Forbidden.
            If ForbiddenJcts > 0 OrElse NonForbiddenNodes > 0 Then
                Links(link).LinkType = ConnectorLink.ConnectorLinkTypes.Forbidden
            End If

            Dim PipeNames As New List(Of String)
            For Each pipe As Integer In Links(link).PipeIndicies
                PipeNames.Add("P" + PipeObj(pipe).Number.ToString)
            Next
            ' The shape message is skipped for Forbidden groups, since their junction messages
            ' already explain them.
            If Links(link).LinkType <> ConnectorLink.ConnectorLinkTypes.Series AndAlso Links(link).LinkType <> ConnectorLink.ConnectorLinkTypes.Forbidden Then
                Links(link).ProblemMessages.Add("Zero-Length Connector Group (" + String.Join(", ", PipeNames) + ") is in an arrangement other than a series of pipes.")
            End If
            ' This count check runs for every group type, so a Forbidden or series group with
            ' three connectors gets this message too.
            If Links(link).ConnectorCount > 2 Then
                Links(link).ProblemMessages.Add("Zero-Length Connector Group (" + String.Join(", ", PipeNames) + ") contains more than 2 connectors.")
            End If

            Select Case Links(link).LinkType

                Case ConnectorLink.ConnectorLinkTypes.Series
                    ' A series of n connectors counts n + 1 variables; for example, two connectors
                    ' give 3.
                    Links(link).NumberOfVariables = Links(link).ConnectorCount + 1

                Case ConnectorLink.ConnectorLinkTypes.BranchAllConnectors
                    ' An all-connector branch counts 2n - 1; for example, three connectors at a
                    ' tee give 5.
                    Links(link).NumberOfVariables = 2 * Links(link).ConnectorCount - 1

                Case ConnectorLink.ConnectorLinkTypes.BranchMixed
                    ' A mixed branch counts 2n; for example, two connectors give 4. Complex,
                    ' Forbidden and Unknown groups get 0.
                    Links(link).NumberOfVariables = 2 * Links(link).ConnectorCount

                Case Else
                    Links(link).NumberOfVariables = 0


            End Select

        Next

        Return Links

    End Function

    ''' <summary>
    ''' Accepts the list only if every group is a series of at most two connectors. The first group
    ''' that fails returns False at once, and an empty list returns True.
    ''' </summary>
    Private Function CheckAllowedConnectorLinks(ByVal Links As List(Of ConnectorLink)) As Boolean

        Dim Allowed As Boolean = False

        If Not Allowed Then
            For Each l In Links
                If l.LinkType <> ConnectorLink.ConnectorLinkTypes.Series Then
                    Return False
                End If
                ' Three connectors in series are rejected here even though their link type is
                ' Series.
                If l.ConnectorCount > 2 Then Return False 'more than two connectors in series is not yet allowed.
            Next
        End If

        Return True

    End Function
#End Region
End Module
