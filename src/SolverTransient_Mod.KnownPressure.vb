Option Strict Off
Option Explicit On
Imports System
Imports System.Math
Imports NationalInstruments.Analysis.Math.Constants
Imports NationalInstruments.Analysis.Math
Imports NationalInstruments
Imports NationalInstruments.Analysis.Transforms
Imports DevExpress
Imports DevExpress.Utils.Drawing.Helpers
Imports ParametricDataDotNetStandard
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraGrid.Views.Base
Imports System.Linq

Partial Module SolverTransient_Mod

    ''' <summary>
    ''' For junction jct, whose pressure is known, sets the pressure and flow at each connected pipe
    ''' end for the new step. Pipe = 0 means every connected pipe; otherwise only that pipe's
    ''' connection index is visited. PInterior and RTMLocal use 0.0 to mean "not given", so an exact
    ''' zero cannot be passed for either. AdjacentInterfacesList = Nothing skips all interface
    ''' handling.
    ''' </summary>
    Friend Sub UpdateData_KnownPressure(ByRef jct As Integer, ByVal JctPressureSolution As Double, Optional ByRef SetPressure As Boolean = False, Optional ByRef Pipe As Integer = 0, Optional ByRef IsVaporPressure As Boolean = False, Optional ByRef EmptyPipeExists As Boolean = False, Optional ByRef IsPressureBoundary As Boolean = False, Optional ByVal PInterior As Double = 0.0, Optional ByVal FlowOldSum As Double = 0.0, Optional ByVal RTMLocal As Double = 0.0, Optional ByRef FlowIn As Double = 0.0, Optional AdjacentInterfacesList As List(Of GasBubble.GasInterface) = Nothing)

        ' - pipe interior pressure is solved for to improve numerical stability when an interface is adjacent to junctions
        ' - the solution is done at the previous time step conditions
        ' - sometimes only 1 of the equations may be solved ("OR" is used instead of "AND")
        ' - if an interface is adjacent to the junction, equations are slightly different. This is considered by the "interfaceAdjacent" variable.


        ' if pipe = 0, then all junction pipes are filled at this time step, otherwise, only the specified pipe is filled. 
        ' Define locals
        Dim ctw As Integer
        Dim j As Integer
        Dim p As Double
        Dim pInt As Double ' interior pressure
        Dim jFrom As Integer
        Dim jTo As Integer
        Dim iCount As Integer ' number of pipes with interfaces
        Dim FlowSum As Double ' sum of flows for pipes without interfaces
        Dim ResCoeff As Single
        Dim sectionNumber As Long
        ' With a single pipe, jFrom = jTo, so every loop below runs once and only that pipe end is
        ' written.
        If Pipe = 0 Then
            jFrom = 1
            jTo = JctObj(jct).NumberOfPipes
        Else
            jFrom = JctObj(jct).GetPipeConnectIndexFromPipeIndex(Pipe)
            jTo = jFrom
        End If
        With JctObj(jct)
            Dim interfacevp As Boolean ' whether vp should be used for stagnation pressure
            interfacevp = IsVaporPressure
            ' Body, for a known pressure, update the stagnation pressure, flow
            If PInterior = 0.0 Then
                PInterior = JctPressureSolution
            End If
            ' FlowIn is entered with reversed sign, and the DGCM branches below then add each pipe
            ' end's flow on top of it.
            Dim FlowInSum As Double = -FlowIn
            iCount = 0
            FlowSum = 0.0
            For j = jFrom To jTo    ' for every pipe attached to junction
                ' A positive ctw means the pipe's downstream end (section NSections) touches this
                ' junction. A negative ctw means its upstream end (section 0) does. PipeObj is
                ' always indexed by Abs(ctw).
                ctw = .PipeIndexSigned(j)

                Select Case .JctType
                    Case 1
                        ' Elevation correction per pipe: with PipeElevDeltaFt = 2 and HToP = 0.43,
                        ' p is 0.86 below the junction pressure.
                        p = JctPressureSolution - .JBranch.PipeElevDeltaFt(j) * PipeObj(Abs(ctw)).HToP
                        pInt = PInterior - .JBranch.PipeElevDeltaFt(j) * PipeObj(Abs(ctw)).HToP
                    Case 24
                        p = JctPressureSolution - .JSurgeTank.PipeElevDeltaFt(j) * PipeObj(Abs(ctw)).HToP
                        pInt = PInterior - .JSurgeTank.PipeElevDeltaFt(j) * PipeObj(Abs(ctw)).HToP
                    Case 2
                        If .JTank.TankType = TankTypeEnum.TankGeneral Then
                            ' A pipe above the hydro liquid level sees only the surface pressure.
                            ' Below it, the head is measured from the tank bottom. Other tank
                            ' types leave p unset here; the second Select sets it.
                            If .JTank.PipeElevFt(j, -1, False) > .JTank.LiquidElevationFt(LiqLevelEnum.LiqLevelHydro) Then
                                p = .JTank.SurfacePressureSolver
                                pInt = p ' use p instead of .JTank.SurfacePressureSolver because may be different between pipes (rare)
                            Else
                                p = JctPressureSolution - (.JTank.PipeElevFt(j, -1, False) - .JTank.BottomTankElevationFt) * PipeObj(Abs(ctw)).HToP
                                pInt = PInterior - (.JTank.PipeElevFt(j, -1, False) - .JTank.BottomTankElevationFt) * PipeObj(Abs(ctw)).HToP
                            End If
                        End If
                    Case 28
                        ' The sign of ctw picks the side of the weir: positive uses the up-side
                        ' level and bottom, negative uses the down side. Here the test is >= where
                        ' the tank uses >.
                        If ctw > 0 Then
                            If .JWeir.PipeElevFt(j, False) >= .JWeir.LiquidUpElevationFt Then
                                p = .JWeir.SurfacePressureSolver
                                pInt = p ' use p instead of .JTank.SurfacePressureSolver because may be different between pipes (rare)
                            Else
                                p = JctPressureSolution - (.JWeir.PipeElevFt(j, False) - .JWeir.UpAreaBottomElevationFt) * PipeObj(Abs(ctw)).HToP
                                pInt = PInterior - (.JWeir.PipeElevFt(j, False) - .JWeir.UpAreaBottomElevationFt) * PipeObj(Abs(ctw)).HToP
                            End If
                        Else
                            If .JWeir.PipeElevFt(j, False) >= .JWeir.LiquidDownElevationFt Then
                                p = .JWeir.SurfacePressureSolver
                                pInt = p ' use p instead of .JTank.SurfacePressureSolver because may be different between pipes (rare)
                            Else
                                p = JctPressureSolution - (.JWeir.PipeElevFt(j, False) - .JWeir.DownAreaBottomElevationFt) * PipeObj(Abs(ctw)).HToP
                                pInt = PInterior - (.JWeir.PipeElevFt(j, False) - .JWeir.DownAreaBottomElevationFt) * PipeObj(Abs(ctw)).HToP
                            End If
                        End If
                    Case 5
                        ' The same DP_JctHydro offset is applied to every pipe. For type 17, only
                        ' pipes with a negative ctw get it.
                        p = JctPressureSolution - DP_JctHydro(jct)
                        pInt = PInterior - DP_JctHydro(jct)
                    Case 17
                        If ctw < 0 Then
                            p = JctPressureSolution - DP_JctHydro(jct)
                            pInt = PInterior - DP_JctHydro(jct)
                        Else
                            p = JctPressureSolution
                            pInt = PInterior
                        End If
                    Case Else
                        p = JctPressureSolution
                        pInt = PInterior
                End Select

                ' This second pass adds the junction loss to the elevation-corrected p. The loss
                ' is ResCoeff * Qnew * |Qold| taken at the section next to the end. This keeps the
                ' sign of the flow while using the old magnitude, e.g. 0.5 * 2 * |2| = 2.
                ' Resistance column 2 is used for downstream ends and column 1 for upstream ends.
                Select Case .JctType

                    ' Branch resistance should be modeled during these calculations. Branch resistance has flow dependent terms, these
                    ' should be approximated based on old flow. Note that new flow for this timestep has not been solved yet (other than pipes w/ interfaces).

                    ' If branch resistance is temperature dependent, the effect should be modeled at this time step not old time step
                    Case 1
                        If .JBranch.ResistanceDataExists Then
                            If ctw > 0 Then
                                sectionNumber = PipeObj(Abs(ctw)).NSections
                                ResCoeff = .JBranch.Resistance(j, 2)
                                p = p + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                                pInt = PInterior + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                            Else
                                sectionNumber = 0
                                ResCoeff = .JBranch.Resistance(j, 1)
                                p = p - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                                pInt = PInterior - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                            End If
                        End If

                    Case 24
                        If .JSurgeTank.ResistanceDataExists Then
                            If ctw > 0 Then
                                sectionNumber = PipeObj(Abs(ctw)).NSections
                                ResCoeff = .JSurgeTank.Resistance(j, 2)
                                p = p + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                                pInt = PInterior + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                            Else
                                sectionNumber = 0
                                ResCoeff = .JSurgeTank.Resistance(j, 1)
                                p = p - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                                pInt = PInterior - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                            End If
                        End If
                    Case 2
                        If .JTank.TankType = TankTypeEnum.TankGeneral Then
                            ' Resistance occurs at reservoir

                            If .JTank.ResistanceDataExists Then ' junction has resistance data
                                If ctw > 0 Then ' pipe connects to junction (positive index)
                                    sectionNumber = PipeObj(Abs(ctw)).NSections
                                    ResCoeff = .JTank.Resistance(j, 2)
                                    p = p + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                                    pInt = PInterior + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                                Else ' ctw less than zero, pipe goes into junction (negative index)
                                    sectionNumber = 0
                                    ResCoeff = .JTank.Resistance(j, 1)
                                    p = p - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                                    pInt = PInterior - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                                End If
                            End If
                        Else
                            ' if the reservoir is specified pressure tank then model the reservoir pressure
                            p = JctPressureSolution
                            pInt = PInterior
                        End If
                    Case 28
                        ' No resistance occurs at weir
                    Case 7
                        ' Tee contact is treated like a branch; resistance occurs at tees
                        If .JTeeWye.ResistanceDataExists Then
                            If ctw > 0 Then
                                sectionNumber = PipeObj(Abs(ctw)).NSections

                                ' Just use old velocity for this stuff, then use the tee formulat
                                ResCoeff = .JTeeWye.Resistance(j)
                                p = p + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))
                                pInt = PInterior + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1))

                            Else
                                sectionNumber = 0

                                ' Just use old velocity for this stuff, then use the tee formulat
                                ResCoeff = .JTeeWye.Resistance(j)
                                p = p - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))
                                pInt = PInterior - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1))

                            End If
                        End If

                        ' The data entry data is entered in terms of total (not specific) head loss)
                        ' multiplied by 0.5 to be consistent with friction J=B(Q/A)^2/2,B
                        ' 0.0069444438888889 conversion factor from lb/in^2 to lb/ft^2 and ft^2 to in^2
                        ' if reverse flow occurs, the code uses the input for forward flow
                    Case 5
                        ' calculate resistance coefficient
                        ResCoeff = CSng(.JAreaChange(diaChangeEnum.diaInput) * 0.5 * 0.0069444438888889 / (32.17404 * .rho * .JAreaChange.BaseAreaSqFt ^ 2))
                        If ctw > 0 Then ' pipe is connected by the downstream end
                            sectionNumber = PipeObj(Abs(ctw)).NSections
                            ' With the 0.5 already in ResCoeff, this second halving applies a
                            ' quarter of the input coefficient before unit conversion.
                            p = p + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1)) / 2
                            pInt = pInt + ResCoeff * PipeObj(Abs(ctw)).FlowDnSecNew(sectionNumber - 1) * Abs(PipeObj(Abs(ctw)).FlowDnSecOld(sectionNumber - 1)) / 2
                        Else ' pipe is connected by the upstream end
                            sectionNumber = 0
                            p = p - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1)) / 2
                            pInt = pInt - ResCoeff * PipeObj(Abs(ctw)).FlowUpSecNew(sectionNumber + 1) * Abs(PipeObj(Abs(ctw)).FlowUpSecOld(sectionNumber + 1)) / 2
                        End If
                    Case 17
                        ' pumps and valves are solved using a continuity equation assumption plus the orifice equation.
                        ' they are solved after the junction update
                        ' no calculations needed to be inserted here
                    Case Else
                        p = JctPressureSolution
                End Select

                ' if cavitation occurs, the vapor pressure is used in the interface or RTM solution
                If ModelCavitation = False Then
                    interfacevp = False ' shouldn't be True, anyway
                Else
                    ' Under DGCM, p is allowed below VaporPressure here, and the later DGCM
                    ' branches handle it instead of a clamp.
                    If p < .VaporPressure And ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then ' second half of test to prevent premature cavitation break
                        p = .VaporPressure
                        interfacevp = True
                    Else
                        interfacevp = IsVaporPressure
                    End If
                End If

                With PipeObj(Abs(ctw))
                    ' interfaces are either managed inside of the interface adjacent junction, except when the pipe is fully vaporized,
                    ' at which point the calculations go to the standard junction procedure.
                    ' use interface vapor pressure flag to turn off interface if pipe is fully vaporized (pressure is vapor)
                    If AdjacentInterfacesList IsNot Nothing Then
                        If ctw > 0 Then
                            sectionNumber = .NSections
                        Else
                            sectionNumber = 0
                        End If
                        .PStagSecNew(sectionNumber) = p
                        ' Any() returns True once per pipe, so iCount counts pipes next to
                        ' interfaces, not interfaces. Several interfaces on one segment still
                        ' count as one.
                        If AdjacentInterfacesList.Any(Function([interface]) [interface].PipeIndex = Abs(ctw)) = True Then ' if there is an interface adjacent junction, and this is the pipe that is directly connected
                            ' junction adjacent to an interface, skip for now, do later
                            iCount = iCount + 1
                        Else
                            If ctw > 0 Then
                                sectionNumber = .NSections
                                If interfacevp = False Then
                                    .FlowDnSecNew(sectionNumber) = MP(p, ctw, sectionNumber, False, 0.0)
                                Else
                                    .FlowDnSecNew(sectionNumber) = MP(p, ctw, sectionNumber, True, 0.0)
                                End If
                                .FlowUpSecNew(sectionNumber) = .FlowDnSecNew(sectionNumber)
                            Else
                                sectionNumber = 0
                                ' From here ctw is positive. The sign was already tested, and the
                                ' With target was fixed when the block began.
                                ctw = Abs(ctw)
                                If interfacevp = False Then
                                    .FlowDnSecNew(sectionNumber) = MM(p, ctw, sectionNumber, False, 0.0)
                                Else
                                    .FlowDnSecNew(sectionNumber) = MM(p, ctw, sectionNumber, True, 0.0)
                                End If
                                .FlowUpSecNew(sectionNumber) = .FlowDnSecNew(sectionNumber)
                            End If
                        End If
                    Else
                        If ctw > 0 Then
                            sectionNumber = .NSections
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                ' For a branch or tee with a positive K, this end's flow,
                                ' stagnation and interior pressure are left as they are. Its
                                ' existing flow is still added to FlowInSum.
                                If (JctObj(jct).JctType = 1 Or JctObj(jct).JctType = 7) AndAlso GetKFromBranchOrTee(j, jct) > 0 Then
                                    ' do nothing
                                Else
                                    SubVpCheck(p, .PStagSecOld(sectionNumber), .vp(1), DeltaTime, jct, False)
                                    ' perform solution in the pressure drive rather than actual wave speed modification
                                    .FlowUpSecNew(sectionNumber) = MP(p, ctw, sectionNumber, False, 0.0)
                                    .FlowDnSecNew(sectionNumber) = .FlowUpSecNew(sectionNumber)
                                    .PStagSecNew(sectionNumber) = p ' delta T add
                                    .PInteriorNew(sectionNumber) = pInt ' delta T add
                                End If
                                ' For a single-pipe call, FlowInSum ends at zero, which also drops
                                ' FlowIn.
                                If Pipe <> 0 Then
                                    FlowInSum = 0.0
                                Else
                                    ' Downstream ends subtract and upstream ends add. For example,
                                    ' FlowIn 1, a pipe delivering 3 at its downstream end and a
                                    ' pipe taking 2 at its upstream end give -1 - 3 + 2 = -2.
                                    FlowInSum -= .FlowUpSecNew(sectionNumber)
                                End If
                                ' Only the first DGCM pipe end reached sets RTMLocal. RTMLocal is
                                ' ByVal, so this does not persist past the call.
                                If RTMLocal = 0.0 Then
                                    RTMLocal = .RTM(sectionNumber)
                                Else
                                    ' already set, this prevents the bad interface from resetting RTM during solution
                                End If
                            Else
                                If interfacevp = False Then
                                    .FlowDnSecNew(sectionNumber) = MP(p, ctw, sectionNumber, False, 0.0)
                                Else
                                    .FlowDnSecNew(sectionNumber) = MP(p, ctw, sectionNumber, True, 0.0)
                                End If
                                .FlowUpSecNew(sectionNumber) = .FlowDnSecNew(sectionNumber)
                            End If
                        Else
                            ctw = Abs(ctw)
                            sectionNumber = 0
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                If (JctObj(jct).JctType = 1 Or JctObj(jct).JctType = 7) AndAlso GetKFromBranchOrTee(j, jct) > 0 Then
                                    ' do nothing
                                Else
                                    SubVpCheck(p, .PStagSecOld(sectionNumber), .vp(1), DeltaTime, jct, False)
                                    .FlowDnSecNew(sectionNumber) = MM(p, ctw, sectionNumber, False, 0.0)
                                    .FlowUpSecNew(sectionNumber) = .FlowDnSecNew(sectionNumber)
                                    .PStagSecNew(sectionNumber) = p ' delta T add
                                    .PInteriorNew(sectionNumber) = pInt ' delta T add
                                End If
                                If Pipe <> 0 Then
                                    FlowInSum = 0.0
                                Else
                                    FlowInSum += .FlowDnSecNew(sectionNumber)
                                End If
                                If RTMLocal = 0.0 Then
                                    RTMLocal = .RTM(sectionNumber)
                                Else
                                    ' already set, this prevents the bad interface from resetting RTM during solution
                                End If
                            Else
                                If interfacevp = False Then
                                    .FlowDnSecNew(sectionNumber) = MM(p, ctw, sectionNumber, False, 0.0)
                                Else
                                    .FlowDnSecNew(sectionNumber) = MM(p, ctw, sectionNumber, True, 0.0)
                                End If
                                .FlowUpSecNew(sectionNumber) = .FlowDnSecNew(sectionNumber)
                            End If

                        End If

                        ' Outside DGCM, a pipe end at vapor pressure gets its stagnation pressure
                        ' from GetStagnationPressure rather than p itself.
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ' don't enforce vp
                        Else
                            ' when pipe is fully vaporized, the pressure is less than or equal to the vapor pressure. 
                            If interfacevp = True Then
                                ' make sure headloss isn't correct important for later in solution
                                .PStagSecNew(sectionNumber) = GetStagnationPressure(p, ctw, sectionNumber) ' delta T wrong
                            Else
                                .PStagSecNew(sectionNumber) = p ' delta T wrong
                                If ModelCavitation Then
                                    ' if the pressure becomes negative, must go back through the equation to find the stagnation pressure
                                    If GetStaticPressure(ctw, sectionNumber, .vp(1), False) < .vp(1) Then
                                        .PStagSecNew(sectionNumber) = GetStagnationPressure(.vp(1), ctw, sectionNumber)
                                        ' SavedErrorMessageExists limits the warning to once per
                                        ' junction for the whole run, not once per step.
                                        If IsPressureBoundary And Not JctObj(jct).SavedErrorMessageExists Then
                                            JctObj(jct).SavedErrorMessageExists = True

                                            AddSavedErrorMessage(LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "Junction", "", "", "", "", "", "") & " " & JctObj(jct).NumberAndName(False, 1, True) & " " & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "fixed stagnation pressure cannot be maintained because it causes cavitation. Predictions after cavitation occurs at this junction are not valid.", "", "", "", "", "", ""))
                                            Dim args As New List(Of String)
                                            args.Add(JctObj(jct).NumberAndName(False, 1, True))
                                            MessageManager.addMessage(MessageMgr.messageTypeEnum.ImpJctFixedStagPressureNotMaintained, args, JctObj(jct).Number, False)
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End With
                ' Written on every pass with the same value, so the result equals a single write.
                If SetPressure = True Then
                    JctObj(jct).TransientJctPressure = JctPressureSolution
                End If
            Next j 'next pipe - middle of section 3

            ' if there is an interface directly connected to the junction, then the flows for the pipes with no interface are corrected
            ' to give an interface flow such that the sum of the flows at the junction is equal to zero.
            If iCount > 0 Then
                ' if using vp, do separate flows.
                ' FlowSum contains the flow in for this section
                FlowSum = 0.0
                ' Runs only when iCount > 0, which can happen only if AdjacentInterfacesList is
                ' not Nothing, so the list is never Nothing here. Downstream ends add and upstream
                ' ends subtract, so FlowSum is the net flow into the junction from pipes without
                ' interfaces.
                For j = jFrom To jTo
                    ctw = .PipeIndexSigned(j)
                    With PipeObj(Abs(ctw)) 'begin with count 2 - sectioning
                        ' don't consider pipes with interfaces during this part of the analysis
                        ' all pipes for interface handled in interface adjacent analysis
                        If AdjacentInterfacesList.Any(Function([interface]) [interface].PipeIndex = Abs(ctw)) = False Then ' if there is an interface adjacent junction, and this is the pipe that is directly connected
                            If ctw > 0 Then
                                sectionNumber = .NSections
                                FlowSum += .FlowDnSecNew(sectionNumber)
                            Else
                                ctw = Abs(ctw)
                                sectionNumber = 0
                                FlowSum -= .FlowUpSecNew(sectionNumber)
                            End If
                        End If
                    End With
                Next j 'next pipe - count 2 - sectioning

                ' correct flows with interface, two loops are needed because the sum needs to be completed before the subtraction is done
                For j = jFrom To jTo
                    ctw = .PipeIndexSigned(j)
                    With PipeObj(Abs(ctw))
                        ' only perform calculations at a interface
                        If AdjacentInterfacesList.Any(Function([interface]) [interface].PipeIndex = Abs(ctw)) = True Then ' if there is an interface adjacent junction, and this is the pipe that is directly connected
                            If ctw > 0 Then
                                sectionNumber = .NSections
                                ' the flow in
                                ' divide it by the number of interfaces
                                .FlowUpSecNew(sectionNumber) = -FlowSum / iCount ' assign in new array
                                .FlowDnSecNew(sectionNumber) = .FlowUpSecNew(sectionNumber)
                            Else
                                ctw = Abs(ctw)
                                sectionNumber = 0
                                ' note the sign change from the other loop
                                .FlowUpSecNew(sectionNumber) = FlowSum / iCount
                                .FlowDnSecNew(sectionNumber) = .FlowUpSecNew(sectionNumber)
                            End If

                        End If
                    End With
                Next j
            End If


            ' Under DGCM, VVSecNew is refreshed at each pipe end. p and pInt are reused here as
            ' scratch values, not pressures.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                For j = jFrom To jTo
                    ctw = .PipeIndex(j)
                    sectionNumber = GetPipeSectionAtEnd(jct, ctw, -1)
                    With PipeObj(Abs(ctw))
                        ' don't update RTM for empty pipes - will handle with empty pipe logic
                        ' don't update RTM where there is a photocell (if the photocell has already been solved - overwrites the C to make dynamic density correct)
                        ' may be re-set when interface is managed in the interface adjacent (I wouldn't think so, handled above)
                        ' no value is set for the partially filled pipes.
                        If .PartialPipeStatus <= 2 Then
                            If .PInteriorNew(sectionNumber) < .vp(1) And .PInteriorOld(sectionNumber) > .vp(1) Then
                                ' This branch runs when the interior pressure crossed below vp(1)
                                ' during this step. pInt becomes the part of DeltaTime after the
                                ' crossing. For example, vp(1) = 2, PInteriorNew = 0, PInteriorOld
                                ' = 8 and DeltaTime = 0.01 give 2/8 * 0.01 = 0.0025.
                                pInt = (.vp(1) - .PInteriorNew(sectionNumber)) / (.PInteriorOld(sectionNumber) - .PInteriorNew(sectionNumber)) * DeltaTime
                                If JctObj(jct).JctType = 1 Then
                                    p = .VVSecOld(sectionNumber, True) + pInt * PSI / .rho * FlowInSum
                                Else
                                    p = SumVVSecOld(jct) + pInt * PSI / .rho * FlowInSum
                                    ' The junction total is shared out by each pipe's RTM relative
                                    ' to RTMLocal. A pipe with RTM twice RTMLocal gets twice the
                                    ' summed value.
                                    p = p * .RTM(sectionNumber) / RTMLocal ' adjust so relative mass is constant, if total changes because v changes
                                End If
                            ElseIf .PStagSecNew(sectionNumber) > (.vp(1)) Then
                                ' this code actually turned off vp or a constrained Pstag in some cases
                                If JctObj(jct).JctType = 1 Then
                                    ' PSI weights new against old junction flow. PSI = 1 uses only
                                    ' FlowInSum, and PSI = 0 uses only FlowOldSum.
                                    p = .VVSecOld(sectionNumber, True) + DeltaTime / .rho * (PSI * FlowInSum + (1 - PSI) * FlowOldSum)
                                Else
                                    ' keep rtm constant with pressure, note that this is flawed
                                    p = .RTM(sectionNumber) / (.PStagSecNew(sectionNumber) - (.vp(1)))
                                End If
                            Else
                                p = .VVSecOld(sectionNumber, True) + DeltaTime / .rho * (PSI * FlowInSum + (1 - PSI) * FlowOldSum)
                            End If
                            ' A non-positive result is replaced by RTM divided by the margin of
                            ' stagnation pressure over vp(1).
                            If p <= 0 Then
                                ' most probable cause - branch DP solution fell during sucession through code
                                ' would like to fix but impact could be more than is worth
                                p = .RTM(sectionNumber) / (.PStagSecNew(sectionNumber) - (.vp(1)))
                            End If
                            .VVSecNew(sectionNumber) = p
                        End If ' not partial pipes
                    End With
                Next j
            End If
        End With
    End Sub


End Module
