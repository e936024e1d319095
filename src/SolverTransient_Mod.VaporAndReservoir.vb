Option Strict Off
Option Explicit On

Imports CodeBase.GlobalDeclarations

Partial Module SolverTransient_Mod

#Region "Vapor Branch Calcs"
    ''' <summary>
    ''' Solves a branch or tee junction for one time step. Under DGCM, junctions with resistance
    ''' data search a flow bracket, and other DGCM junctions take a direct pressure from the
    ''' old-step cavity volumes. Other models use the characteristic pressure, pinned at vapor
    ''' pressure while a cavity exists.
    ''' </summary>
    Private Sub BranchVaporCalculations(ByRef jct As Integer, ByRef FlowIn As Double, ByRef FlowInLast As Double, ByRef SumC As Double, ByRef SumB As Double, Optional ByRef JctPressure As Double = 0)

        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

            'call branch solver and converge on pressure

            With JctObj(jct)

                Dim solveVCFlag As Boolean = False

                Select Case .JctType

                    Case JunctionTypes.BranchType
                        If JctObj(jct).JBranch.ResistanceDataExists Then
                            solveVCFlag = True
                        End If

                    Case JunctionTypes.wyeTeeType
                        If JctObj(jct).JTeeWye.ResistanceDataExists Then
                            solveVCFlag = True
                        End If

                    Case Else
                        solveVCFlag = False
                End Select

                Dim iteration As Integer
                Dim check As Double
                Dim psum As Double
                Dim vvSum As Double
                Dim maxIterations As Integer = 1000
                Dim minPressureChange As Double = 0.00001
                Dim minResidual As Double = 0.000000000001
                Dim minPressureStep As Double = 0.000001
                Dim minFlowMismatch As Double = 0.00000001
                Dim i As Integer
                Dim pipenum As Integer
                Dim legFlow As Double
                Dim px As Double
                Dim pendSec As Long
                Dim legK As Single
                Dim legCv As Single
                Dim bv As Double
                Dim aCoeff As Double
                Dim bCoeff As Double
                Dim flows As Double
                Dim bracketWidth As Double
                Dim pOld As Double
                Dim flowc As Double
                Dim Qpsum As Double
                Dim QCoefMin As Double
                Dim QCoefMax As Double
                Dim bracketMin As Double
                Dim bracketMax As Double
                Dim deltaP As Double
                Dim deltaPNew As Double

                If solveVCFlag Then

                    For i = 1 To .NumberOfPipes
                        pendSec = GetPipeSectionAtEnd(jct, .PipeIndex(i), i)
                        With PipeObj(JctObj(jct).PipeIndex(i))

                            psum += .RTM(pendSec)

                        End With 'PipeObj(JctObj(jct).PipeIndex(i))
                    Next

                    ' vvSum is the cavity volume implied by the current junction pressure, psum/(p
                    ' - vp), the same form PressureKnownCalc uses for VVSecNew. The junction
                    ' pressure must differ from the first pipe's vp(1), which is applied to every
                    ' leg here.
                    vvSum = psum / (.TransientJctPressure - PipeObj(.PipeIndex(1)).vp(1))

                    flows = .TransientJctNetFlow

                    ' QCoefMin is the trial flow at which the cavity volume in the pressure
                    ' formula below drops to zero and the pressure becomes unbounded. It comes
                    ' from vvSum + (PSI*Q + (1 - PSI)*flows)*DeltaTime/rho = 0, so PSI must be
                    ' nonzero.
                    QCoefMin = (1 - 1 / PSI) * flows - AvgRhoAtJct(jct) * vvSum / (DeltaTime * PSI)
                    ' QCoefMax is the trial flow at which the pressure is only minPressureChange
                    ' above vp(1). Together the two values bracket the usable flows. For example,
                    ' with psum 2, vvSum 1, rho 1, DeltaTime 1, PSI 1 and flows 0, QCoefMin = -1
                    ' and QCoefMax = 2/0.00001 - 1 = 199999.
                    QCoefMax = (psum / minPressureChange - vvSum) * AvgRhoAtJct(jct) / (DeltaTime * PSI) + (1 - 1 / PSI) * flows

                    ' When QCoefMin is negative, flowc keeps its starting value of zero, which
                    ' lies above QCoefMin. Otherwise the search starts at the midpoint.
                    If QCoefMin >= 0 Then
                        flowc = QCoefMin + (QCoefMax - QCoefMin) / 2
                    End If


                    ' Each pass turns the trial flow flowc into a pressure with P = psum/(vvSum +
                    ' weighted flow*DeltaTime/rho) + vp. It then sums the leg flows that pressure
                    ' drives and narrows the bracket on the mismatch.
                    For iteration = 1 To maxIterations

                        'first guess at pressure
                        JctPressure = psum / (vvSum + (PSI * flowc + (1 - PSI) * flows) * DeltaTime / AvgRhoAtJct(jct)) + PipeObj(.PipeIndex(1)).vp(1)

                        ' Net algebraic sum of the inflows
                        Qpsum = -FlowIn

                        For i = 1 To .NumberOfPipes
                            'Last section in pipe i
                            pendSec = GetPipeSectionAtEnd(jct, .PipeIndex(i), -1)

                            legK = GetKFromBranchOrTee(i, jct) * JctObj(jct).DesignFactor

                            legCv = Cv_From_K_Fathom(.PipeIndex(i), legK, diaChangeEnum.diaSolverReduced)

                            Select Case JctObj(jct).JctType
                                Case JunctionTypes.BranchType
                                    px = JctPressure - .JBranch.PipeElevDeltaFt(i) * PipeObj(.PipeIndex(i)).HToP
                                    Call SubVpCheck(px, .TransientJctPressure, PipeObj(.PipeIndex(i)).vp(1), DeltaTime, jct, False)
                                Case Else
                                    px = JctPressure
                            End Select

                            ' A positive scaled K marks the contraction side, whose flow comes
                            ' from the loss relation. Other legs take characteristic flows
                            ' directly: MP when the signed index is positive, MM otherwise.
                            If legK > 0 Then 'contraction side solve for flow
                                BranchLegFlowWithLoss(.PipeIndex(i), legCv, legFlow, px, jct)
                                Qpsum += legFlow
                            Else ' Express area loss as a linear function of flow
                                If .PipeIndexSigned(i) > 0 Then
                                    Qpsum -= MP(px, .PipeIndex(i), pendSec,, 0)
                                Else : Qpsum += MM(px, .PipeIndex(i), pendSec,, 0)
                                End If
                            End If

                        Next i

                        ' Translate error in net Q to a new deltaP
                        ' by linear interpolation between 0 pressure change and deltaP_crit
                        If iteration = 1 Then
                            ' On the first pass, the side of flowc that Qpsum falls on decides
                            ' which part of [QCoefMin, QCoefMax] is kept. Later passes move only
                            ' one end of the bracket.
                            If Qpsum < flowc Then
                                bracketMax = flowc
                                bracketMin = QCoefMin
                            Else
                                bracketMin = flowc
                                bracketMax = QCoefMax
                            End If
                            If bracketMin < QCoefMin Then bracketMin = QCoefMin
                        Else
                            If Qpsum > flowc Then
                                bracketMin = flowc
                            Else : bracketMax = flowc
                            End If
                        End If

                        bracketWidth = bracketMax - bracketMin

                        ' For the first four passes, the average of the trial and computed flow is
                        ' used when it lies strictly inside the bracket. After that, or when it
                        ' falls outside, the bracket is bisected, so it always shrinks.
                        If (flowc + Qpsum) / 2 < bracketMax And (flowc + Qpsum) / 2 > bracketMin And iteration < 5 Then
                            flowc = (flowc + Qpsum) / 2
                        Else : flowc = bracketMin + bracketWidth / 2
                        End If


                        ' And binds tighter than Or. The loop stops when the bracket is narrower
                        ' than minResidual, or when both the flow mismatch and the pressure change
                        ' since the last pass are small. pOld is zero on the first pass. After
                        ' maxIterations the last values are used as they stand.
                        If bracketWidth < minResidual Or Math.Abs(Qpsum - flowc) < minFlowMismatch And Math.Abs(JctPressure - pOld) < minPressureStep Then GoTo ItsDone
                        pOld = JctPressure

                    Next iteration

