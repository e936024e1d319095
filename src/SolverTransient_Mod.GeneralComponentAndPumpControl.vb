Option Explicit On

Imports EGIS.ShapeFileLib
Imports System.IO

Partial Module SolverTransient_Mod

    ' Variables visible only within this module

    Friend Function GetStaticPressure(ByVal Pipe As Integer, ByVal nSec As Long, Optional ByVal VaporPressure As Single = 0, Optional ByVal GetTrueStaticPressure As Boolean = False) As Single
        'Returns Static pressure at a newly calculated pressure
        With PipeObj(Pipe)
            ' The stagnation pressure is returned unchanged only when cavitation pressure is
            ' reported as stagnation and the caller does not ask for the true static value.
            If TransientControl.CavitationPressureType = GlobalDeclarations.StagStaticTypeEnum.StagnationType And Not GetTrueStaticPressure Then
                Return .get_PStagSecNew(nSec)               ' If output is stagnation, just return the stagnation pressure
            Else
                ' Flow is squared, so its direction does not matter: PStag = 100, AP = 0.5 and
                ' flow = 4 give 100 - 0.5 * 16 = 92.
                Return .get_PStagSecNew(nSec) - .AP * .get_FlowSecNew(nSec) ^ 2        ' Otherwise return static pressure
            End If
        End With
    End Function

    Private Sub ControlValvePDCVCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        Dim ChrConst1 As Double, ChrConst2 As Double, ChrConst4 As Double, ChrConst5 As Double, QValve As Double
        Dim SectNum1 As Long, PipeNum1 As Integer, PipeNum2 As Integer, SectNum2 As Long
        Dim PSetpoint As Double


        With JctObj(jct).JControlValve              ' Get setpoint from dataset, solution, or file if necessary
            PSetpoint = GetControlParameterValue(jct, CurrentTime, .PressureControlSolver, -1, .ControlType, True, False, False, 1, 0)
            ' Negative setpoints are clamped to zero, which later sets LastCv to -1.
            If PSetpoint < 0.0# Then PSetpoint = 0.0#
        End With

        ' User Set bypasses the setpoint, and LastCv keeps its previous value.
        If JctObj(jct).JControlValve.TransientState = GlobalDeclarations.transientStateEnum.stateUserSet Then    'if "User Set" and detailed valve, set flow = user flow
            ValveCalc(jct, CurrentTime, True)
            Exit Sub
        End If

        'Does Jct connect to "empty" pipe?
        If EmptyPipeConnectedToJct(jct) Then
            JctCalcEmptyPipe(jct, True, QValve) ' Gets the general component characteristics 
        Else    'General Component not connected to Empty Pipe
            GetConnectingPipeSectionNums(jct, PipeNum1, SectNum1, PipeNum2, SectNum2)     'Get pipe and section numbers connecting to the junction
            GetCharacteristicConstants(PipeNum1, SectNum1, PipeNum2, SectNum2, ChrConst1, ChrConst2, ChrConst4, ChrConst5)  'Get the characteristic constants for the pipes connected to the junction
            ' Special conditions not listed here leave QValve at 0.
            Select Case JctObj(jct).SpecialCondition         'Flow as determined by Special Condition
                Case GlobalDeclarations.specialJuncConditionEnum.specialNoConditions                                    'Flow as determined by Special Condition
                    ' The target pressure is the setpoint plus the junction's hydrostatic dp.
                    QValve = InteriorPipeFlow(ChrConst1, ChrConst2, ChrConst4, ChrConst5, PSetpoint + DP_JctHydro(jct))
                Case GlobalDeclarations.specialJuncConditionEnum.specialClosedEnd
                    QValve = 0.0#
                Case GlobalDeclarations.specialJuncConditionEnum.specialFreeEnd
                    QValve = InteriorPipeFlow(ChrConst1, ChrConst2, ChrConst4, ChrConst5, PSetpoint + DP_JctHydro(jct))
            End Select

            'Perform the flow calculation for pressure control valve
            UpdateData_KnownFlow(jct, QValve, True, 0, 0, False, True)
            ' Runs after the flow is written, so the vapor step sees the new values.
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, -1, PipeNum1, PipeNum2, ChrConst1, ChrConst2, ChrConst4, ChrConst5)

        End If

        With JctObj(jct).JControlValve              ' Control valve Cv.  gpm/psi^1/2, Specific gravity normal value  = 1.0
            ' This is only local use
            If PSetpoint > 0.0# Then
                ' Only a positive setpoint gives a Cv; at zero the denominator would be zero.
                .LastCv = QValve / (JctObj(jct).rho * 0.0022280100000000003) / (PSetpoint * 62.375 / JctObj(jct).rho) ^ 0.5
            Else : .LastCv = -1   'this does not happen in dataset or file control so it must be error
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns 0 for non-centrifugal pumps and for any curve-fit type not handled below.
    ''' </summary>
    Private Function PumpDPTransient(ByRef jct As Integer, ByRef Flow As Double) As Single
        'Calculates the pump delta pressure during transient at specified flow and speed
        Dim i As Integer, DP As Single
        Dim DPSum As Double
        Dim HtoP As Single
        With JctObj(jct).JPump
            If .PumpType = GlobalDeclarations.pumpTypeEnum.pumpcentrifugal Then
                Select Case .get_PumpConfig(.CurrentConfig).CurveFitType
                    Case GlobalDeclarations.curveFitTypes.curvePolynomial
                        DPSum = 0
                        For i = 0 To .get_PumpConfig(.CurrentConfig).NumCurveFitConsts - 1
                            ' Term i = 0 is the constant, since x ^ 0 = 1 even at zero flow. For
                            ' example, constants 10 and -2 with Flow / TransientPumpCQ = 3 give 10
                            ' - 6 = 4; times TransientPumpCH = 2 and DesignFactor = 1 this gives
                            ' 8.
                            DPSum = DPSum + .get_ConstantFullSpeed(i) * (Flow / .TransientPumpCQ) ^ CDbl(i)   'turn lpm into solver constant to calculate head
                        Next
                        Return CSng(DPSum * .TransientPumpCH * JctObj(jct).DesignFactor)
                    Case GlobalDeclarations.curveFitTypes.curveDataPoints
                        If .PressureType = GlobalDeclarations.PressureUnitEnum.unitsPressurePSI Then
                            ' HtoP is set and applied only for PSI curves, and it comes from the
                            ' pipe at position 1 of the junction.
                            Dim PipeIndex As Integer = JctObj(jct).get_PipeIndex(1)
                            HtoP = PipeObj(PipeIndex).HToP
                        End If
                        Dim FlowTemp As Single
                        FlowTemp = CSng(Flow)
                        If .FlowType = GlobalDeclarations.FlowUnitEnum.unitsFlowGPM Then FlowTemp = FlowTemp / JctObj(jct).rho
                        DPSum = JctObj(jct).DesignFactor * .TransientPumpCH * ComponentData.RawDataManager(.PumpCurveSetIndex).GetInterpolatedValueSolverUnits(FlowTemp, 1, True, 0, False, False, False)
                        If .PressureType = GlobalDeclarations.PressureUnitEnum.unitsPressurePSI Then DPSum = DPSum * HtoP
                        Return CSng(DPSum)
                End Select
            End If
            Return 0.0#
        End With

    End Function

    ' Solve or calculate data for an MSHEET control setpoint or solution
    Private Sub PumpControlPressureCalc(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef cp1 As Double, ByRef CM2 As Double,
                                                                                      ByRef BP1 As Double, ByRef BM2 As Double, ByRef mdotpump As Double)

        ' GetConnectingPipeSectionNums fills its slots as pipe, section, pipe, section.
        Dim PipeNum1 As Integer, SectNum1 As Long, PipeNum2 As Integer, SectNum2 As Long, AscndPipe As Integer
        Dim DoubPSetpoint As Double, DoubPressure As Double, VolDiff As Double, SngDeltaP As Single, SngPStag As Single
        Dim DoubPAtmos As Double, ElevHead As Double, AscndSect As Long, ElevSect As Long, DescndSect As Long, DescndPipe As Integer

        ' If not a pump, exit now
        If Not JctObj(jct).JctType = ComponentData.junctionTypeEnum.ModifiedPumpNode Then Exit Sub

        ' Pump: get pipes, sections, and data; initialize static outputs
        GetConnectingPipeSectionNums(jct, PipeNum1, SectNum1, PipeNum2, SectNum2)
        With JctObj(jct).JPump
            ' Get mounting elevation of suction (control) or discharge (booster) leg of the pump, and
            ' adjust for system elevation changes if dp control signal restricts flow to < 0 psi differential
            Dim ControlElev As Double, ControlCond As Integer
            ' Delta-pressure control reads the second connected pipe and elevation 2; suction
            ' control reads the first pipe and elevation 1. Other control types leave ControlCond
            ' and all four pipe and section picks at 0.
            Select Case .ControlType
                Case GlobalDeclarations.pumpControlTypeEnum.deltaPressureGageControl, GlobalDeclarations.pumpControlTypeEnum.deltaPressureStgntnControl
                    ControlCond = 2
                    AscndPipe = PipeNum2
                    AscndSect = SectNum2
                    DescndPipe = PipeNum1
                    DescndSect = SectNum1
                Case GlobalDeclarations.pumpControlTypeEnum.suctionGageControl, GlobalDeclarations.pumpControlTypeEnum.suctionStgntnControl
                    ControlCond = 1
                    AscndPipe = PipeNum1
                    AscndSect = SectNum1
                    DescndPipe = PipeNum2
                    DescndSect = SectNum2
            End Select

            ' Get control value:  static pressure if rqd by input criteria, dp-controls keep same value; stagnation if rdq'd by dialog entry
            DoubPSetpoint = GetControlParameterValue(jct, CurrentTime, .ControlValueSolver, -1, -1, False, False, False, 1, 0)       'from dataset
            If .TransientModel = GlobalDeclarations.pumpTransientEnum.specifiedSpeed And .TransientSpecialCondition = GlobalDeclarations.pumpSpecialConditions.pumpNoSpecialCondition _
                                                       And (.ControlType = GlobalDeclarations.pumpControlTypeEnum.suctionGageControl Or .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureGageControl) Then
                ' For specified-speed gage control without a special condition, the setpoint is
                ' shifted by the control leg's elevation and scaled by density and G. The ambient
                ' pressure at that elevation is then added. All other cases use the setpoint as
                ' given.
                DoubPressure = (DoubPSetpoint - JctObj(jct).JctElevation(ControlCond)) * JctObj(jct).rho * G * 0.0002158399718807119 +
                                                               GetPAmbientAt(GlobalDeclarations.PressureAmbientLocationEnum.UseElevation, 0, 0, JctObj(jct).JctElevation(ControlCond), 0)
            Else
                DoubPressure = DoubPSetpoint   'rv also needed below
            End If

            If .ControlPressureStagnation = GlobalDeclarations.ReferencePressureTypeEnum.pumpGage Then      ' If control signal is gage (static) pressure (yes when type = 1 only)       
                If ControlCond = GlobalDeclarations.pumpControlConditionEnum.dpGage Then DoubPressure += DP_JctHydro(jct)   ' adjust to stagnation (hydraulics accomodates gage pressure) 
            End If

            ' Check for cavitation:  set local pressure to vapor pressure and resume using active cavitation model
            If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM And DoubPressure < JctObj(jct).VaporPressure Then
                ' Only DVCM floors the control pressure at vapor pressure; other models pass a
                ' lower value through.
                DoubPressure = JctObj(jct).VaporPressure
            End If

            ' Write pressure to connecting pipe and flows to its opposite(using old cp coeff due to DBFLG yes)
            UpdateData_KnownPressure(jct, DoubPressure, False, AscndPipe, False, False, (.ControlPressureStagnation = 0), 0, 0, 0, 0, Nothing)

            ' Reduce to static pressure for retracking if required (control signal or system not stagnation)
            If .ControlPressureStagnation = GlobalDeclarations.ReferencePressureTypeEnum.pumpStagnation Then Call CalcLocalLosses(jct, DoubPressure, AscndPipe)
            ' Turn on and initialize computed outputs; control pressure on in if-then except dbl setpt just changed from rv_vlm

            If .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureGageControl Or .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureStgntnControl Then
                ' This branch also decides which of LastDischargePressure or LastSuctionPressure
                ' is updated.
                mdotpump = PipeObj(AscndPipe).get_FlowUpSecNew(AscndSect)    ' Discharge control: pump flow is to/in the first pipe numbered
                .LastDischargePressure = DoubPressure
            Else
                mdotpump = PipeObj(AscndPipe).get_FlowDnSecNew(AscndSect)
                .LastSuctionPressure = DoubPressure
            End If
            UpdateData_KnownFlow(jct, mdotpump, False, DescndPipe, 0, False, True)

            ' Check if pump can lift to desired head or if integral check valve is closed and adjust speed on/off accordingly
            If PipeObj(PipeNum1).get_PStagSecNew(SectNum1) > PipeObj(PipeNum2).get_PStagSecNew(SectNum2) + DP_JctHydro(jct) And Not .IntegralCheckValveClosed Then
                ' Can't lift to desired pressure; speed on and solve energy to compute flow (no change to pressure)
                If .PumpIsControllingTransient Then JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "pump lost control"), CurrentTime)
                If EmptyPipeConnectedToJct(jct) Then            ' another empty pipe calc
                    JctCalcEmptyPipe(jct, True, mdotpump)
                Else                                            ' Calculate non-empty pipe following 1) & 2) above
                    mdotpump = PumpFlowCalcKnownSpeed(jct, cp1, CM2, BP1, BM2, 0, CurrentTime, False, 0)
                    UpdateData_KnownFlow(jct, mdotpump, False, 0, 0, False, False)
                End If
                If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then PumpVaporCalculations(jct, 0, PipeNum1, PipeNum2, cp1, CM2, BP1, BM2, CurrentTime)
                .LastSpeed = 0.0#

            Else        'not empty, can lift to desired head, speed on, normal calculation
                .LastSpeed = CSng(CalcCtrlPumpSpeed(jct, 1))

            End If

            ' If the pump has an integral check valve, see if it should be closed.
            ' If yes, turn it off and recompute the speed, main pipe cp's and cm's, and BDtl variables.
            ' If no, do nothing.
            If .IntegralCheckValve Then
                If Not .IntegralCheckValveClosed Then
                    ' Below CloseFlowRateSolver the flow is forced to zero and written out before
                    ' the speed is recomputed. The reported pressure is then read back from the
                    ' pipe rather than taken from DoubPressure.
                    If mdotpump < .CloseFlowRateSolver Then
                        mdotpump = 0.0#
                        UpdateData_KnownFlow(jct, mdotpump, False, 0, 0, False, False)
                        .IntegralCheckValveClosed = True
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve closed"), CurrentTime)
                        .LastSpeed = PumpSpeedControlledPumpWithClosedCheckValve(jct, DoubPressure, cp1)   ' Computes local static pressure at the pump
                        If .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureGageControl Or .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureStgntnControl Then
                            .LastDischargePressure = PipeObj(AscndPipe).get_PStagSecNew(AscndSect)
                        Else
                            .LastSuctionPressure = PipeObj(AscndPipe).get_PStagSecNew(AscndSect)
                        End If
                    Else
                        ' Recomputes speed when the valve stays open, replacing any 0 set in the
                        ' lost-control branch above.
                        .LastSpeed = CSng(CalcCtrlPumpSpeed(jct, 1))
                    End If
                Else                                                     ' Integral check valve is closed
                    mdotpump = 0.0#
                    UpdateData_KnownFlow(jct, mdotpump, False, 0, 0, False, False)
                    .LastSpeed = PumpSpeedControlledPumpWithClosedCheckValve(jct, DoubPressure, cp1)  'computes local static pressure
                    If .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureGageControl Or .ControlType = GlobalDeclarations.pumpControlTypeEnum.deltaPressureStgntnControl Then
                        .LastDischargePressure = PipeObj(AscndPipe).get_PStagSecNew(AscndSect)
                    Else
                        .LastSuctionPressure = PipeObj(AscndPipe).get_PStagSecNew(AscndSect)
                    End If

                    ' Reopen test at zero flow. For example, cp1 = 50, rise = 30 and hydrostatic
                    ' dp = 5 give 75; with 60 on the other side the available rise is 15, which
                    ' reopens the valve only if DeltaPressureSolver is below 15. The flow for this
                    ' step stays zero; reopening only changes the branch taken on the next call.
                    SngPStag = CSng(cp1 + PumpPressureRiseCalcKnownSpeedAndFlow(jct, .LastSpeed, mdotpump) - DP_JctHydro(jct))
                    SngDeltaP = CSng(SngPStag - PipeObj(PipeNum2).get_PStagSecNew(SectNum2))   'rv and cp = same stagnation pressure
                    If SngDeltaP > .DeltaPressureSolver Then ' Pump can produce d(P) > that it is currently producing
                        .IntegralCheckValveClosed = False
                        JctObj(jct).AddTransientMessage(BuildEventMessage(jct, CurrentTime, "check valve re-opened"), CurrentTime)
                    End If
                End If
            End If

            ' Place pump's most recent setpoint and solution into "most recent" speed cell so can retrieve for record before it changes
            .SpeedSolver = .LastSpeed

        End With
    End Sub

    Private Sub AddSavedErrorMessage(ByRef NewMessage As String)
        ' Skip messages while the solver itself is being animated
        With GlobalDeclarations.FORMGraph
            ' Messages are dropped only while the solver itself is animated, in push-button or
            ' continuous mode.
            Select Case .AnimationMode
                Case GlobalDeclarations.AnimationModeEnum.AnimationOnPushButton, GlobalDeclarations.AnimationModeEnum.AnimationContinuous
                    If .AnimationType = GlobalDeclarations.paramValEnum.paramValAnimateSolver Then Exit Sub
            End Select
        End With


        ' Add the message to the error log array (for later processing)
        NumSavedErrorMessages = NumSavedErrorMessages + 1
        ' Index 0 is never written; messages live at 1 to NumSavedErrorMessages, and each add
        ' copies the whole array.
        ReDim Preserve SavedErrorMessages(0 To NumSavedErrorMessages)
        SavedErrorMessages(NumSavedErrorMessages) = NewMessage
    End Sub

    Private Function BuildEventMessage(ByRef jct As Integer, ByRef CurrentTime As Single, ByRef ShortMessage As String) As String

        Dim SmallMessage As String
        'Implementation to use the resx file messages.  It involves "embedding" the elements of the string defined in the resx file, in the resx file. The variable elements are specified as "{0}", "{1}", "{2}" and "{3}. 
        'For example paste the text below in the resx file and we can see  how it would look at runtime.  

        'BuildEventMessage      xxxx Junction yyyy went off of control mode @ zzzz seconds 
        'BuildEventMessage      {0} Junction {1} {2} @ {3} seconds 

        With JctObj(jct)
            ' The placeholders xxxx, yyyy and zzzz are filled with the junction type text, its
            ' number and name, and the time. CDbl(CStr(...)) passes the Single through its
            ' shortest text form, so a time of 0.1 is formatted as 0.1 rather than the widened
            ' binary value 0.100000001490116.
            SmallMessage = LanguageObj.GetLangString(GlobalDeclarations.LangGroupEnum.langgroupEVENT_MESSAGES, _
                                     "xxxx Junction yyyy " & ShortMessage & " at Time: zzzz seconds", _
                                            ComponentData.JunctionTypeText(.JctType), .NumberAndName(False, 1, True), FormattedNumber(CDbl(CStr(CurrentTime)), CDbl(CStr(CurrentTime)), CDbl(CStr(CurrentTime)), OutputData.Digits), "", "", "")
            ' Replace acts on every occurrence of "seconds" in the translated text.
            SmallMessage = SmallMessage.Replace("seconds", GetCustomDisplayUnit(GlobalDeclarations.unitsTimeEnum.unitsTime, "seconds"))
            ' Every call records the event with MessageManager, even where the caller discards the
            ' returned text.
            MessageManager.AddEvent(jct, CurrentTime, ShortMessage)
        End With
        Return SmallMessage
    End Function

    Friend Function GetTransientExecutionTime() As Single
        Return Trans_Exec_Time
    End Function

    Private Sub GeneralComponentCalc(ByRef jct As Integer)

        Dim CV As Single, ChrConst1 As Double, ChrConst2 As Double, ChrConst4 As Double, ChrConst5 As Double, K_Incr As Double, QValve As Double, DPValve As Double
        Dim PipeNum1 As Integer, SectNum1 As Long, PipeNum2 As Integer, SectNum2 As Long, bndryCnd As Boolean
        Dim FlowForK As Single


        'Does Jct connect to an "empty" pipe or pipe dp or area change or other conditions that simulate a "General Component"?
        If EmptyPipeConnectedToJct(jct) Then
            JctCalcEmptyPipe(jct, False, 0)                             ' If not a general component, calculate as a pipe
        Else                                                            ' General Component is not connected to an empty pipe
            GetConnectingPipeSectionNums(jct, PipeNum1, SectNum1, PipeNum2, SectNum2)
            ' QValve starts at the previous step's downstream flow of the first pipe, and
            ' ValveCalcDGCM receives that value.
            QValve = PipeObj(PipeNum1).get_FlowDnSecOld(SectNum1)
            'initialize dp and K variables, flag if defined by component or joined to defined jct obj
            With JctObj(jct).JGenComp
                ' A closed end marks K as -1 and skips the clamps below, so the K = 0 free-flow
                ' test cannot pass on K.
                If JctObj(jct).SpecialCondition = GlobalDeclarations.specialJuncConditionEnum.specialClosedEnd Then
                    K_Incr = -1.0#
                Else
                    If .IsConstantDP Then                       'dp constant
                        DPValve = .DPConstant
                        CV = 1.0#
                    Else                                            'dp variable  
                        'Calculate K from dataset
                        If JctObj(jct).get_PipeIndexSigned(2) > 0 Then     ' Check for pipe 2 (downstream pipe)
                            ' With a downstream pipe present, K is based on the flow at section 0
                            ' of the area pipe; otherwise it uses the pipe's last section.
                            FlowForK = CSng(PipeObj(GetPipeIndexForArea(jct)).get_FlowUpSecNew(0L))
                        Else
                            FlowForK = CSng(PipeObj(GetPipeIndexForArea(jct)).get_FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections))
                        End If
                        K_Incr = FindKFactor(jct, .LossType, .FlowType, FlowForK, PipeNum1, JctObj(jct).PipeAreaForLossSqFt, False)
                    End If
                    'set max, min, else for k value
                    If K_Incr > 1.0E+35 Then K_Incr = 1.0E+35   'don't allow larger value on call to Cv = f(K...)
                    If K_Incr < 0 Then K_Incr = 0
                End If

                If .IsConstantDP = False Then
                    CV = Cv_From_K_Fathom(PipeNum1, CSng(K_Incr), GlobalDeclarations.diaChangeEnum.diaSolverReduced)  'f(Cv..) also changes BDTL values so only cal if rqd 
                    'if Cv > 0, calculate Cv for current opening corrected from Fathom's values to Solver's (corrected before Cv_From...)
                    If CV > 0 Then CV = CSng(CV / (JctObj(jct).DesignFactor ^ 0.5))
                End If
            End With
            'calulate cv for this dp and k, but no adjustment
            Call GetCharacteristicConstants(PipeNum1, SectNum1, PipeNum2, SectNum2, ChrConst1, ChrConst2, ChrConst4, ChrConst5)


            'If no restriction, or if component has cvk = 0, or cvk > 0 if not closed (counters underflow on last sngl test)
            If (K_Incr >= 0.0#) AndAlso ((CV >= 0.0#) Or (K_Incr = 0)) Then
                If JctObj(jct).JGenComp.IsConstantDP Or (K_Incr = 0) Then              'if not restricted, Q as for pipe flow, flag cv = 0 for optional cvfree
                    QValve = InteriorPipeFlow(ChrConst1, ChrConst2, ChrConst4, ChrConst5, DPValve + DP_JctHydro(jct))
                    ' Cv = -1 marks unrestricted flow for ValveVaporCalculations. With K = 0 on a
                    ' variable-dp component DPValve is still 0, so only the hydrostatic dp drives
                    ' the flow.
                    CV = -1.0#
                Else
                    If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDGCM Then
                        ValveCalcDGCM(jct, CV, QValve, 0.0#, DP_JctHydro(jct), False)
                    Else
                        QValve = ValveFlowCalc(ChrConst1, ChrConst2, ChrConst4, ChrConst5, CV, JctObj(jct).rho, DP_JctHydro(jct)) 'sets to 0 flow if ChrConst = 0
                    End If
                End If
                UpdateData_KnownFlow(jct, QValve, True, 0, 0, False, True)
                If ActiveCavitationModel = GlobalDeclarations.cavitationModelEnum.cavitationModelDVCM Then ValveVaporCalculations(jct, CV, PipeNum1, PipeNum2, ChrConst1, ChrConst2, ChrConst4, ChrConst5)

            Else
                BranchCalc(jct, 0)
            End If
        End If
    End Sub

    Friend Function GetStagnationPressure(ByVal StaticPressure As Double, ByVal Pipe As Integer, ByVal nSec As Long) As Single
        'Returns Stag pressure at a newly calculated pressure
        With PipeObj(Pipe)
            If TransientControl.CavitationPressureType = GlobalDeclarations.StagStaticTypeEnum.StagnationType Then
                Return CSng(StaticPressure)
            Else
                ' Inverse of GetStaticPressure for the same pressure type: 92 + 0.5 * 4 ^ 2 = 100.
                ' There is no override here, so a stagnation setting always returns the input
                ' unchanged.
                Return CSng(StaticPressure + .AP * .get_FlowSecNew(nSec) ^ 2)
            End If
        End With
    End Function

    Private Sub dbgCheckPressures(Optional ByRef EndPointsOnly As Boolean = False)
        Dim Pipe As Integer
        Dim nSec As Long
        Dim nStep As Long = 1
        Dim CurrentP As Double
        Dim nSections As Long

        ' The debug checks do nothing in EXE mode.
        If EXE_Mode = True Then
            Exit Sub
        End If

        For Pipe = 1 To MaxPipeIndex
            With PipeObj(Pipe)
                If EndPointsOnly Then
                    nStep = .NSections
                End If
                nSections = .NSections
                ' With EndPointsOnly the step equals NSections, so only sections 0 and NSections
                ' are checked.
                For nSec = 0 To nSections Step nStep
                    CurrentP = GetStaticPressure(Pipe, nSec, 0, False)
                    ' Fires only when the static pressure is below vp(1) and not within the
                    ' NearRealNumbers tolerance of it.
                    If CurrentP < .vp(1) And Not NearRealNumbers(CurrentP, .vp(1), 0.99999) Then
                        Debug.Assert(False)
                        Debug.Print(CStr(Pipe), .Number, nSec)
                    End If
                Next nSec
            End With
        Next Pipe


    End Sub

    Private Sub dbgDetailClip(ByRef CurrentTime As Single, Optional ByRef PrintDebug As Boolean = False, Optional ByRef CreateFile As Boolean = False)
        Dim FilePath As String
        Dim FileStr As String
        Dim OutputFileNum As Integer
        Dim Size As Integer = 10
        Dim nSec As Long
        Dim Pipe() As Integer = New Integer(1) {}
        Dim p As Integer, SortedPipeArrayLength As Integer

        If EXE_Mode = True Then
            Exit Sub
        End If

        If PrintDebug = True Then
            OutputFileNum = FreeFile()
            FilePath = BuildFilePath("details.txt", GlobalDeclarations.FilePathType.HydraulicsPath, 0)
            ' CreateFile truncates the file; otherwise the dump is appended.
            If CreateFile Then
                FileOpen(OutputFileNum, FilePath, OpenMode.Output)
            Else
                FileOpen(OutputFileNum, FilePath, OpenMode.Append)
            End If

        End If

        ' Pipes are printed in sorted order, not by index.
        Call SortedObjects(objtypesEnum.objtypePipe, sortsetEnum.sortsetAll, SortedPipeArrayLength, Pipe, 0)

        ' The step number is time over step size, rounded; for example 0.25 / 0.01 gives 25.
        FileStr = "Time=" & vbTab & CurrentTime & vbTab & "Step = " & vbTab & NearLong(CurrentTime / DeltaTimeSingleStep, True) & vbCrLf
        FileStr = FileStr & "Pipe" & vbTab & "Parameter"

        ' The header runs to the largest section count so every pipe's row fits under it.
        For nSec = 0 To MaxNumberOfSections()
            FileStr = FileStr & vbTab & nSec
        Next
        FileStr = FileStr & vbCrLf
        For p = 1 To MaxPipeIndex
            Dim i As Integer = Pipe(p)
            With PipeObj(i)
                FileStr = FileStr & .Number & vbTab & "Pressure Old"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_PStagSecOld(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                If Not ModelCavitation Then
                    FileStr = FileStr & .Number & vbTab & "MassFlow Old"
                Else
                    FileStr = FileStr & .Number & vbTab & "MassFlow Up Old"
                End If
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_FlowUpSecOld(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                If ModelCavitation = True Then

                    FileStr = FileStr & .Number & vbTab & "MassFlow Down Old"
                    For nSec = 0 To .NSections
                        FileStr = FileStr & vbTab & FormattedNumber(.get_FlowDnSecOld(nSec), Size, Size, Size)
                    Next nSec
                    FileStr = FileStr & vbCrLf
                    FileStr = FileStr & .Number & vbTab & "Vapor Volume Old"
                    For nSec = 0 To .NSections
                        FileStr = FileStr & vbTab & FormattedNumber(.get_VVSecOld(nSec, True), Size, Size, Size)
                    Next nSec
                    FileStr = FileStr & vbCrLf
                End If
                FileStr = FileStr & .Number & vbTab & "Elevation"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_ZSec(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "DZ"
                ' "NA" fills column 0 because DZ and resistance start at section 1, which keeps
                ' the columns aligned.
                FileStr = FileStr & vbTab & "NA"
                For nSec = 1 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_dz(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "Resistance"
                FileStr = FileStr & vbTab & "NA"
                For nSec = 1 To .NSections
                    FileStr = FileStr & vbTab & Format(.get_RSec(nSec), "0.000000E+00")
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "B"
                For nSec = 0 To .NSections
                    ' B and density are pipe-wide, so the same value repeats across every section
                    ' column.
                    FileStr = FileStr & vbTab & FormattedNumber(.B, Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "Density"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.rho, Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "CP"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_cp(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "BP"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_BP(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "CM"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_CM(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "BM"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_BM(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                FileStr = FileStr & .Number & vbTab & "Pressure New"
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_PStagSecNew(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                If Not ModelCavitation Then
                    FileStr = FileStr & .Number & vbTab & "MassFlow New"
                Else
                    FileStr = FileStr & .Number & vbTab & "MassFlow Up New"
                End If
                For nSec = 0 To .NSections
                    FileStr = FileStr & vbTab & FormattedNumber(.get_FlowUpSecNew(nSec), Size, Size, Size)
                Next nSec
                FileStr = FileStr & vbCrLf
                If ModelCavitation = True Then

                    FileStr = FileStr & .Number & vbTab & "MassFlow Down New"
                    For nSec = 0 To .NSections
                        FileStr = FileStr & vbTab & FormattedNumber(.get_FlowDnSecNew(nSec), Size, Size, Size)
                    Next nSec
                    FileStr = FileStr & vbCrLf
                    FileStr = FileStr & .Number & vbTab & "Vapor Volume New"
                    For nSec = 0 To .NSections
                        FileStr = FileStr & vbTab & FormattedNumber(.get_VVSecNew(nSec), Size, Size, Size)
                    Next nSec
                    FileStr = FileStr & vbCrLf
                End If
                FileStr = FileStr & vbCrLf
            End With
        Next p
        ' The text is built even when PrintDebug is False; only the write is skipped.
        If PrintDebug = True Then
            PrintLine(OutputFileNum, FileStr)
            FileClose(OutputFileNum)

        End If

    End Sub
End Module
