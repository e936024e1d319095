Partial Module SolverTransient_Mod
    ''' <summary>
    ''' Finds the relief valve flow and Cv at junction jct for one time step. The upstream head
    ''' is cp1 - BP1 * Q and the downstream head is CM2 + BM2 * Q. On failure it sets
    ''' LocalTransientSolverError to RELIEF_VALVE_ITERATION_ERROR and returns, leaving ValveFlow
    ''' and ValveCv unset or partly set.
    ''' </summary>
    Private Sub CalcCvAndFlowForInternalOrExitRV(ByVal jct As Integer, ByVal cp1 As Double, ByVal CM2 As Double, ByVal BP1 As Double, ByVal BM2 As Double, ByVal OverPressure As Double, ByVal BlowdownPressure As Double, ByRef LocalTransientSolverError As SolverErrorEnum, ByRef ValveFlow As Double, ByRef ValveCv As Single)
        Dim CpFlowCheck_x As Double, X As Double, A1 As Double, A0 As Double
        Dim X1 As Double, X2 As Double, X3 As Double
        Dim NumberOfSolutionPoints As Double, cp1i As Double, CpFlowCheck_y As Double
        Dim ERR As Double, ErrorPerCent As Double
        Dim ITERATIONS As Long, MaxCase As Long
        Dim DD As Double, CC As Double, BB As Double, AA As Double, CV_target As Double
        Dim AcceptedRoots As Integer, NumberOfVFsolutions As Integer
        Dim PressureDiffCheckA(3) As Double
        Dim BackCalcCv(3) As Double
        Dim ValveFlowSet(3) As Double
        Dim RootCv(3) As Double
        Try
            Dim RV As ReliefValve = JctObj(jct).JReliefValve
            ' Only a balanced safety relief valve takes the exit path; every other valve is
            ' solved as internal.
            Dim IsInternal As Boolean = True
            If RV.ValveType = ReliefValveTypeEnum.SafetyRelief And RV.Balanced = True Then
                IsInternal = False
            End If
            Dim R As Single
            ' ReliefValveRelax is used only inside (0, 1]. Zero, negative or larger values
            ' fall back to 0.5.
            If IsInternal = True Then
                'the valve can exit to the junction that the valve is connected to
                'or exit to the junction at the other end of the pipe or pump
                If ComponentData.TransientControl.ReliefValveRelax > 0 And ComponentData.TransientControl.ReliefValveRelax <= 1 Then
                    R = ComponentData.TransientControl.ReliefValveRelax
                Else
                    R = 0.5
                End If

                Dim UpSect As Long, UpPipe As Integer, DnSect As Long, DnPipe As Integer
                Dim CP_i As Integer, vao1 As Integer
                Dim cp2 As Double
                Dim FlowHigh As Double, FlowLow As Double, FlowMid As Double, FlowCalc As Double
                Dim BisectCount As Integer, KeepSearching As Boolean
                GetConnectingPipeSectionNums(jct, UpPipe, UpSect, DnPipe, DnSect)
                ErrorPerCent = 0.01
                MaxCase = 100
                ITERATIONS = 0
                Dim BC_Found As Boolean = False
                ' Each pass guesses the upstream head, builds the local Cv line, solves the
                ' cubic for flow, picks the root that fits the pipes, and checks the Cv
                ' against the curve. Constant data ends after one pass. Tabulated data ends
                ' when the error is under 1%, or returns an error after more than 100 passes.
                Do Until BC_Found = True
                    ITERATIONS = ITERATIONS + 1
                    ' The first guess is the head at zero valve flow.
                    If ITERATIONS = 1 Then cp1i = cp1 'initial guess value for cp1
                    Dim PRESSURE1 As Double, CV1 As Double
                    Dim PRESSURE2 As Double, CV2 As Double
                    ' The Cv rises linearly from zero at the blowdown pressure to MaxCv at the
                    ' overpressure.
                    If RV.VariableDataType = DataTypeEnum.TypicallyConstant Then
                        PRESSURE1 = BlowdownPressure
                        CV1 = 0.0#
                        PRESSURE2 = OverPressure
                        CV2 = RV.MaxCv
                    Else
                        ' X keeps the unclamped guess for the relaxation step at the end of
                        ' the pass.
                        X = cp1i
                        ' Below the table, the first segment is extrapolated.
                        If cp1i <= RawDataManager(RV.RDSetIndexCV).FirstValidSolverXValue(1) Then
                            PRESSURE1 = RawDataManager(RV.RDSetIndexCV).XValueSolverUnits(1)
                            CV1 = RawDataManager(RV.RDSetIndexCV).YValueSolverUnits(1, 1)
                            PRESSURE2 = RawDataManager(RV.RDSetIndexCV).XValueSolverUnits(2)
                            CV2 = RawDataManager(RV.RDSetIndexCV).YValueSolverUnits(2, 1)
                        Else
                            ' Above the table, the guess is clamped so the interpolation stays
                            ' inside it.
                            If cp1i > RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1) Then
                                cp1i = RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1)
                            End If
                            'interpolate for pressure 1 and CV1 for the given cp1
                            Dim indexPt1 As Integer, indexPt2 As Integer
                            Dim OKToInterpolate As Boolean = RawDataManager(RV.RDSetIndexCV).GetDataPointsForInterpolation(cp1i, indexPt1, indexPt2, 1, False, False)
                            If OKToInterpolate Then
                                PRESSURE1 = RawDataManager(RV.RDSetIndexCV).XValueSolverUnits(indexPt1)
                                CV1 = RawDataManager(RV.RDSetIndexCV).YValueSolverUnits(indexPt1, 1)
                                PRESSURE2 = RawDataManager(RV.RDSetIndexCV).XValueSolverUnits(indexPt2)
                                CV2 = RawDataManager(RV.RDSetIndexCV).YValueSolverUnits(indexPt2, 1)
                            Else
                                System.Diagnostics.Debug.Assert(False)
                                LocalTransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                                Exit Sub
                            End If
                        End If
                    End If
                    ' Cv scales with 1 / sqrt(DesignFactor). For example, a DesignFactor of 4
                    ' halves both Cv values.
                    CV1 /= (JctObj(jct).DesignFactor ^ 0.5)  'correct Cv if resistance factor used
                    CV2 /= (JctObj(jct).DesignFactor ^ 0.5)  'correct Cv if resistance factor used

                    ' Conversion applies only to tabulated data. The constant case uses MaxCv
                    ' as entered.
                    If RV.VariableDataType <> DataTypeEnum.TypicallyConstant And
                            (RV.LossType = ReliefValveLossTypeEnum.CvVolCap Or
                            RV.LossType = ReliefValveLossTypeEnum.KvVolCap) Then
                        'convert all loss coeffs to Cv
                        CV1 = Kv_To_Cv(CV1)
                        CV2 = Kv_To_Cv(CV2)
                    End If

                    GetStraightLineEqn(PRESSURE1, CV1, PRESSURE2, CV2, A0, A1)

                    ' Cubic in valve flow Q. DD multiplies Q^3 and AA is the Q-free term. AA
                    ' is zero when cp1 = CM2 or when the Cv line is zero at cp1, and then Q =
                    ' 0 is a root.
                    DD = (-0.0003096312814362376 * (BP1 ^ 2) * (BM2 + BP1) * (A0 ^ 2) * JctObj(jct).rho)
                    CC = (-1 + 0.0003096312814362376 * BP1 * A0 * (2 * BM2 * (A1 + cp1 * A0) + BP1 * (2 * A1 - CM2 * A0 + 3 * cp1 * A0)) * JctObj(jct).rho)
                    BB = (-0.0003096312814362376 * (A1 + cp1 * A0) * (BM2 * (A1 + cp1 * A0) + BP1 * (A1 - 2 * CM2 * A0 + 3 * cp1 * A0)) * JctObj(jct).rho)
                    AA = (-0.0003096312814362376 * (CM2 - cp1) * (A1 + cp1 * A0) ^ 2 * JctObj(jct).rho)
                    '
                    ' Cv2 = (K1 + K2 * cp)
                    ' Qf = 0.002228 * sqrt(2 * g * Cv2 * (BP1 * Qf + CP - CM) * 62.375)
                    ' (Qf / (7.89778 * sqrt(rho * Kdsco * DeltaP)))^2 = (K1 + K2 * cp)
                    ' sqrt(rho * Kdsco * 2 * (DELTAP - flow^2)) * (K1 + K2 * cp) = Q
                    ' (A*flow^2 + B*flow - C)*(K1 + K2 * cp) +flow = 0

                    CUBIC(DD, CC, BB, AA, X1, X2, X3, NumberOfSolutionPoints)
                    ' No real root means no valve flow can be found for this step.
                    If NumberOfSolutionPoints = 0 Then
                        NumberOfVFsolutions = 0
                        ValveFlowSet(1) = 0
                        ValveFlowSet(2) = 0
                        ValveFlowSet(3) = 0
                        LocalTransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                        System.Diagnostics.Debug.Assert(False)
                        Exit Sub
                    End If
                    NumberOfVFsolutions = NumberOfSolutionPoints
                    ValveFlowSet(1) = X1
                    ValveFlowSet(2) = X2
                    ValveFlowSet(3) = X3

                    ' Roots are sorted largest first into slots 1 to 3; slot 0 is unused. In
                    ' the single-root case slot 1 is taken.
                    CommonSort.Sort_Double_Array(ValveFlowSet, NumberOfSolutionPoints, sortEnum.sortDescending)
                    For CP_i = 1 To NumberOfVFsolutions
                        'need to find which valve flow is acceptable (for the two possible solutions)
                        'The 1st initial guess is made for cp1i, then Q-valve is assumed, cp2 implied. 
                        'Then updata pipe intermediate conditions, iterate to get CM1 from downstream pipe
                        'based on CM1 from upstream pipe and the valve flow, the comparing CM1's should be same
                        'if not the same, it means that the 1st Q-valve initial guess is on the other stable curve.
                        'So look for a 2nd cp1i for a 2nd iteration.
                        cp1i = cp1 - (BP1 * ValveFlowSet(CP_i))
                        ' Cv that each root implies at its own upstream head.
                        RootCv(CP_i) = A1 + (A0 * cp1i)
                    Next
                    If NumberOfVFsolutions = 1 Then
                        'there is only one valve flow found (default solutions if the one stable solution must be found)
                        '(if there were multiple flows found, a valid solution must be found)
                        CpFlowCheck_x = ValveFlowSet(1)
                        CpFlowCheck_y = RootCv(1)
                    Else
                        'more than 1 valve flow found (this should always be the case unless error or unstable situation)
                        AcceptedRoots = 0
                        For vao1 = 1 To NumberOfVFsolutions
                            ' Every root is tried against the pipes. A root is accepted only
                            ' if the updated pressure difference gives back the Cv it was
                            ' solved with.
                            UpdateData_KnownFlow(jct, ValveFlowSet(vao1), False, 0, 0, False, False)

                            If Not (TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR) Then
                                'if an error occurred at one vao1 then don't use that one but could be ok with the other vao1
                                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                    ' The DGCM model compares interior pressures; other models
                                    ' compare stagnation section pressures.
                                    PressureDiffCheckA(vao1) = PipeObj(UpPipe).PInteriorNew(UpSect) - PipeObj(DnPipe).PInteriorNew(DnSect)
                                Else
                                    PressureDiffCheckA(vao1) = PipeObj(UpPipe).PStagSecNew(UpSect) - PipeObj(DnPipe).PStagSecNew(DnSect)
                                End If
                                ' A pressure difference below 1E-8 counts as a zero-flow
                                ' solution. CpFlowCheck_y is not changed here.
                                If Math.Abs(PressureDiffCheckA(vao1)) < 0.00000001 Then
                                    AcceptedRoots = AcceptedRoots + 1
                                    CpFlowCheck_x = 0.0    'set valve flow to zero
                                Else
                                    'valve flow could exist Qv >0 or Qv < 0 after updating the pipes
                                    If CommonNumbers.Sign(ValveFlowSet(vao1), True) = CommonNumbers.Sign(PressureDiffCheckA(vao1), True) Then
                                        ' Cv back-calculated from the trial flow and the
                                        ' updated pressure difference. If the Cv line gives
                                        ' 10, then 10.005 is within 0.1% and is accepted,
                                        ' while 10.02 is rejected.
                                        BackCalcCv(vao1) = Math.Abs(ValveFlowSet(vao1)) / (0.00222801 * ((JctObj(jct).rho * 62.375 * Math.Abs(PressureDiffCheckA(vao1))) ^ 0.5))
                                        If (Math.Abs((RootCv(vao1) - BackCalcCv(vao1)) / BackCalcCv(vao1))) < 0.001 Then
                                            AcceptedRoots = AcceptedRoots + 1 'valve flow found with acceptable accuracy
                                            CpFlowCheck_x = ValveFlowSet(vao1)
                                            CpFlowCheck_y = RootCv(vao1)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' This branch sets TransientSolverError and leaves without assigning
                        ' ValveFlow.
                        If AcceptedRoots > 1 Then 'more than one solution
                            'should not happen
                            TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                            Exit Sub
                        ElseIf AcceptedRoots < 1 Then ' no Q-valve found such that posDP = DP-from-Pr.
                            'Arrive here if there is flow regime change in piping.
                            'In the vao1 loop, the first Q-valve found was based on the first intersection of the curves.
                            'This may not be the intersection point. There is a 2nd intersection of the curves and therefore 
                            'two valve flows found.
                            'Each valve flow whose sign does not match the pressure difference is refined by bisection,
                            'then the pipe update test is repeated for all valve flows.
                            For CP_i = 1 To NumberOfSolutionPoints
                                cp1i = cp1 - (BP1 * ValveFlowSet(CP_i))
                                cp2 = CM2 + BM2 * ValveFlowSet(CP_i)

                                ' A root whose sign disagrees with cp1i - cp2 is bisected
                                ' between zero and that root. The search seeks the flow equal
                                ' to the orifice flow at the heads it implies.
                                If CommonNumbers.Sign(ValveFlowSet(CP_i), True) <> CommonNumbers.Sign(cp1i - cp2, True) Then 'to get the correct sign
                                    FlowHigh = ValveFlowSet(CP_i)
                                    FlowLow = 0.0
                                    BisectCount = 1
                                    KeepSearching = True
                                    ' The search is capped at 500 halvings. If neither
                                    ' tolerance is met, the root keeps its cubic value.
                                    Do While KeepSearching And BisectCount <= 500
                                        FlowMid = (FlowHigh + FlowLow) / 2
                                        cp1i = cp1 - (BP1 * FlowMid)
                                        cp2 = CM2 + BM2 * FlowMid
                                        CpFlowCheck_y = A1 + (A0 * cp1i)
                                        FlowCalc = CommonNumbers.Sign(cp1i - cp2, True) * CpFlowCheck_y * CommonNumbers.Sqrt(System.Math.Abs(cp1i - cp2) * 62.375 / JctObj(jct).rho) * 0.00222801 * JctObj(jct).rho

                                        ' The upper bound moves down when the trial flow has
                                        ' the wrong sign or exceeds the computed flow. The
                                        ' tolerance is 0.001 on this side and 0.0001 on the
                                        ' other.
                                        If CommonNumbers.Sign(FlowMid, True) <> CommonNumbers.Sign(cp1i - cp2, True) Or (Math.Abs(FlowMid) > Math.Abs(FlowCalc)) Then
                                            FlowHigh = FlowMid
                                            If (Math.Abs(FlowMid - FlowCalc) < 0.001) Then   'KeepSearching is a flag used to exit loop
                                                KeepSearching = False
                                                ValveFlowSet(CP_i) = FlowMid
                                            End If
                                        Else
                                            FlowLow = FlowMid
                                            If (Math.Abs(FlowMid - FlowCalc) < Math.Abs(0.0001)) Then   'KeepSearching is a flag used to exit loop
                                                KeepSearching = False
                                                ValveFlowSet(CP_i) = FlowMid
                                            End If
                                        End If
                                        BisectCount = BisectCount + 1
                                    Loop
                                End If
                            Next CP_i
                            AcceptedRoots = 0
                            ' Unlike the first pass, no sign match is required here and the Cv
                            ' match uses an absolute 0.001.
                            For vao1 = 1 To NumberOfVFsolutions
                                UpdateData_KnownFlow(jct, ValveFlowSet(vao1), False, 0, 0, False, False)

                                If Not (TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR) Then
                                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                                        PressureDiffCheckA(vao1) = PipeObj(UpPipe).PInteriorNew(UpSect) - PipeObj(DnPipe).PInteriorNew(DnSect)
                                    Else
                                        PressureDiffCheckA(vao1) = PipeObj(UpPipe).PStagSecNew(UpSect) - PipeObj(DnPipe).PStagSecNew(DnSect)
                                    End If
                                    If Math.Abs(PressureDiffCheckA(vao1)) < 0.00000001 Then
                                        AcceptedRoots = AcceptedRoots + 1
                                        CpFlowCheck_x = 0.0
                                    Else
                                        BackCalcCv(vao1) = Math.Abs(ValveFlowSet(vao1)) / (0.00222801 * ((JctObj(jct).rho * 62.375 * Math.Abs(PressureDiffCheckA(vao1))) ^ 0.5))
                                        If (Math.Abs(RootCv(vao1) - BackCalcCv(vao1)) < 0.001) Then
                                            AcceptedRoots = AcceptedRoots + 1
                                            CpFlowCheck_x = ValveFlowSet(vao1)
                                            CpFlowCheck_y = RootCv(vao1)
                                        End If
                                    End If
                                End If
                            Next
                            ' The error is recorded but execution continues with the last
                            ' CpFlowCheck_x.
                            If AcceptedRoots = 0 Then
                                'Arrive here if there is no pipe-flow regime change
                                'Therefore the initial Q-valve used does not have flow 
                                'regime change (not same problem as in the previous comment)
                                TransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                            End If
                        End If
                    End If

                    ValveFlow = CpFlowCheck_x
                    ' Positive flow takes the head from the upstream characteristic and
                    ' negative flow from the downstream one.
                    If ValveFlow >= 0.0 Then
                        cp1i = cp1 - (ValveFlow * BP1)
                    Else
                        cp1i = CM2 + BM2 * ValveFlow
                    End If

                    'obtain the converged valve Cv 
                    If RV.VariableDataType = DataTypeEnum.TypicallyConstant Then
                        ValveCv = CSng((A1 + A0 * cp1i))
                        BC_Found = True
                    Else
                        ' Outside the table range the head is clamped. The Cv to compare
                        ' becomes zero below the range and CV2 above it.
                        If cp1i < RawDataManager(RV.RDSetIndexCV).FirstValidSolverXValue(1) Then
                            cp1i = RawDataManager(RV.RDSetIndexCV).FirstValidSolverXValue(1)
                            CpFlowCheck_y = 0.0#
                        Else
                            If cp1i > RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1) Then
                                cp1i = RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1)
                                CpFlowCheck_y = CV2
                            End If
                        End If

                        CV_target = RawDataManager(RV.RDSetIndexCV).GetInterpolatedValueSolverUnits(CSng(cp1i), 1, False, 0, False, False, False)
                        CV_target /= (JctObj(jct).DesignFactor ^ 0.5)  'correct Cv if resistance factor used
                        If RV.LossType = ReliefValveLossTypeEnum.CvVolCap Or RV.LossType = ReliefValveLossTypeEnum.KvVolCap Then CV_target = Kv_To_Cv(CV_target)
                        ' The error is relative unless the target Cv is zero, in which case it
                        ' is absolute.
                        If CV_target <> 0.0# Then
                            ERR = Math.Abs((CpFlowCheck_y - CV_target) / CV_target)
                        Else
                            ERR = Math.Abs(CpFlowCheck_y - CV_target)
                        End If

                        If ITERATIONS > MaxCase Then 'no solution found after MaxCase iterations
                            LocalTransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                            Exit Sub
                        Else
                            If ERR < ErrorPerCent Then
                                ValveCv = CSng((A1 + A0 * cp1i))
                                BC_Found = True
                            End If
                            ' The relaxation factor is cut once, on the tenth pass. For
                            ' example, 0.5 becomes 0.05.
                            If ITERATIONS = 10 Then R = CSng((R * 0.1))
                            ' Relaxation moves the guess from the previous guess X toward the
                            ' new value. For example, X = 100, cp1i = 110 and R = 0.5 give
                            ' 105.
                            cp1i = (X + (R * (cp1i - X)))
                        End If
                    End If
                Loop
            Else
                ' this is for the options: valve discharges to a flow boundary condition; (a flow BC is defined by a specific sub submodel)
                ' Or the valve is the end point of the model (another end condition), the valveCV and CP1 is then calculated by using the pressure and flow of a pipe
                ' or node boundary type. 

                'case where the valve is an exit valve or an internal valve (internal only if model involve pumps or it is used as a control valve
                'or it is simply a "tee" or a "dead-end reducer" junction. The simplist case to solve for Cv for a given cp1 is when
                'the exit pressure P2 is considered constant (such as at atmospheric pressure, at a tank pressure, or as a result of a simple
                'flow BC or another valve, or as a visco-buffer junction). Then the flow across the valve can be determined using 
                'P1 and P2, by using standard relief valve equations like those defined above (See help; Reference-RevisedReliefValves-CV)
                'The method used is to simply guess cp1 (equivalently P1) and then it will be possible to determine the valveCV
                Dim cpNew As Double, cpOld As Double
                Dim delta As Double, pr2 As Double, pr3 As Double
                Dim ValveFlowOld As Double
                Dim Kcv_1 As Double, Kcv_2 As Double
                ' Convergence is tested on the relative change of the pressure drop, over at
                ' most 1000 passes. delta is the pressure step to the second point of the
                ' local Cv line.
                ERR = 1.0
                ErrorPerCent = 0.00001
                ITERATIONS = 0
                MaxCase = 1000
                delta = 0.01
                Dim PressureDrop As Double
                Dim PressureDrop2 As Double
                If ComponentData.TransientControl.ReliefValveRelax > 0 And ComponentData.TransientControl.ReliefValveRelax <= 1 Then
                    R = ComponentData.TransientControl.ReliefValveRelax
                Else
                    R = 0.5
                End If

                'correct for the possibility that the valve is a balanced safety relief valve, and in this case it is the available relief capacity curve that is used.
                'The available relief capacity curee is derived from the normal relief valve characteristic curve by subracting the downstream pressure from
                'all values on the curve. Therefore the Saferty relief opens when the upstream pressure (-Pd) exceeds the value on the available capacity curve for the
                'downstream pressure.
                If RV.ValveType = ReliefValveTypeEnum.SafetyRelief And RV.Balanced = True Then
                    ' Pressures are taken relative to the downstream head. For example, a
                    ' blowdown of 120 with CM2 = 20 becomes 100.
                    BlowdownPressure -= CM2
                    OverPressure -= CM2
                End If

                If RV.VariableDataType = DataTypeEnum.TypicallyConstant Then 'note the variable data type option applies to linear and quadratic only
                    pr3 = BlowdownPressure
                    pr2 = OverPressure
                Else
                    If RV.ValveType = ReliefValveTypeEnum.SafetyRelief And RV.Balanced = True Then 'shift the data curve in terms of gauge pressure by substracting CM2 value
                        ' The tabulated range is shifted by CM2 in the same way as the
                        ' blowdown and overpressure values.
                        pr3 = RawDataManager(RV.RDSetIndexCV).FirstValidSolverXValue(1) - CM2
                        pr2 = RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1) - CM2
                    Else
                        pr3 = RawDataManager(RV.RDSetIndexCV).FirstValidSolverXValue(1)
                        pr2 = RawDataManager(RV.RDSetIndexCV).LastValidSolverXValue(1)
                    End If
                End If

                ' Starting at -1 makes the first ERR compare against -1 instead of a real
                ' previous drop.
                cpNew = -1.0
                Do Until ((ERR < ErrorPerCent Or ITERATIONS > MaxCase))
                    If RV.VariableDataType <> DataTypeEnum.TypicallyConstant Then
                        ' Tabulated data only: R is cut to a tenth once, on the 100th pass.
                        If ITERATIONS = 100 Then R = CSng(R * 0.1) 'avoid overshooting the iteration by changing the relaxation factor if the problem does not converge normaly.
                    End If
                    ITERATIONS += 1
                    ValveFlowOld = CpFlowCheck_x
                    ' On this path CpFlowCheck_x is never assigned before the loop, so it
                    ' starts at zero and the first drop is cp1 - CM2.
                    PressureDrop = cp1 - (CpFlowCheck_x * BP1) - CM2 - (BM2 * CpFlowCheck_x)
                    ' The drop is raised to the bottom of the valve's range before the Cv line
                    ' is built.
                    If PressureDrop < pr3 Then PressureDrop = pr3
                    PressureDrop2 = PressureDrop + delta
                    ' When delta is too small to change a large drop, delta becomes 0.1% of
                    ' the drop. For example, a drop of 1E+15 gives delta = 1E+12.
                    If PressureDrop = PressureDrop2 Then
                        delta = PressureDrop * 0.001
                        PressureDrop2 = PressureDrop + delta
                    End If
                    ' If the second point would cross pr2, it is taken below the first point
                    ' instead, so both points lie below pr2. For example, with pr2 = 100 and a
                    ' drop of 99.995, the second point becomes 99.985, not 100.005.
                    If PressureDrop < pr2 And PressureDrop2 > pr2 Then PressureDrop2 = PressureDrop - delta

                    If RV.VariableDataType = DataTypeEnum.TypicallyConstant Then
                        'a straight line curve is defined from the blowdown pressure with zero Cv to the overpressure with the maximum Cv,
                        'then the Cv is calculated at the given pressure. If the Cv exceeds the maximum Cv, it is limited to the maximum Cv.
                        GetStraightLineEqn(BlowdownPressure, 0.0, OverPressure, RV.MaxCv / (JctObj(jct).DesignFactor ^ 0.5), A0, A1)

                        Kcv_1 = A1 + (A0 * PressureDrop)
                        Kcv_2 = A1 + (A0 * PressureDrop2)
                        ' Capping both points at MaxCv makes the refitted line flat (A0 = 0),
                        ' so the A0 = 0 branch is used below.
                        If Kcv_1 > RV.MaxCv / (JctObj(jct).DesignFactor ^ 0.5) Then
                            Kcv_1 = (RV.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                            Kcv_2 = (RV.MaxCv / (JctObj(jct).DesignFactor ^ 0.5))
                            'recalculate slope
                            GetStraightLineEqn(PressureDrop, Kcv_1, PressureDrop2, Kcv_2, A0, A1)
                        End If
                    Else
                        'get the loss factors (either loss coeff or Cv values
                        If RV.ValveType = ReliefValveTypeEnum.SafetyRelief And RV.Balanced = True Then ' it is a safety relief valve being used as a control valve or in a pressure limitting configuration
                            Dim rds As RawDataSet = RawDataManager(RV.RDSetIndexCV)
                            ' The table holds unshifted pressures, so CM2 is added back before
                            ' the lookup.
                            Kcv_1 = rds.GetInterpolatedValueSolverUnits(CSng(PressureDrop + CM2), 1, False, 0, False, False, False)
                            Kcv_2 = rds.GetInterpolatedValueSolverUnits(CSng(PressureDrop2 + CM2), 1, False, 0, False, False, False)
                        Else
                            Kcv_1 = RawDataManager(RV.RDSetIndexCV).GetInterpolatedValueSolverUnits(CSng(PressureDrop), 1, False, 0, False, False, False)
                            Kcv_2 = RawDataManager(RV.RDSetIndexCV).GetInterpolatedValueSolverUnits(CSng(PressureDrop2), 1, False, 0, False, False, False)
                        End If
                        Kcv_1 /= (JctObj(jct).DesignFactor ^ 0.5)  'correct Cv if resistance factor used
                        Kcv_2 /= (JctObj(jct).DesignFactor ^ 0.5)  'correct Cv if resistance factor used

                        If RV.LossType = ReliefValveLossTypeEnum.CvVolCap Or RV.LossType = ReliefValveLossTypeEnum.KvVolCap Then
                            'convert all loss coeffs to Cv
                            Kcv_1 = Kv_To_Cv(Kcv_1)
                            Kcv_2 = Kv_To_Cv(Kcv_2)
                        End If
                        GetStraightLineEqn(PressureDrop, Kcv_1, PressureDrop2, Kcv_2, A0, A1)
                    End If

                    'convert the Cv line coefficients to flow coefficients
                    A1 = A1 * (JctObj(jct).rho ^ 0.5) * 0.00222801 * 7.897784499465657
                    A0 = A0 * (JctObj(jct).rho ^ 0.5) * 0.00222801 * 7.897784499465657
                    cpOld = cpNew
                    cpNew = cp1 - CM2 - (BP1 * CpFlowCheck_x) - (BM2 * CpFlowCheck_x)
                    If A0 = 0.0 Then
                        CpFlowCheck_x = (cp1 - CM2 - (CpFlowCheck_x / A1) ^ 2) / (BP1 + BM2)
                    Else
                        ' With no positive pressure drop the flow is set to zero.
                        If cpNew > 0.0 Then
                            CpFlowCheck_x = (cp1 - CM2 - (CpFlowCheck_x / (cpNew ^ 0.5) - A1) / A0) / (BP1 + BM2)
                        Else
                            CpFlowCheck_x = 0.0
                        End If
                    End If
                    CpFlowCheck_x = ValveFlowOld + R * (CpFlowCheck_x - ValveFlowOld)
                    If Not cpNew = 0.0# Then
                        'new method for per cent error for exit valve cases
                        ERR = Math.Abs((cpNew - cpOld) / cpNew)
                    Else
                        ERR = Math.Abs(cpNew - cpOld)
                    End If
                Loop
                ' After MaxCase passes the result is still accepted if ERR is a valid number
                ' and no more than 10 times ErrorPerCent, which is 1E-4.
                If ITERATIONS > MaxCase Then
                    If Not CommonNumbers.IsValidDouble(ERR) OrElse ERR > ErrorPerCent * 10 Then
                        LocalTransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                        Exit Sub
                    End If
                End If
                NumberOfVFsolutions = 1
                ValveFlow = CpFlowCheck_x
                ' The drop is recomputed without the pr3 floor before Cv is derived from the
                ' final flow.
                PressureDrop = cp1 - (CpFlowCheck_x * BP1) - CM2 - (BM2 * CpFlowCheck_x)
                Dim FlowTerm As Double = CpFlowCheck_x / JctObj(jct).rho / 0.00222801
                Dim DensityTerm As Double = JctObj(jct).rho / 62.375
                If PressureDrop > 0 Then
                    ValveCv = CSng(FlowTerm * Math.Sqrt(DensityTerm / PressureDrop))
                Else
                    ValveCv = 0
                End If
            End If
        Catch ex As Exception
            ' ValveFlow and ValveCv are not reset here.
            NumberOfVFsolutions = 0
            ValveFlowSet(1) = 0
            ValveFlowSet(2) = 0
            ValveFlowSet(3) = 0
            LocalTransientSolverError = SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
        End Try
    End Sub

End Module 'SolverTransient_Mod
