Option Strict Off
Option Explicit On

Imports System.Numerics
Imports DevExpress.Data.ExpressionEditor
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraEditors.Filtering

Partial Module SolverTransient_Mod

#Region "relief valve calculations"

    ''' <summary>
    ''' calculate relief valve
    ''' </summary>
    Private Sub CalcFlowandPressForInlineExitRV(ByVal jct As Integer, ByVal cp1 As Double, ByVal CM2 As Double, ByVal BP1 As Double, ByVal BM2 As Double, ByVal BackPressure As Double,
						   ByVal OverPressure As Double, ByVal BlowdownPressure As Double, ByRef FlowExitNew As Double, ByRef JctPressure As Double, ByRef ValveCv As Double, ByRef LocalTransientSolverError As SolveMod.SolverErrorEnum)


		Try
			With GlobalDeclarations.JctObj(jct).JReliefValve

				Dim Relaxation As Double
				' Relaxation is accepted only in (0, 1]. Any other setting falls back to 1, an
				' undamped step.
				If ComponentData.TransientControl.ReliefValveRelax > 0 And ComponentData.TransientControl.ReliefValveRelax <= 1 Then
					Relaxation = ComponentData.TransientControl.ReliefValveRelax
				Else
					Relaxation = 1
				End If



				' Each outer pass refits the Cv line around the current junction pressure and
				' re-solves. The loop stops when the relative change falls below OuterErrorSpec, or
				' after OuterMaxIterations + 1 passes.
				Dim OuterError As Double = 1

				Dim OuterErrorSpec As Double = 0.00001

				Dim OuterNumIterations As Long = 0
				Dim OuterMaxIterations As Long = 1000

				' Offset between the two points that define the local Cv line. It may be enlarged
				' below.
				Dim JctPressDelta As Double = 0.01

				Dim PressureNumIterations As Long = 0
				Dim PressureMaxIterations As Long = 10000

				Dim PressureError As Double = 1

				Dim PressureErrorSpec As Double = 0.00001

				''************************************************************
				Dim LineIntercept As Double

				' The code below uses the two closest points (for the given jct pressure) and matching the vertical velcoity to find the slope and intercept.

				Dim PViewOld As Double
				Dim CvViewLow As Double
				Dim CvViewHigh As Double

				Dim PressDeltaView As Double
				Dim PViewHigh As Double

				Dim JctPressureOld As Double
				Dim PressureFunction As Double
				Dim PressureDerivative As Double

				Dim JctPressurePrevIter As Double
				Dim LineSlope As Double

				Dim Blowdown As Double
				Dim OverPres As Double

                ' With no variable data the band limits come from the arguments, converted to
                ' differentials against back pressure. With table data they are the first and last
                ' valid x values of the Cv table.
                If .VariableDataType = SolveMod.VariableDataTypeEnum.VarDataNone Then

					Blowdown = BlowdownPressure - BackPressure
					OverPres = OverPressure - BackPressure

				Else
					' The valve does vary as a function of velocity
					With ComponentData.RawDataManager(.RDSetIndexCV)

                        ' Modify Blowdown and Overpressure using the default value of the valve when close
                        If Not GlobalDeclarations.JctObj(jct).JReliefValve.Balanced Then
                            Blowdown = .FirstValidSolverXValue
                            OverPres = .LastValidSolverXValue
                        Else
                            Blowdown = .FirstValidSolverXValue - BackPressure
                            OverPres = .LastValidSolverXValue - BackPressure
                        End If

					End With
				End If

				OuterNumIterations = 0
				OuterError = 1

				While Not (OuterError < OuterErrorSpec Or OuterNumIterations > OuterMaxIterations)
					OuterNumIterations = OuterNumIterations + 1

					JctPressureOld = JctPressure
					PViewOld = JctPressure - BackPressure

                    ' The line is never evaluated below blowdown. The junction pressure is lifted
                    ' together with the differential so the two stay consistent.
                    If PViewOld < Blowdown Then
                        PViewOld = Blowdown
                        JctPressure = BackPressure + PViewOld
                    End If

                    ' Determine a pressure deltas cooresponding to after (high) and the present (low)

                    PressDeltaView = PViewOld + JctPressDelta
                    ' When PViewOld is so large that adding 0.01 leaves it unchanged in Double
                    ' precision, the step becomes 0.1% of PViewOld so the two points differ and
                    ' the slope is defined. For example, 1E+15 gives a step of 1E+12. The larger
                    ' step is kept for later passes.
                    If PViewOld = PressDeltaView Then
                        JctPressDelta = PViewOld * 0.001
                        PressDeltaView = PViewOld + JctPressDelta
                    End If

                    ' If O'PresDeltaView' over pressure then cap it so that the straight line does not extend beyond the over pressure.

                    ' Otherwise find a straight line between the blowdown and the overpressure
                    If (PViewOld < OverPres) And (PressDeltaView > OverPres) Then
                        PressDeltaView = PViewOld - JctPressDelta

                        ' Delta Pressure is Too High, Adjust
                    End If


                    If .VariableDataType = SolveMod.VariableDataTypeEnum.VarDataNone Then
                        ' There is no velocity variablity , solve for the slope and intecept (LineSlope,LineIntercept) have the presure on the x-axis and the
                        ' the Cvalue on the Y-Axis. Notice the variables CvViewLow and CvViewHigh store the valve cv.

                        ' Get the slope and intecept of the straight line for a constant Cv.   ( Cv is on the yaxis)
                        Call CommonNumbers.GetStraightLineEqn(BlowdownPressure - BackPressure, 0, OverPressure - BackPressure, GlobalDeclarations.JctObj(jct).JReliefValve.MaxCv / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5, LineSlope, LineIntercept)

                        ' Calculate the two points (cross sectional area velocity[m3/s or ft3/s])
                        ' of on the line so that the Vvert on the line matches vertical velocity.
                        CvViewLow = LineIntercept + LineSlope * PViewOld
                        CvViewHigh = LineIntercept + LineSlope * PressDeltaView

                        ' Cap the slope so that it does not extend beyond maxcv, if necessary.
                        If CvViewLow > (GlobalDeclarations.JctObj(jct).JReliefValve.MaxCv / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5) Then
                            CvViewLow = GlobalDeclarations.JctObj(jct).JReliefValve.MaxCv / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5
                            CvViewHigh = GlobalDeclarations.JctObj(jct).JReliefValve.MaxCv / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5

                            ' Recalculate the slope for the constant Cv.
                            Call CommonNumbers.GetStraightLineEqn(PViewOld, CvViewLow, PressDeltaView, CvViewHigh, LineSlope, LineIntercept)

                        End If
                    Else
                        ' The value does vary as a function of velocity
                        If Not GlobalDeclarations.JctObj(jct).JReliefValve.Balanced Then
                            CvViewLow = ComponentData.RawDataManager(.RDSetIndexCV).GetInterpolatedValueSolverUnits(PViewOld)
                            CvViewHigh = ComponentData.RawDataManager(.RDSetIndexCV).GetInterpolatedValueSolverUnits(PressDeltaView)
                        Else
                            ' The curve generated in raw data is always a gauge pressure (if any extrapolation occurs, when the straight line is computed,
                            ' the proper solution will be acheived.

                            CvViewLow = ComponentData.RawDataManager(.RDSetIndexCV).GetInterpolatedValueSolverUnits((PViewOld + BackPressure))
                            CvViewHigh = ComponentData.RawDataManager(.RDSetIndexCV).GetInterpolatedValueSolverUnits((PressDeltaView + BackPressure))

                        End If


                        ' Table values get the same DesignFactor scaling that MaxCv gets in the
                        ' constant case.
                        CvViewLow = CvViewLow / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5
                        CvViewHigh = CvViewHigh / GlobalDeclarations.JctObj(jct).DesignFactor ^ 0.5

                        ' Kv tables are converted so the scaling below always acts on a Cv.
                        If (.LossType = SolveMod.ValveLossTypeEnum.ValveKv) Or (.LossType = SolveMod.ValveLossTypeEnum.ValveKvGauge) Then
                            CvViewLow = Units_Mod.Kv_To_Cv(CvViewLow)
                            CvViewHigh = Units_Mod.Kv_To_Cv(CvViewHigh)
                        End If

                        ' Calculate the slope and intercept of between the two "view points"
                        Call CommonNumbers.GetStraightLineEqn(PViewOld, CvViewLow, PressDeltaView, CvViewHigh, LineSlope, LineIntercept)
                    End If


                    ' Change units to metric from metric(m3/s)
                    LineIntercept = LineIntercept * GlobalDeclarations.JctObj(jct).rho ^ 0.5 * 0.0022280100000000003 * 7.897784499465657
                    LineSlope = LineSlope * GlobalDeclarations.JctObj(jct).rho ^ 0.5 * 0.0022280100000000003 * 7.897784499465657

                    ' With zero slope the exit flow is LineIntercept * Sqrt(dP). Newton's method
                    ' solves continuity: flow from the two characteristics equals flow out of the
                    ' valve. Math.Sign keeps the residual defined when the junction falls below
                    ' back pressure.
                    If LineSlope = 0 Then

                        ' Calcuate  delta pres from momentum from pipe to jct (part 1 of BACKPRES solver routine)

                        PressureNumIterations = 0
                        PressureError = 1

                        While Not (PressureError < PressureErrorSpec Or PressureNumIterations > PressureMaxIterations)

                            PressureNumIterations = PressureNumIterations + 1
                            JctPressurePrevIter = JctPressure
                            PressureFunction = (JctPressure - cp1) / BP1 + (JctPressure - CM2) / BM2 + LineIntercept * Math.Sign(JctPressure - BackPressure) * (Math.Abs(JctPressure - BackPressure)) ^ 0.5
                            PressureDerivative = 1 / BP1 + 1 / BM2 + 0.5 * LineIntercept * (Math.Abs(JctPressure - BackPressure)) ^ -0.5

                            JctPressure = JctPressure - PressureFunction / PressureDerivative
                            ' Relaxation using previous jct pressure
                            JctPressure = JctPressurePrevIter + Relaxation * (JctPressure - JctPressurePrevIter)

                            ' Relative change, falling back to absolute when the new pressure is
                            ' exactly zero so nothing is divided by zero.
                            If JctPressure <> 0 Then
                                PressureError = Math.Abs((JctPressurePrevIter - JctPressure) / JctPressure)
                            Else
                                PressureError = Math.Abs(JctPressurePrevIter - JctPressure)
                            End If
                        End While

                        ' Running out of iterations is tolerated when IsValidDouble accepts the
                        ' last change and that change is within ten times the spec (1E-4).
                        ' Otherwise the solve is abandoned.
                        If PressureNumIterations > PressureMaxIterations Then
                            If Not IsValidDouble(PressureError) OrElse PressureError > PressureErrorSpec * 10 Then
                                Debug.Assert(False)
                                TransientSolverError = SolveMod.SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                                Exit Sub
                            End If
                        End If
                        ' At or below back pressure the valve is shut and there is no flow, but
                        ' JctPressure keeps the Newton result.
                        If JctPressure > BackPressure Then
                            FlowExitNew = LineIntercept * ((JctPressure - BackPressure) ^ 0.5)

                        Else
                            ' Relief Valve is Closed, No Flow
                            FlowExitNew = 0
                        End If

                    Else


                        ' The residual here is the continuity balance divided by LineSlope, which
                        ' turns the linear term into (P - BackPressure)^1.5. Fractional powers
                        ' need P above back pressure, so this Newton loop only starts in that
                        ' case.
                        If JctPressure > BackPressure Then
                            ' Calcuate  delta pres from momentum from pipe to jct (part 2 of BACKPRES solver routine)

                            PressureNumIterations = 0
                            PressureError = 1

                            While Not (PressureError < PressureErrorSpec Or PressureNumIterations > PressureMaxIterations)

                                PressureNumIterations = PressureNumIterations + 1
                                JctPressurePrevIter = JctPressure
                                PressureFunction = (JctPressure - cp1) / (BP1 * LineSlope) + (JctPressure - CM2) / (BM2 * LineSlope) + LineIntercept / LineSlope * (JctPressure - BackPressure) ^ 0.5 + (JctPressure - BackPressure) ^ 1.5
                                PressureDerivative = 1 / (BP1 * LineSlope) + 1 / (BM2 * LineSlope) + 0.5 * LineIntercept / LineSlope * (JctPressure - BackPressure) ^ (-0.5) + 1.5 * (JctPressure - BackPressure) ^ 0.5
                                JctPressure = JctPressure - PressureFunction / PressureDerivative
                                ' Relaxation using previous jct pressure
                                JctPressure = JctPressurePrevIter + Relaxation * (JctPressure - JctPressurePrevIter)
                                If JctPressure <> 0 Then
                                    PressureError = Math.Abs((JctPressurePrevIter - JctPressure) / JctPressure)
                                Else
                                    PressureError = Math.Abs(JctPressurePrevIter - JctPressure)
                                End If

                            End While

                            ' Failure only when the iterations ran out and the last change exceeds
                            ' ten times the spec.
                            If PressureNumIterations > PressureMaxIterations And PressureError > PressureErrorSpec * 10 Then
                                Debug.Assert(False)
                                TransientSolverError = SolveMod.SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                                Exit Sub
                            End If
                            FlowExitNew = (LineIntercept + LineSlope * (JctPressure - BackPressure)) * ((JctPressure - BackPressure) ^ 0.5)

                        Else

                            ' Valve shut: the junction pressure comes from the two pipe
                            ' characteristics through InteriorPipePressure with zero as its last
                            ' argument, and nothing leaves.
                            JctPressure = InteriorPipePressure(cp1, CM2, BP1, BM2, 0)
                            FlowExitNew = 0

                        End If

                    End If


                    ' Relaxation using previous jct pressure (not this is not viewpresure )
                    JctPressure = JctPressureOld + Relaxation * (JctPressure - JctPressureOld)
                    If JctPressure <> 0 Then
                        ' OuterError is the relative change in junction pressure between outer
                        ' passes.
                        OuterError = Math.Abs((JctPressure - JctPressureOld) / JctPressure)
                    Else
                        OuterError = Math.Abs(JctPressure - JctPressureOld)
                    End If


                End While
                Dim FlowGPM As Double
                Dim SpecificGravity As Double
                Dim JctPressureDiff As Double
                Dim tempFlowExitNew As Double

                ' ValveCv is back-calculated from the final flow and differential, using the same
                ' 0.00222801 factor as the scaling above.
                FlowGPM = FlowExitNew / GlobalDeclarations.JctObj(jct).rho / 0.0022280100000000003
                SpecificGravity = GlobalDeclarations.JctObj(jct).rho / 62.375
                JctPressureDiff = JctPressure - BackPressure

                If JctPressureDiff > 0 Then
                    ValveCv = FlowGPM * Math.Sqrt(SpecificGravity / JctPressureDiff)
                Else
                    ValveCv = 0
                End If

                If OuterNumIterations > OuterMaxIterations Then
                    If Not IsValidDouble(OuterError) OrElse OuterError > OuterErrorSpec * 10 Then
                        Debug.Assert(False)
                        TransientSolverError = SolveMod.SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR
                        Exit Sub
                    End If
                End If

			End With

		Catch ex As Exception
			' Any exception is reported through the ByRef error argument rather than rethrown. The
			' outputs keep whatever values they held.
			LocalTransientSolverError = SolveMod.SolverErrorEnum.RELIEF_VALVE_ITERATION_ERROR

		End Try

	End Sub
#End Region

	Friend Sub ClearSavedErrorMessages()

		' Clear all saved error messages (usually done after they are displayed.)

		NumSavedErrorMessages = 0
		' Count and array are cleared together, since display reads indexes 1 to
		' NumSavedErrorMessages.
		Erase SavedErrorMessages

	End Sub

	Friend Sub DisplaySavedErrorMessages_DEAD(ByRef List1 As ListBox)

		Dim i As Long

		' Messages are stored from index 1.
		For i = 1 To NumSavedErrorMessages


			List1.Items.Add("***" & LanguageObj.GetLangString(LangGroupEnum.langgroupGENERAL, "CRITICAL WARNING", "", "", "", "", "", "") & "*** " & SavedErrorMessages(i))
			' Changed from warning level 3 to warning level 5.
			FORMOutput.WarningLevel = 5

		Next

    End Sub

    Private Function GetMaxRate(ByRef Jct As Integer, ByRef OpeningOrClosing As Integer, ByRef PercentCv As Single) As Single

        Dim i As Integer
        Dim CVTemp As Single

        ' PercentCv is ByRef, so the caller's value is clamped to 0..100 as well.
        If PercentCv > 100 Then PercentCv = 100
        If PercentCv < 0 Then PercentCv = 0


        ' Returns 0 when OpeningOrClosing is neither 0 nor 1, or when LossType is neither ValveCv
        ' nor ValveKv.
        GetMaxRate = 0
        With JctObj(Jct).JReliefValve
            ' Get the maximum rate from the rate table, based on the valve opening
            ' Or Closing (Based on OpeningOrClosing ), and which has operating %CV
            ' data that brackets PercentCv.

            Select Case OpeningOrClosing
            '**************************************************************************
            Case 0
                ' Find the data point within the rate array that corresponds to the
                ' maximum rate for a given PercentCv.

                For i = 1 To .NumberofRateDataPoints
                    ' Searching from the highest PercentCv to the lowest PercentCv,
                    ' see if the PercentCv is in one of the bands of PercentCvs
                    ' (FromRatePercent to ToRatePercent).

                    If (PercentCv <= .FromRatePercent(i)) And (PercentCv >= .ToRatePercent(i)) Then
                        CVTemp = .MaxUserClosingRate(i)
                        Exit For
                    End If
                Next

                Select Case .LossType
                    '********************
                Case SolveMod.ValveLossTypeEnum.ValveCv
                    GetMaxRate = CVTemp
                    Exit Function

                    '********************
                Case SolveMod.ValveLossTypeEnum.ValveKv
                    ' Kv table rates are converted so the caller always receives a Cv-based rate.
                    GetMaxRate = Kv_To_Cv(CVTemp)
                    Exit Function

                End Select

                '********************************************************************************
            Case 1
                ' Find the data point within the rate array that corresponds to the
                ' maximum rate for a given PercentCv.
                For i = 1 To .NumberofRateDataPoints
                    ' Searching from the highest PercentCv to the lowest PercentCv,
                    ' see if the PercentCv is in one of the bands of PercentCvs
                    ' (FromRatePercent to ToRatePercent).

                    If (PercentCv <= .FromRatePercent(i)) And (PercentCv >= .ToRatePercent(i)) Then
                        CVTemp = .MaxUserOpeningRate(i)
                        Exit For
                    End If
                Next
                Select Case .LossType
                    '********************
                Case SolveMod.ValveLossTypeEnum.ValveCv
                    GetMaxRate = CVTemp
                    Exit Function

                    '********************
                Case SolveMod.ValveLossTypeEnum.ValveKv
                    GetMaxRate = Kv_To_Cv(CVTemp)
                    Exit Function

                End Select
            End Select

        End With

    End Function

    '******************************************************************************
    '*                                                                            *
    '* SUBROUTINE:          DISCHARGE                                             *
    '*                                                                            *
    '******************************************************************************
    '
    '   PURPOSE:  TO CALCULATE THE JUNCTION PRESSURE AND FLOW FOR DISCHARGE TO AN
    '             EXTERNAL POINT SUCH AS THE ATMOSPHERE. THE LOCAL LOSS IS HANDLED
    '             AS A LOSS BEFORE THE DISCHARGE SO THAT ONLY THE *'S TERMS CONTAIN
    '             THE EXIT PRESSURE.
    '
    '   LIMITATIONS OF USE: *'S*  ONLY FOR DISCHARGE TO A POINT AT EXT PRESSURE
    '                             EXIT VELOCITY IS NEGLIGIBLE
    '
    '      CALLED FROM: SOLVER
    '   SUBROUTINES NEEDED: ROOTFIND
    '
    '******************************************************************************
    '
    '  VARIABLES PASSED:
    '    TITLE  DESCRIPTION                  UNITS   USE        DATA TYPE
    '      JCT: JUNCTION NUMBER                       IN          A
    '    CDA: JUNCTION DISCHARGE CD X AREA    m2      IN          S
    '   FLOW: FLOW AT EXIT OF JUNCTION        m3/s    IN          S
    '   PRES: FLOW EXIT PRESSURE              PSIG    IN          S
    '************************************************************************
    Private Sub DischargeCalc(ByRef jct As Integer, ByRef CdA As Single,
                                                                ByRef FlowExitOld As Double,
                                                                ByRef ExitPressure As Single,
                                                                ByRef FlowExitNew As Double,
                                                                ByRef JctPressure As Double)

        Dim Modk As Double
        Dim a() As Single
        Dim Output As Single
        Dim SuctPress As Double
        Dim ModQ As Double
        Dim FindPositiveRoot As Boolean
        Dim FindNegativeRoot As Boolean

        ReDim a(4)

        Dim rootEnum As Common_Mod.rootEnum

        ' SumJct supplies ModQ and SuctPress such that junction pressure and exit flow satisfy P *
        ' ModQ = SuctPress - Q, as used at the end of this routine. ModQ must be nonzero.
        Call SumJct(jct, ModQ, SuctPress)


        If CdA > 0 Then

            '*****************************************************
            '
            '    If all the flow is going through the valve
            '    then the P is the Pressure at the exit of
            '    the valve.  However, if allowed to
            '    bypass the valve, if the valve at the exit is
            '    open, then the AREA has been reduced (because
            '    it has taken on a value between 0 and the actual
            '    area of the pipe.   Therefore if the pipe was
            '    at some value less than the pipe diameter, by
            '    scaling the k to that (or obviously the reverse
            '    if the valve if more open) the area will take
            '    on the actual valve area, not the pipe area
            '

            Modk = 2 * (CdA ^ 2) * JctObj(jct).rho / ModQ / 0.0002158399718807119
            a(2) = 1
            a(1) = Modk
            a(0) = Modk * (ExitPressure * ModQ - SuctPress)

            ' The sign of the previous flow picks the flow direction and the root sign to look
            ' for. The old flow also seeds FindRoot.
            If FlowExitOld >= 0 Then
                FindPositiveRoot = True
                FindNegativeRoot = False
            Else
                ' For reverse flow the leading coefficient is negated, giving -Q^2 = Modk*ModQ*(P
                ' - ExitPressure), so inflow puts the junction below the exit pressure.
                a(2) = -1
                FindPositiveRoot = False
                FindNegativeRoot = True
            End If

            rootEnum = FindRoot(a, 2, Output, CSng(FlowExitOld), FindPositiveRoot, FindNegativeRoot, True, 0.00001F)

            ' Check if Pressure is relatively near the exit pressure
            ' relative to zero.   If it isn't the type of broot was
            ' chosen, then choose the other root by reversing the
            ' root types.
            If (rootEnum < Common_Mod.rootEnum.ROOT_FIND_CONVERGED) Or (CSng((SuctPress - Output) / ModQ) > ExitPressure And FindNegativeRoot) Or (CSng((SuctPress - Output) / ModQ) < ExitPressure And FindPositiveRoot) Then
                ' Reverse the types of root finds
                FindPositiveRoot = Not FindPositiveRoot
                FindNegativeRoot = Not FindNegativeRoot
                rootEnum = FindRoot(a, 2, Output, CSng(FlowExitOld), FindPositiveRoot, FindNegativeRoot, True, 0.00001F)
            End If

            ' Still unconverged: switch to the other flow-direction equation and search negative,
            ' then positive roots.
            If rootEnum < Common_Mod.rootEnum.ROOT_FIND_CONVERGED Then

                a(2) = -a(2)

                FindPositiveRoot = False
                FindNegativeRoot = True
                rootEnum = FindRoot(a, 2, Output, CSng(FlowExitOld), FindPositiveRoot, FindNegativeRoot, True, 0.00001F)

                ' Check if Pressure is relatively near the exit pressure
                ' relative to zero.   If it isn't the type of broot was
                ' chosen, then choose the other root by reversing the
                ' root types.
                If (rootEnum < Common_Mod.rootEnum.ROOT_FIND_CONVERGED) Or (CSng((SuctPress - Output) / ModQ) > ExitPressure And FindNegativeRoot) Or (CSng((SuctPress - Output) / ModQ) < ExitPressure And FindPositiveRoot) Then
                    ' Reverse the types of root finds
                    FindPositiveRoot = Not FindPositiveRoot
                    FindNegativeRoot = Not FindNegativeRoot
                    rootEnum = FindRoot(a, 2, Output, CSng(FlowExitOld), FindPositiveRoot, FindNegativeRoot, True, 0.00001F)

                    ' After four attempts only a debug assertion fires. Release runs carry on with
                    ' Output as FindRoot left it.
                    If rootEnum < Common_Mod.rootEnum.ROOT_FIND_CONVERGED Then
                        Debug.Assert(False)
                    End If
                End If

            End If


            ' Set the Exit Flow into the FlowExitnew

            FlowExitNew = Output
            JctPressure = (SuctPress - FlowExitNew) / ModQ
        Else

            ' With no open area there is no discharge, and the pressure follows from continuity
            ' with zero flow.
            JctPressure = SuctPress / ModQ
            FlowExitNew = 0

        End If

    End Sub

	'**********************************************************************************
	'*                                                                                *
	'* SUBROUTINE:     InitializeAnimation                                            *
	'*                                                                                *
	'**********************************************************************************
	'
	'   Purpose:  This subroutine is to be called ONCE before running the transient animations.   It will be called
	'             during POrE after the transient solver parameters have been set.
	'
	'             It is pretty much a devised version of SolverTransient.  It calls the subroutine that updates
	'             all Pipes and Jcts, however, it does not call any of the subroutines that would solve for
	'             pressure and write any solver output
	'
	'   Calls:       SetupTransientInput
	'                IdentifyConnectorLinks
	'                CheckEventPipes
	'                UpdateAllPipesAndJcts
	'                UpdateEvents
	'**********************************************************************************

	Friend Sub InitializeAnimation()




		' Errors are trapped only in EXE mode with ErrorTrap set. Otherwise they surface where
		' raised.
		If (EXE_Mode) AndAlso (ErrorTrap) Then
			On Error GoTo ErrorsDuringTransient
		End If

		SetupTransientInput() 'By calling this with no arguments it is assumed values are not changed by data tables)

        ConnectorLinks = IdentifyConnectorLinks()

		' If the event pipes fail the check, nothing past this point is initialised.
		If Not CheckEventPipes() Then Exit Sub


		'   Check to see that config is OK.
		'    If there is no data at time=0 then some questions may not have a default value to go on, so
		'    filling with user values may not be possible

		'..........................................................................

		'     Initialize Variable G data table start index to 1.
		If ComponentData.SystemData.VariableGExists Then

			' Reset so the first Variable-G lookup in RunAnimationTransient searches from the
			' first row.
			ComponentData.SystemData.StartIndex = 1

		End If

        ' Brings every pipe and junction to step 0 before any event is applied.
        UpdateAllPipesAndJcts(0, 0)


		If EventsExist = True Then
            UpdateEvents(TransientStartTimeSeconds)
			' If events exist then update the pipes and jcts to those determined in calctime above for time=0

		End If
		Exit Sub

' Errors here are cleared and dropped: no flag is set and no message is shown, unlike in
' RunAnimationTransient.
ErrorsDuringTransient:
		Err.Number = 0

		Exit Sub


	End Sub

	''' <summary>
	''' ' The purpose of this subroutine is to make one step in a transient animation
	''' ' The variable CurrentStep is the current time step that the animate wants.
	''' Don't ever change part of the step no matter what substeps are required. 
	''' </summary>
	Friend Sub RunAnimationTransient(ByRef CurrentStep As Long,  ByRef ErrorFlag As Boolean)

        ' This local and the CurrentStep parameter hide the module-level CurrentTime and
        ' CurrentStep, which this routine never updates.
        Dim CurrentTime As Single
        Dim msg As String
        Dim TransientStartError As Boolean

        If (EXE_Mode) AndAlso (ErrorTrap) Then
            On Error GoTo ErrorsDuringTransient
        End If

        ErrorFlag = False

        '********************************************************************************
        CurrentTime = TransientStartTimeSeconds + CurrentStep * DeltaTimeSingleStep

        If ComponentData.SystemData.VariableGExists Then

            ' The table value is scaled by 32.17404 before it is stored in G. StartIndex is passed
            ' as the table search position.
            G = ComponentData.SystemData.VariableGTable.GetInterpolatedValue(CurrentTime, 1, True, False, ComponentData.SystemData.StartIndex) * 32.17404

        End If


        ' The solve runs before the pipe, junction and event updates, so events set at this time
        ' act on the next step.
        Call SolverTransient(CurrentTime, CurrentStep)

        ' During the animation, CurrentStep will be iterated. 
        UpdateAllPipesAndJcts(CurrentStep, CurrentTime)


        ' If events exist then update the states of flow controls and emergency system valves
		' based on current event settings.
		If EventsExist = True Then

			Call UpdateEvents( CurrentTime)

		End If

        ' Solver errors flagged in TransientSolverError end in the same handler as trapped
        ' exceptions.
        If TransientSolverError <> SolverErrorEnum.NO_ERROR Then

            GoTo ErrorsDuringTransient

        End If


        Exit Sub
