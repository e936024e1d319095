' Applies two junction boundary conditions for a transient pipe solver, working on the end
' sections of the pipes that meet at the junction and writing their new stagnation pressure, flows
' and vapor volume. ValveVaporCalculations handles an inline valve under the DVCM cavitation
' model: it pins a pipe end at vapor pressure when needed, fixes the valve flow to match, grows or
' collapses the vapor volume there, and splits that volume evenly across the valve.
' InfinitePipeCalc_New keeps a rolling history of pressure and flow samples taken at the end
' section and one and two sections inward, extrapolates them forward, and uses the result as the
' outside characteristic so waves leave the pipe without reflecting. Both read the previous step's
' values (the Old arrays) and write only the New arrays. The infinite-pipe history must be fed one
' call per step with CurrentStep counting up from 0.
Partial Module SolverTransient_Mod

    ''' <summary>
    ''' Sets the valve flow and the end states of the upstream pipe's last section and the
    ''' downstream pipe's first section. cp and BP are the upstream characteristic terms, and CM and
    ''' BM the downstream ones, passed in that order to ValveFlowCalc. A VVSecNew of -1 marks an end
    ''' with no cavity. Up_Pipe is indexed without a zero check everywhere except the first branch,
    ''' so callers pass a real upstream pipe.
    ''' </summary>
    Private Sub ValveVaporCalculations(ByVal jct As Integer,
                                         ByVal Cv As Single,
                                         ByVal Up_Pipe As Integer,
                                         ByVal Down_Pipe As Integer,
                                         ByVal cp As Double,
                                         ByVal CM As Double,
                                         ByVal BP As Double,
                                         ByVal BM As Double)

        If ActiveCavitationModel <> GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then Exit Sub ' Only DVCM is managed here.

        Dim Pressure_Upstream_Pipe_at_VV_Flag As Boolean
        Dim Pressure_Downstream_Pipe_at_VV_Flag As Boolean
        Dim Upstream_Pipe_Has_Cavity As Boolean
        Dim Downstream_Pipe_Has_Cavity As Boolean
        Dim Specified_Flow As Double
        Dim rho As Single

        rho = JctObj(jct).rho

        Dim Up_Section As Long
        Dim Down_Section As Long
        ' The two valve faces: the upstream pipe's last section and the downstream pipe's first
        ' section.
        Up_Section = PipeObj(Up_Pipe).NSections
        Down_Section = 0

        Dim Smoothed_Volume As Single
        Dim TotalVelocity As Double

        ' Three cases follow: no vapor and pressure above vapor pressure, no vapor but pressure
        ' too low, and vapor already present.
        If Not VaporExistsAtJct(jct, 0, False) AndAlso Not PressureLowerThanVaporPresAtJct(jct, 0) Then ' No vapor, pressure > vapor. No cavity protection needed.
            If Up_Pipe <> 0 Then PipeObj(Up_Pipe).VVSecNew(Up_Section) = -1
            If Down_Pipe <> 0 Then PipeObj(Down_Pipe).VVSecNew(Down_Section) = -1

        ElseIf Not VaporExistsAtJct(jct, 0, False) AndAlso PressureLowerThanVaporPresAtJct(jct, 0) Then ' No vapor, pressure < vapor. Cavity protection needed.
            ' This is designed only to prevent the buildup of very small cavities to ease HM calculations.

            Pressure_Upstream_Pipe_at_VV_Flag = False
            Pressure_Downstream_Pipe_at_VV_Flag = False

            With PipeObj(Up_Pipe)
                ' A flagged end is one that cannot stay above vapor pressure, so it is pinned at
                ' .vp(1) below.
                If GetStaticPressure(Up_Pipe, Up_Section, .vp(1), False) < .vp(1) Then
                    Pressure_Upstream_Pipe_at_VV_Flag = True
                End If
            End With

            If Down_Pipe <> 0 Then
                With PipeObj(Down_Pipe)
                    If GetStaticPressure(Down_Pipe, Down_Section, .vp(1), False) < .vp(1) Then
                        Pressure_Downstream_Pipe_at_VV_Flag = True
                    End If
                End With
            End If

            ' Pinning a side replaces its characteristic by a fixed pressure: the pinned side's C
            ' term becomes .vp(1) and its B term 0, so ValveFlowCalc sees a constant-pressure
            ' reservoir on that side. If both sides are pinned, nothing drives flow through the
            ' valve, so the flow is 0.
            If Pressure_Upstream_Pipe_at_VV_Flag And Pressure_Downstream_Pipe_at_VV_Flag Then
                Specified_Flow = 0

            ElseIf Pressure_Upstream_Pipe_at_VV_Flag Then
                With PipeObj(Up_Pipe)
                    Specified_Flow = ValveFlowCalc(.vp(1), CM, 0, BM, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                End With
            ElseIf Pressure_Downstream_Pipe_at_VV_Flag Then
                With PipeObj(Down_Pipe)
                    Specified_Flow = ValveFlowCalc(cp, .vp(1), BP, 0, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                End With
            Else
                Specified_Flow = ValveFlowCalc(cp, CM, BP, BM, Cv, JctObj(jct).rho, DP_JctHydro(jct))
            End If

            ' At a pinned end the valve-side flow is the specified flow, and the pipe-side flow
            ' comes from MP at vapor pressure. The volume starts from zero here, with no old
            ' volume added: half a step times SumVol of the old and new flows, the trapezoid rule
            ' over DeltaTime.
            With PipeObj(Up_Pipe)
                If GetStaticPressure(Up_Pipe, Up_Section, .vp(1), False) < .vp(1) Then
                    .FlowDnSecNew(Up_Section) = Specified_Flow
                    .FlowUpSecNew(Up_Section) = MP(.vp(1), Up_Pipe, Up_Section, True, 0)
                    .PStagSecNew(Up_Section) = GetStagnationPressure(.vp(1), Up_Pipe, Up_Section)
                    .VVSecNew(Up_Section) = (0.5 * DeltaTime * SumVol(.FlowUpSecOld(Up_Section), .FlowUpSecNew(Up_Section), .FlowDnSecOld(Up_Section), .FlowDnSecNew(Up_Section), rho))
                End If
            End With

            If Down_Pipe <> 0 Then
                With PipeObj(Down_Pipe)
                    If GetStaticPressure(Down_Pipe, Down_Section, .vp(1), False) < .vp(1) Then
                        .FlowUpSecNew(Down_Section) = Specified_Flow
                        .FlowDnSecNew(Down_Section) = MM(.vp(1), Down_Pipe, Down_Section, True, 0)
                        .PStagSecNew(Down_Section) = GetStagnationPressure(.vp(1), Down_Pipe, Down_Section)
                        .VVSecNew(Down_Section) = (0.5 * DeltaTime * SumVol(.FlowUpSecOld(Down_Section), .FlowUpSecNew(Down_Section), .FlowDnSecOld(Down_Section), .FlowDnSecNew(Down_Section), rho))

                        ' If only the downstream end is pinned, the upstream end is not at vapor
                        ' pressure, so its pressure comes back from PP at the specified flow.
                        With PipeObj(Up_Pipe)
                            If Pressure_Upstream_Pipe_at_VV_Flag = False Then
                                .PStagSecNew(Up_Section) = PP(Specified_Flow, Up_Pipe, Up_Section)
                                .FlowUpSecNew(Up_Section) = Specified_Flow
                            End If
                        End With
                    End If
                End With
            End If

            'Proportion the vapor velocity between the two (or more) pipes in the case of a parallel junction with inline valves and multiple pipes without vapor.
            Smoothed_Volume = 0
            ' Only when both faces hold vapor is their volume averaged, for example 0.004 and
            ' 0.002 become 0.003 each. This is skipped for a closed valve (Cv = 0), so each side
            ' keeps its own cavity.
            If Down_Pipe <> 0 And Cv <> 0 Then
                If Pressure_Upstream_Pipe_at_VV_Flag And Pressure_Downstream_Pipe_at_VV_Flag Then
                    Smoothed_Volume = PipeObj(Up_Pipe).VVSecNew(Up_Section) + PipeObj(Down_Pipe).VVSecNew(Down_Section)
                    PipeObj(Up_Pipe).VVSecNew(Up_Section) = Smoothed_Volume / 2
                    PipeObj(Down_Pipe).VVSecNew(Down_Section) = Smoothed_Volume / 2
                End If
            End If

        Else ' Some vapor exists somewhere - do physical cavity tracking
            ' Reached only when vapor exists at the junction. Upstream_Pipe_Has_Cavity and
            ' Downstream_Pipe_Has_Cavity are True when a positive volume was carried from the previous
            ' step. The flags below are set only when no such volume exists, so for each end at
            ' most one of the two is True.
            Pressure_Upstream_Pipe_at_VV_Flag = False
            Pressure_Downstream_Pipe_at_VV_Flag = False
            ' A positive old volume means a cavity survived the last step. Any value up to zero,
            ' including the -1 marker, means there is none.
            Upstream_Pipe_Has_Cavity = PipeObj(Up_Pipe).VVSecOld(Up_Section, False) > 0
            Downstream_Pipe_Has_Cavity = False

            If Down_Pipe <> 0 Then Downstream_Pipe_Has_Cavity = PipeObj(Down_Pipe).VVSecOld(Down_Section, False) > 0

            With PipeObj(Up_Pipe)
                ' The pressure flag is raised only where no cavity is carried over, so a new
                ' cavity can form at that end.
                If GetStaticPressure(Up_Pipe, Up_Section, .vp(1), False) < .vp(1) And Upstream_Pipe_Has_Cavity = False Then
                    Pressure_Upstream_Pipe_at_VV_Flag = True
                End If
            End With

            If Down_Pipe <> 0 Then
                With PipeObj(Down_Pipe)
                    If GetStaticPressure(Down_Pipe, Down_Section, .vp(1), False) < .vp(1) And Downstream_Pipe_Has_Cavity = False Then
                        Pressure_Downstream_Pipe_at_VV_Flag = True
                    End If
                End With
            End If

            ' At each end that holds or gets vapor, the pipe-side flow and pressure come from the
            ' characteristic solved at vapor pressure.
            With PipeObj(Up_Pipe) 'new 3.20.15
                If Upstream_Pipe_Has_Cavity Or Pressure_Upstream_Pipe_at_VV_Flag Then
                    .FlowUpSecNew(Up_Section) = MP(.vp(1), Up_Pipe, Up_Section, True, 0)
                    .PStagSecNew(Up_Section) = GetStagnationPressure(.vp(1), Up_Pipe, Up_Section)
                End If
            End With

            If Down_Pipe <> 0 Then
                With PipeObj(Down_Pipe)
                    If Downstream_Pipe_Has_Cavity Or Pressure_Downstream_Pipe_at_VV_Flag Then
                        .FlowDnSecNew(Down_Section) = MM(.vp(1), Down_Pipe, Down_Section, True, 0)
                        .PStagSecNew(Down_Section) = GetStagnationPressure(.vp(1), Down_Pipe, Down_Section)
                    End If
                End With
            End If

            ' Same choice of valve flow as in the no-vapor branch. Here the opposite, non-vapor
            ' end also takes its pressure from PM or PP at that flow and its pipe-side flow equals
            ' the valve flow, so both faces of the valve carry the same flow.
            If (Upstream_Pipe_Has_Cavity Or Pressure_Upstream_Pipe_at_VV_Flag) And (Downstream_Pipe_Has_Cavity Or Pressure_Downstream_Pipe_at_VV_Flag) Then
                Specified_Flow = 0

            ElseIf Upstream_Pipe_Has_Cavity Or Pressure_Upstream_Pipe_at_VV_Flag Then
                With PipeObj(Up_Pipe)
                    Specified_Flow = ValveFlowCalc(.vp(1), CM, 0, BM, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                End With
                If Down_Pipe <> 0 Then
                    With PipeObj(Down_Pipe) ' new 10.20.23
                        .PStagSecNew(Down_Section) = PM(Specified_Flow, Down_Pipe, Down_Section)
                        .FlowDnSecNew(Down_Section) = Specified_Flow
                    End With
                End If

            ElseIf Downstream_Pipe_Has_Cavity Or Pressure_Downstream_Pipe_at_VV_Flag Then
                With PipeObj(Down_Pipe)
                    Specified_Flow = ValveFlowCalc(cp, .vp(1), BP, 0, Cv, JctObj(jct).rho, DP_JctHydro(jct))
                End With
                With PipeObj(Up_Pipe) 'new 10.20.23
                    .PStagSecNew(Up_Section) = PP(Specified_Flow, Up_Pipe, Up_Section)
                    .FlowUpSecNew(Up_Section) = Specified_Flow
                End With
            Else
                Specified_Flow = ValveFlowCalc(cp, CM, BP, BM, Cv, JctObj(jct).rho, DP_JctHydro(jct))
            End If

            ' On every path the valve-side flow of both faces is set to the chosen flow, which the
            ' volume integration below reads.
            PipeObj(Up_Pipe).FlowDnSecNew(Up_Section) = Specified_Flow    'new 9.22.11
            If Down_Pipe <> 0 Then PipeObj(Down_Pipe).FlowUpSecNew(Down_Section) = Specified_Flow

            ' The cavity grows by the trapezoid rule. For example, with an old volume of 0.01,
            ' DeltaTime 0.002 and a SumVol result of -3, the new volume is 0.01 + 0.5*0.002*(-3) =
            ' 0.007.
            If Upstream_Pipe_Has_Cavity Or Pressure_Upstream_Pipe_at_VV_Flag Then
                With PipeObj(Up_Pipe)
                    .VVSecNew(Up_Section) = .VVSecOld(Up_Section, True) + (0.5 * DeltaTime * SumVol(.FlowUpSecOld(Up_Section), .FlowUpSecNew(Up_Section), .FlowDnSecOld(Up_Section), .FlowDnSecNew(Up_Section), rho))
                End With
            End If

            If Downstream_Pipe_Has_Cavity Or Pressure_Downstream_Pipe_at_VV_Flag Then
                If Down_Pipe <> 0 Then 'new 3.20.15
                    With PipeObj(Down_Pipe)
                        .VVSecNew(Down_Section) = .VVSecOld(Down_Section, True) + (0.5 * DeltaTime * SumVol(.FlowUpSecOld(Down_Section), .FlowUpSecNew(Down_Section), .FlowDnSecOld(Down_Section), .FlowDnSecNew(Down_Section), rho))
                    End With
                End If
            End If

            'Proportion the vapor velocity between the two (or more) pipes in the case of a parallel junction with inline valves and multiple pipes with vapor

            Smoothed_Volume = 0

            If Down_Pipe <> 0 And Cv <> 0 Then
                If (Upstream_Pipe_Has_Cavity Or Pressure_Upstream_Pipe_at_VV_Flag) And (Downstream_Pipe_Has_Cavity Or Pressure_Downstream_Pipe_at_VV_Flag) Then
                    Smoothed_Volume = PipeObj(Up_Pipe).VVSecNew(Up_Section) + PipeObj(Down_Pipe).VVSecNew(Down_Section)
                    PipeObj(Up_Pipe).VVSecNew(Up_Section) = Smoothed_Volume / 2
                    PipeObj(Down_Pipe).VVSecNew(Down_Section) = Smoothed_Volume / 2
                End If
            End If

            ' Collapse test: a cavity that existed last step and has now fallen to zero or below
            ' is reset to -1, and its end is solved again without vapor.
            Dim Cav_Up As Boolean
            Dim Cav_Down As Boolean

            Cav_Up = False
            Cav_Down = False

            With PipeObj(Up_Pipe)
                ' Only Upstream_Pipe_Has_Cavity counts here. An end that just got pinned this step
                ' starts from zero and cannot be collapsing.
                If .VVSecNew(Up_Section) <= 0 And Upstream_Pipe_Has_Cavity Then
                    Cav_Up = True
                    .VVSecNew(Up_Section) = -1
                End If
            End With

            If Down_Pipe <> 0 Then
                With PipeObj(Down_Pipe)
                    If .VVSecNew(Down_Section) <= 0 And Downstream_Pipe_Has_Cavity Then
                        Cav_Down = True
                        .VVSecNew(Down_Section) = -1
                    End If
                End With
            End If

            ' With a collapse, the valve flow is recomputed from both full characteristics, as if
            ' neither side were pinned.
            If Cav_Up Or Cav_Down Then
                'Cavitation conditions exist
                Specified_Flow = ValveFlowCalc(cp, CM, BP, BM, Cv, JctObj(jct).rho, DP_JctHydro(jct))

                If Cav_Up Then
                    'Cavitation in upstream pipe
                    With PipeObj(Up_Pipe)
                        ' The collapsed upstream face carries the full valve flow on both sides.
                        ' Its pressure comes from PP, unless the static pressure would still be
                        ' below vapor pressure, in which case it is held at vapor-pressure
                        ' stagnation.
                        .FlowDnSecNew(Up_Section) = Specified_Flow
                        .FlowUpSecNew(Up_Section) = Specified_Flow
                        .PStagSecNew(Up_Section) = PP(Specified_Flow, Up_Pipe, Up_Section)
                        'preserve cavity on old timeline
                        If GetStaticPressure(Up_Pipe, Up_Section, .vp(1), False) < .vp(1) Then
                            .PStagSecNew(Up_Section) = GetStagnationPressure(.vp(1), Up_Pipe, Up_Section)
                        End If
                    End With
                End If

                If (Down_Pipe <> 0) And Cav_Down Then
                    'Cavitation in downstream pipe, Down_Pipe > 0 for cav_down check = true
                    With PipeObj(Down_Pipe)
                        .FlowDnSecNew(Down_Section) = Specified_Flow
                        .FlowUpSecNew(Down_Section) = Specified_Flow
                        .PStagSecNew(Down_Section) = PM(Specified_Flow, Down_Pipe, Down_Section)
                        'preserve cavity on old timeline
                        If GetStaticPressure(Down_Pipe, Down_Section, .vp(1), False) < .vp(1) Then
                            .PStagSecNew(Down_Section) = GetStagnationPressure(.vp(1), Down_Pipe, Down_Section)
                            ' If the downstream face would still be below vapor pressure, it keeps
                            ' a tiny positive volume so it still counts as a cavity next step. Its
                            ' inflow is then taken from MP at the upstream face's new pressure.
                            Specified_Flow = MP(PipeObj(Up_Pipe).PStagSecNew(Up_Section), Up_Pipe, Up_Section, False, 0)
                            .FlowUpSecNew(Down_Section) = Specified_Flow
                            .FlowDnSecNew(Down_Section) = MM(.PStagSecNew(Down_Section), Down_Pipe, Down_Section, False, 0)
                            .VVSecNew(Down_Section) = 0.000000001
                        End If
                        ' An upstream face with no vapor of its own follows the updated flow, so
                        ' both faces of the valve agree.
                        If Upstream_Pipe_Has_Cavity = False And Pressure_Upstream_Pipe_at_VV_Flag = False Then
                            With PipeObj(Up_Pipe)
                                .FlowUpSecNew(Up_Section) = Specified_Flow
                                .FlowDnSecNew(Up_Section) = Specified_Flow
                                .PStagSecNew(Up_Section) = PP(Specified_Flow, Up_Pipe, Up_Section)
                            End With
                        End If
                    End With
                End If
            End If ' end of vapor logic
        End If ' end of cavity logic, DVCM only
    End Sub
    ''' <summary>
    ''' Non-reflecting boundary at the junction's first pipe. Steps 0 to 2 only fill the history
    ''' buffers. From step 3 on, the outside characteristic is built from extrapolated history and
    ''' the end section's new pressure and flow are solved. JctObj(jct) holds the buffers and the
    ''' last extrapolated values across calls.
    ''' </summary>
    Private Sub InfinitePipeCalc_New(ByRef jct As Integer, ByRef CurrentStep As Integer)
        Dim ElevShiftX1 As Double
        Dim ElevShiftX2 As Double
        Dim SectionNumber As Integer
        Dim PressureLocalPrevious_n As Double
        Dim i As Integer
        Dim FlowLocalPrevious_n As Double
        Dim DirectionOfIntegration As Integer
        Dim ErrorString As String
        Dim ElevShiftX3 As Double
        Dim kBrunone As Double
        Dim CP_n As Double
        Dim CM_n As Double
        Dim BP_n As Double
        Dim BM_n As Double

        Dim PCurrent_p As Double
        Dim VCurrent_p As Double

        Dim PipeIndexAtJunction As Integer = JctObj(jct).PipeIndex(1)


        ' DirectionOfIntegration is the step that moves from the end section into the pipe, so the
        ' X2 and X3 samples are taken one and two sections inward. The elevation shifts below
        ' assume this.
        SectionNumber = GetPipeSectionAtEnd(jct, PipeIndexAtJunction, -1)
        DirectionOfIntegration = -CommonNumbers.Sign(-SectionNumber, True)
        ' Both checks give an input error on every call, but the message is shown only at step 0
        ' so it appears once.
        If PipeObj(PipeIndexAtJunction).NSections < 2 Then
            If CurrentStep = 0 Then
                ErrorString = "The Infinite Pipe Transient Special Condition used at Junction " & JctObj(jct).Number & " requires at least two sections in the connected pipe. Please increase the number of sections in the controlling pipe to two or more."
                ShowMessage(ErrorString, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            TransientSolverError = SolverErrorEnum.TRANSIENT_INPUT_ERROR
        ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
            If CurrentStep = 0 Then ' Error message
                ErrorString = "The Infinite Pipe Transient Special Condition used at Junction " & JctObj(jct).Number & " cannot be used when the active cavitation model is DGCM. "
                ErrorString = ErrorString & "Please select DVCM or disable cavitation modeling in the Transient Control Window."
                ShowMessage(ErrorString, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End If
            TransientSolverError = SolverErrorEnum.TRANSIENT_INPUT_ERROR
        Else
            'New attempt 10/27/2007
            'Calculate the Previous solution at this boundary
            With PipeObj(PipeIndexAtJunction)
                ' Each sampled pressure is shifted by the dz of the sections between it and a
                ' reference sample, scaled by HToP. With SectionNumber > 0 the reference is the
                ' sample two sections in (ElevShiftX3 = 0). At section 0 the reference is the end section
                ' itself (ElevShiftX1 = 0).
                If SectionNumber > 0 Then
                    ' For example, with dz(SectionNumber)=0.5, dz(SectionNumber-1)=0.3 and HToP=h,
                    ' X1 is shifted by -0.8h and X2 by -0.3h.
                    ElevShiftX1 = -(.dz(SectionNumber) + .dz(SectionNumber - 1)) * .HToP
                    ElevShiftX2 = -.dz(SectionNumber - 1) * .HToP
                    ElevShiftX3 = 0
                Else
                    ElevShiftX1 = 0
                    ElevShiftX2 = -.dz(SectionNumber + 1) * .HToP
                    ElevShiftX3 = -(.dz(SectionNumber + 1) + .dz(SectionNumber + 2)) * .HToP
                End If
            End With

            With JctObj(jct)
                ' A negative step returns before any history or pipe value is touched.
                If CurrentStep < 0 Then
                    Exit Sub
                ElseIf CurrentStep = 0 Then
                    ' Step 0 can only seed the farthest sample, X3. X2 starts at step 1 and X1 at
                    ' step 2.
                    .X3_Pressure(0) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 2 * DirectionOfIntegration) + ElevShiftX3
                    .X3_Flow(0) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 2 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 2 * DirectionOfIntegration))

                ElseIf CurrentStep = 1 Then
                    If FORMGraph.AnimationMode = AnimationModeEnum.AnimationModePlay Then ' Transient simulations should be backward-looking during run-mode. This guards against solution instabilities.
                        .X3_Pressure(0) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 2 * DirectionOfIntegration) + ElevShiftX3
                        .X3_Flow(0) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 2 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 2 * DirectionOfIntegration))
                    End If
                    ' X2(0) at step 1 and X3(1) are this step's samples. The buffers are staggered
                    ' so each sample index lines up with the step that later reads it.
                    .X2_Pressure(0) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 1 * DirectionOfIntegration) + ElevShiftX2
                    .X3_Pressure(1) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 2 * DirectionOfIntegration) + ElevShiftX3

                    .X2_Flow(0) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 1 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 1 * DirectionOfIntegration))
                    .X3_Flow(1) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 2 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 2 * DirectionOfIntegration))
                ElseIf CurrentStep = 2 Then
                    ' At step 2 all three columns have a current entry, and X2 and X3 also have
                    ' older ones.
                    .X1_Pressure(0) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber) + ElevShiftX1
                    .X2_Pressure(1) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 1 * DirectionOfIntegration) + ElevShiftX2
                    .X3_Pressure(2) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 2 * DirectionOfIntegration) + ElevShiftX3

                    .X1_Flow(0) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber))
                    .X2_Flow(1) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 1 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 1 * DirectionOfIntegration))
                    .X3_Flow(2) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 2 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 2 * DirectionOfIntegration))
                    ' Linear extrapolation in space from the end and one-in samples of this step.
                    ' It is stored only so the Brunone relaxation at step 3 has a previous value.
                    .PressureLocalPrevious = 2 * .X1_Pressure(0) - .X2_Pressure(1) 'First order extrapolation of pressure
                    .FlowLocalPrevious = .X1_Flow(0)
                Else
                    ' From step 3 on, X1 is written at index 1, X2 at 2 and X3 at 3. After the
                    ' shift, X1(0), X2(0) and X3(0) hold samples from one, two and three steps
                    ' back, all along the same wave path into the end section.
                    .X1_Pressure(1) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber) + ElevShiftX1
                    .X2_Pressure(2) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 1 * DirectionOfIntegration) + ElevShiftX2
                    .X3_Pressure(3) = PipeObj(PipeIndexAtJunction).PStagSecOld(SectionNumber - 2 * DirectionOfIntegration) + ElevShiftX3

                    .X1_Flow(1) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber))
                    .X2_Flow(2) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 1 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 1 * DirectionOfIntegration))
                    .X3_Flow(3) = Avg_D(PipeObj(PipeIndexAtJunction).FlowUpSecOld(SectionNumber - 2 * DirectionOfIntegration), PipeObj(PipeIndexAtJunction).FlowDnSecOld(SectionNumber - 2 * DirectionOfIntegration))

                    ' Quadratic extrapolation of equally spaced points: 3*f1 - 3*f2 + f3. For
                    ' example, X3=90, X2=96 and X1=100 give 300-288+90=102, continuing the
                    ' differences 6, 4, 2.
                    PressureLocalPrevious_n = 3 * .X1_Pressure(0) - 3 * .X2_Pressure(0) + .X3_Pressure(0)
                    FlowLocalPrevious_n = 3 * .X1_Flow(0) - 3 * .X2_Flow(0) + .X3_Flow(0)

                    ' Shifting every index by one makes room for the next step's writes at 1, 2
                    ' and 3.
                    For i = 1 To 3
                        .X1_Pressure(i - 1) = .X1_Pressure(i)
                        .X1_Flow(i - 1) = .X1_Flow(i)
                        .X2_Pressure(i - 1) = .X2_Pressure(i)
                        .X2_Flow(i - 1) = .X2_Flow(i)
                        .X3_Pressure(i - 1) = .X3_Pressure(i)
                        .X3_Flow(i - 1) = .X3_Flow(i)
                    Next i

                    ' Gather the reflected parameters, assuming we are integrating upstream.

                    ' Calculate downstream points.
                    With PipeObj(PipeIndexAtJunction)
                        ' With SectionNumber > 0 the CM and BM terms are built from the
                        ' extrapolated state, and CP and BP are taken from the pipe. At section 0
                        ' the roles swap. ElevShiftX1 is subtracted again because X1 carried that
                        ' offset; at section 0 it is zero.
                        If SectionNumber > 0 Then
                            ' Brunone calculation is reversed because we are evaluating facing the previous time.
                            If .PipeTransientFrictionModel = transientFrictionModelEnum.TV_Brunone Then
                                ' JctObj(jct).FlowLocalPrevious and PressureLocalPrevious still
                                ' hold the last step's extrapolated values here, because they are
                                ' overwritten only after the solve.
                                kBrunone = .kBrunoneCalc(FlowLocalPrevious_n, .PipeIndex)
                                ' Acceleration test: for example, a new value of 2 against an old
                                ' value of 1.5 gives 0.5*1.5>0, the accelerating case. Flow
                                ' reversing or slowing falls to the Else branch.
                                If (FlowLocalPrevious_n - .FlowUpSecOld(SectionNumber)) * .FlowUpSecOld(SectionNumber) > 0 Then
                                    ' Current Flow > Previous Flow
                                    VCurrent_p = FlowLocalPrevious_n - kBrunone * (FlowLocalPrevious_n - JctObj(jct).FlowLocalPrevious) ' Brunone
                                    PCurrent_p = PressureLocalPrevious_n - kBrunone * (PressureLocalPrevious_n - JctObj(jct).PressureLocalPrevious)
                                    CM_n = PCurrent_p - .BSolver * VCurrent_p - ElevShiftX1
                                    BM_n = .BSolver + .RSec(SectionNumber) * Math.Abs(VCurrent_p)
                                Else
                                    ' Current Flow < Previous Flow
                                    ' calculations for when Vp - Vk < 0 do not use the reflected pressure
                                    CM_n = PressureLocalPrevious_n - .BSolver * (1 + kBrunone) * FlowLocalPrevious_n - ElevShiftX1
                                    BM_n = .BSolver * (1 + kBrunone) + .RSec(SectionNumber) * Math.Abs(FlowLocalPrevious_n)
                                End If
                            Else
                                CM_n = PressureLocalPrevious_n - .BSolver * FlowLocalPrevious_n - ElevShiftX1 ' Constant CMs
                                BM_n = .BSolver + .RSec(SectionNumber) * Math.Abs(FlowLocalPrevious_n)
                            End If
                            CP_n = .cp(SectionNumber)
                            BP_n = .BP(SectionNumber)
                        Else
                            ' Calculate upstream facing terms.
                            If .PipeTransientFrictionModel = transientFrictionModelEnum.TV_Brunone Then
                                kBrunone = .kBrunoneCalc(FlowLocalPrevious_n, .PipeIndex)
                                ' At section 0 the test is mirrored, with the old end flow and the
                                ' extrapolated flow swapping roles in the difference.
                                If (.FlowDnSecOld(SectionNumber) - FlowLocalPrevious_n) * FlowLocalPrevious_n > 0 Then
                                    ' Current Flow > Previous Flow
                                    CP_n = PressureLocalPrevious_n + .BSolver * (1 + kBrunone) * FlowLocalPrevious_n
                                    BP_n = .BSolver * (1 + kBrunone) + .RSec(SectionNumber + 1) * Math.Abs(FlowLocalPrevious_n)
                                Else
                                    ' Current Flow < Previous Flow
                                    VCurrent_p = FlowLocalPrevious_n - kBrunone * (FlowLocalPrevious_n - JctObj(jct).FlowLocalPrevious)
                                    PCurrent_p = PressureLocalPrevious_n - kBrunone * (PressureLocalPrevious_n - JctObj(jct).PressureLocalPrevious)
                                    CP_n = PCurrent_p + .BSolver * VCurrent_p
                                    BP_n = .BSolver + .RSec(SectionNumber + 1) * Math.Abs(VCurrent_p)
                                End If
                            Else
                                CP_n = PressureLocalPrevious_n + .BSolver * FlowLocalPrevious_n ' Constant CPs
                                BP_n = .BSolver + .RSec(SectionNumber + 1) * Math.Abs(FlowLocalPrevious_n)
                            End If
                            CM_n = .CM(SectionNumber)
                            BM_n = .BM(SectionNumber)
                        End If

                        'Calculate the flows
                        If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                            InteriorPipeDGCM(PipeIndexAtJunction, SectionNumber, .PStagSecNew(SectionNumber), .FlowUpSecNew(SectionNumber), .FlowDnSecNew(SectionNumber), .VVSecNew(SectionNumber), CP_n, CM_n, BP_n, BM_n)
                        ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                            .PStagSecNew(SectionNumber) = InteriorPipePressure(CP_n, CM_n, BP_n, BM_n, 0)
                            ' Cavitation is only flagged, not modelled, at this boundary. The flag
                            ' is checked right after the new pressure is stored.
                            If PressureLowerThanVaporPresAtJct(jct, 0) Then
                                JctObj(jct).SpecificJunctionType.InfinitePipeCavitationReached = True ' Feed the info that InfinitePipe should not be used in the presence of cavitation
                            End If
                            .FlowDnSecNew(SectionNumber) = InteriorPipeFlow(CP_n, CM_n, BP_n, BM_n, 0)
                            ' No vapor volume is kept at this end, so the flows on both sides of
                            ' the section are equal.
                            .FlowUpSecNew(SectionNumber) = .FlowDnSecNew(SectionNumber)
                        Else
                            .PStagSecNew(SectionNumber) = InteriorPipePressure(CP_n, CM_n, BP_n, BM_n, 0)
                            .FlowDnSecNew(SectionNumber) = InteriorPipeFlow(CP_n, CM_n, BP_n, BM_n, 0)
                            .FlowUpSecNew(SectionNumber) = .FlowDnSecNew(SectionNumber)
                        End If
                    End With
                    ' Kept for the next step's Brunone relaxation, and as the state extrapolated
                    ' from it.
                    .PressureLocalPrevious = PressureLocalPrevious_n
                    .FlowLocalPrevious = FlowLocalPrevious_n
                End If
            End With
        End If
    End Sub

End Module