ItsDone:
                    ' pressure solution has converged
                    check = (SumC + FlowIn) / SumB

                    ' The stored net flow becomes flows, the old-step term, in the next step's
                    ' bracket and pressure formula.
                    .TransientJctNetFlow = Qpsum

                    ' check is the cavity-free characteristic pressure (SumC + FlowIn)/SumB. It is
                    ' passed along with the converged pressure.
                    Call UpdateData_KnownPressure(jct, JctPressure, True, Nothing, False, False, False, check, flows, psum, FlowIn)

                Else   'no resistance data

                    ' Use the kin & pot energy equations
                    ' First the sum of flowing pressure
                    flows = -FlowIn
                    For i = 1 To .NumberOfPipes
                        pipenum = .PipeIndex(i)
                        pendSec = GetPipeSectionAtEnd(jct, pipenum, i)

                        With PipeObj(pipenum)
                            If JctObj(jct).PipeIndexSigned(i) < 0 Then
                                flows += .FlowDnSecOld(pendSec)
                            Else
                                flows -= .FlowUpSecOld(pendSec)
                            End If
                            psum += .RTM(pendSec)
                            vvSum += .VVSecOld(pendSec, True)
                        End With
                    Next i

                    ' The density and vapor pressure of the first connected pipe are applied to
                    ' the whole junction.
                    With PipeObj(JctObj(jct).PipeIndex(1))

                        bv = BVCalc(vvSum, .rho, flows)
                        aCoeff = bv / SumB - .vp(1) - (SumC + FlowIn) / SumB
                        bCoeff = -1 / SumB * (bv * .vp(1) + psum * .rho / (DeltaTime * PSI)) + .vp(1) * (SumC + FlowIn) / SumB

                        JctPressure = PressureCalcDGCM(aCoeff, bCoeff, .vp(1))
                    End With
                    check = (SumC + FlowIn) / SumB

                    Call UpdateData_KnownPressure(jct, JctPressure, False, Nothing, False, False, False, check, flows, psum, FlowIn)

                End If


            End With 'jct

        Else    'not DGCM

            If Not VaporExistsAtJct(jct) Then ' no vapor, junction above vp - do only once

                JctPressure = (SumC + FlowIn) / SumB

                If JctPressure > JctObj(jct).VaporPressure Then 'no vapor
                    Call UpdateData_KnownPressure(jct, JctPressure, True)
                Else    ' pressure went subatmospheric, set pressure at vp & pipes with init gas pocket size = 0.0; Vapor exists or will exist

                    JctPressure = JctObj(jct).VaporPressure

                    Call UpdateData_KnownPressure(jct, JctPressure, True, Nothing, True)
                    ' The order matters here. Volumes are updated after the pressure is pinned to
                    ' vapor pressure, and VaporExistsAtJct with CheckNew reads the VVSecNew values
                    ' written by this call.
                    Call UpdateData_JctVaporVolumes(jct, FlowInLast, FlowIn)

                End If

            Else  ' vapor does exist (or will), resulting pressure is at vp

                JctPressure = JctObj(jct).VaporPressure

                Call UpdateData_KnownPressure(jct, JctPressure, False, Nothing, True)
                Call UpdateData_JctVaporVolumes(jct, FlowInLast, FlowIn)

                ' Does vapor still exist?

                'vapor exists now, will it exist?
                If Not VaporExistsAtJct(jct, CheckNew:=True) Then 'vapor goes away

                    ' When the cavity collapses this step, the pressure falls back to the
                    ' cavity-free value, but never below vapor pressure.
                    JctPressure = (SumC + FlowIn) / SumB 'put new guess at pressure near vp
                    If JctPressure < JctObj(jct).VaporPressure Then JctPressure = JctObj(jct).VaporPressure
                    Call UpdateData_KnownPressure(jct, JctPressure, True)

                End If

            End If

        End If

    End Sub

