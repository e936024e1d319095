' Runs model checks that walk the junction or pipe tables and post warnings through
' MessageManager.addMessage, plus one bend-junction flow step for the transient solver. Most
' checks look at model input or at flags left by the solver. The cavitation and air-volume checks
' read minimum or maximum results from the transient output file: they open it, query it per
' junction, and close it again unless UseOutputFileOnly is set. ControlValveFailureCheck differs
' from the others: it sets SolverError and shows a dialog, or writes to the batch log, instead of
' posting a message. Option Compare Text makes the string equality tests and Select Case string
' matches below case-insensitive.
Option Compare Text

Imports C1.Win.C1FlexGrid
Imports EGIS.ShapeFileLib

Partial Module SolverTransient_Mod

#Region "Transient Code"

    ''' <summary>
    ''' Warns when a dimensional check valve's reference size differs from the downstream pipe size.
    ''' A pipe passes if its size label matches the valve's standard size in inches or millimetres,
    ''' or if its solver-reduced diameter is within 1 inch of that size. Otherwise one message is
    ''' posted per valve, with a recommended standard size when the pipe's diameter falls in a 4, 8
    ''' or 12 inch band.
    ''' </summary>
    Friend Sub CheckPipeSizeValidForCheckValveType()
        Dim PipeIndex As Integer
        Dim JctIndex As Integer
        Dim PipeSizeInch As Single
        Dim PerformanceDataSource As String = Nothing
        Dim PipeSizeByStandard As String
        Dim PipeSize As String
        Dim PipeSizeText As String
        Dim PipeNumber As String
        Dim CheckValveType As String
        Dim RefSizeText As String
        Dim InputInch As Boolean = Nothing
        Dim RefSize As Single = Nothing
        Dim Messages As List(Of String)
        Dim RecommendedSize As String
        Dim MetricSizeByStandard As String

        Dim warningCount As Integer = 0

        ' Rows are turned into junction indices so that warnings come out in row order.
        For RowIndex As Integer = 1 To MaxJctIndex

            JctIndex = JctIndexFromRow(RowIndex)

            ' Only check valves whose performance data type is Dimensional are compared; all other
            ' junctions are skipped.
            If JctObj(JctIndex).JctType <> JctType_Enum.CheckValve Then Continue For
            If JctObj(JctIndex).JCheckValve.PerformanceDataType <> checkvalvePerformanceDataType.Dimensional Then Continue For

            ' Each supported performance data source gives the valve's standard pipe size and the
            ' label shown in the message. A source not listed here is not size-checked.
            Select Case JctObj(JctIndex).JCheckValve.DynamicPerformanceDataSource
                Case DP_PerformanceDataSrc.Knife_Gate_Moving_Ball_DN100_T
                    PipeSizeByStandard = "4 inch"
                    CheckValveType = "Moving Ball DN 100 (T)"
                Case DP_PerformanceDataSrc.Swing_DN100_T
                    PipeSizeByStandard = "4 inch"
                    CheckValveType = "Swing DN 100 (T)"
                Case DP_PerformanceDataSrc.Split_Disc_Weak_DN200_T
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Split-Disc Weak DN 200 (T)"
                Case DP_PerformanceDataSrc.Split_Disc_Strong_DN200_T
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Split-Disc Strong DN 200 (T)"
                Case DP_PerformanceDataSrc.Nozzle_Weak_DN300_T
                    PipeSizeByStandard = "12 inch"
                    CheckValveType = "Nozzle Weak DN 300 (T)"
                Case DP_PerformanceDataSrc.Nozzle_Strong_DN300_T
                    PipeSizeByStandard = "12 inch"
                    CheckValveType = "Nozzle Strong DN 300 (T)"
                Case DP_PerformanceDataSrc.Swing_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Swing DN 200 (B)"
                Case DP_PerformanceDataSrc.Resilient_Hinge_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Resilient Hinge DN 200 (B)"
                Case DP_PerformanceDataSrc.Resilient_Hinge_With_Spring_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Resilient Hinge With Spring DN 200 (B)"
                Case DP_PerformanceDataSrc.Silent_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Silent DN 200 (B)"
                Case DP_PerformanceDataSrc.Dual_Disc_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Dual Disc DN 200 (B)"
                Case DP_PerformanceDataSrc.Tilted_Disc_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Tilted-Disc DN 200 (B)"
                Case DP_PerformanceDataSrc.Ball_DN200_B
                    PipeSizeByStandard = "8 inch"
                    CheckValveType = "Ball DN 200 (B)"
                Case Else
                    Continue For
            End Select

            ' Every listed source maps to one of these three labels, so MetricSizeByStandard and RefSize are
            ' always set past this point.
            Select Case PipeSizeByStandard
                Case "4 inch"
                    MetricSizeByStandard = "100 mm"
                    RefSize = 4
                Case "8 inch"
                    MetricSizeByStandard = "200 mm"
                    RefSize = 8
                Case "12 inch"
                    MetricSizeByStandard = "300 mm"
                    RefSize = 12
            End Select

            ' The size comparison is made against the pipe on the valve's downstream side only.
            PipeIndex = JctObj(JctIndex).GetDownstreamPipeIndex
            PipeNumber = "P" & PipeObj(PipeIndex).Number.ToString
            PipeSize = PipeObj(PipeIndex).Size

            ' Pipes of this rectangular duct material are exempt, since a nominal pipe size label
            ' does not apply to them.
            If PipeObj(PipeIndex).Material = "Rectangular Duct - AFT Customary" Then Continue For

            ' An exact label match in either unit system needs no warning. For example, a DN 200
            ' valve on a pipe sized "200 mm" passes here even if the diameter is not checked.
            If PipeSize = PipeSizeByStandard OrElse PipeSize = MetricSizeByStandard Then Continue For

            'Warn if the input pipe diameter is not in the same range in inches with the standard
            PipeSizeInch = PipeObj(PipeIndex).IDFeet(diaChangeEnum.diaSolverReduced) * 12
            ' Tolerance band of plus or minus 1 inch around the reference size. For an 8 inch
            ' valve, an ID of 0.70 ft gives 8.4 inch and is accepted, while 0.5 ft gives 6.0 inch
            ' and is warned about.
            If PipeSizeInch >= (RefSize - 1) AndAlso PipeSizeInch <= (RefSize + 1) Then Continue For

            ' A pipe with no nominal size has its text built from the computed diameter instead,
            ' for example 6.00 ft x 12 formatted as "6.00 inch".
            If PipeSize <> "None" Then
                PipeSizeText = PipeSize
            Else
                PipeSizeText = FormatNumber(PipeSizeInch, 2) & " inch"
            End If

            ' The unit of the reference size in the message follows the pipe's own label. A
            ' millimetre label such as "150 mm" has no "inch", so the reference is shown as "200
            ' mm" rather than "8 inch".
            If PipeSizeText.Contains("inch") Then
                InputInch = True
                RefSizeText = PipeSizeByStandard
            Else
                InputInch = False
                RefSizeText = MetricSizeByStandard
            End If

            ' The recommendation stays in the pipe's unit system. A pipe already labelled with one
            ' of the three standard sizes is recommended that size, which can only happen here
            ' when it differs from the valve's size.
            Select Case PipeSize
                Case "4 inch", "100 mm"
                    If InputInch Then
                        RecommendedSize = "4 inch"
                    Else
                        RecommendedSize = "100 mm"
                    End If
                Case "8 inch", "200 mm"
                    If InputInch Then
                        RecommendedSize = "8 inch"
                    Else
                        RecommendedSize = "200 mm"
                    End If
                Case "12 inch", "300 mm"
                    If InputInch Then
                        RecommendedSize = "12 inch"
                    Else
                        RecommendedSize = "300 mm"
                    End If
                Case Else 'bin Pipe size to value of closest 12, 8 or 4 inch pipe.
                    ' Other pipes are binned by diameter into 3 to 5, 7 to 9 or 11 to 13 inch. A
                    ' 3.1 inch diameter gives "4 inch", while 6 or 10 inch falls between bins and
                    ' leaves no recommendation.
                    If PipeSizeInch >= 3 AndAlso PipeSizeInch <= 5 Then
                        If InputInch Then
                            RecommendedSize = "4 inch"
                        Else
                            RecommendedSize = "100 mm"
                        End If
                    ElseIf PipeSizeInch >= 7 AndAlso PipeSizeInch <= 9 Then
                        If InputInch Then
                            RecommendedSize = "8 inch"
                        Else
                            RecommendedSize = "200 mm"
                        End If
                    ElseIf PipeSizeInch >= 11 AndAlso PipeSizeInch <= 13 Then
                        If InputInch Then
                            RecommendedSize = "12 inch"
                        Else
                            RecommendedSize = "300 mm"
                        End If
                    Else
                        RecommendedSize = ""
                    End If
            End Select

            ' The message entries are, in order: junction name, valve label, reference size, pipe
            ' number, pipe size text, and then the recommendation when there is one.
            Messages = New List(Of String)
            Messages.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
            Messages.Add(CheckValveType)
            Messages.Add(RefSizeText)
            Messages.Add(PipeNumber)
            Messages.Add(PipeSizeText)

            ' An empty recommendation selects the message type without a recommended size, and the
            ' five-entry list is sent unchanged.
            If RecommendedSize <> "" Then
                Messages.Add(RecommendedSize)
                MessageManager.addMessage(MessageMgr.messageTypeEnum.CheckValveTypeRefSizeNotMatchedWithRecommendation, Messages, JctObj(JctIndex).Number, False)
            Else
                MessageManager.addMessage(MessageMgr.messageTypeEnum.CheckValveTypeRefSizeNotMatchedNoRecommendation, Messages, JctObj(JctIndex).Number, False)
            End If

        Next RowIndex

    End Sub

    ''' <summary>
    ''' Reports every pipe that the solver flagged as partly emptied, with the time this happened.
    ''' </summary>
    Friend Sub ChkPartialPipeEmpty()

        Dim PipeIndex As Integer
        Dim MsgCount As Integer = -1

        For RowIndex As Integer = 1 To MaxPipeIndex

            PipeIndex = PipeIndexFromRow(RowIndex)
            With PipeObj(PipeIndex)
                If .PartialPipeEmptiedFlag Then
                    ' Emptying at or before the transient start time is not reported; only times
                    ' after StartTimeSeconds give a message.
                    If .PartialPipeEmptiedTime > TransientControl.StartTimeSeconds Then
                        'A partial separation occurred in pipe #1
                        Dim Msgs As New List(Of String)
                        Msgs.Add(.NumberAndName(False, 1, True))
                        ' The time is a number added to a string list, so it is converted to text
                        ' with default formatting.
                        Msgs.Add(.PartialPipeEmptiedTime)
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.PipeDrained, Msgs, .Number, False)
                    End If
                End If
            End With
        Next

    End Sub


    ''' <summary>
    ''' Posts a message for each pump where the solver set TransWarnFlag_FourQuadForcedToBEP,
    ''' walking junctions in row order.
    ''' </summary>
    Friend Sub ChkPumpFourQuadValid()
        Dim JctIndex As Integer
        Dim MsgCount As Integer = -1

        For RowIndex As Integer = 1 To MaxJctIndex

            JctIndex = JctIndexFromRow(RowIndex)

            If JctObj(JctIndex).JctType = JctType_Enum.Pump Then
                With JctObj(JctIndex).JPump
                    If .TransWarnFlag_FourQuadForcedToBEP Then
                        Dim Msgs As New List(Of String)
                        Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, False))
                        MessageManager.addMessage(MessageMgr.messageTypeEnum.PumpZeroFlowSteadySt, Msgs, JctObj(JctIndex).Number, False)
                    End If
                End With
            End If

        Next
    End Sub


    ''' <summary>
    ''' Compares each air valve's steady-state stagnation pressure with its cracking pressure, and
    ''' warns when the valve would start the transient below cracking. It goes through the air valve
    ''' component list rather than all junctions.
    ''' </summary>
    Friend Sub ChkAirValveInitialConditions()
        Dim JctIndex As Integer

        Dim SSPressure As Single
        Dim CrackPressure As Single

        ' The component type enum value is offset by one to index the counts, and JcAirtValve is
        ' read from index 1 up to that count.
        For I As Integer = 1 To ComponentData.NumberOfComponentTypes(ComponentListEnum.clsAirValve - 1)
            JctIndex = JcAirtValve(I).JctIndex
            With JctObj(JctIndex).JAirValve
                ' The test is made in psia against CrackPressurePSIA. Junctions with any special
                ' condition are skipped.
                If JctObj(JctIndex).OutputPressureStag < .CrackPressurePSIA And JctObj(JctIndex).SpecialCondition = SpecialConditionEnum.None Then
                    ' small issue if this is run, but user chose to use something besides air-to-air
                    ' in that case: do we check the crad pressure in PSIA or units selected?
                    '   CrackPressurePSIA: more accurate, but user may not know it.
                    '   .CrackPressure:    could have rounding issues
                    SSPressure = Units_Mod.ConvertPressure(JctObj(JctIndex).OutputPressureStag, "psia", .CrackPressureUnits, -1)
                    ' For display, the steady pressure is converted from psia into the valve's own
                    ' crack pressure units. The crack pressure is then shown in those units as
                    ' entered, so both numbers in the message share one unit.
                    CrackPressure = .CrackPressure
                    Dim Msgs As New List(Of String)
                    Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                    Msgs.Add(CommonStrings.AddParen(CommonNumbers.FormattedNumber(SSPressure, SSPressure, SSPressure, OutputData.Digits) & " " & .CrackPressureUnits.Trim, False))
                    Msgs.Add(CommonStrings.AddParen(CommonNumbers.FormattedNumber(CrackPressure, CrackPressure, CrackPressure, OutputData.Digits) & " " & .CrackPressureUnits.Trim, False))
                    MessageManager.addMessage(MessageMgr.messageTypeEnum.VacBreakValvSteadyStPressureBelowCracking, Msgs, JctObj(JctIndex).Number, False)
                End If

            End With
        Next
    End Sub

    ''' <summary>
    ''' Collects control valves that are set to always control and meet the listed state conditions,
    ''' and blocks the transient run. Each match sets SolverError to TRANSIENT_INPUT_ERROR and is
    ''' added to a list form. The form is shown as a dialog interactively, or printed to the batch
    ''' log in batch mode.
    ''' </summary>
    Friend Sub ControlValveFailureCheck()

        Dim JctIndex As Integer
        Dim ValveCount As Integer = 0
        Dim JCount As Integer = 0

        Dim frmTemp As New General_Info_Form

        ' The loop runs over raw junction indices 1 to MaxJctIndex, not over rows, so the list
        ' follows index order.
        For JctIndex = 1 To MaxJctIndex
            With JctObj(JctIndex)
                If .JctType = JunctionTypes.controlValveType Then
                    ' All five conditions must hold. ValveType 3 and ValveState 2 are tested as
                    ' bare numbers, and valves with their own transient data or any special
                    ' condition are excluded.
                    If .JControlValve.AlwaysControl _
                        And Not .JControlValve.ValveType = 3 _
                        And Not .JControlValve.TransientExists _
                        And .SpecialCondition = SpecialConditionEnum.None _
                        And .JControlValve.ValveState = 2 Then
                        ' The header text is set only once, when the first offending valve is
                        ' found.
                        If JCount = 0 Then frmTemp.LBL_Header.Text = "These control valve junctions are modeled as 'Always Control During Steady-State' and cannot achieve control. The transient cannot be run."
                        JCount += 1
                        ValveCount += 1
                        frmTemp.LST_Info.Items.Add("Junction " & .NumberAndName(False, 1, False))
                        SolverError = SolverErrorEnum.TRANSIENT_INPUT_ERROR
                    End If
                End If
            End With
        Next JctIndex

        If ValveCount > 0 Then
            frmTemp.Text = "Incorrect or Missing Required Data"
            If JCount = 0 Then frmTemp.LBL_Header.Text = "These junctions have problems with input data:"

            ' Batch runs cannot show a modal dialog, so they write the form's content to the batch
            ' log and set BatchFileError instead.
            If Not BatchMode Then
                frmTemp.ShowData(0, 0, True)
                frmTemp.ShowDialog()
            Else
                frmTemp.PrintFormToBatchLog(True)
                BatchFileError = True
            End If
        End If
        ' The form is disposed whether or not it was shown.
        frmTemp.Dispose()
        frmTemp = Nothing

    End Sub

    ''' <summary>
    ''' Flags flow-based four-quadrant pumps whose lowest transient static pressure, on either side,
    ''' reaches the connected pipe's vapor pressure.
    ''' </summary>
    Friend Sub CheckPumpAsTurbineCavitation()

        'check whether a pump operating as a turbine cavitates

        Dim JctIndex As Integer
        Dim PipeIndexSuc As Integer
        Dim PipeSectionNumSuc As Long
        Dim PipeIndexDis As Integer
        Dim PipeSectionNumDis As Long
        Dim PressureDis As Single
        Dim PressureSuc As Single
        Dim Cavitates As Boolean

        ' In EXE_Mode, runtime errors in this routine are skipped and execution continues at the
        ' next statement.
        If EXE_Mode Then
            On Error Resume Next
        End If

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Exit Sub
        If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelNone Then Exit Sub 'Check vapor cavitation model instead of MOC.  No flag output for MOC option.
        Dim TimeStepMax As Long = 0
        ' The transient output file must be open to read the summary values. If opening fails, the
        ' check ends silently with no messages.
        TransOutFile.OpenFile(False, -1, False, False)
        If Not TransOutFile.FileIsOpen Then Exit Sub

        For JctIndex = 1 To MaxJctIndex
            Cavitates = False

            If JctObj(JctIndex).JctType = JctType_Enum.Pump Then
                If JctObj(JctIndex).JPump.PumpCategory = pumpCategoryEnum.flowBasedFourQuadrant Then
                    If JctObj(JctIndex).SpecialCondition = SpecialConditionEnum.None Then

                        GetConnectingPipeSectionNums(JctIndex, PipeIndexSuc, PipeSectionNumSuc, PipeIndexDis, PipeSectionNumDis)


                        ' The minimum static pressure over the transient is read at the pipe
                        ' sections next to the pump, on both the suction and the discharge side.
                        PressureSuc = TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, PipeObj(PipeIndexSuc).Number, PipeSectionNumSuc, MaxMinEnum.MinFlag, "None", True)
                        PressureDis = TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, PipeObj(PipeIndexDis).Number, PipeSectionNumDis, MaxMinEnum.MinFlag, "None", True)


                        ' A pressure equal to the vapor pressure also counts as cavitation. Either
                        ' side alone is enough to raise the flag.
                        If PressureSuc <= PipeObj(PipeIndexSuc).vp(1) Then Cavitates = True
                        If PressureDis <= PipeObj(PipeIndexDis).vp(1) Then Cavitates = True
                    End If
                End If
            End If

            If Cavitates Then
                Dim Msgs As New List(Of String)
                Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                MessageManager.addMessage(MessageMgr.messageTypeEnum.JctCavitatesPumpAsTurbine, Msgs, JctObj(JctIndex).Number, False)
            End If
        Next JctIndex

        ' The file stays open when UseOutputFileOnly is set; otherwise it is closed so later
        ' readers can open it again.
        If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)

    End Sub

    ''' <summary>
    ''' Same minimum-pressure test as the pump check, applied to air valve junctions. The downstream
    ''' side is tested only when a downstream pipe exists.
    ''' </summary>
    Friend Sub CheckAirValveCavitation()

        Dim JctIndex As Integer
        Dim PipeIndexU As Integer
        Dim PipeIndexD As Integer
        Dim PipeSectionNumU As Long
        Dim PipeSectionNumD As Long
        Dim PressureD As Single
        Dim PressureU As Single
        Dim Cavitates As Boolean

        If EXE_Mode Then
            On Error Resume Next
        End If

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Exit Sub
        If TransientControl.CavitationModel = cavitationModelEnum.cavitationModelNone Then Exit Sub  'Check vapor cavitation model instead of MOC.  No flag output for MOC option.
        Dim TimeStepMax As Long = 0
        TransOutFile.OpenFile(False, -1, False, False)
        If Not TransOutFile.FileIsOpen Then Exit Sub

        For JctIndex = 1 To MaxJctIndex
            Cavitates = False

            Select Case JctObj(JctIndex).JctType
                Case JctType_Enum.AirValve
                    If JctObj(JctIndex).SpecialCondition = SpecialConditionEnum.None Then

                        GetConnectingPipeSectionNums(JctIndex, PipeIndexU, PipeSectionNumU, PipeIndexD, PipeSectionNumD)

                        PressureU = TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, PipeObj(PipeIndexU).Number, PipeSectionNumU, MaxMinEnum.MinFlag, "None", True)
                        ' A downstream pipe index of 0 means no pipe on that side. Both reading
                        ' and testing PressureD are guarded by this, so a value left from an
                        ' earlier junction is never used.
                        If PipeIndexD <> 0 Then
                            PressureD = TransOutFile.GetMaxMinTransWHSummaryValue(transFilePipeEnum.transFilePipePressureStatic, PipeObj(PipeIndexD).Number, PipeSectionNumD, MaxMinEnum.MinFlag, "None", True)

                        End If

                        If PressureU <= PipeObj(PipeIndexU).vp(1) Then Cavitates = True
                        If PipeIndexD <> 0 Then
                            If PressureD <= PipeObj(PipeIndexD).vp(1) Then Cavitates = True
                        End If
                    End If
            End Select

            If Cavitates Then
                Dim Msgs As New List(Of String)
                Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                MessageManager.addMessage(MessageMgr.messageTypeEnum.JctCavitates, Msgs, JctObj(JctIndex).Number, False)
            End If

        Next JctIndex

        If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)

    End Sub

    ''' <summary>
    ''' Warns when the largest total gas volume that an air valve holds during the transient is
    ''' greater than the connected pipe volume. If it is not, a smaller warning is given when it is
    ''' greater than an average section volume. Unlike the cavitation checks, this one runs with any
    ''' cavitation model, but it exits early when the model has no air valves.
    ''' </summary>
    Friend Sub CheckAirValveAirVolumeExceedsPipeVolume()
        Dim JctIndex As Integer
        Dim PipeIndexU As Integer
        Dim PipeIndexD As Integer
        Dim PipeSectionNumU As Integer
        Dim PipeSectionNumD As Integer
        Dim GasVolExceedsPipeVol As Boolean
        Dim SectionGasVolExceedsSectionVol As Boolean
        Dim PipeVolumeFeetPow3 As Single
        Dim PipeVolUFeetPow3 As Single
        Dim PipeVolDFeetPow3 As Single
        Dim SectionVolU As Single
        Dim SectionVolD As Single
        Dim AvgSectionVolUAndD As Single
        Dim MinPipeVolUAndD As Single
        Dim MaxJctAirValveGasVolumeTotal As Single


        If EXE_Mode Then
            On Error Resume Next
        End If

        If FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeSteady Then Exit Sub
        If ComponentData.NumberOfComponentTypes(ComponentListEnum.clsAirValve - 1) = 0 Then Exit Sub


        Dim TimeStepMax As Long = 0
        TransOutFile.OpenFile(False, -1, False, False)
        If Not TransOutFile.FileIsOpen Then Exit Sub

        For JctIndex = 1 To MaxJctIndex
            If JctObj(JctIndex).JctType = JctType_Enum.AirValve Then

                GasVolExceedsPipeVol = False
                SectionGasVolExceedsSectionVol = False


                If JctObj(JctIndex).SpecialCondition = SpecialConditionEnum.None Then

                    Dim JctNumber As Integer = JctObj(JctIndex).Number
                    ' The maximum over all TotalTimeSteps time steps is read from the junction
                    ' results in the output file.
                    MaxJctAirValveGasVolumeTotal = TransOutFile.GetMaxMinJunctionWHValues(transJctOutEnum.transJctOutAirValveGasVolumeTotal, JctNumber, MaxMinEnum.MaxFlag, TransientControl.TotalTimeSteps)

                    'check whether the air volume ingested into the pipe from a Vacuum Breaker needs to be larger.
                    If MaxJctAirValveGasVolumeTotal > 0 Then

                        ' Pipes are looked up only for valves that took in some gas; a maximum of
                        ' zero or less posts nothing.
                        GetConnectingPipeSectionNums(JctIndex, PipeIndexU, PipeSectionNumU, PipeIndexD, PipeSectionNumD)

                        ' With no downstream pipe, only the upstream pipe's volume and its
                        ' sections are used.
                        If PipeIndexD = 0 Then

                            ' This is the pipe volume, pi*D^2/4*L on the
                            ' solver-reduced ID: an ID of 1 ft and a length of 100 ft give 78.54
                            ' ft3.
                            PipeVolumeFeetPow3 = CSng(3.1415927 * PipeObj(PipeIndexU).IDFeet(diaChangeEnum.diaSolverReduced) ^ 2 / 4 * PipeObj(PipeIndexU).LengthTotalFeet)

                            ' Example: 78.54 ft3 in 10 sections gives 7.854 ft3 per section. A gas
                            ' volume of 9 ft3 raises only the section warning, and 80 ft3 raises
                            ' the pipe warning.
                            If (MaxJctAirValveGasVolumeTotal > PipeVolumeFeetPow3) Then
                                GasVolExceedsPipeVol = True
                            Else
                                AvgSectionVolUAndD = PipeVolumeFeetPow3 / PipeObj(PipeIndexU).NSections
                                If (MaxJctAirValveGasVolumeTotal > AvgSectionVolUAndD) Then SectionGasVolExceedsSectionVol = True
                            End If


                        Else
                            ' Both pipe volumes use the same pi*D^2/4*L formula on the
                            ' solver-reduced diameter.
                            PipeVolUFeetPow3 = CSng(3.1415927 * PipeObj(PipeIndexU).IDFeet(diaChangeEnum.diaSolverReduced) ^ 2 / 4 * PipeObj(PipeIndexU).LengthTotalFeet)
                            PipeVolDFeetPow3 = CSng(3.1415927 * PipeObj(PipeIndexD).IDFeet(diaChangeEnum.diaSolverReduced) ^ 2 / 4 * PipeObj(PipeIndexD).LengthTotalFeet)
                            ' The smaller of the two pipes sets the whole-pipe limit.
                            MinPipeVolUAndD = CSng(CommonNumbers.Minimum(PipeVolUFeetPow3, PipeVolDFeetPow3))

                            If (MaxJctAirValveGasVolumeTotal > MinPipeVolUAndD) Then
                                GasVolExceedsPipeVol = True
                            Else
                                ' The section limit is the mean of the two pipes' average section
                                ' volumes. Example: 78.54 ft3 over 10 sections and 50 ft3 over 5
                                ' sections give (7.854 + 10) / 2 = 8.927 ft3, while the pipe limit
                                ' is 50 ft3.
                                SectionVolU = PipeVolUFeetPow3 / PipeObj(PipeIndexU).NSections
                                SectionVolD = PipeVolDFeetPow3 / PipeObj(PipeIndexD).NSections
                                AvgSectionVolUAndD = (SectionVolU + SectionVolD) / 2
                                If (MaxJctAirValveGasVolumeTotal > AvgSectionVolUAndD) Then SectionGasVolExceedsSectionVol = True
                            End If

                        End If

                        ' Here GasVolExceedsPipeVol marks gas volume above pipe volume. The section warning
                        ' is only issued when the pipe warning is not.
                        If GasVolExceedsPipeVol Then
                            ' The two warnings exclude each other, so each valve gets at most one
                            ' of them.
                            Dim Msgs As New List(Of String)
                            Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                            MessageManager.addMessage(MessageMgr.messageTypeEnum.VBVAirVolumeExceedingPipeVolume, Msgs, JctObj(JctIndex).Number, False)
                        Else
                            If SectionGasVolExceedsSectionVol Then
                                Dim Msgs As New List(Of String)
                                Msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                                MessageManager.addMessage(MessageMgr.messageTypeEnum.VBVAirVolumeExceedingSectionVolume, Msgs, JctObj(JctIndex).Number, False)
                            End If
                        End If

                    End If

                End If

            End If
        Next JctIndex

        If Not UseOutputFileOnly Then TransOutFile.CloseFile(False)

    End Sub
    ''' <summary>
    ''' Posts a single model-level warning if any reciprocating piston pump exists. With pulsation
    ''' frequency analysis in use, it is skipped for scenario type 1 and for steady-state pulsation
    ''' mode.
    ''' </summary>
    Public Sub CheckReciprocatingPumps()

        If FORMMDI.pfaAccess = pfaAccessEnum.pfaAccessUse Then
            If ScenarioMgr.ActiveScenario.ScenarioTypeFlag = 1 Then Exit Sub
            If PFAParameters.PulsationFrequencyAnalysisMode = pulsationFreqAnalysisModeEnum.SteadyStatePulsation Then Exit Sub
        End If

        For jctIndex As Integer = 1 To MaxJctIndex
            If JctObj(jctIndex).JctType = JctType_Enum.Pump Then
                If JctObj(jctIndex).JPump.PumpType = pumpTypeEnum.reciprocatingPiston Then
                    Dim Msgs As New List(Of String)
                    ' The message list is empty, and Exit For stops at the first matching pump, so
                    ' at most one message is posted however many such pumps exist.
                    MessageManager.addMessage(MessageMgr.messageTypeEnum.ReciprocatingPumpWithoutSteadying, Msgs, JctObj(jctIndex).Number, False)
                    Exit For
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Reports the junctions that the filling/draining cavitation model flagged as invalid drained
    ''' junctions, in one message.
    ''' </summary>
    Public Sub CheckDrainedJunctions()
        ' If the Filling Draining vapor cavitation model is active, output warning about invalid drained junctions if there are any.
        If (ActiveCavitationModel = cavitationModelEnum.cavitationModelFillingDraining And FillingDrainingWarningJunctionIndices.Count > 0) Then
            ' Indices are mapped to user-visible junction numbers, in the order they were
            ' recorded.
            Dim invalidJunctionStrings = FillingDrainingWarningJunctionIndices.Select(Function(JunctionIndex) JctObj(JunctionIndex).Number.ToString).ToList
            ' Only the first 10 numbers are listed; an 11th entry holds the count of the rest. For
            ' example, 14 flagged junctions give ten numbers followed by "4".
            If (invalidJunctionStrings.Count > 10) Then
                invalidJunctionStrings = invalidJunctionStrings.Take(10).ToList
                invalidJunctionStrings.Add((FillingDrainingWarningJunctionIndices.Count - 10).ToString)
            End If
            ' A junction number of -1 ties the message to the model as a whole rather than to one
            ' junction.
            MessageManager.addMessage(MessageMgr.messageTypeEnum.FillingDrainingInvalidDrainedJunction, invalidJunctionStrings, -1, False)
        End If
    End Sub

    ''' <summary>
    ''' For waterhammer transient runs, warns about each assigned flow junction that has no
    ''' transient data, because its flow will stay constant during the transient.
    ''' </summary>
    Friend Sub CheckAssignedFlowJcts()

        Dim JctIndex As Integer
        Dim JctSectionNum As Long
        Dim NoData As Boolean

        If EXE_Mode Then
            On Error Resume Next
        End If

        If Not FORMMDI.AnalysisType = analysisTypeEnum.analysisTypeTransientWH Then Exit Sub

        For JctIndex = 1 To MaxJctIndex
            NoData = False

            Select Case JctObj(JctIndex).JctType
                Case JctType_Enum.AsgnFlow

                    ' Junctions with a special condition are excluded, as are those driven by a
                    ' simple demand pattern, since that pattern supplies their transient
                    ' behaviour.
                    If JctObj(JctIndex).SpecialCondition = SpecialConditionEnum.None And
                       Not JctObj(JctIndex).TransientSpecialCondition = TransientSpecialConditionEnum.TransientPump_SimpleDemandPattern Then
                        ' With pulsation frequency analysis in use, missing transient data is not
                        ' reported.
                        If Not JctObj(JctIndex).TransientDataExists() And FORMMDI.pfaAccess <> pfaAccessEnum.pfaAccessUse Then
                            NoData = True
                        End If

                        If NoData Then
                            Dim msgs As List(Of String) = New List(Of String)
                            msgs.Add(JctObj(JctIndex).NumberAndName(False, 1, True))
                            MessageManager.addMessage(MessageMgr.messageTypeEnum.AssignedFlowConstFlowDuringTrans, msgs, JctObj(JctIndex).Number, False)
                        End If
                    End If
            End Select

        Next JctIndex

    End Sub

    ''' <summary>
    ''' Computes flow through a bend junction for a time step. It finds a K factor, converts it to a
    ''' Cv, and then either solves flow as a valve, solves it as interior pipe flow, or hands it to
    ''' the general branch calculation. Junctions next to an empty pipe take the empty-pipe path
    ''' instead.
    ''' </summary>
    Private Sub BendCalc(ByVal jct As Integer)
        '** v3.0  added parameter types Enums.
        'this routine should be exactly like ValveCalc using KnownCV, except here we calculate Kfactor for the junction data 
        Dim CV As Single
        Dim FlowOLD As Double
        Dim FlowNEW As Double
        Dim Cplus As Double
        Dim Cminus As Double
        Dim Bplus As Double
        Dim Bminus As Double
        Dim loFlowLim, loFlowLimT, hiFlowLimT, hiFlowLim As Double
        Dim TempVal As Double
        Dim SlopeHisTemp As Double
        Dim MachNum1 As Double
        Dim LossApproach As Double
        Dim KFactor As Double
        Dim UpPipeIndex As Integer, DnPipeIndex As Integer, UpJctSectionNum As Long, DnJctSectionNum As Long

        Dim upJunctionResults As Boolean
        ' The empty-pipe check comes first; when it is true, no characteristic constants are
        ' computed for this junction.
        If EmptyPipeConnectedToJct(jct, upJunctionResults, True) Then

            Call JctCalcEmptyPipe(jct, False, 0)

        Else

            Call GetConnectingPipeSectionNums(jct, UpPipeIndex, UpJctSectionNum, DnPipeIndex, DnJctSectionNum) 'get indices for pipes and J/P sections on either side of jct.
            With JctObj(jct).JElbow
                ' KFactor first holds a flow, taken from the pipe used for the area. The
                ' upstream-end flow of section 0 is used when the second connection index is
                ' positive; otherwise the downstream-end flow of the last section is used.
                If (JctObj(jct).PipeIndexSigned(2) > 0) Then
                    KFactor = PipeObj(GetPipeIndexForArea(jct)).FlowUpSecNew(0)
                Else
                    KFactor = PipeObj(GetPipeIndexForArea(jct)).FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections)
                End If

                ' FindKFactor receives that flow and the loss area, and returns the actual K
                ' factor that replaces it.
                KFactor = FindKFactor(jct, 1, 1, KFactor, UpPipeIndex, JctObj(jct).PipeAreaForLossSqFt, False)
            End With

            'Calculate the Cv from K factor on the known K Qik2 equations
            CV = Cv_From_K_Fathom(GetPipeIndexForArea(jct), CSng(CSng(KFactor) / JctObj(jct).BaseAreaRatio() ^ 2), diaChangeEnum.diaSolverReduced)

            'IF the CV is positive THEN calculate flow.
            'ELSE -if A,B,C constants have already been calculated for this jct,
            '  make pressure at jct equal to branch or catpured pressure (calculated in LineIter)
            Call GetCharacteristicConstants(UpPipeIndex, UpJctSectionNum, DnPipeIndex, DnJctSectionNum, Cplus, Cminus, Bplus, Bminus)

            ' A negative Cv marks a case where no valve-style K applies. Then SteadyCV decides
            ' between interior pipe flow and the branch calculation.
            If CV >= 0 Then

                'If CV is positive, the control valve position was input as a K factor 
                '  If it is open to allow some flow, calculate the flow
                'Otherwise, the valve is closed

                'Calculate the flow through the valve
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    ' Under DGCM, ValveCalcDGCM returns the flow in FlowNEW and no
                    ' UpdateData_KnownFlow call is made on this path.
                    ValveCalcDGCM(jct, CV, FlowNEW, 0, DP_JctHydro(jct), False)
                Else
                    ' The flow comes from the characteristic constants, the Cv, density and the
                    ' hydrostatic term, and is then written back as a known flow.
                    FlowNEW = ValveFlowCalc(Cplus, Cminus, Bplus, Bminus, CV, JctObj(jct).rho, DP_JctHydro(jct))
                    Call UpdateData_KnownFlow(jct, FlowNEW, False, 0, 0, False, False)

                    '** v6.3 added DVCM here
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, CV, UpPipeIndex, DnPipeIndex, Cplus, Cminus, Bplus, Bminus)
                End If

            ElseIf JctObj(jct).JElbow.SteadyCV = -1 Then 'then the CV is still negative. Check if bend is set to default k factor.
                'Either it has fixed K or energy loss so branch is defined by A,B,C constants.  Use A,B,C and pressure for flow
                'Apply new Interior Pipe Flow Correction. 
                FlowNEW = InteriorPipeFlow(Cplus, Cminus, Bplus, Bminus, LossApproach + DP_JctHydro(jct))      'virtual pipe to jct

                'Update calculated data because we already know the flow.
                Call UpdateData_KnownFlow(jct, FlowNEW, True, 0, 0, False, True)

                '** v6.3 added DVCM here
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then Call ValveVaporCalculations(jct, CV, UpPipeIndex, DnPipeIndex, Cplus, Cminus, Bplus, Bminus)
            Else
                ' Any other negative Cv is resolved by the general branch calculation, with no
                ' vapor calculations done here.
                Call BranchCalc(jct, 0)
            End If
        End If

    End Sub

#End Region

End Module