ErrorsDuringTransient:

		ErrorFlag = True

		msg = "Error occurred while running Transient Solver." & vbCrLf
		' The text always comes from TransientSolverError, even when a trapped exception led here.
		msg = msg & GetErrorMessage(TransientSolverError)


		Call ShowMessage(msg, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, FORMSolutionProgress)

    End Sub

	''' <summary>
	''' Returns 1 when there is no integral check valve or no pressure-control mode. Otherwise it
	''' returns the result of the check below.
	''' </summary>
	Private Function PumpSpeedControlledPumpWithClosedCheckValve( ByRef jct As Integer,
																 ByRef ControlPressure As Double,
																 ByRef cp1 As Double) As Single

		Dim PumpExitPressure As Double
		Dim PumpDP As Double
		Dim NeededRise As Double

		PumpSpeedControlledPumpWithClosedCheckValve = 1


		With JctObj(jct).JPump

			If .IntegralCheckValve = True Then

				If .IsControlSuctionPressurePump = True Then


					PumpExitPressure = cp1

					' Suction control gives 1 when ControlIfExceeded is 0 or cp1 less the
					' hydrostatic term is above the control pressure. Otherwise it gives 0.
					If .ControlIfExceeded = 0 Or (PumpExitPressure - DP_JctHydro(jct) > ControlPressure) Then
						PumpSpeedControlledPumpWithClosedCheckValve = 1
					Else

						PumpSpeedControlledPumpWithClosedCheckValve = 0

					End If

				ElseIf .IsControlDischargePressurePump = True Then


					PumpDP = PumpDPTransient(jct, 0)

					PumpExitPressure = cp1


					' The pressure rise the pump must add to cp1,
					' with the hydrostatic term, to reach the control pressure.
					NeededRise = ControlPressure - PumpExitPressure + DP_JctHydro(jct)


					' No positive pump rise, or a negative needed rise, gives 0.
					If PumpDP > 0 And NeededRise >= 0 Then

						' Result = Sqrt(needed rise / PumpDPTransient(jct, 0)). For example, a
						' need of 25 against 100 gives 0.5.
						PumpSpeedControlledPumpWithClosedCheckValve = (NeededRise / PumpDP) ^ 0.5

					Else
						PumpSpeedControlledPumpWithClosedCheckValve = 0
					End If
				End If


			End If


		End With

	End Function

	'   Description:
	' In the case of a control valve in a closed loop with no local losses, determine if the control
	' valve can control the system when it open 100%.   For example it may not be able to control
	' when:

	' 1. During a loss of flow accident, when the pump changes states from on to off.
	' 2. After all the coolant has been displaced in the pipe by steam, if the coolant level control has hit
	'    the bottom and is kept open.
	'
	'  Return Function Value:
	'
	'   True = Valve can control the system pressure
	'   False = Valve cannot control the system pressure when Cv = MaxCv
	'
	'   Calculation:
	'
	'   The numerical solution may not always converge. This procedure solves for the mass flow
	'   rate of the steady state problem for combination control valve & constant level large vessel junctions, given
	'   the pressure in the large vessel junctions.   It then solves for the pressure drop at this high flow rate,
	'   from the inlet to the constant-level large vessel junction, through the control valve (which is fully open and
	'   dF is considered) [= MaxCF * MaxCv] and the pipe to the constant-level
	'   large vessel junction. The control valve will not be able to control flow if this high flow rate causes
	'   the pressure drop through the external pipe to exceed the pressure drop through the valve and pipe.
	'   This assumes that the pressure drop through the valve and external pipe is equal to the following expression:
	'
	'       dP = W^2/(dF^2*MaxCF^2*MaxCv^2*dens*(0.01603 lbm/ft^2-sec-psi^w))      (from Wylie & Streeter analysis)
	'
	'   where,
	'       W = combined flow rate through external pipe and valve
	'       dF = Sqrt(Jct Dc Factor)
	'       MaxCF = scalar conversion factor set by user (used in trying to control stagnation)
	'       MaxCv = maximum Cv of control valve (stored in Transient Variable structure)
	'       0.01603 lbm/ft^2-sec-psi ^w = conversion factor (w depends on units used to specify Cv)


	Private Function ControlValveCanControl(ByRef jct As Integer,
											ByRef ControlPressure As Double,
											ByRef MaxCv As Single,
											ByRef LocalValveType As Integer,
											ByRef LocalStagnation As Integer) As Boolean

        Dim cp As Double
        Dim fm As Double
		Dim EtaBlocked As Double
		Dim HeadGen1 As Double
		Dim HfIDBlocked1 As Double
		Dim Cv As Single
		Dim dP As Single
		Dim dPLossesThroughPipeAndValve As Double
		Dim JctFrictionCoef As Single

		Dim PipeSection1 As Integer
		Dim PipeSection2 As Integer
        Dim pipeNode1 As Long
		Dim pipeNode2 As Long


		Dim cd1 As Double
		Dim cm1 As Double
		Dim cd2 As Double
		Dim cm2 As Double

        ' The UpdateData and CalcLocalLosses calls below write the New values at both connecting
        ' nodes. Pressure, both flows and VV at those two nodes are saved here and restored at the
        ' end, so the test leaves them as found.
        Dim m1HoldingPressure(2) As Double
		Dim m1HoldingFlowUpSec(2) As Double
		Dim m1HoldingFlowDnSec(2) As Double
		Dim m1HoldingVVSec(2) As Double


		Call GetConnectingPipeSectionNums(jct, PipeSection1, pipeNode1, PipeSection2, pipeNode2)


		'   Get characteristic constants.

		Call GetCharacteristicConstants(PipeSection1, pipeNode1, PipeSection2, pipeNode2, cd1, cm1, cd2, cm2)

		With PipeObj(PipeSection1)
			m1HoldingPressure(1) = .PStagSecNew(pipeNode1)
			m1HoldingFlowUpSec(1) = .FlowUpSecNew(pipeNode1)
			m1HoldingFlowDnSec(1) = .FlowDnSecNew(pipeNode1)
			m1HoldingVVSec(1) = .VVSecNew(pipeNode1)


		End With

		With PipeObj(PipeSection2)
			m1HoldingPressure(2) = .PStagSecNew(pipeNode2)
			m1HoldingFlowUpSec(2) = .FlowUpSecNew(pipeNode2)
			m1HoldingFlowDnSec(2) = .FlowDnSecNew(pipeNode2)
			m1HoldingVVSec(2) = .VVSecNew(pipeNode2)
		End With

		With JctObj(jct).JControlValve

			' The test is always made at MaxCv, the fully open valve, not at the current opening.
			Cv = MaxCv

			If Cv <> 0 Then

				' The valve is partially open:


				Select Case LocalValveType

					' Type 0 fixes the control pressure on PipeSection2 and carries the resulting
					' flow into PipeSection1. Type 1 does the reverse.
					Case 0

						Call UpdateData_KnownPressure(jct, ControlPressure, False, PipeSection2)
						If LocalStagnation = 1 Then
							With PipeObj(PipeSection2)
                                ' Find BN Solution to see if stagnation happens otherwise assume infinite Cv.
                                If Math.Abs(.BM(0) ^ 2) > Math.Abs((.CM(0) - ControlPressure) * JctObj(jct).JControlValve.StaticMultiplier * 4) Then

                                    CalcLocalLosses(jct, ControlPressure, PipeSection2)
                                End If

							End With

						End If


						' Note the upstream branches have the opposite sign, so the control valves flow is minus.
                        fm = PipeObj(PipeSection2).FlowUpSecNew(pipeNode2)

                        Call UpdateData_KnownFlow(jct, fm, False, PipeSection1)


					Case 1
						' Constant press sides of the valve is connected the pipe sections sidejunction
                        Call UpdateData_KnownPressure(jct, ControlPressure, False, PipeSection1)


                        If LocalStagnation = 1 Then

							Call CalcLocalLosses(jct, ControlPressure, PipeSection1)


						End If

                        ' Backflow Pressure Conditions, no suction.
                        fm = PipeObj(PipeSection1).FlowDnSecNew(pipeNode1)

                        Call UpdateData_KnownFlow(jct, fm, False, PipeSection2)


				End Select

				' Get the  pressure loss for just the valve and control pipe.

				If Cv > 0 Then
					' Loss through the fully open valve, growing as fm^2 / Cv^2.
					dPLossesThroughPipeAndValve = (fm ^ 2) / (Cv ^ 2) / (JctObj(jct).rho * 62.375) / 4.964028560100001E-06
				Else

					dPLossesThroughPipeAndValve = 0
				End If

                ' Pressure difference available across the junction once the hydrostatic term is
                ' added to the downstream side.
                dP = PipeObj(PipeSection1).PStagSecNew(pipeNode1) - (PipeObj(PipeSection2).PStagSecNew(pipeNode2) + DP_JctHydro(jct))



				' If there is negative flow in the pipe and valve above plus
				' there is no local loss through the control pipe and the valve, then
				' return false (the valve can't control pressure because there is
				' a large backflow).

				' If the pressure difference between the two pipes connected to the
				' valve, is greater than the losses though the pipe and valve, then
				' the maximum through a "wide open valve" is greater than dPLossesThroughPipeAndValve.

				If dP < dPLossesThroughPipeAndValve Or fm < 0 Then
					ControlValveCanControl = False
				Else
					ControlValveCanControl = True

				End If

			Else

				' A zero MaxCv is tested as a shut valve. Zero flow is imposed, and control is
				' judged by which side of the control pressure the other pipe lies.
				fm = 0

				Select Case LocalValveType

					Case 0

                        Call UpdateData_KnownFlow(jct, fm, False, PipeSection1)

						' Note the upstream branches have the opposite sign, so the control valves flow is minus.

                        If PipeObj(PipeSection2).PStagSecNew(pipeNode2) < (ControlPressure) Then

							ControlValveCanControl = True

						Else

							ControlValveCanControl = False

						End If

					Case 1

                        Call UpdateData_KnownFlow(jct, fm, False, PipeSection2)
                        If PipeObj(PipeSection1).PStagSecNew(pipeNode1) > ControlPressure Then
							ControlValveCanControl = True

						Else

							ControlValveCanControl = False

						End If

				End Select

			End If

		End With

		' Restore flows and pressure

		With PipeObj(PipeSection1)
            .PStagSecNew(pipeNode1) = m1HoldingPressure(1)
            .FlowUpSecNew(pipeNode1) = m1HoldingFlowUpSec(1)
            .FlowDnSecNew(pipeNode1) = m1HoldingFlowDnSec(1)
            .VVSecNew(pipeNode1) = m1HoldingVVSec(1)


		End With

		With PipeObj(PipeSection2)
            .PStagSecNew(pipeNode2) = m1HoldingPressure(2)
            .FlowUpSecNew(pipeNode2) = m1HoldingFlowUpSec(2)
            .FlowDnSecNew(pipeNode2) = m1HoldingFlowDnSec(2)
            .VVSecNew(pipeNode2) = m1HoldingVVSec(2)
        End With

	End Function