#End Region

#Region "Update Vapor Volumes"

    ''' <summary>
    ''' Computes one new cavity volume for the junction from the PSI-weighted end flows and FlowIn,
    ''' then writes it to the junction end of every connected pipe.
    ''' </summary>
    Private Sub UpdateData_JctVaporVolumes(ByRef jct As Integer, ByRef FlowInLast As Double, ByRef FlowInNew As Double, Optional ByRef Pipe As Integer = 0)

        'Same routine as in pipe except it runs a loop around all pipes connected to jct to find the only possible fixed 'c'
        'solves for new junction vapor volume and applies volume change to the last section in each pipe connected to jct

        Dim pipeNum As Integer
        Dim pendSec As Long
        Dim sumVVndtOnJct As Double   ' this will actually be sum VV*n*dtstar = new jct vapor volume - old jct vapor volume
        Dim vvOldOld As Double = 0.0R ' VV volume at jct from last section of pipe with vapor at start of time step
        Dim NewVV As Double
        Dim jctRho As Single = JctObj(jct).rho
        Dim StartPipe As Integer
        Dim EndPipe As Integer
        Dim k As Integer

        With JctObj(jct)
            If Pipe = 0 Then
                StartPipe = 1
                EndPipe = .NumberOfPipes
            Else
                StartPipe = .GetPipeConnectIndexFromPipeIndex(Pipe)
                EndPipe = StartPipe
            End If

            For k = StartPipe To EndPipe

                pipeNum = .PipeIndexSigned(k)

                If pipeNum > 0 Then
                    With PipeObj(pipeNum)
                        pendSec = .NSections
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            ' A positive signed index means the pipe ends at this junction at its
                            ' last section; a negative one means it starts here at section 0.
                            ' New-step flows are weighted by PSI and old-step flows by 1 - PSI.
                            sumVVndtOnJct += DeltaTime / 2 * (PSI * -.FlowUpSecNew(pendSec) / .rho + (1 - PSI) * -.FlowUpSecOld(pendSec) / .rho)
                        Else : sumVVndtOnJct += 1 / jctRho * (PSI * -.FlowUpSecNew(pendSec) + (1 - PSI) * -.FlowUpSecOld(pendSec))
                        End If
                    End With 'PipeObj(pipeNum)
                Else
                    pipeNum = Math.Abs(pipeNum)
                    With PipeObj(pipeNum)
                        pendSec = 0
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            sumVVndtOnJct += DeltaTime / 2 * (PSI * .FlowDnSecNew(pendSec) / .rho + (1 - PSI) * .FlowDnSecOld(pendSec) / .rho)
                        Else : sumVVndtOnJct += 1 / jctRho * (PSI * .FlowDnSecNew(pendSec) + (1 - PSI) * .FlowDnSecOld(pendSec))
                        End If
                    End With 'PipeObj(pipeNum)
                End If


                With PipeObj(pipeNum)
                    ' The old volume is taken only from the first pipe in range, and only when it
                    ' is positive.
                    If k = StartPipe And .VVSecOld(pendSec, True) > 0# Then vvOldOld = .VVSecOld(pendSec, True)
                End With


            Next k

            ' In the non-DGCM form, take PSI 0.5, jctRho 1, one pipe ending here with new and old
            ' end flows 2 and 4, FlowIn 0, DeltaTime 0.1 and old volume 1. The sum is -3, so NewVV
            ' = 1 + 0.1*(-3) = 0.7.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ' pipeNum still holds the last pipe visited, so its density is used.
                With PipeObj(pipeNum)
                    NewVV = vvOldOld + (sumVVndtOnJct - DeltaTime / 2 * (PSI * FlowInNew / .rho + (1 - PSI) * FlowInLast / .rho))
                End With
            Else : NewVV = vvOldOld + DeltaTime * (sumVVndtOnJct - 1 / jctRho * ((1 - PSI) * FlowInLast + PSI * FlowInNew))
            End If

            ' A nonpositive result is stored as -1, so every end reads as vapor-free.
            ' VaporExistsAtJct counts only volumes above zero.
            If NewVV <= 0 Then NewVV = -1

            ' Every pipe at the junction gets the one new volume, even when Pipe limits the
            ' summation above to a single leg.
            For k = 1 To .NumberOfPipes
                pipeNum = .PipeIndexSigned(k)
                If pipeNum > 0 Then
                    pendSec = PipeObj(pipeNum).NSections
                Else
                    pipeNum = Math.Abs(pipeNum)
                    pendSec = 0
                End If
                PipeObj(pipeNum).VVSecNew(pendSec) = NewVV
            Next k

        End With 'JctObj(jct)

    End Sub

