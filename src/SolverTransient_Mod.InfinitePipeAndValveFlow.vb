Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod

    Private Sub InfinitePipeCalc(ByRef jct As Integer)
        'Finds the pressure and flow at an infinite pipe. No waterhammer wave propagation
        'is considered. This is only applicable for uniform pipes and using the SVCM
        'articulated cavitation model.

        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            ' DGCM is rejected before any junction or pipe state is read or changed, so the step
            ' leaves the section values untouched.
            TransientSolverError = SolverErrorEnum.ItplUsingDGCM
            Exit Sub
        End If

        Dim KnownFlowKN As AssignedFlow
        Dim KNKnownPres As AssignedPressure

        Dim tempP1, tempP2, tempF1 As Double
        Dim tempF2, tempVV1, tempVV2 As Double
        Dim PInf As Double, FInf As Double, VVInf As Double

        Select Case JctObj(jct).JctType
            Case ComponentData.JunctionTypeEnum.KQ_DadtConstant
                KnownFlowKN = JctObj(jct).JFlowKnown
                tempP1 = KnownFlowKN.PNSec1TMinus2
                tempP2 = KnownFlowKN.PNSec2TMinus3
                tempF1 = KnownFlowKN.FlowNSec1TMinus2
                tempF2 = KnownFlowKN.FlowNSec2TMinus3
                PInf = KnownFlowKN.PInfTMinus1
                FInf = KnownFlowKN.FlowInfTMinus1
                VVInf = KnownFlowKN.VVInfTMinus1
                tempVV1 = KnownFlowKN.VVNSec1TMinus2
                tempVV2 = KnownFlowKN.VVNSec2TMinus3
                KnownFlowKN = Nothing
            Case ComponentData.JunctionTypeEnum.KP_DadtConstant
                KNKnownPres = JctObj(jct).JPresKnown
                tempP1 = KNKnownPres.PNSec1TMinus2
                tempP2 = KNKnownPres.PNSec2TMinus3
                tempF1 = KNKnownPres.FlowNSec1TMinus2
                tempF2 = KNKnownPres.FlowNSec2TMinus3
                PInf = KNKnownPres.PInfTMinus1
                FInf = KNKnownPres.FlowInfTMinus1
                VVInf = KNKnownPres.VVInfTMinus1
                tempVV1 = KNKnownPres.VVNSec1TMinus2
                tempVV2 = KNKnownPres.VVNSec2TMinus3
                KNKnownPres = Nothing
        End Select

        Dim m As Long
        Dim cp1, CM2, BP1, BM2 As Double
        Dim pipeIndex As Integer
        Dim myPipe As Pipe_Cls
        'Find the 2 pipe sections at the 1st pipe connecting to the junction.
        GetConnectingPipeSectionNums(jct, pipeIndex, m)
        pipeIndex = Math.Abs(pipeIndex)
        myPipe = PipeObj(pipeIndex)
        ' A positive signed index means the pipe ends at the junction, so its last section
        ' NSections is used. Otherwise the first section, 0, is used.
        If JctObj(jct).PipeIndexSigned(1) > 0 Then 'Pipe entering the infinite pipe is the 1st pipe of the junction
            m = myPipe.NSections
            ' The friction resistance is recomputed only for the TV_Simple and TV_Brunone models.
            ' Other models keep the stored RSec(m).
            If (myPipe.PipeTransientFrictionModel = GlobalDeclarations.transientFrictionModelEnum.TV_Simple) Or (myPipe.PipeTransientFrictionModel = GlobalDeclarations.transientFrictionModelEnum.TV_Brunone) Then _
                myPipe.RSec(m) = myPipe.RSecCalc(FInf, m, True)
            If FInf = 0 Then 'if water is standing do not add local T&V friction head loss to computed pressures
                cp1 = myPipe.cp(m)
                CM2 = PInf - myPipe.BSolver * FInf - myPipe.HToP * myPipe.dz(m) + myPipe.RSec(m) * FInf * Math.Abs(FInf) 'added back in because it is in FSUpSecOld but later it is subtracted from PStag
                BP1 = myPipe.BP(m)
                BM2 = myPipe.BSolver
            Else
                cp1 = myPipe.cp(m)
                CM2 = PInf - myPipe.BSolver * FInf - myPipe.HToP * myPipe.dz(m)
                BP1 = myPipe.BP(m)
                ' For moving flow the transient friction is linearised into the B coefficient as
                ' RSec * |FInf|, taken from the previous infinite-pipe flow.
                BM2 = myPipe.BSolver + myPipe.RSec(m) * Math.Abs(FInf)
            End If
        Else 'Pipe entering inf is last pipe of the junction
            m = 0
            If (myPipe.PipeTransientFrictionModel = GlobalDeclarations.transientFrictionModelEnum.TV_Simple) Or (myPipe.PipeTransientFrictionModel = GlobalDeclarations.transientFrictionModelEnum.TV_Brunone) Then _
                myPipe.RSec(m + 1) = myPipe.RSecCalc(FInf, m)
            If FInf = 0 Then 'if water is standing do not add local T&V friction head loss to computed pressures
                cp1 = PInf + myPipe.BSolver * FInf + myPipe.HToP * myPipe.dz(m + 1) - myPipe.RSec(m + 1) * FInf * Math.Abs(FInf) 'subtracted back in because it is in FSDnSecOld but later it is added to PStag
                CM2 = myPipe.CM(m)
                BP1 = myPipe.BSolver
                BM2 = myPipe.BM(m)
            Else
                cp1 = PInf + myPipe.BSolver * FInf + myPipe.HToP * myPipe.dz(m + 1)
                CM2 = myPipe.CM(m)
                BP1 = myPipe.BSolver + myPipe.RSec(m + 1) * Math.Abs(FInf)
                BM2 = myPipe.BM(m)
            End If
        End If

        'Get the PStagCav and GasTerm from governing equations for the case that cavitation occurs.
        Dim GasTerm, PStagCav, RHS As Double 'RHS of PStagCav final nonlinear equation
        Dim DQDt As Double 'change in flow rate to calculate vapor cavity volume: DQDt
        Dim Discr As Double 'Value of solution of quadratic equation under sqrt sign
        Dim PStagMod As Double 'modified pstag used to calc PStagCav after cavitation has occured
        Dim PInterior As Double
        If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
            GasTerm = myPipe.RTM(m) * BP1 * BM2 * myPipe.rho / (DeltaTime / 2) / PSI / (BP1 + BM2)
            RHS = myPipe.VVSecOld(m) * Units_Mod.Convert_To_lbm_ft3(ComponentData.SystemData.DensityUnits) * ComponentData.SystemData.Density / (DeltaTime / 2) / PSI + (1 - PSI) * (myPipe.FlowDnSecOld(m) - myPipe.FlowUpSecOld(m)) / PSI
            PInterior = InteriorPipePressure(cp1, CM2, BP1, BM2, 0)
            If RHS < 0 Then RHS = 0
            PStagMod = 0.5 * (myPipe.ZSec(m) * myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) - PInterior + RHS * BP1 * BM2 / (BP1 + BM2))
            If PStagMod <> 0 Then
                Discr = GasTerm / (PStagMod ^ 2)
                If Discr <= 0.001 Then
                    If PStagMod < 0 Then
                        PStagCav = myPipe.ZSec(m) * myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) - PStagMod * 2 - GasTerm / (PStagMod * 2)
                    Else
                        PStagCav = myPipe.ZSec(m) * myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) + GasTerm / (PStagMod * 2)
                    End If
                Else
                    If PStagMod < 0 Then
                        PStagCav = myPipe.ZSec(m) * myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) - PStagMod * (1 + CommonNumbers.Sqrt(1 + Discr))
                    Else
                        PStagCav = myPipe.ZSec(m) * myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) - PStagMod * (1 - CommonNumbers.Sqrt(1 + Discr))
                    End If
                End If
            Else
                PStagCav = myPipe.ZSec(m) * myPipe.rho / 144 + myPipe.vp(1) + CommonNumbers.Sqrt(GasTerm)
            End If
            myPipe.FlowUpSecNew(m) = (cp1 - PStagCav) / BP1
            myPipe.FlowDnSecNew(m) = (PStagCav - CM2) / BM2

            'Determine whether vapor is still present at m+1 or has collapsed.
            If (PInterior < (myPipe.ZSec(m) / myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))))) And (myPipe.PInteriorOld(m) > (myPipe.ZSec(m) / myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))))) Then
                'For the case that m+1 is not in the cavitation region at the old time step
                DQDt = (myPipe.ZSec(m) / myPipe.rho / 144 + (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))) - PInterior) / (myPipe.PStagSecOld(m) - PInterior) * (DeltaTime / 2)
                myPipe.VVSecNew(m) = myPipe.VVSecOld(m) + DQDt * PSI * (myPipe.FlowDnSecNew(m) - myPipe.FlowUpSecNew(m))
            Else
                'For the case that m+1 is already in the previous cavitation region
                myPipe.VVSecNew(m) = myPipe.VVSecOld(m) + DeltaTime / 2 * (PSI * (myPipe.FlowDnSecNew(m) - myPipe.FlowUpSecNew(m)) / myPipe.rho + (1 - PSI) * (myPipe.FlowDnSecOld(m) - myPipe.FlowUpSecOld(m)) / myPipe.rho)
            End If

            myPipe.PStagSecNew(m) = PStagCav
            If GetStaticPressure(pipeIndex, m, myPipe.vp(1), False) < myPipe.vp(1) Then myPipe.PStagSecNew(m) = GetStagnationPressure(myPipe.vp(1), pipeIndex, m)
            If myPipe.VVSecNew(m) <= 0 Then myPipe.VVSecNew(m) = myPipe.RTM(m) / (myPipe.PStagSecNew(m) - myPipe.ZSec(m) * myPipe.rho / 144 - (myPipe.vp(1) - GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, , , myPipe.ZSec(m))))

            If PressureLowerThanVaporPresAtJct(jct) Then
                'flag that oscillatory cavitation reached in infinite pipe
                JctObj(jct).SpecificJunctionType.InfinitePipeCavitationReached = True
            End If
        Else
            'non cav cases
            myPipe.PStagSecNew(m) = InteriorPipePressure(cp1, CM2, BP1, BM2, 0)
            ' This flag is still set here so that low pressure is reported even when no cavitation
            ' model runs. It only becomes True when ModelCavitation is on.
            If PressureLowerThanVaporPresAtJct(jct) Then
                'flag that oscillatory cavitation reached in infinite pipe
                JctObj(jct).SpecificJunctionType.InfinitePipeCavitationReached = True
            End If

            ' The non-cavitating case has no vapor volume to absorb a difference, so upstream and
            ' downstream flow at the section are equal.
            myPipe.FlowDnSecNew(m) = InteriorPipeFlow(cp1, CM2, BP1, BM2, 0)
            myPipe.FlowUpSecNew(m) = myPipe.FlowDnSecNew(m)
        End If

        'assemble formulas for finding FlowInf & Pstag at jct at next time step 
        Dim PStagNew As Double
        Dim FlowOld, PStagSecOld, FlowSecOld, PStagSecOld2, FlowSecOld2, VVSecOld2, VVSecOld As Double
        Dim PStagSec2, FlowSec2, VVSec2 As Double
        Dim PNewInf, FlowNewInf, VVNewInf As Double 'predicted values for next time step

        'supply first guess for iterations - extrapolate known values (old time step)
        PStagNew = myPipe.PStagSecOld(m) 'PStagSecOld & PStagSecNew of the same section are the same for this model
        ' The flow at the junction face is taken on the side that touches the infinite pipe:
        ' upstream flow at the pipe end, downstream flow at the pipe start.
        If JctObj(jct).PipeIndexSigned(1) > 0 Then
            FlowOld = myPipe.FlowUpSecOld(m)
        Else
            FlowOld = myPipe.FlowDnSecOld(m)
        End If
        VVSecOld = myPipe.VVSecOld(m, True)
        Select Case JctObj(jct).JctType
            Case ComponentData.JunctionTypeEnum.KQ_DadtConstant
                KnownFlowKN = JctObj(jct).JFlowKnown
                PStagSecOld2 = KnownFlowKN.PNSec2TMinus2
                FlowSecOld2 = KnownFlowKN.FlowNSec2TMinus2
                VVSecOld2 = KnownFlowKN.VVNSec2TMinus2
                KnownFlowKN = Nothing
            Case ComponentData.JunctionTypeEnum.KP_DadtConstant
                KNKnownPres = JctObj(jct).JPresKnown
                PStagSecOld2 = KNKnownPres.PNSec2TMinus2
                FlowSecOld2 = KNKnownPres.FlowNSec2TMinus2
                VVSecOld2 = KNKnownPres.VVNSec2TMinus2
                KNKnownPres = Nothing
        End Select
        If myPipe.NSections >= 2 Then
            ' Quadratic extrapolation through three equally spaced time levels: next = 3*a - 3*b +
            ' c. Example: 7, 8, 10 gives 30 - 24 + 7 = 13, because the differences grow 1, 2, 3.
            PNewInf = 3 * PStagNew - 3 * tempP1 + tempP2
            FlowNewInf = 3 * FlowOld - 3 * tempF1 + tempF2
            VVNewInf = 3 * VVSecOld - 3 * tempVV1 + tempVV2
        Else
            ' With one section only two levels are kept, so the extrapolation is linear: 2*a - b.
            ' Example: 8 then 10 gives 12.
            PNewInf = 2 * PStagNew - tempP1
            FlowNewInf = 2 * FlowOld - tempF1
            VVNewInf = 2 * VVSecOld - tempVV1
        End If

        If JctObj(jct).PipeIndexSigned(1) > 0 Then
            PStagSecOld = myPipe.PStagSecOld(m - 1)
            FlowSecOld = myPipe.FlowUpSecOld(m - 1)
            VVSecOld = myPipe.VVSecOld(m - 1, True)
            ' Sections m-2 and m+2 exist only when the pipe has at least two sections. Otherwise
            ' PStagSec2, FlowSec2 and VVSec2 stay 0 and are stored as 0.
            If myPipe.NSections >= 2 Then
                PStagSec2 = myPipe.PStagSecOld(m - 2)
                FlowSec2 = myPipe.FlowUpSecOld(m - 2)
                VVSec2 = myPipe.VVSecOld(m - 2, True)
            End If
        Else
            PStagSecOld = myPipe.PStagSecOld(m + 1)
            FlowSecOld = myPipe.FlowUpSecOld(m + 1)
            VVSecOld = myPipe.VVSecOld(m + 1, True)
            If myPipe.NSections >= 2 Then
                PStagSec2 = myPipe.PStagSecOld(m + 2)
                FlowSec2 = myPipe.FlowUpSecOld(m + 2)
                VVSec2 = myPipe.VVSecOld(m + 2, True)
            End If
        End If
        myPipe = Nothing

        ' Shifts the stored history one step for the next call. The values read at the start of
        ' this routine must be taken before this overwrite.
        Select Case JctObj(jct).JctType
            Case ComponentData.JunctionTypeEnum.KQ_DadtConstant
                KnownFlowKN = JctObj(jct).JFlowKnown
                With KnownFlowKN
                    .PInfTMinus1 = PNewInf
                    .FlowInfTMinus1 = FlowNewInf
                    .PNSec1TMinus2 = PStagSecOld
                    .PNSec2TMinus3 = PStagSecOld2
                    .PNSec2TMinus2 = PStagSec2
                    .FlowNSec1TMinus2 = FlowSecOld
                    .FlowNSec2TMinus3 = FlowSecOld2
                    .FlowNSec2TMinus2 = FlowSec2
                    .VVInfTMinus1 = VVNewInf
                    .VVNSec1TMinus2 = VVSecOld
                    .VVNSec2TMinus3 = VVSecOld2
                    .VVNSec2TMinus2 = VVSec2
                End With
                KnownFlowKN = Nothing
            Case ComponentData.JunctionTypeEnum.KP_DadtConstant
                KNKnownPres = JctObj(jct).JPresKnown
                With KNKnownPres
                    .PInfTMinus1 = PNewInf
                    .FlowInfTMinus1 = FlowNewInf
                    .PNSec1TMinus2 = PStagSecOld
                    .PNSec2TMinus3 = PStagSecOld2
                    .PNSec2TMinus2 = PStagSec2
                    .FlowNSec1TMinus2 = FlowSecOld
                    .FlowNSec2TMinus3 = FlowSecOld2
                    .FlowNSec2TMinus2 = FlowSec2
                    .VVInfTMinus1 = VVNewInf
                    .VVNSec1TMinus2 = VVSecOld
                    .VVNSec2TMinus3 = VVSecOld2
                    .VVNSec2TMinus2 = VVSec2
                End With
                KNKnownPres = Nothing
        End Select
    End Sub

    'Purpose: determines if the pressure at any cross section connected to the specified junction is lower than the vapor pressure of the pipe containing that cross section.
    'Inputs:  jct:   index of the junction to be checked
    '         Pipe:  (optional) index of the specific pipe to be considered
    'Returns: true if pressure lower than vapor pressure is found
    Private Function PressureLowerThanVaporPresAtJct(jct As Integer, Optional ByRef Pipe As Integer = 0) As Boolean
        Dim i As Integer
        Dim idx As Integer
        Dim n As Long
        PressureLowerThanVaporPresAtJct = False
        ' Returns False whenever cavitation is not modelled, regardless of the actual pressures.
        If Not ModelCavitation Then Exit Function
        With JctObj(jct)
            For i = 1 To .NumberOfPipes
                idx = .PipeIndexSigned(i)
                ' Pipe = 0 checks every pipe at the junction. Otherwise only the pipe whose
                ' absolute index matches is checked.
                If Pipe = 0 Or Pipe = Math.Abs(idx) Then
                    With PipeObj(Math.Abs(idx))
                        ' A positive sign means the pipe ends here, so its last section is tested.
                        ' A negative sign means the pipe starts here, so section 0 is tested.
                        If idx > 0 Then
                            n = .NSections
                        Else
                            idx = Math.Abs(idx)
                            n = 0
                        End If
                        ' Equal to vapor pressure counts as lower. The search stops at the first
                        ' pipe that qualifies.
                        If GetStaticPressure(Math.Abs(idx), n, .vp(1), False) <= .vp(1) Then _
                            PressureLowerThanVaporPresAtJct = True : Exit For
                    End With
                End If
            Next
        End With
    End Function

    Private Function ValveFlowCalc(ByRef cp1 As Double, ByRef CM2 As Double, ByRef BP1 As Double, ByRef BM2 As Double, Cv As Single, ByRef rho As Single, Optional ByRef DPHydro As Double = 0) As Double
        'SS model

        Dim Ct As Single
        Dim Bplus As Single, Cplus As Single
        Const epsciv As Single = 0.0001
        Dim epsilon As Single

        ' A negative Cv means no valve restriction, so the flow is the plain pipe characteristic.
        ' A zero Cv forces zero flow whatever the pressure difference.
        If Cv < 0 Then
            ValveFlowCalc = InteriorPipeFlow(cp1, CM2, BP1, BM2, DPHydro)
            Exit Function
        ElseIf Cv = 0 Then
            'for removing flow regardless of DP
            ValveFlowCalc = 0
            Exit Function
        End If

        Ct = Ct_From_Cv(Cv, rho)
        Bplus = BP1 + BM2
        Cplus = cp1 - CM2 - DPHydro
        If Bplus <> 0 Then
            ' epsilon is the term x in sqrt(1 + x) that the square-root form effectively computes.
            ' Below epsciv (1e-4), the first-order expansion is used instead, because subtracting
            ' two nearly equal Single values loses the flow. Example: Ct = 1, Bplus = 10, Cplus =
            ' 0.001 gives epsilon = 2e-5, so the flow is 0.001 / 10 = 1e-4, which matches -10 +
            ' sqrt(100.002).
            epsilon = Math.Abs(2 * Cplus / (Ct * Bplus ^ 2))
        Else
            ' A zero Bplus would divide by zero in the expansion, so epsilon is pushed just above
            ' epsciv to force the square-root form. That form then reduces to sqrt(2 * Ct *
            ' Cplus).
            epsilon = epsciv * 1.01
        End If

        ' The sign of Cplus picks the root. Cplus >= 0 gives a flow of zero or more, and outflow
        ' gives a negative flow.
        If Cplus >= 0 Then 'Inflow
            If epsilon > epsciv Then
                ValveFlowCalc = -Ct * Bplus + CommonNumbers.Sqrt((Ct * Bplus) ^ 2 + 2 * Ct * Cplus)
            Else
                If Bplus < 0 Then
                    ' With Bplus negative, |Ct * Bplus| equals -Ct * Bplus, so the expansion of
                    ' the square-root form becomes -2 * Ct * Bplus - Cplus / Bplus rather than
                    ' Cplus / Bplus.
                    ValveFlowCalc = -2 * Ct * Bplus - Cplus / Bplus
                ElseIf Bplus > 0 Then
                    ValveFlowCalc = Cplus / Bplus
                End If
            End If
        Else 'Outflow
            If epsilon > epsciv Then
                ValveFlowCalc = Ct * Bplus - CommonNumbers.Sqrt((Ct * Bplus) ^ 2 - 2 * Ct * Cplus)
            Else
                If Bplus < 0 Then
                    ValveFlowCalc = 2 * Ct * Bplus - Cplus / Bplus
                ElseIf Bplus > 0 Then
                    ValveFlowCalc = Cplus / Bplus
                End If
            End If
        End If

    End Function


    Private Sub SumJct(ByRef jct As Integer, ByRef SumB As Double, ByRef SumC As Double)
        'Sums the B's and C's of the connecting pipes of the junction.

        Dim Rterm As Single, Hterm As Single
        Dim n As Long
        Dim pipeNum As Integer
        Dim bp1 As Double, cp1 As Double, bm2 As Double, cm2 As Double
        Dim x As JunctionCommon = JctObj(jct)

        ' SumB and SumC are ByRef outputs and must start from zero on every call.
        SumC = 0
        SumB = 0
        For i As Integer = 1 To x.NumberOfPipes
            pipeNum = x.PipeIndexSigned(i)
            Dim UpDownPipeNum As Integer
            Select Case x.JctType
                Case ComponentData.JunctionTypeEnum.KPI_TeeWye
                    Rterm = x.JTeeWye.Resistance(i)
                    Hterm = 0
                Case ComponentData.JunctionTypeEnum.KP_Branch
                    ' The resistance table is indexed 2 for a pipe ending at the junction and 1
                    ' for a pipe leaving it.
                    If pipeNum > 0 Then UpDownPipeNum = 2 Else UpDownPipeNum = 1
                    Rterm = x.JBranch.Resistance(i, UpDownPipeNum)
                    ' The elevation offset is converted from feet to pressure with the pipe's HToP
                    ' and taken off the C term.
                    Hterm = -x.JBranch.PipeElevDeltaFt(i) * PipeObj(Math.Abs(pipeNum)).HToP
                Case ComponentData.JunctionTypeEnum.KP_SurgeTank
                    If pipeNum > 0 Then UpDownPipeNum = 2 Else UpDownPipeNum = 1
                    Rterm = x.JSurgeTank.Resistance(i, UpDownPipeNum)
                    Hterm = -x.JSurgeTank.PipeElevDeltaFt(i) * PipeObj(Math.Abs(pipeNum)).HToP
                Case ComponentData.JunctionTypeEnum.KP_Tank
                    If x.JTank.TankType = 1 Then
                        If pipeNum > 0 Then UpDownPipeNum = 2 Else UpDownPipeNum = 1
                        Rterm = x.JTank.Resistance(i, UpDownPipeNum)
                        ' A pipe entering below the liquid level sees the liquid head down to its
                        ' own elevation. Above the level, only the full liquid depth over the tank
                        ' bottom applies.
                        If x.JTank.PipeElevFt(i) < x.JTank.LiquidElevationFt(GlobalDeclarations.LiqLevelEnum.LiqLevelHydro) Then
                            Hterm = -(x.JTank.PipeElevFt(i) - x.JTank.BottomTankElevationFt) * PipeObj(Math.Abs(pipeNum)).HToP
                        Else
                            Hterm = -(x.JTank.LiquidElevationFt(GlobalDeclarations.LiqLevelEnum.LiqLevelHydro) - x.JTank.BottomTankElevationFt) * PipeObj(Math.Abs(pipeNum)).HToP
                        End If
                    End If
                Case Else
                    Rterm = 0
                    Hterm = 0
            End Select
            With PipeObj(Math.Abs(pipeNum))
                ' Partially full pipes at their high or low junction add nothing. If every pipe is
                ' skipped, SumB stays 0.
                If .PartialPipeStatus >= 3 And jct = .JctIndexHighElevation Then 'or higher in a partially full pipe (ie tee jct connecting to slope of partially full pipe)
                    Continue For 'don't add towards B's & C's
                ElseIf .PartialPipeStatus >= 4 And jct = .JctIndexLowElevation Then 'at the lower elevation of a partially full pipe
                    Continue For 'don't add towards B's & C's
                Else
                    'full pipe
                    If pipeNum > 0 Then
                        n = .NSections
                        ' Junction resistance is linearised with the previous step's flow in the
                        ' adjacent section. A zero old flow leaves just the pipe's BP.
                        bp1 = .BP(n) + Rterm * Math.Abs(.FlowDnSecOld(n - 1))
                        cp1 = .cp(n) - Hterm
                        ' Each full pipe adds C/B and 1/B. Every B must be nonzero, or the sums
                        ' become infinite.
                        SumC = SumC + cp1 / bp1
                        SumB = SumB + 1 / bp1
                    Else
                        pipeNum = Math.Abs(pipeNum)
                        n = 0
                        bm2 = .BM(n) + Rterm * Math.Abs(.FlowUpSecOld(n + 1))
                        cm2 = .CM(n) - Hterm
                        SumC = SumC + cm2 / bm2
                        SumB = SumB + 1 / bm2
                    End If
                End If
            End With
        Next
        x = Nothing
    End Sub

End Module