#Region "Debugging Calculations"

	''' <summary>
	''' Calculates energy to the oncly the one inlet channel in the jct exit sytem
	''' Energy does not yet have pressure head and is yet to be determined being used.
	''' </summary>
	Friend Sub dbgCalcAndWriteEnergy(ByRef CurrentTime As Single, Optional ByRef CreateFile As Boolean = False)
		' Outputs the energy files for verification work.
		If EXE_Mode Then Exit Sub
		Dim i As Integer
		Dim j As Long
		Dim Area As Single
		Dim EnergyPressure As Single
		Dim EnergyKinetic As Single
		Dim PV As Single
		Dim FC As Single
		Dim FileOfInterest As String
		Dim PipeVolume As Single
		Dim FileNum As Integer
		Dim FirstTime As Boolean
		Dim VelUp As Single
		Dim VelDn As Single
		Dim EnergyPressure1 As Single
		Dim EnergyKinetic1 As Single
		' CreateFile truncates the file. Otherwise one row is appended per call, and the file is
		' closed each time.
		FileOfInterest = CommonFiles.BuildFilePath("energy.txt", 7, 0)
		FileNum = FreeFile()
		If CreateFile = True Then

			FileOpen(FileNum, FileOfInterest, OpenMode.Output)

		Else

			FileOpen(FileNum, FileOfInterest, OpenMode.Append)
		End If

		EnergyKinetic = 0
		EnergyPressure = 0


		' Pipes 1 to 3 are totalled apart from pipes 4 and up, and each group gives its own three
		' columns.
		For i = 1 To 3

			With PipeObj(i)

				' PipeVolume is the whole pipe's length times area, and it is applied at every node.
				PipeVolume = .LengthTotalFeet * .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced)
				' go over all the pipe sections
				For j = 0 To .NSections

					Select Case j

						' End nodes carry half weight in the pressure sum and have velocity on one
						' side only.
						Case 0
							VelUp = 0
							VelDn = .FlowDnSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
							' EnergyPressure accumulates the pressure term, and EnergyKinetic below takes
							' the velocity term.
							EnergyPressure = EnergyPressure + .PStagSecNew(j) * PipeVolume / 2 / 0.0002158399718807119
						Case .NSections
							VelUp = .FlowUpSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
							VelDn = 0
							EnergyPressure = EnergyPressure + .PStagSecNew(j) * PipeVolume / 2 / 0.0002158399718807119

						Case Else
							VelUp = .FlowUpSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
							VelDn = .FlowDnSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
							EnergyPressure = EnergyPressure + .PStagSecNew(j) * PipeVolume / 0.0002158399718807119

					End Select
					EnergyKinetic = EnergyKinetic + 0.5 * .rho * PipeVolume / 2 * (VelUp ^ 2 + VelDn ^ 2)
				Next

			End With

		Next

		EnergyKinetic1 = 0
		EnergyPressure1 = 0


		For i = 4 To GlobalDeclarations.MaxPipeIndex
			With PipeObj(i)

				PipeVolume = .LengthTotalFeet * .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced)
				' go over all the pipe sections
				For j = 0 To .NSections
					Select Case j
						Case 0
                            VelUp = 0
                            VelDn = .FlowDnSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
                            EnergyPressure1 = EnergyPressure1 + .PStagSecNew(j) * PipeVolume / 2 / 0.0002158399718807119
                        Case .NSections
                            VelUp = .FlowUpSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
                            VelDn = 0
                            EnergyPressure1 = EnergyPressure1 + .PStagSecNew(j) * PipeVolume / 2 / 0.0002158399718807119

                        Case Else
                            VelUp = .FlowUpSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
                            VelDn = .FlowDnSecNew(j) / .Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) / .rho
                            EnergyPressure1 = EnergyPressure1 + .PStagSecNew(j) * PipeVolume / 0.0002158399718807119

                    End Select
					EnergyKinetic1 = EnergyKinetic1 + 0.5 * .rho * PipeVolume / 2 * (VelUp ^ 2 + VelDn ^ 2)
				Next

			End With

		Next

        ' Columns are time, EnergyKinetic, EnergyPressure and their sum, then the same three for pipes 4
        ' and up.
        PrintLine(FileNum, CurrentTime & vbTab & EnergyKinetic & vbTab & EnergyPressure & vbTab & EnergyPressure + EnergyKinetic & vbTab & EnergyKinetic1 & vbTab & EnergyPressure1 & vbTab & EnergyPressure1 + EnergyKinetic1)

        FileClose(FileNum)

	End Sub