#End Region

#Region "VaporExistsAtJct"
    'returns true if vapor exists at junction from either Vapor Pocket or Branch Vapor
    Private Function VaporExistsAtJct(ByVal jct As Integer, Optional ByVal Pipe As Integer = 0, Optional ByVal CheckNew As Boolean = False) As Boolean

        If Not (ModelCavitation) Then Return False

        ' Under DGCM this always reports no vapor, so DGCM never takes the vapor-pressure pinning
        ' path.
        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            Return False
        End If

        Dim pendSec As long
        Dim k As Integer
        Dim StartPipe As Integer
        Dim EndPipe As Integer

        With JctObj(jct)
            If Pipe = 0 Then
                StartPipe = 1
                EndPipe = .NumberOfPipes
            Else
                StartPipe = .GetPipeConnectIndexFromPipeIndex(Pipe)
                EndPipe = StartPipe
            End If

            For k = StartPipe To EndPipe

                Pipe = .PipeIndexSigned(k)

                If Pipe > 0 Then
                    pendSec = PipeObj(Pipe).NSections
                Else
                    Pipe = Math.Abs(Pipe)
                    pendSec = 0
                End If

                If CheckNew Then
                    ' Zero and the -1 collapse marker both count as no vapor. The first end with a
                    ' positive volume returns True.
                    If PipeObj(Pipe).VVSecNew(pendSec) > 0.0R Then Return True
                Else
                    If PipeObj(Pipe).VVSecOld(pendSec, False) > 0.0R Then Return True
                End If

            Next

        End With

        Return False

    End Function

