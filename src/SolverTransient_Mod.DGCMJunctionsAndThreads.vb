' These routines support the transient solver at pipe junctions under the DGCM cavitation model,
' and they also run per-step pipe work in parallel and maintain gas bubble bookkeeping. Junction
' routines read characteristic constants and old-step section state from PipeObj and JctObj. They
' solve a junction pressure through PressureCalcDGCM, derive section flows with MP/MM, and write
' new pressures, flows and VVSecNew back into the adjoining pipe sections. JctCalcLosslessDGCM
' writes pressures and flows first and then calls UpdateVV_DGCM, which depends on those new
' values. The threaded methods fan work out to the thread pool and block until every worker's
' event is signalled.
Option Strict Off
Option Explicit On

Imports Numerics = System.Numerics
Imports DevExpress.XtraTreeList.Columns
Imports System.Windows.Forms
Imports DevExpress.XtraSplashScreen
Imports System.Threading
Imports System.Math
Imports System.Reflection
Imports DevExpress.XtraEditors
Imports System.Linq

Partial Module SolverTransient_Mod

	Friend Property UseThreads As Boolean
	''' <summary>
	''' Must be assigned before PipeCalcWithThreads or PipeTransientUpdate run:
	''' PipeAndSectionStarts/Ends are indexed per configured thread, and pipeLists gets one worker
	''' per entry.
	''' </summary>
	Friend Property PipeAndSections As PipeAndSectionTable


	''' <summary>
	''' Searches for the flow at which ValveCalcKnownFLowDGCM reproduces the given Cv, returning it
	''' through mDotTest. DejaVu reports the outcome: it becomes -1 after a lossless hand-off,
	''' otherwise it goes up by 2 on a poor non-converged result and by 1 in every other case. Cv
	''' must be nonzero because the error test divides by it.
	''' </summary>
	Private Sub NearZeroFlowHelper(ByRef jct As Long, ByRef Pu As Double, ByRef Pd As Double,
								   ByRef Cv As Double, ByRef mDotLossless As Double,
								   ByRef DejaVu As Double, Optional ByRef mDotTest As Double = 0.0)


		Dim MaxIterations As Integer = 100
		Dim loopCounter As Integer
		Dim mDot_New As Double
		Dim MaxError As Double = 0.0001

		Dim k As Double
		Dim BracketWidth As Double, UpperBound As Double
		Dim LowerBound As Double ' NZM - bounding and center points
		Dim Cv_New As Double

		Dim phi As Double = 1.6180339887
		LowerBound = 0.0
		UpperBound = mDotLossless * 5.0
		BracketWidth = UpperBound - LowerBound
		mDotTest = mDotLossless / phi
		' Golden-section search on trial flow between the lower bound LowerBound (starts at 0) and
		' UpperBound (starts at five times the lossless flow). With mDotLossless = 10 the bracket
		' is 0..50 and the first trial is 10 / 1.618 = 6.18.
		For loopCounter = 1 To MaxIterations

			ValveCalcKnownFLowDGCM(jct, mDotTest, 0.0, Pu, 0.0, Pd, Cv_New, False, 0.0)

			' Stops when the relative Cv mismatch falls below 1e-4, e.g. Cv = 2.0 and Cv_New =
			' 2.0001 gives 5e-5.
			If Math.Abs(Cv_New - Cv) / Math.Abs(Cv) < MaxError Then
				Exit For

			ElseIf (Cv_New > Cv Or Cv_New < 0.0) Then
				UpperBound = mDotTest
			Else
				LowerBound = mDotTest
			End If
			BracketWidth = UpperBound - LowerBound
			' The next trial sits 0.618 of the way into the narrowed bracket. Example: bracket
			' 0..50, first trial 6.18; if Cv_New > Cv, the upper bound becomes 6.18 and the next
			' trial is 6.18 / 1.618 = 3.82.
			mDotTest = LowerBound + BracketWidth / phi
			' When the trial has collapsed onto the lossless flow, the junction is solved by
			' JctCalcLosslessDGCM with mid-flow averaging instead. mDotTest is passed ByRef as
			' MidFlow, so the caller receives the averaged section flow.
			If Math.Abs(mDotLossless - mDotTest) <= 1.0E-12 Then
				JctCalcLosslessDGCM(jct, True, mDotTest)

				DejaVu = -1.0
				Exit Sub
			End If
		Next

		' loopCounter only exceeds MaxIterations when the loop ran out without Exit For.
		If loopCounter > MaxIterations And Math.Abs(Cv_New - Cv) / Math.Abs(Cv) > 0.05 And Math.Abs(Pu - Pd) > 0.000001 Then
			DejaVu += 2
		Else

			DejaVu += 1
		End If

	End Sub

	''' <summary>
	''' Only acts under DGCM when VVSecNew is zero or negative. It iterates on the section pressure
	''' until the continuity-integrated VVSecNew matches RTM / (P - vp). It then recomputes VVSecNew
	''' and both section flows from the resulting pressure.
	''' </summary>
	Private Sub NegVvCorrection(ByRef VVSecNew As Double,
								ByRef Pipe As Integer,
								ByRef nSec As Long,
								ByRef P_New As Double,
								ByRef FlowUpNew As Double,
								ByRef FlowDnNew As Double,
								Optional ByRef DnPipe As Integer = 0,
								Optional ByRef nSecDown As Long = 0)


		Dim MaxIterations As Integer = 100
		Dim loopCounter As Integer
		Dim f_P As Double
		Dim P_New_old As Double
		Dim dFdP As Double
		Dim MaxError As Double = 0.00000001
		Dim f_P_Converged As Boolean
		Dim rho As Single

		Dim CP1 As Double
		Dim CM2 As Double
		Dim BP1 As Double
		Dim BM2 As Double
		Dim RTM As Double


		If ActiveCavitationModel <> cavitationModelEnum.cavitationModelDGCM Then
			Exit Sub
		End If

		If VVSecNew > 0.0 Then
			Exit Sub
		End If

		' DnPipe = 0 marks a section within one pipe, so both characteristics come from that
		' section. Otherwise the two adjoining sections' RTM values are averaged, e.g. 2 and 4
		' give 3.
		If (DnPipe = 0) Then
			GetCharacteristicConstants(Pipe, nSec, Pipe, nSec, CP1, CM2, BP1, BM2)
			RTM = PipeObj(Pipe).RTM(nSec)
		Else
			GetCharacteristicConstants(Pipe, nSec, DnPipe, nSecDown, CP1, CM2, BP1, BM2)
			RTM = (PipeObj(Pipe).RTM(nSec) + PipeObj(DnPipe).RTM(nSecDown)) / 2.0
		End If

		f_P_Converged = False

		P_New_old = P_New

		With PipeObj(Pipe)
			For loopCounter = 1 To MaxIterations
				FlowUpNew = (CP1 - P_New_old) / BP1
				FlowDnNew = (P_New_old - CM2) / BM2

				' f_P is the continuity-integrated VVSecNew minus RTM / (P - vp). Its root is the
				' pressure at which both expressions agree.
				f_P = .VVSecOld(nSec, True) + (PSI * (FlowDnNew - FlowUpNew) + (1 - PSI) * (.FlowDnSecOld(nSec) - .FlowUpSecOld(nSec))) * DeltaTime / .rho - RTM / (P_New_old - .vp(1))
				' The slope uses only the flow terms, whose derivative with respect to P is -1/BP1
				' and 1/BM2. The RTM term's slope is not included, so each step is a simplified
				' Newton update.
				dFdP = PSI * DeltaTime * (BM2 + BP1) / (BM2 * BP1 * .rho)


				If Abs(f_P) < MaxError Then
					f_P_Converged = True
					Exit For
				End If

				' If the slope is zero the pressure never moves and the loop runs its full 100
				' passes without converging.
				If Not (dFdP = 0) Then P_New_old -= f_P / dFdP
			Next
		End With

		' The iterated pressure is adopted only if the iteration converged.
		' Otherwise P_New keeps its incoming value.
		If f_P_Converged Then
			P_New = P_New_old
		End If

		' Runs whether or not the iteration converged. P_New must exceed vp(1) for a positive
		' result.
		VVSecNew = RTM / (P_New - PipeObj(Pipe).vp(1))

		FlowUpNew = (CP1 - P_New) / BP1
		FlowDnNew = (P_New - CM2) / BM2

	End Sub

	''' <summary>
	''' For each connected pipe, the section adjoining the junction gets a new VVSecNew by one of
	''' three rules. If the pressure crossed below vp(1) during this step, only the part of the step
	''' after the crossing is integrated. If the stagnation pressure is above vp(1), RTM / (PStag -
	''' vp) is used. Otherwise the PSI-weighted continuity balance is integrated over the full step.
	''' </summary>
	Private Sub UpdateVV_DGCM(ByRef jct As Integer)

		Dim PipeUp As Integer
		Dim DnPipe As Integer
		Dim UpPipeSec As Long
		Dim DnPipeSec As Long
		Dim dPdT As Double

		GetConnectingPipeSectionNums(jct, PipeUp, UpPipeSec, DnPipe, DnPipeSec)

		If Not (PipeUp = 0) Then
			With PipeObj(PipeUp)
				'Calculate first VVSecNew using PUnstead / known RTM value
				If (.PInteriorNew(UpPipeSec) < .vp(1) And .PInteriorOld(UpPipeSec) > .vp(1) And .PStagSecNew(UpPipeSec) < 10 * .vp(1)) Then
					' Linear interpolation gives the time spent below vp(1). Example: vp = 2, old
					' = 6, new = 0 gives (2 - 0) / (6 - 0) = 1/3 of DeltaTime.
					dPdT = (.vp(1) - .PInteriorNew(UpPipeSec)) / (.PInteriorOld(UpPipeSec) - .PInteriorNew(UpPipeSec)) * DeltaTime
					.VVSecNew(UpPipeSec) = .VVSecOld(UpPipeSec, True) + dPdT * PSI / .rho * (.FlowDnSecNew(UpPipeSec) - .FlowUpSecNew(UpPipeSec))
				Else
					If (.PStagSecNew(UpPipeSec) > .vp(1)) Then
						.VVSecNew(UpPipeSec) = .RTM(UpPipeSec) / (.PStagSecNew(UpPipeSec) - .vp(1))
					Else
						.VVSecNew(UpPipeSec) = .VVSecOld(UpPipeSec, True) + (PSI * (.FlowDnSecNew(UpPipeSec) - .FlowUpSecNew(UpPipeSec)) + (1 - PSI) * (.FlowDnSecOld(UpPipeSec) - .FlowUpSecOld(UpPipeSec))) * DeltaTime / .rho
					End If
				End If

				' A negative integrated value falls back to the RTM form using the current
				' stagnation pressure.
				If .VVSecNew(UpPipeSec) < 0.0 Then
					.VVSecNew(UpPipeSec) = .RTM(UpPipeSec) / (.PStagSecNew(UpPipeSec) - .vp(1))
				End If

			End With
		End If

		If Not (DnPipe = 0) Then
			'Down Pipe
			With PipeObj(DnPipe)
				' The same three-way rule and negative fallback are applied to the downstream
				' pipe's section.
				If (.PInteriorNew(DnPipeSec) < .vp(1) And .PInteriorOld(DnPipeSec) > .vp(1) And .PStagSecNew(DnPipeSec) < 10 * .vp(1)) Then
					dPdT = (.vp(1) - .PInteriorNew(DnPipeSec)) / (.PInteriorOld(DnPipeSec) - .PInteriorNew(DnPipeSec)) * DeltaTime
					.VVSecNew(DnPipeSec) = .VVSecOld(DnPipeSec, True) + dPdT * PSI / .rho * (.FlowDnSecNew(DnPipeSec) - .FlowUpSecNew(DnPipeSec))
				Else
					If (.PStagSecNew(DnPipeSec) > .vp(1)) Then
						.VVSecNew(DnPipeSec) = .RTM(DnPipeSec) / (.PStagSecNew(DnPipeSec) - .vp(1))
					Else
						.VVSecNew(DnPipeSec) = .VVSecOld(DnPipeSec, True) + (PSI * (.FlowDnSecNew(DnPipeSec) - .FlowUpSecNew(DnPipeSec)) + (1 - PSI) * (.FlowDnSecOld(DnPipeSec) - .FlowUpSecOld(DnPipeSec))) * DeltaTime / .rho
					End If
				End If
				If .VVSecNew(DnPipeSec) < 0.0 Then
					.VVSecNew(DnPipeSec) = .RTM(DnPipeSec) / (.PStagSecNew(DnPipeSec) - .vp(1))
				End If
			End With
		End If

	End Sub

	''' <summary>
	''' Adds VVSecOld at the junction-side section of every pipe listed on the junction, for pipes 1
	''' to NumberOfPipes. The function name serves as the accumulator, so a junction with no pipes
	''' returns 0.
	''' </summary>
	Private Function SumVVSecOld(ByRef jct As Integer) As Double

		Dim Pipe As Integer

		For I As Integer = 1 To JctObj(jct).NumberOfPipes
			Pipe = JctObj(jct).PipeIndex(I)
			SumVVSecOld += PipeObj(Pipe).VVSecOld(GetPipeSectionAtEnd(jct, Pipe, -1), True)

		Next

		Return SumVVSecOld

	End Function

	''' <summary>
	''' Solves a two-pipe junction from the characteristics plus the head loss from DP_JctHydro,
	''' then writes pressure, flows and VVSecNew into both adjoining sections. MidFlow returns the
	''' average of the two section flows. With Up_Dn_MidFlow the inner faces carry MidFlow and each
	''' section holds the full NewVV; otherwise the inner flows equal the outer ones and NewVV is
	''' split in half.
	''' </summary>
	Private Sub JctCalcLosslessDGCM(ByRef jct As Integer, Optional ByVal Up_Dn_MidFlow As Boolean = False, Optional ByRef MidFlow As Double = 1.0)


		'******NOTES:****************
		'ActiveCavitationModel DGCM:
		'  * Can handle down section = 0
		'  * Mid flow updating with average

		Dim PipeUp As Integer
		Dim CrossUp As Long
		Dim PipeDn As Integer
		Dim CrossDn As Long

		Dim CPUp As Double
		Dim CMDn As Double
		Dim BUp As Double
		Dim BDn As Double

		Dim BVUp As Double
		Dim BVDn As Double

		Dim dPdT As Double
		Dim PressCoeff_B As Double
		Dim PressCoeff_A As Double
		Dim PTestUp As Double
		Dim PStagOldAvg As Double
		Dim P As Double
		Dim PInteriorOldAvg As Double
		Dim OldVV As Double
		Dim NewVV As Double
		Dim RTMSum As Double
		Dim oldFlowUp As Double
		Dim oldFlowDn As Double
		Dim newFlowUp As Double
		Dim newFlowDn As Double
		Dim vaporPressure As Double
		Dim jctRho As Single
		Dim pOpenJctDeltaP As Double


		If Not (ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM) Then

#If DEBUG Then
			Debug.Assert(False)
#End If
			Exit Sub

		End If


		GetConnectingPipeSectionNums(jct, PipeUp, CrossUp, PipeDn, CrossDn)
		GetCharacteristicConstants(PipeUp, CrossUp, PipeDn, CrossDn, CPUp, CMDn, BUp, BDn)

		' With no downstream pipe, VVSecNew comes from the existing stagnation pressure. The
		' downstream face flow is obtained by rearranging the PSI-weighted continuity equation,
		' which requires PSI to be nonzero.
		If (PipeDn = 0) Then
			'***  If Down pipe is not defined
			With PipeObj(PipeUp)

				.VVSecNew(CrossUp) = .RTM(CrossUp) / (.PStagSecNew(CrossUp) - .vp(1))

				.FlowUpSecNew(CrossUp) = MP(.PStagSecNew(CrossUp), PipeUp, CrossUp, False, 0.0)

				.FlowDnSecNew(CrossUp) = .FlowUpSecNew(CrossUp) + (.VVSecNew(CrossUp) - .VVSecOld(CrossUp, True)) * .rho / DeltaTime + (1 - PSI) / PSI * (.FlowDnSecOld(CrossUp) - .FlowUpSecOld(CrossUp))

				MidFlow = .FlowDnSecNew(CrossUp)


			End With

		Else
			'*****IF DOWN PIPE IS PRESENT

			BVUp = 1.0 / (BUp + BDn)

			With JctObj(jct)

				vaporPressure = .VaporPressure
				jctRho = .rho

				'Head Losses
				pOpenJctDeltaP = SolveMod.DP_JctHydro(jct)

			End With

			' Averaged when each section will receive the full NewVV, summed when NewVV will later
			' be halved. Example: 0.2 and 0.4 give 0.3 per section either way at the start.
			If Up_Dn_MidFlow = True Then

				OldVV = (PipeObj(PipeUp).VVSecOld(CrossUp, True) + PipeObj(PipeDn).VVSecOld(CrossDn, True)) / 2.0

			Else

				OldVV = PipeObj(PipeUp).VVSecOld(CrossUp, True) + PipeObj(PipeDn).VVSecOld(CrossDn, True)

			End If

			RTMSum = PipeObj(PipeUp).RTM(CrossUp) + PipeObj(PipeDn).RTM(CrossDn)

			oldFlowUp = PipeObj(PipeUp).FlowUpSecOld(CrossUp)
			oldFlowDn = PipeObj(PipeDn).FlowDnSecOld(CrossDn)

			' Adding pOpenJctDeltaP to the downstream values refers them to the upstream side
			' before averaging. This matches how downstream pressures are later written as the
			' upstream value plus pOpenJctDeltaP.
			PInteriorOldAvg = CommonNumbers.Avg_D(PipeObj(PipeUp).PInteriorOld(CrossUp), PipeObj(PipeDn).PInteriorOld(CrossDn) + pOpenJctDeltaP)
			PStagOldAvg = CommonNumbers.Avg_D(PipeObj(PipeUp).PStagSecOld(CrossUp), PipeObj(PipeDn).PStagSecOld(CrossDn) + pOpenJctDeltaP)


			'InteriorPipePressure
			P = InteriorPipePressure(CPUp, CMDn, BUp, BDn, pOpenJctDeltaP)
			'BVCalc
			BVDn = BVCalc(OldVV, jctRho, oldFlowDn - oldFlowUp)

			' PressCoeff_B and PressCoeff_A, together with vaporPressure, are the only inputs
			' PressureCalcDGCM receives for the junction pressure.
			PressCoeff_B = BUp * BDn * BVUp * BVDn - vaporPressure - P

			PressCoeff_A = -BUp * BDn * BVUp * (BVDn * vaporPressure + RTMSum * jctRho / (DeltaTime * PSI)) + vaporPressure * P

			PTestUp = PressureCalcDGCM(PressCoeff_B, PressCoeff_A, vaporPressure)

			'Find MidPoint (cross sectional) flows

			newFlowUp = MP(PTestUp, PipeUp, CrossUp, False, 0.0)
			newFlowDn = MM(PTestUp + pOpenJctDeltaP, PipeDn, CrossDn, False, 0.0)

			' If pressure fell below vapor pressure this step, only the post-crossing fraction of
			' DeltaTime is integrated, with PSI weighting on the new flows only.
			If (P < vaporPressure And PInteriorOldAvg > vaporPressure) Then
				dPdT = (vaporPressure - P) / (PStagOldAvg - P) * DeltaTime
				NewVV = OldVV + dPdT * PSI / jctRho * (newFlowDn - newFlowUp)
			Else
				NewVV = OldVV + DeltaTime / jctRho * (PSI * (newFlowDn - newFlowUp) + (1 - PSI) * (oldFlowDn - oldFlowUp))
			End If
			'Trap negative new VVs
			If (NewVV <= 0.0) Then
				NewVV = RTMSum / (PTestUp - vaporPressure)
			End If
			' Example: newFlowUp = 4 and newFlowDn = 6 give MidFlow = 5.
			MidFlow = newFlowUp + (newFlowDn - newFlowUp) / 2.0
			With PipeObj(PipeUp)
				.PInteriorNew(CrossUp) = P
				.PStagSecNew(CrossUp) = PTestUp
				.FlowUpSecNew(CrossUp) = newFlowUp
				If Up_Dn_MidFlow = True Then
					.FlowDnSecNew(CrossUp) = MidFlow
					.VVSecNew(CrossUp) = NewVV
				Else
					.FlowDnSecNew(CrossUp) = newFlowUp
					.VVSecNew(CrossUp) = NewVV / 2.0
				End If
			End With

			'Updating Downstream Pipe Pressure Variables
			With PipeObj(PipeDn)
				.PInteriorNew(CrossDn) = P + pOpenJctDeltaP
				.PStagSecNew(CrossDn) = PTestUp + pOpenJctDeltaP
				.FlowDnSecNew(CrossDn) = newFlowDn
				If Up_Dn_MidFlow = True Then
					.FlowUpSecNew(CrossDn) = MidFlow
					.VVSecNew(CrossDn) = NewVV
				Else
					.FlowUpSecNew(CrossDn) = newFlowDn
					.VVSecNew(CrossDn) = NewVV / 2.0
				End If
			End With

			' Reassigns VVSecNew for each connected section from the pressures and flows written
			' just above, so it replaces the NewVV values stored here.
			UpdateVV_DGCM(jct)    ' This way updates all the pertinant data needed at the next time step in one stroke.

		End If

	End Sub

	''' <summary>
	''' Handles a junction held closed, depending on the cavitation model. Under DGCM, each pipe end
	''' is solved independently as a closed face. Under DVCM, a zero-flow update is followed by
	''' ValveVaporCalculations. For any other model, only the zero-flow update runs. In every case
	''' the gas pocket flag is cleared.
	''' </summary>
	Private Sub PermanentlyClosedTwoPipeJct(ByVal jct As Integer)

		Dim PipeUp As Integer
		Dim SecUp As Long
		Dim PipeDown As Integer
		Dim SecDown As Long

		Dim CP_up As Double
		Dim CM_down As Double
		Dim B_up As Double
		Dim B_down As Double

		If (ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM) Then

			GetConnectingPipeSectionNums(jct, PipeUp, SecUp, PipeDown, SecDown)
			ClosedJctDGCMCalc(jct, PipeUp)
			ClosedJctDGCMCalc(jct, PipeDown)

		ElseIf (ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM) Then

			GetConnectingPipeSectionNums(jct, PipeUp, SecUp, PipeDown, SecDown)

			GetCharacteristicConstants(PipeUp, SecUp, PipeDown, SecDown, CP_up, CM_down, B_up, B_down)

			UpdateData_KnownFlow(jct, 0.0, False, 0, 0.0F, False, False)
			ValveVaporCalculations(jct, 0.0F, PipeUp, PipeDown, CP_up, CM_down, B_up, B_down)
		Else
			UpdateData_KnownFlow(jct, 0.0, False, 0, 0.0F, False, False)
		End If

		JctObj(jct).GasPocketExists = False

	End Sub

	''' <summary>
	''' Solves one pipe's junction-side section against a face with zero flow. Section 0 is treated
	''' through the negative characteristic, with its upstream face closed. Any other section is
	''' treated through the positive characteristic, with its downstream face closed.
	''' </summary>
	Private Sub ClosedJctDGCMCalc(ByVal jct As Integer, ByVal Pipe As Integer)
		Dim ClosedFaceFlow As Double
		Dim dPdT As Double
		Dim B As Double
		Dim BUp As Double
		Dim CP1 As Double
		Dim CM2 As Double
		Dim PressCoeff_B As Double
		Dim PressCoeff_A As Double
		Dim nSec As Long

		If Not (ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM) Then
#If DEBUG Then
			Debug.Assert(False)
#End If
			Exit Sub
		End If

		ClosedFaceFlow = 0.0

		Dim junctionPressure As Double

		nSec = GetPipeSectionAtEnd(jct, Pipe, -1)

		With PipeObj(Pipe)
			GetCharacteristicConstants(Pipe, nSec, Pipe, nSec, CP1, CM2, BUp, B)

			' Here dPdT holds BVCalc's result as a pressure-coefficient term; it is reused as a
			' time interval further down.
			dPdT = BVCalc(.VVSecOld(nSec, True), .rho, .FlowDnSecOld(nSec) - .FlowUpSecOld(nSec))

			If (nSec = 0) Then
				.PInteriorNew(nSec) = PM(ClosedFaceFlow, Pipe, nSec)
				PressCoeff_B = B * dPdT - ClosedFaceFlow * B - .vp(1) - CM2    'Pressure b coeff
				PressCoeff_A = B * (-dPdT * .vp(1) + ClosedFaceFlow * .vp(1) - .RTM(nSec) * .rho / (DeltaTime * PSI)) + .vp(1) * CM2   'Pressure a coeff
			Else
				.PInteriorNew(nSec) = PP(ClosedFaceFlow, Pipe, nSec)
				PressCoeff_B = BUp * dPdT + ClosedFaceFlow * BUp - .vp(1) - CP1   'Pressure b coeff
				PressCoeff_A = BUp * (-dPdT * .vp(1) - ClosedFaceFlow * .vp(1) - .RTM(nSec) * .rho / (DeltaTime * PSI)) + .vp(1) * CP1   'Pressure a coeff
			End If


			'To consider the nonlinear bulk velocity term

			junctionPressure = PressureCalcDGCM(PressCoeff_B, PressCoeff_A, .vp(1))

			.PStagSecNew(nSec) = junctionPressure

			If (nSec = 0) Then
				.FlowDnSecNew(nSec) = MM(.PStagSecNew(nSec), Pipe, nSec, False, 0.0)
				.FlowUpSecNew(nSec) = ClosedFaceFlow
			Else
				.FlowUpSecNew(nSec) = MP(.PStagSecNew(nSec), Pipe, nSec, False, 0.0)
				.FlowDnSecNew(nSec) = ClosedFaceFlow
			End If

			' The crossing fraction uses PStagSecOld as the pre-step pressure. Example: vp = 2,
			' PStagSecOld = 10, PInteriorNew = 0 gives 0.2 of DeltaTime.
			If (.PInteriorNew(nSec) < .vp(1) And .PInteriorOld(nSec) > .vp(1)) Then
				dPdT = (.vp(1) - .PInteriorNew(nSec)) / (.PStagSecOld(nSec) - .PInteriorNew(nSec)) * DeltaTime
				.VVSecNew(nSec) = .VVSecOld(nSec, True) + dPdT * PSI / .rho * (.FlowDnSecNew(nSec) - .FlowUpSecNew(nSec))
			Else
				.VVSecNew(nSec) = .VVSecOld(nSec, True) + DeltaTime / .rho * (PSI * (.FlowDnSecNew(nSec) - .FlowUpSecNew(nSec)) + (1 - PSI) * (.FlowDnSecOld(nSec) - .FlowUpSecOld(nSec)))   'Calculate VVSecNew under closed jct
			End If

			' A zero or negative integrated value falls back to the RTM form using the solved
			' junction pressure.
			If (.VVSecNew(nSec) <= 0.0) Then
				.VVSecNew(nSec) = .RTM(nSec) / (.PStagSecNew(nSec) - .vp(1))
			End If

		End With

	End Sub

	Friend Sub SetTransientExecutionTime(ByRef vdata As Single)

		Trans_Exec_Time = vdata

	End Sub

	Public Sub PipeCalcWithThreads(currentstep As Integer)

		Dim eventobjects(ComponentData.TransientControl.NumPipeCalcThreads - 1) As ManualResetEvent
		Dim thr(ComponentData.TransientControl.NumPipeCalcThreads - 1) As PipeCalcR
		For I As Integer = 0 To ComponentData.TransientControl.NumPipeCalcThreads - 1
			eventobjects(I) = New ManualResetEvent(False)
			thr(I) = New PipeCalcR(currentstep, PipeAndSections.PipeAndSectionStarts(I).PipeIndex, PipeAndSections.PipeAndSectionEnds(I).PipeIndex, PipeAndSections.PipeAndSectionStarts(I).SectionIndex, PipeAndSections.PipeAndSectionEnds(I).SectionIndex, eventobjects(I))
			System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf thr(I).ThreadPoolCallBack), I)
		Next

		For Each e As ManualResetEvent In eventobjects
			e.WaitOne()
			e.Dispose()
		Next

	End Sub

	''' <summary>
	''' Queues one PipeTransientUpdateR worker for each entry in PipeAndSections.pipeLists and waits
	''' for all of them before returning.
	''' </summary>
	Public Sub PipeTransientUpdate()

		Dim eventobjects(PipeAndSections.pipeLists.Count - 1) As ManualResetEvent
		Dim thr(PipeAndSections.pipeLists.Count - 1) As PipeTransientUpdateR
		For I As Integer = 0 To PipeAndSections.pipeLists.Count - 1
			eventobjects(I) = New ManualResetEvent(False)
			thr(I) = New PipeTransientUpdateR(PipeAndSections.pipeLists(I), eventobjects(I))
			System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf thr(I).ThreadPoolCallBack), I)
		Next

		For Each e As ManualResetEvent In eventobjects
			e.WaitOne()
			e.Dispose()
		Next


	End Sub

	''' <summary>
	''' Runs only for the filling/draining model and only when ArtificialTransientResolution_RunFlag
	''' is False. The order is: update and split bubbles, add air-valve bubbles, remove cleaned-up
	''' bubbles, then refresh every pipe's gas tracking. Only FillDrainTwoPhaseException is caught
	''' and turned into a solver error; other exceptions propagate.
	''' </summary>
	Private Sub GasBubbleTransientUpdate()
		'The primary purpose of this sub is to
		'(1) Run Cleanup of GasBubbleObject.
		'(2) Determine if a bubble should be split or merged.

		Dim ListOfSplitGasBubbles As New List(Of GasBubble)
		Dim I As Integer
		Dim NextAvailableBubbleID As Integer
		Dim bubblesThatSplit As New List(Of Integer)

		'Remove gas bubbles that no longer need to be tracked.

		If Not (ActiveCavitationModel = cavitationModelEnum.cavitationModelFillingDraining) Then Exit Sub
		If (Not (ArtificialTransientResolution_RunFlag = False)) Then Exit Sub

		Try
			If (GasBubbleObject.Count > 0) Then
				'calculate next available bubble ID by getting the highest current ID and adding one.
				NextAvailableBubbleID = GasBubbleObject.OrderBy(Function(GasBubble) GasBubble.Bubble_ID).LastOrDefault.Bubble_ID + 1

				For Each bubble In GasBubbleObject
					bubble.UpdateTransientStep()

					'Check whether bubble is spanning two or more pipes and split into separate bubble objects as necessary
					Dim NewBubbles As List(Of GasBubble) = bubble.SplitGasBubble(NextAvailableBubbleID)

					' Split results and the IDs of the bubbles that split are collected during the
					' loop. They are applied afterwards because changing a List while it is being
					' enumerated throws.
					If NewBubbles.Count > 0 Then
						ListOfSplitGasBubbles.AddRange(NewBubbles)
						bubblesThatSplit.Add(bubble.Bubble_ID)
					End If

				Next

				'Add new bubbles if any split has occurred.
				If ListOfSplitGasBubbles.Count > 0 Then
					GasBubbleObject.AddRange(ListOfSplitGasBubbles)
					GasBubbleObject.RemoveAll(Function(_gasBubble) bubblesThatSplit.Contains(_gasBubble.Bubble_ID))
				End If
			End If

			'Add new bubbles created by air vacuum valves
			If BubbleAddedByAirValve.Count > 0 Then

				' When no bubbles existed, numbering starts at 1.
				If NextAvailableBubbleID = 0 Then
					NextAvailableBubbleID = 1
				End If

				For Each jctNum As Integer In BubbleAddedByAirValve
					GasBubbleObject.Add(New GasBubble(NextAvailableBubbleID, jctNum))
					NextAvailableBubbleID += 1

				Next

				BubbleAddedByAirValve.Clear()

			End If

			'Remove any bubble object marked for cleanup.
			If GasBubbleObject.Count > 0 Then
				GasBubbleObject.RemoveAll(Function(_gasBubble) _gasBubble.BubbleReadyForCleanup())
			End If

			'Update gas portion of each pipe section.
			For I = 1 To GlobalDeclarations.MaxPipeIndex
				GlobalDeclarations.PipeObj(I).FillingDraining_UpdateGasSectionTracking()
			Next
		Catch ex As GasBubble.FillDrainTwoPhaseException
			CommonFiles.WriteLog(ex)
			ex.AddExceptionMessageToIterateForm()
			ex.AddExceptionMessagetoMessageManager()
			SolveMod.TransientSolverError = SolveMod.SolverErrorEnum.FILLING_DRAINING_TWOPHASECONDITION
		End Try

	End Sub

End Module