#End Region

    ''' <summary>
    ''' Returns a root of x^2 + B*x + c = 0, preferring a positive one.
    ''' </summary>
    Private Function PressureCalcDGCM(ByRef B As Double, ByRef c As Double, ByRef vp As Double) As Double

        Dim Ratio As Double
        Dim RootTerm As Double

        Select Case 1

            Case 0
                If B <> 0 Then
                    Ratio = 4 * Math.Abs(c) / B ^ 2
                    If Math.Abs(Ratio) <= 0.0001 Then
                        If B < 0 Then
                            PressureCalcDGCM = -B + c / B
                        Else
                            PressureCalcDGCM = -c / B
                        End If
                    Else
                        If B < 0 Then
                            PressureCalcDGCM = -B / 2 * (1 + CommonNumbers.Sqrt(1 - 4 * c / B ^ 2))
                        Else
                            PressureCalcDGCM = -B / 2 * (1 - CommonNumbers.Sqrt(1 - 4 * c / B ^ 2))
                        End If
                    End If
                Else
                    If c < 0 Then
                        PressureCalcDGCM = CommonNumbers.Sqrt(-c)
                    Else
                        PressureCalcDGCM = vp + 0.0001
                    End If
                End If

            Case 1
                ' This form avoids subtracting two close numbers. The other root is c / RootTerm.
                RootTerm = -0.5 * (B + CommonNumbers.Sign(B, True) * CommonNumbers.Sqrt(B ^ 2 - 4 * c))
                If RootTerm > 0 Then
                    PressureCalcDGCM = RootTerm
                ElseIf RootTerm / c > 0 Then
                    PressureCalcDGCM = c / RootTerm
                Else
                    ' With neither root positive, the small-c approximations of the large root (-B
                    ' + c/B) or the small root (-c/B) are used, chosen by the sign of B.
                    If B < 0 Then
                        PressureCalcDGCM = -B + c / B
                    Else
                        PressureCalcDGCM = -c / B
                    End If
                End If

        End Select

    End Function


End Module