#End Region

#Region "Pressure Known Calcs"

    ''' <summary>
    ''' Applies the set pressure, plus an optional sine term, to each connected pipe end. It adjusts
    ''' for elevation except at gas-pocket ends, then adds local losses and stagnation terms.
    ''' </summary>
    Private Sub PressureKnownCalc(ByRef jct As Integer, ByRef CurrentTime As single)

        'set pressure specified in cvp file
        Dim kpipe As Integer
        Dim pipeNum As Integer
        Dim densSum As Single
        Dim pendSec As Long
        Dim pres As Double
        Dim periodicTerm As Double

        With JctObj(jct).JPresKnown

            pres = GetControlParameterValue(jct, CurrentTime, .PressureSolver)

            If .Periodic Then
                ' ChoppedSine takes the absolute value, so the oscillation only adds to the base
                ' pressure. For example, amplitude 10, frequency 0.25 and time 3 give sin(1.5*pi)
                ' = -1, so -10 becomes +10.
                periodicTerm = .AmplitudeSolver * Math.Sin(2 * 3.1415927 * .Frequency * CurrentTime)
                If .ChoppedSine Then
                    periodicTerm = Math.Abs(periodicTerm)
                End If
                pres += periodicTerm
            End If

            .LastPressure = pres

        End With

        With JctObj(jct)
            For kPipe = 1 To .NumberOfPipes
                pipeNum = .PipeIndex(kPipe)

                Dim end1 As Boolean = False

                If PipesSupportPartiallyFull Then
                    With PipeObj(pipeNum)
                        ' end1 marks a partially full pipe whose high end is this junction. That
                        ' end gets the unadjusted pressure and sets the gas pocket flag.
                        If .PartialPipeStatus > 1 And .JctIndexHighElevation = jct Then
                            end1 = True
                        End If
                    End With 'PipeObj(pipeNum)
                End If

                Dim PressureLocal As Double = pres
                If .JPresKnown.PipeElevDeltaFt(kPipe) <> 0 And Not end1 Then
                    'adjust pressure based on elevation change
                    PressureLocal = PressureLocal - .JPresKnown.PipeElevDeltaFt(kPipe) * PipeObj(pipeNum).HToP
                End If

                If Not end1 Then
                    Call UpdateData_KnownPressure(jct, PressureLocal, , pipeNum, False, False, (.JPresKnown.Stagnation = 0))
                Else
                    Call UpdateData_KnownPressure(jct, pres, True, pipeNum, False, False, False)
                End If

                If PipesSupportPartiallyFull Then
                    If Not end1 And PipeObj(pipeNum).PartialPipeStatus >= 1 Then
                        ' A partly full pipe with negative flow into this junction is reworked the
                        ' same way as end1.
                        If GetFlowIntoJct(jct, pipeNum) < 0 Then
                            end1 = True
                            'if pipe is full then we redo the full calc stack to make it full
                            Call UpdateData_KnownPressure(jct, pres, True, pipeNum, False, False, False)
                        End If
                    End If
                End If

                If end1 Then
                    .GasPocketExists = True
                ElseIf kPipe = 1 Then
                    .GasPocketExists = False
                End If

                If .JPresKnown.ResistanceDataExists Or (.JPresKnown.Stagnation = 1 And Not end1) Then
                    Call CalcLocalLosses(jct, PressureLocal, pipeNum)

                    If .JPresKnown.Stagnation = 1 Then
                        If .PipeIndexSigned(kPipe) > 0 Then
                            pendSec = PipeObj(pipeNum).NSections
                            ' With Stagnation = 1 the stored value is the stagnation pressure,
                            ' static plus StaticMultiplier*Q^2, so flow direction does not change
                            ' the sign. For example, a multiplier of 0.002 and a flow of 10 add
                            ' 0.2.
                            PressureLocal += .JPresKnown.StaticMultiplier * PipeObj(pipeNum).FlowDnSecNew(pendSec) ^ 2
                        Else
                            pendSec = 0
                            PressureLocal += .JPresKnown.StaticMultiplier * PipeObj(pipeNum).FlowUpSecNew(pendSec) ^ 2
                        End If

                        PipeObj(pipeNum).PStagSecNew(pendSec) = PressureLocal

                    End If

                End If

                ' Under DGCM without loss handling, the end's cavity volume follows from the known
                ' pressure as RTM/(p - vp), so PressureLocal must differ from vp(1). The pipe-side
                ' flow comes from the characteristic and the other face from the cavity volume
                ' change.
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM And Not (.JPresKnown.ResistanceDataExists Or .JPresKnown.Stagnation = 1) Then
                    pendSec = GetPipeSectionAtEnd(jct, pipeNum, kPipe)

                    With PipeObj(pipeNum)
                        .VVSecNew(pendSec) = .RTM(pendSec) / (PressureLocal - .vp(1))
                        ' pendSec > 0 is the pipe's last section, so its upstream face takes MP.
                        ' At section 0 the downstream face takes MM.
                        If pendSec > 0 Then
                            .FlowUpSecNew(pendSec) = MP(PressureLocal, pipeNum, pendSec)
                            .FlowDnSecNew(pendSec) = .FlowUpSecNew(pendSec) + (.VVSecNew(pendSec) - .VVSecOld(pendSec, True)) * .rho / (DeltaTime * 2) + (1 - PSI) / PSI * (.FlowDnSecOld(pendSec) - .FlowUpSecOld(pendSec))
                        Else
                            .FlowDnSecNew(pendSec) = MM(PressureLocal, pipeNum, pendSec)
                            .FlowUpSecNew(pendSec) = .FlowDnSecNew(pendSec) - (.VVSecNew(pendSec) - .VVSecOld(pendSec, True)) * .rho / (DeltaTime * 2) - (1 - PSI) / PSI * (.FlowDnSecOld(pendSec) - .FlowUpSecOld(pendSec))
                        End If
                    End With
                End If

            Next kPipe
        End With

    End Sub

