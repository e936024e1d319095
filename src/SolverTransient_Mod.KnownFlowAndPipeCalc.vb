' Advances pipe interior and end-section states for one transient time step using
' method-of-characteristics relations. PipeCalc walks every pipe's interior sections, loads
' characteristic constants, and picks a pressure and flow solution according to the active
' cavitation model, handing DGCM work to InteriorPipeDGCM. Partially filled pipes are split at the
' liquid interface into a solved column and a region held at the moving-boundary pressure.
' UpdateData_KnownFlow runs once a junction's flow is known and pushes it onto the end sections of
' its pipes through PP or PM, with SubVpCheck clamping pressures near vapor pressure. MP and MM
' invert the same characteristics to get flow from a known pressure. PP, PM, MP and MM read the
' cp, CM, BP and BM arrays stored on each pipe, so those must already hold this step's values.
Partial Module SolverTransient_Mod

#Region "Module Level Variables"

#End Region

#Region "Junctions"

    ''' <summary>
    ''' Given a junction flow already solved elsewhere, sets the matching end-section pressure of
    ''' each connected pipe from its characteristic; a nonzero Pipe on a multi-pipe junction limits
    ''' the update to that pipe. A positive signed index means the pipe's last section touches the
    ''' junction and PP (the C+ side) applies; a negative one means section 0 and PM applies.
    ''' Resistance adds a quadratic loss: with cp 100, BP 2, flow 5 and Resistance 0.4, PP gives 100
    ''' - 10 - 10 = 80. With SetPressure the junction pressure becomes the lowest end pressure
    ''' written.
    ''' </summary>
    Private Sub UpdateData_KnownFlow(ByRef jct As Integer, ByRef JctFlowSolution As Double, Optional ByRef SetPressure As Boolean = False, Optional ByRef Pipe As Integer = 0,
                                     Optional ByRef Resistance As Single = 0, Optional ByRef PartiallyFullApplyAtInterface As Boolean = False,
                                     Optional CopyJctFlow As Boolean = False)

        'THIS PROCEDURE HANDLES THE TRANSFER OF JUNCTION CONDITIONS (PRESSURES AND FLOWS) TO THE PIPELINES

        'Controls:
        'RUBBER_VALVE_ARRAY
        'TSTAR_VALVE_ARRAY
        'BLOCK_VALVE_ARRAY
        'MOC_JUNC_ARRAY
        'TRANSIENT_PUMP_ARRAY
        'TANK_ARRAY
        'SURGE_TANK_ARRAY
        'CENTRIF_VALVE_ARRAY
        'CHECK_VALVE_ARRAY
        'TransientPRV_Array
        'FCV
        'LiquidAirStation_Array
        'BUTTERFLY_VALVE_ARRAY
        'PumpDischargeValve_Array

        Dim pipes As Integer
        Dim SectionOfCalc As Long
        Dim StartPipe As Integer, StopPipe As Integer
        Dim NewTransientJctPressure As Double = Double.MaxValue
        ' Starts as the requested pipe index for the slot lookup, then is reused inside the loop
        ' for each connected pipe's signed index.
        Dim CurrentPipeIndex As Integer = Pipe
        Dim TimeBelowVaporOverRho As Double, Ep As Double

        Dim DP, RXRX As Double
        Dim CP1, CM2, BP1, BM2 As Double

        ' Pipe = 0 means every connected pipe, and a single-pipe junction also ignores Pipe;
        ' otherwise the pipe index is mapped to its connection slot so the loop below runs once.
        If CurrentPipeIndex = 0 Or JctObj(jct).NumberOfPipes = 1 Then
            StartPipe = 1
            StopPipe = JctObj(jct).NumberOfPipes
        Else
            StartPipe = JctObj(jct).GetPipeConnectIndexFromPipeIndex(CurrentPipeIndex)  'Index ID in Jct.PipeIndex
            StopPipe = StartPipe
        End If
        ' Starts at Double.MaxValue so the first Minimum always takes the pipe's pressure.
        NewTransientJctPressure = Double.MaxValue

        With JctObj(jct)
            For pipes = StartPipe To StopPipe
                ' The sign tells which end of the pipe meets this junction and selects PP or PM
                ' below; Math.Abs gives the array slot.
                CurrentPipeIndex = .PipeIndexSigned(pipes)
                With PipeObj(Math.Abs(CurrentPipeIndex))
                    ' An unpressurized partially filled pipe (status 5) seen from its
                    ' low-elevation junction gets zero flow and the moving-boundary pressure at
                    ' its end section, whatever JctFlowSolution is, and this branch adds nothing
                    ' to the junction pressure minimum.
                    If .PartialPipeStatus = 5 And jct = .JctIndexLowElevation Then
                        ' if partial pipe, where unpressurized. Go through a restart pipe condition
                        SectionOfCalc = GetPipeSectionAtEnd(jct, Math.Abs(CurrentPipeIndex), -1)
                        .FlowDnSecNew(SectionOfCalc) = 0.0#
                        .FlowUpSecNew(SectionOfCalc) = 0.0#
                        .PStagSecNew(SectionOfCalc) = .PressureAtMovingBoundary

                    ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                        ' Zero junction flow is handed to the closed-end DGCM routine;
                        ' SectionOfCalc is still located so the SetPressure minimum below can read
                        ' the resulting end pressure.
                        If JctFlowSolution = 0.0# Then
                            SectionOfCalc = GetPipeSectionAtEnd(jct, Math.Abs(CurrentPipeIndex), -1)
                            ClosedJctDGCMCalc(jct, Math.Abs(CurrentPipeIndex))
                        Else
                            If CurrentPipeIndex > 0 Then
                                ' For a partly full pipe with PartiallyFullApplyAtInterface set,
                                ' the junction condition goes to the liquid interface station
                                ' instead of the pipe end.
                                If .PartialPipeStatus >= 3 And PartiallyFullApplyAtInterface Then
                                    SectionOfCalc = .CurrentLiquidLevelStation
                                Else
                                    SectionOfCalc = .NSections
                                End If
                                If CopyJctFlow Then 'section should only adopt the junction flow and pressure IF it is specifically requested to
                                    .FlowUpSecNew(SectionOfCalc) = JctFlowSolution
                                    .FlowDnSecNew(SectionOfCalc) = JctFlowSolution
                                End If
                                ' PInteriorNew uses the junction flow, while PStagSecNew uses the
                                ' section's own upstream flow, which equals the junction flow only
                                ' when CopyJctFlow copied it; both carry the same Resistance loss.
                                .PInteriorNew(SectionOfCalc) = PP(JctFlowSolution, CurrentPipeIndex, SectionOfCalc) - Resistance * JctFlowSolution ^ 2
                                .PStagSecNew(SectionOfCalc) = PP(.FlowUpSecNew(SectionOfCalc), CurrentPipeIndex, SectionOfCalc) - Resistance * JctFlowSolution ^ 2

                                ' When interior pressure falls through vapor pressure within this
                                ' step, only the fraction of DeltaTime spent below it (linear
                                ' interpolation between old and new pressure) feeds cavity growth,
                                ' using only the new-flow weight PSI; otherwise the full step is
                                ' used, weighting old and new flow imbalances by PSI.
                                If .PInteriorNew(SectionOfCalc) < .vp(1) And .PInteriorOld(SectionOfCalc) > .vp(1) Then
                                    TimeBelowVaporOverRho = (.vp(1) - .PInteriorNew(SectionOfCalc)) / (.PInteriorOld(SectionOfCalc) - .PInteriorNew(SectionOfCalc)) * DeltaTime / .rho
                                    .VVSecNew(SectionOfCalc) = .VVSecOld(SectionOfCalc, True) + TimeBelowVaporOverRho * PSI * (.FlowDnSecNew(SectionOfCalc) - .FlowUpSecNew(SectionOfCalc))
                                Else
                                    .VVSecNew(SectionOfCalc) = .VVSecOld(SectionOfCalc, True) + (PSI * (.FlowDnSecNew(SectionOfCalc) - .FlowUpSecNew(SectionOfCalc)) + (1.0F - PSI) * (.FlowDnSecOld(SectionOfCalc) - .FlowUpSecOld(SectionOfCalc))) * DeltaTime / .rho
                                End If

                                ' Pulls the stagnation pressure back toward vapor pressure if it
                                ' dropped to or below it; on this side it runs after the cavity
                                ' volume has been computed.
                                SubVpCheck(.PStagSecNew(SectionOfCalc), .PStagSecOld(SectionOfCalc), .vp(1), DeltaTime, jct)

                                ' A non-positive cavity volume is replaced by RTM divided by the
                                ' pressure margin above vapor pressure, e.g. RTM 2 with PStag 10
                                ' above vapor pressure gives 0.2.
                                If .VVSecNew(SectionOfCalc) <= 0.0# Then .VVSecNew(SectionOfCalc) = .RTM(SectionOfCalc) / (.PStagSecNew(SectionOfCalc) - .vp(1))

                            Else 'End of index
                                ' From here on the index is the positive array index that PM
                                ' expects.
                                CurrentPipeIndex = Math.Abs(CurrentPipeIndex)
                                If .PartialPipeStatus >= 3 And PartiallyFullApplyAtInterface Then
                                    SectionOfCalc = .CurrentLiquidLevelStation
                                Else
                                    SectionOfCalc = 0
                                End If
                                If CopyJctFlow Then 'section should only adopt the junction flow and pressure IF it is specifically requested to
                                    .FlowUpSecNew(SectionOfCalc) = JctFlowSolution
                                    .FlowDnSecNew(SectionOfCalc) = JctFlowSolution
                                End If
                                ' Mirrors the branch above with the loss sign reversed: with CM
                                ' 50, BM 2, flow 5 and Resistance 0.4 the pressure is 50 + 10 + 10
                                ' = 70. The stagnation pressure uses the section's downstream
                                ' flow, and here the vapor check runs before the cavity volume
                                ' update.
                                .PInteriorNew(SectionOfCalc) = PM(JctFlowSolution, CurrentPipeIndex, SectionOfCalc) + Resistance * JctFlowSolution ^ 2
                                .PStagSecNew(SectionOfCalc) = PM(.FlowDnSecNew(SectionOfCalc), CurrentPipeIndex, SectionOfCalc) + Resistance * JctFlowSolution ^ 2
                                SubVpCheck(.PStagSecNew(SectionOfCalc), .PStagSecOld(SectionOfCalc), .vp(1), DeltaTime, jct)

                                If .PInteriorNew(SectionOfCalc) < .vp(1) And .PInteriorOld(SectionOfCalc) > .vp(1) Then
                                    TimeBelowVaporOverRho = (.vp(1) - .PInteriorNew(SectionOfCalc)) / (.PInteriorOld(SectionOfCalc) - .PInteriorNew(SectionOfCalc)) * DeltaTime / .rho
                                    .VVSecNew(SectionOfCalc) = .VVSecOld(SectionOfCalc, True) + TimeBelowVaporOverRho * PSI * (.FlowDnSecNew(SectionOfCalc) - .FlowUpSecNew(SectionOfCalc))
                                Else
                                    .VVSecNew(SectionOfCalc) = .VVSecOld(SectionOfCalc, True) + (PSI * (.FlowDnSecNew(SectionOfCalc) - .FlowUpSecNew(SectionOfCalc)) + (1.0F - PSI) * (.FlowDnSecOld(SectionOfCalc) - .FlowUpSecOld(SectionOfCalc))) * DeltaTime / .rho
                                End If

                                If .VVSecNew(SectionOfCalc) <= 0.0# Then .VVSecNew(SectionOfCalc) = .RTM(SectionOfCalc) / (.PStagSecNew(SectionOfCalc) - .vp(1))
                            End If
                        End If
                        ' Keeps the lowest end pressure across the processed pipes.
                        If SetPressure Then NewTransientJctPressure = CommonNumbers.Minimum(NewTransientJctPressure, .PStagSecNew(SectionOfCalc))

                    Else
                        ' Without DGCM the end pressure comes straight from the characteristic and
                        ' both section flows are always overwritten with the junction flow, so
                        ' CopyJctFlow has no effect in this branch.
                        If CurrentPipeIndex > 0 Then
                            If .PartialPipeStatus >= 3 And PartiallyFullApplyAtInterface Then
                                SectionOfCalc = .CurrentLiquidLevelStation
                            Else
                                SectionOfCalc = .NSections
                            End If
                            .PStagSecNew(SectionOfCalc) = PP(JctFlowSolution, CurrentPipeIndex, SectionOfCalc) - Resistance * JctFlowSolution ^ 2
                        Else
                            CurrentPipeIndex = Math.Abs(CurrentPipeIndex)
                            If .PartialPipeStatus >= 3 And PartiallyFullApplyAtInterface Then
                                SectionOfCalc = .CurrentLiquidLevelStation 'Last section, excluding partially filled pipe moving boundary 
                            Else
                                SectionOfCalc = 0
                            End If
                            .PStagSecNew(SectionOfCalc) = PM(JctFlowSolution, CurrentPipeIndex, SectionOfCalc) + Resistance * JctFlowSolution ^ 2
                        End If
                        If SetPressure Then NewTransientJctPressure = CommonNumbers.Minimum(NewTransientJctPressure, .PStagSecNew(SectionOfCalc))
                        .FlowUpSecNew(SectionOfCalc) = JctFlowSolution
                        .FlowDnSecNew(SectionOfCalc) = JctFlowSolution
                    End If
                End With
            Next pipes

            ' Written once after the loop so the junction holds the minimum over all processed
            ' pipes rather than the last pipe's value.
            If SetPressure Then .TransientJctPressure = NewTransientJctPressure

        End With

    End Sub

    ''' <summary>
    ''' Lifts a new pressure that reached vapor pressure back to, or just above, it. The threshold
    ''' is raised by a small junction-type margin: 1% of vapor pressure for pumps and fixed tiny
    ''' amounts otherwise. Because VaporPressure is ByVal, the margin stays local. SubVpCorrected
    ''' reports whether a correction was made.
    ''' </summary>
    Private Sub SubVpCheck(ByRef NewPressure As Double, _
                           ByVal OldPressure As Double, _
                           ByVal VaporPressure As Double, _
                           ByVal DeltaTime As Single, _
                           ByRef jct As Integer, _
                           Optional ByRef SubVpCorrected As Boolean = False)

        '**********************************************************************
        'THIS SUBROUTINE CURRENTLY REMOVED FROM PIPECALC
        '**********************************************************************


        Dim DP_Old, DP_New, b, m, g As Double, VaporCorrection As Double
        Dim a_Local As Double

        ' Introduced a fraction (1%) of the vapor pressure to prevent cavitation pressures from being corrected.
        ' Units need to be in annoterms of user data, like other pressures are in this app.
        ' This fraction was necessary for valves connecting pipes listed in reverse order.

        Select Case JctObj(jct).JctType

            Case Is = ComponentData.JunctionTypeEnum.JctTypePump
                VaporCorrection = VaporPressure * 0.01

            Case Is = ComponentData.JunctionTypeEnum.JctTypeAreaChange
                VaporCorrection = 0.0001

            Case Is = ComponentData.JunctionTypeEnum.JctTypeBranch
                VaporCorrection = 0.00001

            Case Else
                VaporCorrection = 0.0000001

        End Select

        ' Because of this margin, a pressure exactly at vapor pressure still counts as too low and
        ' is corrected.
        VaporPressure = VaporPressure + VaporCorrection

        If NewPressure > VaporPressure Then
            SubVpCorrected = False
            Exit Sub
        Else
            SubVpCorrected = True
        End If

        'Vapor pressure is greater than new pressure; subatmospheric condition
        'Readjust subatm pressure to lie on the vapor pressure:
        '1) Adjust time step to capture v_pressure OR
        '2) Adjust time step such that pressures after the time step does not go subatm

        '1)
        a_Local = DeltaTime

        ' The geometric correction needs a falling pressure and an old pressure above the
        ' threshold; in any other case the result is simply set to the threshold.
        If OldPressure - NewPressure > 0.0# And (OldPressure - VaporPressure) > 0.0# Then
            DP_Old = OldPressure - NewPressure
            DP_New = OldPressure - VaporPressure
        Else
            NewPressure = VaporPressure
            Exit Sub
        End If

        ' b scales the time step by the share of the drop needed to reach vapor pressure, m is the
        ' hypotenuse of DP_New and b, and g = sqrt(m^2 - DeltaTime^2) is the drop actually
        ' applied. With old 10, new -10, vapor 0 (plus the 1e-7 margin) and DeltaTime 0.01: DP_Old
        ' is 20, DP_New about 10, b about 0.005 and g just under 10, so the result is roughly
        ' 0.000004, a hair above vapor pressure.
        b = DP_New * a_Local / DP_Old
        m = CommonNumbers.Sqrt(DP_New ^ 2 + b ^ 2)


        '2)
        If m ^ 2 - a_Local ^ 2 <= 0.0# Then
            ' When DeltaTime is at least m there is no real drop, and g = 0 leaves the old
            ' pressure unchanged.
            g = 0.0#
        Else
            g = CommonNumbers.Sqrt(m ^ 2 - a_Local ^ 2)
        End If

        NewPressure = OldPressure - g

        ' Final guard so the result never ends below the raised threshold.
        If NewPressure <= VaporPressure Then
            NewPressure = VaporPressure
        End If

    End Sub

    ''' <summary>
    ''' Solves every pipe's interior sections for this step. CurrentStep matters only on the
    ''' staggered grid (SolutionGridType 1), where even and odd steps solve alternate sections two
    ''' apart. Pipes with PartialPipeStatus 3 or more are solved only on the liquid side of
    ''' CurrentLiquidLevelStation. The other side, and the interface station when it lies strictly
    ''' inside the pipe, are then set from PressureAtMovingBoundary.
    ''' </summary>
    Private Sub PipeCalc(ByRef CurrentStep As Long)

        Dim PipeIndex As Integer
        Dim Section As Long
        Dim CpSec As Double, CMSec As Double, BPSec As Double, BMSec As Double
        Dim SectionStart, SectionStop, SectionIncrement As Int64

        For PipeIndex = 1 To MaxPipeIndex

            With PipeObj(PipeIndex)

                SectionIncrement = 1
                ' Pipes with status up to 2 are solved as full. End sections 0 and NSections are
                ' excluded and left for junction routines such as UpdateData_KnownFlow.
                If .PartialPipeStatus <= 2 Then
                    SectionStart = 1
                    SectionStop = .NSections - 1
                    ' Staggered grid example with NSections 6: even steps solve sections 2 and 4,
                    ' odd steps solve 1, 3 and 5.
                    If ComponentData.SectioningData.SolutionGridType = 1 Then
                        SectionIncrement = 2
                        If CommonNumbers.IsEvenNumber(CurrentStep) Then
                            SectionStart = 2
                            SectionStop = .NSections - 2
                        Else
                            SectionStart = 1
                            SectionStop = .NSections - 1
                        End If
                    End If
                Else
                    'End junction is high elev.  Solve for volumes at sections above moving liquid interface
                    If .EndPointHighElevation = 1 Then '1 = High
                        ' With the high end at 1, the solved column lies between the interface and
                        ' NSections; otherwise it runs from section 1 to the interface. The
                        ' interface station itself is excluded here and set after the loop.
                        SectionStart = .CurrentLiquidLevelStation + 1
                        SectionStop = .NSections - 1
                    Else
                        SectionStart = 1
                        SectionStop = .CurrentLiquidLevelStation - 1
                    End If
                End If

                For Section = SectionStart To SectionStop Step SectionIncrement

                    ' Loads this section's characteristic constants into the four locals that
                    ' every model below uses.
                    GetCharacteristicConstants(PipeIndex, Section, PipeIndex, Section, CpSec, CMSec, BPSec, BMSec)

                    Select Case ActiveCavitationModel
                        Case cavitationModelEnum.cavitationModelNone
                            ' Standard intersection of the C+ and C- lines: one pressure and one
                            ' flow, so upstream and downstream flows are equal.
                            .PStagSecNew(Section) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec)
                            .FlowUpSecNew(Section) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec)
                            .FlowDnSecNew(Section) = .FlowUpSecNew(Section)

                        Case cavitationModelEnum.cavitationModelFillingDraining

                            ' A section listed in the pipe's gas bubble dictionary takes the
                            ' bubble's gas pressure. Depending on which
                            ' GasStationContainsInterface test passes, its flow comes from the C+
                            ' relation (MP) or the C- relation (MM) at that pressure; if neither
                            ' passes, both flows are zero.
                            If PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection.ContainsKey(Section) Then
                                If GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).GasStationContainsInterface(PipeIndex, Section, True) Then
                                    .PStagSecNew(Section) = GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).Current_GasPressurePSIA
                                    .FlowUpSecNew(Section) = MP(GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).Current_GasPressurePSIA, PipeIndex, Section, False, 0)
                                    .FlowDnSecNew(Section) = .FlowUpSecNew(Section)
                                ElseIf GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).GasStationContainsInterface(PipeIndex, Section, False) Then
                                    .PStagSecNew(Section) = GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).Current_GasPressurePSIA
                                    .FlowUpSecNew(Section) = MM(GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).Current_GasPressurePSIA, PipeIndex, Section, False, 0)
                                    .FlowDnSecNew(Section) = .FlowUpSecNew(Section)
                                Else
                                    .PStagSecNew(Section) = GasBubbleObject(PipeObj(PipeIndex).Dictionary_GasBubbleIndexAtSection(Section)).Current_GasPressurePSIA
                                    .FlowUpSecNew(Section) = 0
                                    .FlowDnSecNew(Section) = 0
                                End If
                            Else
                                .PStagSecNew(Section) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec)
                                .FlowUpSecNew(Section) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec)
                                .FlowDnSecNew(Section) = .FlowUpSecNew(Section)
                            End If

                        Case cavitationModelEnum.cavitationModelDGCM

                            'First perform DGCM calculation for the interior pipe sections
                            .PInteriorNew(Section) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec)
                            ' InteriorPipeDGCM compares PInteriorNew, written just above, with
                            ' PInteriorOld to detect a vapor crossing, and it writes pressure,
                            ' both flows and cavity volume back through its ByRef arguments.
                            InteriorPipeDGCM(PipeIndex, Section, .PStagSecNew(Section), .FlowUpSecNew(Section), .FlowDnSecNew(Section), .VVSecNew(Section), CpSec, CMSec, BPSec, BMSec)

                        Case cavitationModelEnum.cavitationModelDVCM

                            'Horizontal pipe has column separation v_pressure
                            'Make sure that pressures are not less than v_pressure
                            'If any pressure is going to be less than v_pressure then the pressure is set to v_pressure for that section
                            If .VVSecOld(Section) <= 0.0# Then
                                ' No cavity at this section last step (old volume not positive),
                                ' so the single-phase solution is tried first.
                                .PStagSecNew(Section) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec)
                                .FlowDnSecNew(Section) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec)
                                .FlowUpSecNew(Section) = .FlowDnSecNew(Section)

                                ' If that solution would put static pressure below vapor pressure,
                                ' a cavity opens: pressure is pinned at vapor pressure, the two
                                ' flows come separately from the static-pressure C+ and C-
                                ' relations, and the starting volume is half a step of SumVol.
                                If GetStaticPressure(PipeIndex, Section, .vp(1)) < .vp(1) Then
                                    .FlowUpSecNew(Section) = MP(.vp(1), PipeIndex, Section, True)
                                    .FlowDnSecNew(Section) = MM(.vp(1), PipeIndex, Section, True)
                                    .PStagSecNew(Section) = GetStagnationPressure(.vp(1), PipeIndex, Section)
                                    ' 0.5 * DeltaTime * SumVol equals DeltaTime times the
                                    ' PSI-weighted flow imbalance divided by rho.
                                    .VVSecNew(Section) = 0.5 * DeltaTime * SumVol(.FlowUpSecOld(Section), .FlowUpSecNew(Section), .FlowDnSecOld(Section), .FlowDnSecNew(Section), .rho)
                                End If
                            Else
                                ' With an existing cavity, pressure stays pinned at vapor pressure
                                ' and the volume grows or shrinks with the imbalance between
                                ' downstream and upstream flow.
                                .FlowUpSecNew(Section) = MP(.vp(1), PipeIndex, Section, True)
                                .FlowDnSecNew(Section) = MM(.vp(1), PipeIndex, Section, True)
                                .PStagSecNew(Section) = GetStagnationPressure(.vp(1), PipeIndex, Section)
                                .VVSecNew(Section) = .VVSecOld(Section, True) + 0.5 * DeltaTime * SumVol(.FlowUpSecOld(Section), .FlowUpSecNew(Section), .FlowDnSecOld(Section), .FlowDnSecNew(Section), .rho)

                                ' A collapsed cavity is marked with -1, which the old-volume test
                                ' above treats as no cavity on the next step. The section then
                                ' reverts to the single-phase solution, with its pressure still
                                ' floored at vapor pressure.
                                If .VVSecNew(Section) <= 0.0# Then
                                    'Was going into checking gas region.  When it is not in gas region so pressure
                                    'should be set to prior pressure before the sudden vapor which is old pressure station
                                    .VVSecNew(Section) = -1.0#
                                    .PStagSecNew(Section) = InteriorPipePressure(CpSec, CMSec, BPSec, BMSec)
                                    .FlowDnSecNew(Section) = InteriorPipeFlow(CpSec, CMSec, BPSec, BMSec)
                                    .FlowUpSecNew(Section) = .FlowDnSecNew(Section)
                                    If GetStaticPressure(PipeIndex, Section, .vp(1)) < .vp(1) Then
                                        .PStagSecNew(Section) = GetStagnationPressure(.vp(1), PipeIndex, Section)
                                    End If
                                End If
                            End If

                    End Select

                Next Section

                ' On the side of the interface not solved by the loop above, sections carry no
                ' flow and sit at PressureAtMovingBoundary with the -1 no-cavity marker.
                If .PartialPipeStatus >= 3 Then
                    'If pipe is partially filled then sections above moving water column interface is run in vapor pressure at atmospheric
                    'End junction is high elev.  Solve for volumes at sections above moving liquid interface
                    If .EndPointHighElevation = 1 Then '1 = High
                        SectionStart = 1
                        SectionStop = .CurrentLiquidLevelStation - 1
                    Else
                        SectionStart = .CurrentLiquidLevelStation + 1
                        SectionStop = .NSections - 1
                    End If

                    For Section = SectionStart To SectionStop
                        .VVSecNew(Section) = -1.0#
                        .PStagSecNew(Section) = .PressureAtMovingBoundary
                        .FlowDnSecNew(Section) = 0.0#
                        .FlowUpSecNew(Section) = 0.0#
                    Next Section

                    'Last section: moving boundary partially pressurized or NOT given current time line multiplier; fixed pressure
                    If .CurrentLiquidLevelStation > 0 And .CurrentLiquidLevelStation < .NSections Then
                        ' Only an interface strictly inside the pipe is set here; at station 0 or
                        ' NSections the end section is left as is. The interface flow comes from
                        ' the characteristic arriving from the liquid side at the boundary
                        ' pressure: MM when the high end is 1, MP otherwise.
                        .PStagSecNew(.CurrentLiquidLevelStation) = .PressureAtMovingBoundary

                        If .EndPointHighElevation = 1 Then
                            .FlowDnSecNew(.CurrentLiquidLevelStation) = MM(.PressureAtMovingBoundary, PipeIndex, .CurrentLiquidLevelStation, False, 0)
                            .FlowUpSecNew(.CurrentLiquidLevelStation) = .FlowDnSecNew(.CurrentLiquidLevelStation) 'Caution!  Set FlowUp = FlowDn
                        Else
                            .FlowUpSecNew(.CurrentLiquidLevelStation) = MP(.PressureAtMovingBoundary, PipeIndex, .CurrentLiquidLevelStation, False, 0)
                            .FlowDnSecNew(.CurrentLiquidLevelStation) = .FlowUpSecNew(.CurrentLiquidLevelStation) 'Caution!  Set FlowUp = FlowDn
                        End If
                    End If
                End If
            End With

        Next PipeIndex

    End Sub

    ''' <summary>
    ''' Returns twice the PSI-weighted net outflow (downstream minus upstream) divided by rho, which
    ''' is why callers multiply by 0.5 * DeltaTime. With PSI 0.5, old imbalance 0, new imbalance 0.2
    ''' and rho 2 it returns 2 * 0.1 / 2 = 0.1.
    ''' </summary>
    Private Function SumVol(ByVal FlowUpLocal As Double, ByVal FlowUpNewLocal As Double, _
                        ByVal FlowDownLocal As Double, ByVal FlowDownNewLocal As Double, _
                        ByVal rho As Single) _
                                                    As Double
        'This function sums the volume from the interior pipes
        Return 2.0# * ((1.0F - PSI) * (-FlowUpLocal + FlowDownLocal) + PSI * (-FlowUpNewLocal + FlowDownNewLocal)) / rho
    End Function

    ''' <summary>
    ''' Pressure on the C- characteristic for a given flow, CM + BM * Q: CM 60, BM 2 and Q 10 give
    ''' 80. Used where a pipe's start meets a junction.
    ''' </summary>
    Private Function PM(ByVal LocalFlow As Double, _
                        ByVal Pipe As Integer, _
                        ByVal nSec As Long) As Double

        With PipeObj(Pipe)
            Return .CM(nSec) + .BM(nSec) * LocalFlow
        End With
    End Function

    ''' <summary>
    ''' Pressure on the C+ characteristic for a given flow, cp - BP * Q: cp 100, BP 2 and Q 10 give
    ''' 80, matching the PM example, which is the meeting point InteriorPipePressure solves for.
    ''' </summary>
    Private Function PP(ByVal LocalFlow As Double, _
                        ByVal Pipe As Integer, _
                        ByVal nSec As Long) As Double
        With PipeObj(Pipe)
            Return .cp(nSec) - .BP(nSec) * LocalFlow
        End With
    End Function

    ''' <summary>
    ''' Pressure where the C+ and C- lines meet, with DP taken off the C+ side. With cp 100, CM 60
    ''' and BP = BM = 2 it gives (200 + 120) / 4 = 80.
    ''' </summary>
    Private Function InteriorPipePressure(ByVal cp As Double, _
                                          ByVal CM As Double, _
                                          ByVal BP As Double, _
                                          ByVal BM As Double, _
                                          Optional ByVal DP As Double = 0.0#) As Double
        'This function solves for the interior pressure
        'Slang units: (cp * BM + CM * BP - DP * BP) / (BP + BM)        'BP = B/A;   BM = B/A; DP = Hydraulic or Minor loss

        If cp = CM And BP = BM And DP = 0.0# Then
            ' Identical lines return cp directly, which also avoids 0 / 0 when BP and BM are both
            ' zero.
            Return cp
        Else
            Return (cp * BM + CM * BP - DP * BP) / (BP + BM)
        End If

    End Function

    ''' <summary>
    ''' Flow where the two characteristics meet. The same example gives (100 - 60) / 4 = 10, and
    ''' putting 10 back into PP or PM returns 80.
    ''' </summary>
    Private Function InteriorPipeFlow(ByVal cp As Double, _
                                          ByVal CM As Double, _
                                          ByVal BP As Double, _
                                          ByVal BM As Double, _
                                          Optional ByVal DP As Double = 0.0#) As Double
        'This function solves for the interior flow
        'Slang units: (cp - CM - DP) / (BP + BM)        'BP = B/A;   BM = B/A; DP = Hydraulic or Minor loss

        If (BP + BM) <> 0.0# Then
            Return (cp - CM - DP) / (BP + BM)
        Else
            ' A zero denominator raises the solver error flag and returns a huge flow instead of
            ' dividing by zero; the flag is what signals the failure to the rest of the solver.
            Debug.Assert(False) 'A check to see that there are no error
            TransientSolverError = SolverErrorEnum.INTERIOR_FLOW_ERROR    'Goodbye world if Bp + Bm = 0.0
            Return 1.0E+10                          'Return a value probably too large
        End If

    End Function

    ''' <summary>
    ''' Solves one interior section under the discrete gas cavity model. The new pressure comes from
    ''' a quadratic in (P - vp) built from both characteristics, the previous gas volume and RTM.
    ''' The flows then follow from each characteristic separately, so upstream and downstream flow
    ''' can differ by the rate at which the cavity changes.
    ''' </summary>
    Private Sub InteriorPipeDGCM(ByRef Pipe As Integer, _
                                             ByRef nSec As Long, _
                                             ByRef P_New As Double, _
                                             ByRef FlowUpNew As Double, _
                                             ByRef FlowDnNew As Double, _
                                             ByRef VVSecNew As Double, _
                                             ByRef CP1 As Double, _
                                             ByRef CM2 As Double, _
                                             ByRef BP1 As Double, _
                                             ByRef BM2 As Double)

        Dim Capital_N, Beta0, Beta, Generic_P, Quadratic, GenericDeltaGasVolume As Double
        ' Half the step, used in place of DeltaTime in Generic_P and GenericDeltaGasVolume.
        Dim ThetaDt As Double = DeltaTime / 2.0F

        With PipeObj(Pipe)
            Beta0 = 0.5# / (BP1 + BM2)
            Generic_P = ((.VVSecOld(nSec, True) * .rho / (2.0# * ThetaDt)) + (1.0F - PSI) * (.FlowDnSecOld(nSec) - .FlowUpSecOld(nSec))) / PSI
            Capital_N = (-Beta0 * (BP1 * CM2 + CP1 * BM2) + Beta0 * BP1 * BM2 * Generic_P) + .vp(1) / 2.0F
            Beta = .RTM(nSec) * .rho
            GenericDeltaGasVolume = ((Beta * BP1 * BM2 * Beta0) / (ThetaDt * PSI))
            ' P_New - vp is the root of x^2 + 2*N*x - G = 0 (N = Capital_N, G =
            ' GenericDeltaGasVolume), that is -N + sqrt(N^2 + G); Quadratic holds G / N^2.
            Quadratic = GenericDeltaGasVolume / Capital_N ^ 2
            ' A negative ratio means there is no real root: the error flag is raised and all ByRef
            ' outputs are left as passed in.
            If Quadratic < 0 Then
                Debug.Assert(False)
                TransientSolverError = SolverErrorEnum.INTERIOR_FLOW_ERROR   'The program is ready to blow
                Exit Sub
            End If

            ' Both branches equal -N + sqrt(N^2 + G), the root that keeps P_New at or above vapor
            ' pressure when G is not negative.
            If Capital_N < 0.0# Then
                P_New = -Capital_N * (1.0# + CommonNumbers.Sqrt(1.0# + Quadratic)) + .vp(1)
            Else
                P_New = -Capital_N * (1.0# - CommonNumbers.Sqrt(1.0# + Quadratic)) + .vp(1)
            End If

            ' For a small ratio, the first-order expansion of sqrt(1 + Q) replaces the square root
            ' so nearly equal terms do not cancel: with N > 0 the root becomes G / (2N), and with
            ' N < 0 it becomes -2N - G / (2N).
            If Quadratic < 0.001 Then
                If Capital_N < 0.0# Then
                    P_New = -2.0# * Capital_N - GenericDeltaGasVolume / (2.0# * Capital_N) + .vp(1)
                Else
                    P_New = GenericDeltaGasVolume / (2.0# * Capital_N) + .vp(1)
                End If
            End If

            ' Each flow comes from its own characteristic at the shared pressure, C+ for the
            ' upstream side and C- for the downstream side.
            FlowUpNew = (CP1 - P_New) / BP1
            FlowDnNew = (P_New - CM2) / BM2

            'Vapor pressure crossed within the time step
            Dim TimeBelowVapor As Double
            If .PInteriorNew(nSec) < .vp(1) And .PInteriorOld(nSec) > .vp(1) Then
                ' TimeBelowVapor is the part of the step spent below vapor pressure, assuming a linear change.
                ' For example, PInteriorOld 30, PInteriorNew -10 and vp 0 give 10/40, so a quarter
                ' of DeltaTime.
                TimeBelowVapor = (.vp(1) - .PInteriorNew(nSec)) / (.PInteriorOld(nSec) - .PInteriorNew(nSec)) * DeltaTime
                VVSecNew = .VVSecOld(nSec, True) + TimeBelowVapor * PSI / .rho * (FlowDnNew - FlowUpNew)
            Else
                VVSecNew = .VVSecOld(nSec, True) + (DeltaTime / .rho) * (PSI * (FlowDnNew - FlowUpNew) + (1.0F - PSI) * (.FlowDnSecOld(nSec) - .FlowUpSecOld(nSec)))
            End If

            If VVSecNew <= 0.0# Then 'Use the solid volume correction
                NegVvCorrection(VVSecNew, Pipe, nSec, P_New, FlowUpNew, FlowDnNew, 0, 0)
            End If

        End With

    End Sub

#End Region

#Region "Closed Functions:"

    ''' <summary>
    ''' Flow on the C+ characteristic for a known pressure. By default this inverts PP as (cp - P) /
    ''' BP. With StaticPressure set it instead solves AP*Q^2 + LocalBp*Q + (P - cp) = 0, taking the
    ''' + root: cp 100, Bp 2, AP 1 and P 76 give (-2 + 10) / 2 = 4, where the linear form would give
    ''' 12.
    ''' </summary>
    Private Function MP(ByVal LocalPressure As Double, _
                        ByVal Pipe As Integer, _
                        ByVal nSec As Long, _
                        Optional ByVal StaticPressure As Boolean = False, _
                        Optional ByVal BpMod As Double = 0.0#) _
                                                                    As Double

        Dim Discriminant As Double
        Dim LocalBp As Double
        With PipeObj(Pipe)

            ' BpMod only shifts the coefficient used by the static-pressure branch and its
            ' fallback; the default branch always divides by the stored BP.
            If Not BpMod = 0.0# Then
                LocalBp = .BP(nSec) + BpMod
            Else
                LocalBp = .BP(nSec)
            End If

            'Introduction to new Gauckler method
            If Not StaticPressure Then    'Default
                Return (.cp(nSec) - LocalPressure) / .BP(nSec)
            Else
                Discriminant = LocalBp ^ 2 - 4.0# * .AP * (LocalPressure - .cp(nSec))
                If Discriminant > 0.0# Then
                    'Another explanation of this line is: (-LocalBp + Sqrt(Discriminant)) / (2 * .AP)
                    Return (-LocalBp + CommonNumbers.SqrtDbl(Discriminant)) / (2.0# * .AP)
                Else
                    ' Without a positive discriminant the quadratic term is dropped and the linear
                    ' form with LocalBp is used.
                    Return (.cp(nSec) - LocalPressure) / LocalBp
                End If
            End If
        End With

    End Function

    ''' <summary>
    ''' Flow on the C- characteristic for a known pressure, mirroring MP. By default this inverts PM
    ''' as (P - CM) / BM. The static branch solves AP*Q^2 - LocalBm*Q + (P - CM) = 0, taking the -
    ''' root: CM 50, Bm 2, AP 1 and P 47 give (2 - 4) / 2 = -1.
    ''' </summary>
    Private Function MM(ByVal LocalPressure As Double, _
                        ByVal Pipe As Integer, _
                        ByVal nSec As Long, _
                        Optional ByVal StaticPressure As Boolean = False, _
                        Optional ByVal BmMod As Double = 0.0#) _
                                                                    As Double
        'This sub calculates the flow if the pressure is known

        Dim Discriminant As Double
        Dim LocalBm As Double

        With PipeObj(Pipe)

            ' As in MP, BmMod affects only the static branch and its linear fallback.
            If Not BmMod = 0.0# Then
                LocalBm = .BM(nSec) + BmMod
            Else
                LocalBm = .BM(nSec)
            End If

            If Not StaticPressure Then
                Return (LocalPressure - .CM(nSec)) / .BM(nSec)

            Else
                'Introduction to new Gauckler method
                Discriminant = LocalBm ^ 2 - _
                         4.0# * .AP * (LocalPressure - .CM(nSec))

                If Discriminant > 0.0# Then
                    'Another explanation of this line is: (LocalBm - Sqrt(Discriminant)) / (2 * .AP)
                    Return (LocalBm - CommonNumbers.SqrtDbl(Discriminant)) / (2.0# * .AP)
                Else    '1D (without any friction)
                    Return (LocalPressure - .CM(nSec)) / LocalBm
                End If
            End If

        End With
    End Function

#End Region

End Module
