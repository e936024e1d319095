Option Strict Off
Option Explicit On

Imports DevExpress.XtraSplashScreen
Imports NationalInstruments.Analysis.Math
Partial Module SolverTransient_Mod

#Region "Pump/Turbine Methods"
    'Local Quadratic evaluation for pump H or B, Return H or B
    Friend Function PumpQuadValue(ByRef JctIndex As Integer, ByRef X As Double, ByRef DX As Double, ByRef InterpType As Long, Optional ByVal UseLinear As Integer = 0) As Double
        ' For any junction type other than 17 the function returns 0.
        If JctObj(JctIndex).JctType <> ComponentData.JunctionTypeEnum.JctTypePump Then Exit Function

        ' Int rounds toward minus infinity, so DX1 lies in [0,1). For example, X=37 and DX=10 give
        ' J=3 and DX1=0.7, and after the increment below the table points used are 3, 4 and 5.
        Dim J As Integer = Int(X / DX)
        Dim DX1 As Double = (X - J * DX) / DX

        'increment J by 1 for FA,FB and FH
        J = J + 1
        ' The table is treated as periodic. An index one past either end wraps to the other end.
        If J > JctObj(JctIndex).JPump.NumAngleIncr Then
            J = 1
        ElseIf J <= 0 Then
            J = JctObj(JctIndex).JPump.NumAngleIncr
        End If
        Dim JP As Integer = J + 1
        Dim JM As Integer = J - 1
        ' With at least two table points only one neighbour can fall outside 1..NumAngleIncr, so a
        ' single adjustment is enough.
        If JP > JctObj(JctIndex).JPump.NumAngleIncr Then
            JP = 1
        ElseIf JM <= 0 Then
            JM = JctObj(JctIndex).JPump.NumAngleIncr
        End If
        With JctObj(JctIndex).JPump
            Dim FAD As Double
            ' An InterpType other than 1 or 2 leaves FAD at 0.
            If InterpType = 1 Then
                'AS OF 7.2.2, always use updated fhr
                If UseLinear = 0 Then
                    ' Quadratic through points JM, J and JP. For example, with FH(JM)=1, FH(J)=2,
                    ' FH(JP)=5 and DX1=0.5: 2 + 0.25*(4 + 0.5*(6 - 4)) = 3.25, which matches the
                    ' parabola x^2 + 2x + 2 at x=0.5. Linear gives 3.5.
                    FAD = .FH(J) + 0.5 * DX1 * (.FH(JP) - .FH(JM) + DX1 * ((.FH(JP) + .FH(JM)) - 2 * .FH(J)))
                Else
                    FAD = .FH(J) + DX1 * (.FH(JP) - .FH(J))
                End If
            ElseIf InterpType = 2 Then
                ' UseLinear has no effect for FB, which is always interpolated quadratically.
                FAD = .FB(J) + 0.5 * DX1 * (.FB(JP) - .FB(JM) + DX1 * (.FB(JP) + .FB(JM) - 2 * .FB(J)))
            End If
            PumpQuadValue = FAD
        End With
    End Function

    'Local Quadratic evaluation for turbine H or B, Return H or B
    Friend Function TurbineQuadValue(ByRef JctIndex As Integer, ByRef X As Double, ByRef DX As Double, ByRef InterpType As Long, ByRef FH() As Double, ByRef FB() As Double, Optional ByVal UseLinear As Integer = 0) As Double
        ' For any junction type other than 29 the function returns 0.
        If JctObj(JctIndex).JctType <> ComponentData.JunctionTypeEnum.JctTypeTurbine Then Exit Function

        Dim J As Integer = Int(X / DX)
        Dim DX1 As Double = (X - J * DX) / DX

        'increment J by 1 for FA,FB and FH
        J = J + 1
        ' Wraps over the caller's FH/FB arrays using WH.NumDataPoints as their length, so both
        ' arrays must have at least that many entries.
        If J > JctObj(JctIndex).JTurbine.WH.NumDataPoints Then
            J = 1
        ElseIf J <= 0 Then
            J = JctObj(JctIndex).JTurbine.WH.NumDataPoints
        End If
        Dim JP As Integer = J + 1
        Dim JM As Integer = J - 1
        If JP > JctObj(JctIndex).JTurbine.WH.NumDataPoints Then
            JP = 1
        ElseIf JM <= 0 Then
            JM = JctObj(JctIndex).JTurbine.WH.NumDataPoints
        End If
        With JctObj(JctIndex).JTurbine
            Dim FAD As Double
            If InterpType = 1 Then
                If UseLinear = 0 Then
                    FAD = FH(J) + 0.5 * DX1 * (FH(JP) - FH(JM) + DX1 * (FH(JP) + FH(JM) - 2 * FH(J)))
                Else
                    FAD = FH(J) + DX1 * (FH(JP) - FH(J))
                End If
            ElseIf InterpType = 2 Then
                If UseLinear = 0 Then
                    FAD = FB(J) + 0.5 * DX1 * (FB(JP) - FB(JM) + DX1 * (FB(JP) + FB(JM) - 2 * FB(J)))
                Else
                    FAD = FB(J) + DX1 * (FB(JP) - FB(J))
                End If
            End If
            TurbineQuadValue = FAD
        End With
    End Function

    ''' <summary>
    ''' Function added to prevent pump curve turn around between speed solution and flow solution, i.e. the speed solution branch could create a flow
    ''' solution on a higher efficiency turn around branch.
    ''' Subroutine only needs to modify flow and heads.  Volumes are NOT modified since they are already vaporous.  
    ''' </summary>
    ''' <param name="jct">joint number</param>
    ''' <param name="alf"></param>
    ''' <param name="Up_Pipe"></param>
    ''' <param name="Down_Pipe"></param>
    ''' <param name="cp"></param>
    ''' <param name="CM"></param>
    ''' <param name="BP"></param>
    ''' <param name="BM"></param>
    Private Sub PumpVaporCalculations(ByRef jct As Integer, ByRef alf As Single, ByRef Up_Pipe As Integer, ByRef Down_Pipe As Integer, _
                                        ByRef cp As Double, ByRef CM As Double, ByRef BP As Double, ByRef BM As Double, ByRef CurrentTime As Single)
        Dim Back_in_Curve As Boolean
        Dim LocalQ As Double
        Dim UpSec, DnSec As Long  'pipe end to be modified

        Dim UpPipeLowestPres As Boolean, DnPipeLowestPres As Boolean
        Dim UpPipeVaporPresAtJct As Boolean, DnPipeVaporPresAtJct As Boolean
        Dim QVap As Double

        With JctObj(jct)
            'Changed from Opposite_Dir_From_Pipe() to just find the pipe data. NEED
            'THIS function to determine proper section VV before calculating submerged 
            'pressure head in Pump. Submerged head depends upon VV.
            If .NumberOfPipes() = 2 Then
                ' The pump sits at the last section of the upstream pipe and at section 0 of the
                ' downstream pipe.
                UpSec = PipeObj(Up_Pipe).NSections
            Else
                ' Up_Pipe is passed ByRef, so setting it to 0 here also clears the caller's
                ' variable. UpSec then stays 0, and every later Up_Pipe <> 0 test skips the
                ' upstream side.
                Up_Pipe = 0
            End If
            DnSec = 0

            ' All three flow solves below receive these local copies, never the caller's cp, CM,
            ' BP or BM.
            Dim Cp_VaporSolver As Double = cp
            Dim CMVaporSolver As Double = CM
            Dim BPVaporSolver As Double = BP
            Dim BMVaporSolver As Double = BM

            'INTEGRAL PUMP---Check for DnPipeVaporPresAtJct Only
            Dim jctRho As Single = .rho
            ' Stays 0 unless the pump has an integral check valve, and that 0 is what
            ' PumpFlowCalcKnownSpeed then receives.
            Dim PumpHeadLoss As Single
            If Not VaporExistsAtJct(jct, 0) Then
                'IF STATEMENT ADDED
                If PressureLowerThanVaporPresAtJct(jct) = True Then
                    'store old and new VV values PumpSol_Module.Back_in_Curve_Values
                    'assume backflow out of the closed pipe (i.e., into the pump)
                    Back_in_Curve = False
                    If (Up_Pipe <> 0) Then
                        With PipeObj(Up_Pipe)
                            ' The upstream end section is flagged -1 before any pressure test. It
                            ' keeps that flag unless the block at 189 finds vapor and overwrites
                            ' it.
                            .VVSecNew(UpSec) = -1 'close it off
                            ' Vapor on either side of the pump is enough to force zero pump flow.
                            ' Both sides do not have to be vaporous.
                            If (GetStaticPressure(Up_Pipe, UpSec, .VP(1)) < .VP(1)) Then
                                'upstream pipe vapor exists at joint
                                Back_in_Curve = True
                            End If
                        End With
                    End If

                    'Downstream pipe vaporous
                    With PipeObj(Down_Pipe)
                        If (GetStaticPressure(Down_Pipe, DnSec, .VP(1)) < .VP(1)) Then
                            'downstream vapor exists at joint
                            Back_in_Curve = True
                        End If
                    End With

                    If Back_in_Curve = True Then
                        'Both upsection and dnsection pipe states are vaporous
                        'flow is equal to 0
                        LocalQ = 0
                    Else
                        'check for pump with check valve integral
                        If .JPump.IntegralCheckValve = True Then
                            'integral check valves
                            If (PipeObj(Down_Pipe).JctDnPipEstimate) Then
                                If .JPump.SubmergedPump Then
                                    ' A submerged pump uses SubmergedPressureSolver in place of
                                    ' the upstream section's stagnation pressure.
                                    PumpHeadLoss = .JPump.SubmergedPressureSolver - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                                Else
                                    PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                                End If
                            Else
                                PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                            End If
                        End If

                        'For discharge on the curve, solve for pump flow,
                        'Since both pipe sections are open, solve for pump flow
                        LocalQ = PumpFlowCalcKnownSpeed(jct, _
                                    Cp_VaporSolver, CMVaporSolver, _
                                    BPVaporSolver, BMVaporSolver, alf, _
                                    CurrentTime, True, PumpHeadLoss)
                    End If

                    'End of modifications to pump curve. Now storing intermediate new values.
                    If (Up_Pipe <> 0) Then
                        With PipeObj(Up_Pipe)
                            If (GetStaticPressure(Up_Pipe, UpSec, .VP(1)) < .VP(1)) Then
                                .FlowDnSecNew(UpSec) = LocalQ
                                ' The pump end carries the pump flow. The other end flow and the
                                ' stagnation pressure are recomputed with pressure held at VP(1).
                                .FlowUpSecNew(UpSec) = MP(.VP(1), Up_Pipe, UpSec, True)
                                .PStagSecNew(UpSec) = GetStagnationPressure(.VP(1), Up_Pipe, UpSec) '12.5.1
                                ' The section flows are set first because SumVol reads the new
                                ' flows. No earlier volume is added, since this branch runs only
                                ' when VaporExistsAtJct is false.
                                .VVSecNew(UpSec) = 0.5 * DeltaTime * SumVol(.FlowUpSecOld(UpSec), .FlowUpSecNew(UpSec), .FlowDnSecOld(UpSec), .FlowDnSecNew(UpSec), jctRho)
                            End If
                        End With
                    End If

                    'Downstream pipe vaporous
                    With PipeObj(Down_Pipe)
                        If (GetStaticPressure(Down_Pipe, DnSec, .VP(1)) < .VP(1)) Then
                            .FlowUpSecNew(DnSec) = LocalQ
                            .FlowDnSecNew(DnSec) = MM(.VP(1), Down_Pipe, DnSec, True)
                            .PStagSecNew(DnSec) = GetStagnationPressure(.VP(1), Down_Pipe, DnSec) '12.52
                            .VVSecNew(DnSec) = 0.5 * DeltaTime * SumVol(.FlowUpSecOld(DnSec), .FlowUpSecNew(DnSec), .FlowDnSecOld(DnSec), .FlowDnSecNew(DnSec), jctRho)
                        End If
                    End With

                End If
            Else
                'ORIGINAL code without any checks for VaporExistsAtJct (SolverSupport)

                '-----------------------------------------------------------------------------
                ' Short-Circuit the case where we need to treat the pump as vapor.
                '-----------------------------------------------------------------------------

                'store old and new VV values PumpSol_Module.Back_in_Curve_Values
                'assume backflow out of the closed pipe (i.e., into the pump)
                Back_in_Curve = False
                'determine if pipe vapor is on the Up_Pipe side of the pump
                UpPipeVaporPresAtJct = False
                DnPipeVaporPresAtJct = False
                ' This is evaluated even when Up_Pipe is 0.
                UpPipeLowestPres = PressureLowerThanVaporPresAtJct(jct, Up_Pipe)
                If (Up_Pipe <> 0) Then
                    With PipeObj(Up_Pipe)
                        If (GetStaticPressure(Up_Pipe, UpSec, .VP(1)) < .VP(1)) Then UpPipeVaporPresAtJct = True
                    End With
                End If
                'determine if pipe vapor is on the down pipe side of the pump
                With PipeObj(Down_Pipe)
                    If (GetStaticPressure(Down_Pipe, DnSec, .VP(1)) < .VP(1)) Then DnPipeVaporPresAtJct = True   'downstream vapor exists at joint
                End With
                DnPipeLowestPres = PressureLowerThanVaporPresAtJct(jct, Down_Pipe)

                'backflow from Up_Pipe section is assumed if the Up_Pipe pressure
                '   is less than the Down_Pipe pressure
                If (UpPipeVaporPresAtJct = True) And (DnPipeVaporPresAtJct) Then
                    'Both upsection and dnsection pipe states are vaporous
                    LocalQ = 0
                ElseIf (UpPipeVaporPresAtJct = False) And (UpPipeLowestPres = True) And (DnPipeVaporPresAtJct = True) And (DnPipeLowestPres = False) Then
                    'Small vapor pocket on DN pipe and more vapor on UP pipe side
                    'then back in curve
                    LocalQ = 0
                Else
                    'check for pump with check valve integral

                    If .JPump.IntegralCheckValve = True Then
                        'integral check valves
                        If .JPump.SubmergedPump Then
                            PumpHeadLoss = .JPump.SubmergedPressureSolver - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                        Else
                            PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                        End If
                    End If

                    'For discharge on the curve, solve for pump flow,
                    'Since both pipe sections are open, solve for pump flow

                    LocalQ = PumpFlowCalcKnownSpeed(jct, _
                                Cp_VaporSolver, CMVaporSolver, _
                                BPVaporSolver, BMVaporSolver, alf, _
                                CurrentTime, True, PumpHeadLoss)
                End If

                'store intermediate new values
                If (Up_Pipe <> 0) Then
                    ' The first estimate goes to both pipe ends before the vapor flags are reset,
                    ' so the pressure updates below start from it.
                    PipeObj(Up_Pipe).FlowDnSecNew(UpSec) = LocalQ
                End If
                PipeObj(Down_Pipe).FlowUpSecNew(DnSec) = LocalQ

                'compute new VV value for the section
                'assume VV is zero
                UpPipeVaporPresAtJct = False
                DnPipeVaporPresAtJct = False
                'determine if pipe vapor is on the Up_Pipe side of the pump
                If Not (Up_Pipe = 0) Then
                    'determine if pipe vapor is on the Up_Pipe side of the pump
                    UpPipeVaporPresAtJct = PipeObj(Up_Pipe).VVSecOld(UpSec) > 0
                End If
                'determine if pipe vapor is on the down pipe side of the pump
                DnPipeVaporPresAtJct = PipeObj(Down_Pipe).VVSecOld(DnSec) > 0

                'If vapor is causing pump to operate on the back of the pump curve
                'and the pressure is less than the vapor pressure then
                '..computed the flowrate integrating with vaporous volume added to the reference vapor volume
                UpPipeLowestPres = False
                DnPipeLowestPres = False
                If Not (Up_Pipe = 0) Then
                    With PipeObj(Up_Pipe)
                        ' LowestPres now means the pressure is below vapor pressure with no stored
                        ' volume, i.e. a new cavity.
                        If GetStaticPressure(Up_Pipe, UpSec, .VP(1)) < .VP(1) And UpPipeVaporPresAtJct = False Then
                            UpPipeLowestPres = True
                        End If
                    End With
                End If
                With PipeObj(Down_Pipe)
                    If GetStaticPressure(Down_Pipe, DnSec, .VP(1)) < .VP(1) And DnPipeVaporPresAtJct = False Then
                        DnPipeLowestPres = True
                    End If
                End With

                'find pressures from the given velocities
                With PipeObj(Up_Pipe)
                    If (UpPipeVaporPresAtJct Or UpPipeLowestPres) Then
                        .FlowUpSecNew(UpSec) = MP(.VP(1), Up_Pipe, UpSec, True)
                        .PStagSecNew(UpSec) = GetStagnationPressure(.VP(1), Up_Pipe, UpSec)
                    End If
                End With

                With PipeObj(Down_Pipe)
                    If (DnPipeVaporPresAtJct Or DnPipeLowestPres) Then
                        .FlowDnSecNew(DnSec) = MM(.VP(1), Down_Pipe, DnSec, True)
                        .PStagSecNew(DnSec) = GetStagnationPressure(.VP(1), Down_Pipe, DnSec)
                    End If
                End With

                'SOLVE AGAIN FOR Q based on the current new pipe conditions
                'integral check valves
                'FS 9.00
                'FS. Moved initilization above this function call

                If .JPump.IntegralCheckValve = True Then
                    If .JPump.SubmergedPump Then
                        PumpHeadLoss = .JPump.SubmergedPressureSolver - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                    Else
                        ' Uses the stagnation pressures just bound to vapor pressure at 304 and
                        ' 311.
                        PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                    End If
                End If

                '''' this is the line of code that is causing the instability in vapor on the suction side of pump
                '''' the problem is how the vapor volume is being computed in the next few lines.
                LocalQ = PumpFlowCalcKnownSpeed(jct, _
                                Cp_VaporSolver, CMVaporSolver, _
                                BPVaporSolver, BMVaporSolver, alf, _
                                CurrentTime, True, PumpHeadLoss)

                'modify flow in upstream pipe if any vapor is present
                If Not (Up_Pipe = 0) Then PipeObj(Up_Pipe).FlowDnSecNew(UpSec) = LocalQ
                PipeObj(Down_Pipe).FlowUpSecNew(DnSec) = LocalQ

                'modify VV vol if the pressure at the pump conditions
                'is below the vapor pressure and vapor does not exist
                If (UpPipeVaporPresAtJct Or UpPipeLowestPres) Then
                    If Not (Up_Pipe = 0) Then
                        With PipeObj(Up_Pipe)
                            ' The volume accumulates the old volume plus half a time step times
                            ' SumVol of the old and new end flows.
                            .VVSecNew(UpSec) = .VVSecOld(UpSec, True) + 0.5 * DeltaTime * _
                                SumVol(.FlowUpSecOld(UpSec), .FlowUpSecNew(UpSec), .FlowDnSecOld(UpSec), .FlowDnSecNew(UpSec), jctRho)
                        End With
                    End If
                End If
                If (DnPipeVaporPresAtJct Or DnPipeLowestPres) Then
                    'modify VV vol if the pressure at the pump conditions
                    'is below the vapor pressure and vapor does not exist
                    With PipeObj(Down_Pipe)
                        .VVSecNew(DnSec) = .VVSecOld(DnSec, True) + 0.5 * DeltaTime * _
                            SumVol(.FlowUpSecOld(DnSec), .FlowUpSecNew(DnSec), .FlowDnSecOld(DnSec), .FlowDnSecNew(DnSec), jctRho)
                    End With
                End If
                'fix abnormalities - 04/18/03
                'flow reversal is determined by lowest pressure and vapor volume reverses flow
                Dim UpSecvol_ReversedFlow As Boolean = False
                Dim DnSecvol_ReversedFlow As Boolean = False
                If Not (Up_Pipe = 0) Then
                    With PipeObj(Up_Pipe)
                        ' A volume at or below zero counts as a collapse only where vapor existed
                        ' before. A new cavity (LowestPres) is never flagged here.
                        If .VVSecNew(UpSec) <= 0 And UpPipeVaporPresAtJct Then
                            UpSecvol_ReversedFlow = True
                            ' -1 marks a collapsed cavity so the block below sets both ends of
                            ' this section to one common flow.
                            .VVSecNew(UpSec) = -1  'flag value
                        End If
                    End With
                End If
                With PipeObj(Down_Pipe)
                    If .VVSecNew(DnSec) <= 0 And DnPipeVaporPresAtJct Then
                        DnSecvol_ReversedFlow = True
                        .VVSecNew(DnSec) = -1  'flag value
                    End If
                End With
                'If vap vol was reversed then eliminate vapor volume based on the lowest pressure
                '   and increase flow to the point where the lower pressure stays above the vapor pressures
                If (UpSecvol_ReversedFlow = True) Or (DnSecvol_ReversedFlow = True) Then
                    'remove the vapor volume from the pipe with the lower pressure
                    If .JPump.IntegralCheckValve = True Then
                        'integral check valves
                        '*********************************************************************
                        '* PipeObj.JctDnPipEstimate is only set in a single core system that is
                        '* not solved in parallel
                        '*********************************************************************
                        If (PipeObj(Down_Pipe).JctDnPipEstimate) Then
                            If .JPump.SubmergedPump Then
                                PumpHeadLoss = .JPump.SubmergedPressureSolver - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                            Else
                                PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                            End If
                        Else
                            ' Without JctDnPipEstimate the upstream stagnation pressure is used
                            ' even for a submerged pump.
                            PumpHeadLoss = PipeObj(Up_Pipe).PStagSecNew(UpSec) - PipeObj(Down_Pipe).PStagSecNew(DnSec)
                        End If
                    End If

                    'FS 9.00
                    'Move initilization above this function call

                    QVap = PumpFlowCalcKnownSpeed(jct, _
                                Cp_VaporSolver, CMVaporSolver, _
                                BPVaporSolver, BMVaporSolver, alf, _
                                CurrentTime, True, PumpHeadLoss)

                    If Not (Up_Pipe = 0) Then
                        If UpSecvol_ReversedFlow Then
                            With PipeObj(Up_Pipe)
                                ' Both ends of a collapsed section carry QVap, which removes the
                                ' flow difference that fed the cavity.
                                .FlowDnSecNew(UpSec) = QVap
                                .FlowUpSecNew(UpSec) = QVap
                                .PStagSecNew(UpSec) = PP(QVap, Up_Pipe, UpSec)
                                'OK, invoke vapor on both sides and remove vapor volume
                                'which is most likely not greater in head loss, (flow always comes from highest pressure to lowest)
                                If (GetStaticPressure(Up_Pipe, UpSec, .VP(1)) < .VP(1)) Then
                                    ' If the pressure from PP is still below vapor pressure, the
                                    ' stagnation pressure is held at vapor pressure.
                                    .PStagSecNew(UpSec) = GetStagnationPressure(.VP(1), Up_Pipe, UpSec)
                                End If
                            End With
                        End If
                    End If
                    With PipeObj(Down_Pipe)
                        If DnSecvol_ReversedFlow Then
                            .FlowDnSecNew(DnSec) = QVap
                            .FlowUpSecNew(DnSec) = QVap
                            .PStagSecNew(DnSec) = PM(QVap, Down_Pipe, DnSec)
                            'OK, invoke vapor on both sides and remove vapor volume
                            'which is most likely not greater in head loss, (flow always comes from highest pressure to lowest)
                            'SO, we will assume pressure side is greater and
                            If (GetStaticPressure(Down_Pipe, DnSec, .VP(1)) < .VP(1)) Then
                                ' Same bound as upstream, applied to the pressure from PM.
                                .PStagSecNew(DnSec) = GetStagnationPressure(.VP(1), Down_Pipe, DnSec)
                            End If
                        End If
                    End With
                End If
            End If
        End With
    End Sub

#End Region


End Module