#End Region

#Region "Update Local Losses"

    Private Sub CalcLocalLosses(ByRef jct As Integer, ByRef JctPressure As Double, Optional ByRef Pipe As Integer = 0)

        'go to each pipe connected to the input junction and update the local losses

        Dim pipeNum As Integer
        Dim pendSec As Long
        Dim fToJct As Double
        Dim i As Integer
        Dim res As Single
        Dim statMult As Single
        Dim flowDirColumn As Integer
        Dim j As Integer
        Dim StartPipe As Integer
        Dim EndPipe As Integer

        pipeNum = Pipe
        If pipeNum = 0 Then
            StartPipe = 1
            EndPipe = JctObj(jct).NumberOfPipes
        Else
            StartPipe = JctObj(jct).GetPipeConnectIndexFromPipeIndex(pipeNum)
            EndPipe = StartPipe
        End If

        For i = StartPipe To EndPipe

            pipeNum = JctObj(jct).PipeIndexSigned(i)

            If pipeNum > 0 Then
                pendSec = PipeObj(pipeNum).NSections
                fToJct = PipeObj(pipeNum).FlowDnSecOld(pendSec)
                j = 2

                ' flowDirColumn selects the resistance column: 2 for flow into the junction, 1 for flow
                ' away. It is judged from the old-step flow and which end of the pipe meets the
                ' junction.
                If fToJct >= 0 Then
                    flowDirColumn = 2  ' flow into jct
                Else
                    flowDirColumn = 1  'flow away from jct
                End If
            Else
                pendSec = 0
                pipeNum = Math.Abs(pipeNum)
                fToJct = PipeObj(pipeNum).FlowUpSecOld(pendSec)
                j = 1

                If fToJct >= 0 Then
                    flowDirColumn = 1    'flow away from jct
                Else
                    flowDirColumn = 2    ' flow into jct
                End If
            End If

            ' -1 remains in res or statMult when the junction type supplies none, as for control
            ' valves and pumps, or when Stagnation is not 1.
            res = -1
            statMult = -1

            'Select res as appropriate for jct type
            With JctObj(jct)
                Select Case JctObj(jct).JctType
                    Case JunctionTypes.ReservoirType
                        res = .JTank.Resistance(i, flowDirColumn)

                    Case JunctionTypes.specHeadJctType
                        res = .JPresKnown.Resistance(i, flowDirColumn)
                        If .JPresKnown.Stagnation = 1 Then
                            statMult = .JPresKnown.StaticMultiplier
                        End If

                    Case JunctionTypes.controlValveType
                        If .JControlValve.Stagnation = 1 Then
                            statMult = .JControlValve.StaticMultiplier
                        End If

                    Case JunctionTypes.pumpJctType
                        If .JPump.ControlPressureStagnation = 1 Then
                            statMult = .JPump.StaticMultiplier
                        End If
                End Select
            End With

            ''''''''''''''' end set resistance

            If fToJct <> 0# Then
                With PipeObj(pipeNum)
                    ' This is reached only for nonzero old flow. j = 2 is a pipe ending at the
                    ' junction and uses the P-side routines; j = 1 is a pipe starting there and
                    ' uses the M-side routines.
                    If j = 2 Then
                        If Not ModelCavitation Then
                            PLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                        Else
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                PLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                            Else
                                'check to see if jct is vapor; IF no, then set loss pressure
                                ' Return temporary condition in which vapor pocket is 0 or grt
                                'if there is a vapor pocket at end of adjacent pipe, add for total vapor volume, then return
                                'If there is no vpocket, solve for pressure - if no vapor, set loss pressure, else set vapor pressure
                                ' Return temporary condition in which vapor pocket is 0 or grt

                                If .VVSecOld(pendSec, False) <= 0 Then
                                    'no vapor pocket  = solve for pressure- if no vapor set loss pressure; else add for volume
                                    Call PLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                                    ' Without a pocket, the normal loss is applied first and is
                                    ' replaced by the vapor form only if the resulting static
                                    ' pressure is below vapor pressure.
                                    If GetStaticPressure(pipeNum, pendSec, .vp(1)) < .vp(1) Then
                                        Call PLocalLossVapor(jct, pipeNum, pendSec, res)
                                    End If
                                Else 'vpocket > 0, add for volume, then solve for pressure - if no vapor set loss pressure
                                    Call PLocalLossVapor(jct, pipeNum, pendSec, res)
                                    ' The volume is read again after the vapor call. If it is no
                                    ' longer positive, the normal loss is applied.
                                    If .VVSecOld(pendSec, False) <= 0 Then
                                        Call PLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        If Not ModelCavitation Then
                            MLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                        Else
                            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                MLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                            Else

                                'check to see if jct is vapor; IF no, then set loss pressure
                                ' Return temporary condition in which vapor pocket is 0 or grt
                                'if there is a vapor pocket at end of adjacent pipe, add for total vapor volume, then return
                                'If there is no vpocket, solve for pressure - if no vapor, set loss pressure, else set vapor pressure
                                ' Return temporary condition in which vapor pocket is 0 or grt

                                If .VVSecOld(pendSec, False) <= 0 Then
                                    'no vapor pocket  = solve for pressure- if no vapor set loss pressure; else add for volume
                                    Call MLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                                    If GetStaticPressure(pipeNum, pendSec, .vp(1)) < .vp(1) Then
                                        Call MLocalLossVapor(jct, pipeNum, pendSec, res)
                                    End If
                                Else 'vpocket > 0, add for volume, then solve for pressure - if no vapor set loss pressure
                                    Call MLocalLossVapor(jct, pipeNum, pendSec, res)
                                    If .VVSecOld(pendSec, False) <= 0 Then
                                        Call MLocalLoss(jct, pipeNum, pendSec, res, statMult, JctPressure)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            End If
        Next
    End Sub

#End Region

#Region "Reservoir Calc"

    ''' <summary>
    ''' For an infinite tank, each pipe gets surface pressure plus hydrostatic head at its depth,
    ''' and the net outflow is stored. Finite tanks are handled by ReservoirCalc_FiniteOpen.
    ''' </summary>
    Private Sub ReservoirCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim elev As Double
        Dim pressLocal As Double
        Dim numPipe As Integer
        Dim pipenum As Integer
        ' netOutflow is Single, so FlowRateOut carries only Single precision.
        Dim netOutflow As Single = 0
        Dim elevation As Double = 0.0R
        Dim pendSec As Long
        Dim solverObjElevation As Single

        With JctObj(jct)

            Select Case .JTank.TankType

                    '##############################################################################################################################
                    '     Infinite Area Tank (Infinite Volume)
                    '##############################################################################################################################
                Case 0

                    pressLocal = .JTank.SurfacePressureSolver

                    solverObjElevation = CSng(JctObj(jct).JTank.LiquidElevationFt(LiqLevelEnum.LiqLevelAll))
                    elevation = GetControlParameterValue(jct, CurrentTime, solverObjElevation)

                    JctObj(jct).JTank.LastElevation = elevation

                    ' get pressures
                    netOutflow = 0
                    For numPipe = 1 To .NumberOfPipes
                        pipenum = .PipeIndex(numPipe)

                        ' Submergence is the level change from the entered elevation plus the
                        ' pipe's depth. A pipe at or above the surface gets surface pressure only.
                        If (elevation - solverObjElevation + .JTank.PipeDepthFt(numPipe)) > 0 Then
                            pressLocal = ((elevation - solverObjElevation + .JTank.PipeDepthFt(numPipe)) * .JTank.TankDensity * G * 0.0002158399718807119) + .JTank.SurfacePressureSolver
                        Else
                            pressLocal = .JTank.SurfacePressureSolver
                        End If

                        Call UpdateData_KnownPressure(jct, pressLocal, , pipenum, , , True)

                        If .JTank.ResistanceDataExists Then
                            Call CalcLocalLosses(jct, pressLocal, pipenum)
                        End If

                        pendSec = GetPipeSectionAtEnd(jct, pipenum, numPipe)

                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            With PipeObj(pipenum)
                                ' This needs PStagSecNew already set by the known-pressure and
                                ' loss updates above, and that value must differ from vp(1).
                                .VVSecNew(pendSec) = .RTM(pendSec) / (.PStagSecNew(pendSec) - .vp(1))
                            End With 'PipeObj(pipenum)
                        End If

                        ' Section 0 means the pipe leaves the tank, so its flow counts as outflow.
                        ' A pipe ending at the tank subtracts its last-section flow.
                        If pendSec = 0 Then
                            netOutflow += PipeObj(pipenum).FlowDnSecNew(pendSec)
                        Else
                            netOutflow -= PipeObj(pipenum).FlowDnSecNew(PipeObj(pipenum).NSections)
                        End If
                    Next numPipe
                    .JTank.FlowRateOut = CDbl(netOutflow)

                    '##############################################################################################################################
                    '	FINITE AREA TANK (Auto-surge Tank)
                    '##############################################################################################################################

                Case 1

                    ReservoirCalc_FiniteOpen(jct, CurrentTime)

            End Select
        End With

    End Sub

#End Region

End Module
