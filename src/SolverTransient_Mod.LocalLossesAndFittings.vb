Option Strict Off
Option Explicit On

Partial Module SolverTransient_Mod


    

    ''' <summary>
    ''' Solves the flow at section nSec of Pipe for a fixed JctPressure across a loss with factors
    ''' RJL and RJS. Up to five FindRoot attempts with different direction guesses are made,
    ''' stopping at the first root whose direction agrees with the pressure error.
    ''' </summary>
    Private Sub PLocalLoss(ByRef jct As Integer, ByRef Pipe As Integer, ByRef nSec As Long,
        ByRef RJL As Single,
        ByRef RJS As Single,
        ByRef JctPressure As Double)

        ' pressure boundary
        ' calculates pipe flow given loss coefficient and boundary pressure

        Dim SolX(4) As Single
        Dim OldFlow As Single
        Dim EPS As Single = 0.000001
        Dim SolnError As Single
        Dim SolnZero As Single = 0
        Dim SolnMultiple As Single = 0
        Dim rootStat As Common_Mod.rootEnum
        Dim NetLossFactor As Single
        Dim PStag As Double
        Dim ThisPipe As Pipe_Cls
        ' initialize, prestore
        ThisPipe = PipeObj(Pipe)


        OldFlow = ThisPipe.FlowUpSecOld(nSec)
        NetLossFactor = 0
        ' The mainline factor takes the sign of last step's flow and the side-leg factor is always
        ' added. RJL = 3 and RJS = 1 give NetLossFactor = 4 for positive old flow and -2 for negative old
        ' flow. Zero old flow drops the mainline term.
        If RJL > 0 Then NetLossFactor = RJL * System.Math.Sign(OldFlow)
        If RJS > 0 Then NetLossFactor += RJS

        ' NetLossFactor is zero when the two factors cancel (RJL = RJS with negative old flow) or when
        ' neither applies. The retry flips the mainline sign, so RJL = RJS = 2 becomes 4.
        If NetLossFactor = 0 Then
            ' Point boundary condition at main line junction on smooth flow characteristic
            ' we should never get here in actual practice
            ' so use numerator for positive flow, denominator for negative flow
            If RJL > 0 Then NetLossFactor = -RJL * System.Math.Sign(OldFlow)
            If RJS > 0 Then NetLossFactor += RJS
            ' This exit is taken when both factors are zero, or when old flow is zero with no side
            ' leg. The sub then returns with no new flow or pressure written for this section.
            If NetLossFactor = 0 Then Exit Sub
        End If

        ' Quadratic in the flow, normalized so the squared term is 1. The division by NetLossFactor is
        ' why a zero NetLossFactor must never reach here.
        SolX(2) = 1.0#
        SolX(1) = ThisPipe.BP(nSec) / NetLossFactor
        SolX(0) = (JctPressure - ThisPipe.cp(nSec)) / NetLossFactor
        ' All the following detection of a root solution are to determine correct direction of flow
        Dim flowGuessNegative As Boolean = False
        Dim FlowGuessPositive As Boolean = False
        ' try ang flow all positive first
        If RJS > 0 Then
            flowGuessNegative = False
            FlowGuessPositive = False
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat = Common_Mod.rootEnum.RootMultiple Then SolnMultiple = SolnZero

            ' A root is kept only if PP at that flow returns JctPressure within EPS, or misses it
            ' on the side consistent with the flow direction. Otherwise it is downgraded to
            ' RootError and the next attempt runs.
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PP(SolnZero, Pipe, nSec)
                SolnError = PStag - JctPressure
                ' positive solution
                If RJL <= 0 Then

                    ' solve smooth mainline leg  only
                    ' positive flow only

                    If System.Math.Sign(SolnError) < 0 And Math.Abs(SolnError) > EPS Then
                        ' positive solution, negative error
                        ' flow must be negative so positive solution is wrong
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                Else
                    ' mainline and side leg
                    If SolnZero > 0 Then
                        ' positive solution, positive guess-this looks OK
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then
                            ' positive solution, error wrong sign
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    ElseIf SolnZero < 0 Then
                        ' negative solution - OK if error is positive
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then
                            'negative  solution, negative Error
                            ' flow must be positive but G98 is negative, error
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    End If
                End If

            End If
        End If
        ' try all negative flow next
        If rootStat < Common_Mod.rootEnum.Root Then
            ' Second attempt guesses the direction opposite to last step's flow. Zero old flow
            ' takes the else branch and gets a positive guess.
            If OldFlow > 0 Then
                flowGuessNegative = True
                FlowGuessPositive = False
            Else
                flowGuessNegative = False
                FlowGuessPositive = True
            End If
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat = Common_Mod.rootEnum.RootMultiple Then SolnMultiple = SolnZero
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PP(SolnZero, Pipe, nSec)
                SolnError = PStag - JctPressure
                If RJL > 0 And RJS <= 0 Then
                    ' solve smooth mainline leg only
                    ' negative flow only
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then
                        ' solving mainline leg only
                        ' negative solution, error wrong sign
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solve small leg alone to model a check valve,
                    ' negative flow
                    If System.Math.Sign(SolnError) < 0 And Math.Abs(SolnError) > EPS Then
                        ' solving small leg only, negative solution with positive error
                        ' check valve- no negative flow allowed
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                Else
                    ' solving both legs,
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then
                            ' positive solution, error wrong sign
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then
                            'negative  solution, negative Error
                            ' flow must be positive but G98 is negative, error
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    End If
                End If
            End If
        End If
        ' try all positive flow again
        If rootStat < Common_Mod.rootEnum.Root Then
            ' Flipping both flags turns the previous guess around, back toward the direction of
            ' last step's flow.
            flowGuessNegative = Not flowGuessNegative
            FlowGuessPositive = Not FlowGuessPositive
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PP(SolnZero, Pipe, nSec)
                SolnError = PStag - JctPressure
                If RJL > 0 And RJS <= 0 Then
                    ' solve smooth mainline leg only
                    ' negative flow only
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then
                        ' solving mainline leg only
                        ' negative solution, error wrong sign
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solve small leg alone to model a check valve,
                    ' negative flow
                    If System.Math.Sign(SolnError) < 0 And Math.Abs(SolnError) > EPS Then
                        ' solving small leg only, negative solution with positive error
                        ' check valve- no negative flow allowed
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                Else
                    ' solving both legs
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then
                            ' positive solution, error wrong sign
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then
                            'negative  solution, negative Error
                            ' flow must be positive but G98 is negative, error
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    End If
                End If
            End If
        End If
        ' A multiple root from the third attempt is recorded only if none was recorded earlier.
        If rootStat = Common_Mod.rootEnum.RootMultiple And SolnMultiple = 0 Then SolnMultiple = SolnZero
        If rootStat < Common_Mod.rootEnum.Root Then
            ' solution failed
            ' try solving positive flow only, no side leg
            NetLossFactor = 0
            ' Fallback with the mainline sign reversed from the first try, so the loss is applied
            ' as if flow ran against last step's direction. SolX(2) is still 1 from above.
            If RJL > 0 Then NetLossFactor = -RJL * System.Math.Sign(OldFlow)
            If RJS > 0 Then NetLossFactor += RJS
            If NetLossFactor = 0 Then Exit Sub
            SolX(1) = ThisPipe.BP(nSec) / NetLossFactor
            SolX(0) = (JctPressure - ThisPipe.cp(nSec)) / NetLossFactor
            flowGuessNegative = False
            FlowGuessPositive = True
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)

            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PP(SolnZero, Pipe, nSec)
                SolnError = PStag - JctPressure
                ' check for invalid values
                ' solving mainline leg only
                If RJL > 0 And RJS <= 0 Then

                    ' solve mainline leg only
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then
                        ' solution, error wrong sign
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solve small leg alone to model a check valve,
                    ' negative flow
                    If System.Math.Sign(SolnError) < 0 And Math.Abs(SolnError) > EPS Then
                        ' solving small leg only, negative solution with positive error
                        ' check valve- no negative flow allowed
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                Else
                    ' solving both legs, Positive flow
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then
                            ' positive solution, error wrong sign
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then
                            'negative  solution, negative Error
                            ' flow must be positive but G98 is negative, error
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    End If
                End If
            End If
        End If
        ' try negative flow only with no side leg
        If rootStat < Common_Mod.rootEnum.Root Then
            ' Last attempt flips the fallback's positive guess to negative.
            flowGuessNegative = Not flowGuessNegative
            FlowGuessPositive = Not FlowGuessPositive
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PP(SolnZero, Pipe, nSec)
                SolnError = PStag - JctPressure
                ' check for invalid values
                ' solving mainline leg only
                If RJL > 0 And RJS <= 0 Then
                    ' solving smooth mainline leg only
                    ' negative flow only
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then
                        ' solving mainline leg only
                        ' negative solution, error wrong sign
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solve small leg alone to model a check valve,
                    ' negative flow
                    If System.Math.Sign(SolnError) < 0 And Math.Abs(SolnError) > EPS Then
                        ' solving small leg only, negative solution with positive error
                        ' check valve- no negative flow allowed
                        rootStat = Common_Mod.rootEnum.RootError
                    End If
                Else
                    ' solving both legs
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then
                            ' positive solution, error wrong sign
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then
                            'negative  solution, negative Error
                            ' flow must be positive but G98 is negative, error
                            rootStat = Common_Mod.rootEnum.RootError
                        End If
                    End If
                End If
            End If
        End If

        ' Up and down flows at the section are set equal, so the local loss holds no volume.
        If rootStat >= Common_Mod.rootEnum.Root Then
            ThisPipe.FlowDnSecNew(nSec) = SolnZero

            ThisPipe.FlowUpSecNew(nSec) = SolnZero
            ThisPipe.PStagSecNew(nSec) = PStag

        ElseIf SolnMultiple <> 0 Then
            PStag = PP(SolnMultiple, Pipe, nSec)
            ThisPipe.FlowDnSecNew(nSec) = SolnMultiple
            ThisPipe.FlowUpSecNew(nSec) = SolnMultiple
            ThisPipe.PStagSecNew(nSec) = PStag
        Else
            Debug.Assert(False)
            ' On failure the section keeps whatever new values it already had, and only the solver
            ' error is set.
            TransientSolverError = SolverErrorEnum.LOCAL_LOSS_ROOT_ERROR
        End If
        ThisPipe = Nothing
    End Sub


    Private Sub PLocalLossVapor(ByRef jct As Integer, ByRef Pipe As Integer, ByRef nSec As Long, ByVal RJ As Single)

        Dim Pv_used As Double
        Dim SignedFlowSquared As Double
        Dim ThisPipe = PipeObj(Pipe)


        Pv_used = ThisPipe.vp(1)
        ' The section is evaluated at Pv_used. The upstream flow comes from the characteristic at
        ' that pressure, and the downstream flow from the loss equation below.
        ThisPipe.FlowUpSecNew(nSec) = MP(Pv_used, Pipe, nSec, True, 0.0#)

        ' A zero or negative RJ is replaced, so the division below never sees zero while Area and
        ' rho are nonzero. The replacement is negative here and positive in MLocalLossVapor, which
        ' fixes the flow direction when no loss factor is given.
        If RJ <= 0 Then
            ' no local loss, use area change value
            RJ = CSng(-(1 / (2 * ThisPipe.rho * System.Math.Pow(ThisPipe.Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced), 2))) * 0.0002158399718807119)
        End If
        'From stead state energy equation: JctPres -Pvap = RJ * Q^2
        SignedFlowSquared = (JctObj(jct).TransientJctPressure - Pv_used) / RJ
        ' Signed square root of the loss equation. A pressure difference of 8 with RJ = 2 gives SignedFlowSquared
        ' = 4 and a flow of 2, and a difference of -8 gives -2.
        ThisPipe.FlowDnSecNew(nSec) = System.Math.Sign(SignedFlowSquared) * System.Math.Abs(SignedFlowSquared) ^ 0.5
        ThisPipe.PStagSecNew(nSec) = GetStagnationPressure(Pv_used, Pipe, nSec)
        ThisPipe = Nothing

        ' update vapor volumes has to be handled
        ' like an area change so check valve configurations
        ' will route flow into the appropriate pipe
        UpdateData_JctVaporVolumes(jct, 0.0#, 0.0#, Pipe)


    End Sub



    ''' <summary>
    ''' Counterpart of PLocalLoss using BM, CM and PM. It makes up to five FindRoot attempts, the
    ''' last two with the squared term negated.
    ''' </summary>
    Private Sub MLocalLoss(ByRef jct As Integer, ByRef Pipe As Integer, ByRef nSec As Long,
        ByRef RJL As Single,
        ByRef RJS As Single,
        ByRef JctPressure As Double)


        Dim SolX(4) As Single
        Dim OldFlow As Single
        Dim EPS As Single = 0.0001

        Dim SolnError As Single
        Dim PStag As Double
        Dim SolnZero As Single = 0
        Dim rootStat As common_mod.rootEnum
        Dim flowGuessNegative As Boolean
        Dim FlowGuessPositive As Boolean
        Dim NetLossFactor As Single
        Dim ThisPipe As Pipe_Cls

        ThisPipe = PipeObj(Pipe)

        OldFlow = ThisPipe.FlowDnSecOld(nSec)
        NetLossFactor = 0
        If RJL > 0 Then NetLossFactor = RJL * System.Math.Sign(OldFlow)
        ' Unlike PLocalLoss, the side-leg factor is subtracted here. RJL = 3 and RJS = 1 give
        ' NetLossFactor = 2 for positive old flow and -4 for negative old flow.
        If RJS > 0 Then NetLossFactor -= RJS
        If NetLossFactor = 0 Then
            ' pressure boundary, no side leg, flow goes to smaller pressure
            ' we should never get here in actual practice
            ' so use numerator for positive flow, denominator for negative flow
            If RJL > 0 Then NetLossFactor = -RJL * System.Math.Sign(OldFlow)
            If RJS > 0 Then NetLossFactor -= RJS
            If NetLossFactor = 0 Then Exit Sub
        End If
        SolX(2) = 1.0#
        SolX(1) = ThisPipe.BM(nSec) / NetLossFactor
        SolX(0) = (ThisPipe.CM(nSec) - JctPressure) / NetLossFactor
        ' All the following detection of a root solution are to determine correct direction of flow
        ' filter invalid solutions
        ' try all positive flow first
        If RJS > 0 Then
            flowGuessNegative = False
            FlowGuessPositive = False
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PM(SolnZero, Pipe, nSec)
                ' The error sign is the reverse of PLocalLoss (junction minus section), so the
                ' sign tests below are mirrored.
                SolnError = JctPressure - PStag
                ' filter invalid solutions
                If Math.Abs(SolnError) < EPS Then

                ElseIf RJL <= 0 Then
                    If System.Math.Sign(SolnError) > 0 Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf SolnZero > 0 Then
                    If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf SolnZero < 0 Then
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                End If
            End If

        End If
        ' try all negative flow next
        If rootStat < Common_Mod.rootEnum.Root Then
            If OldFlow > 0 Then
                flowGuessNegative = True
                FlowGuessPositive = False
            Else
                flowGuessNegative = False
                FlowGuessPositive = True
            End If
            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PM(SolnZero, Pipe, nSec)
                SolnError = JctPressure - PStag
                If RJL > 0 And RJS <= 0 Then
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solve small leg alone to model a check valve,
                    ' negative flow
                    If System.Math.Sign(SolnError) > 0 And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                Else
                    ' solving both legs, negative flow
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                    End If
                End If
            End If
        End If
        ' try all positive flow again
        If rootStat < Common_Mod.rootEnum.Root Then
            flowGuessNegative = Not flowGuessNegative
            FlowGuessPositive = Not FlowGuessPositive


            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PM(SolnZero, Pipe, nSec)
                SolnError = JctPressure - PStag

                If RJL > 0 And RJS <= 0 Then
                    ' solving mainline leg only, positive flow
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solving small leg only to model a check valve, positive flow
                    ' positive error is good, no negative flow
                    If System.Math.Sign(SolnError) > 0 And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                Else
                    ' solving both legs, positive flow
                    If SolnZero > 0 Then
                        'positive solution, negative guess-this looks OK
                        If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                    ElseIf SolnZero < 0 Then
                        'negative solution- OK if error is positive
                        If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                    End If
                End If
            End If
        End If

        ' if main line only, then solver through side leg
        If rootStat < Common_Mod.rootEnum.Root Then
            ' Negating the squared coefficient solves the same balance with the quadratic term
            ' reversed, while SolX(1) and SolX(0) keep their scaling by NetLossFactor. The negation stays
            ' in effect for the last attempt below.
            SolX(2) = -SolX(2)
            flowGuessNegative = False
            FlowGuessPositive = True

            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PM(SolnZero, Pipe, nSec)
                SolnError = JctPressure - PStag

                If RJL > 0 And RJS <= 0 Then

                    ' solving mainline leg only, negative flow
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solving small leg only to model a check valve,
                    ' positive error is good, no negative flow
                    If System.Math.Sign(SolnError) > 0 Then rootStat = Common_Mod.rootEnum.RootError
                    ' solving both legs, negative flow
                ElseIf SolnZero > 0 Then
                    'positive solution, negative guess; OK if error is negative
                    If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf SolnZero < 0 Then
                    'negative solution, negative guess, negative Error is OK
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                End If
            End If
        End If
        If rootStat < Common_Mod.rootEnum.Root Then
            flowGuessNegative = Not flowGuessNegative
            FlowGuessPositive = Not FlowGuessPositive

            rootStat = CommonNumbers.FindRoot(SolX, 2, SolnZero, OldFlow, flowGuessNegative, FlowGuessPositive, True, 0.00001)
            If rootStat >= Common_Mod.rootEnum.Root Then
                PStag = PM(SolnZero, Pipe, nSec)
                SolnError = JctPressure - PStag

                ' solving mainline leg only, negative flow
                If RJL > 0 And RJS <= 0 Then
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(SolnZero)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf RJL <= 0 And RJS > 0 Then
                    ' solving small leg only to model a check valve,
                    ' positive error is good, no negative flow
                    If System.Math.Sign(SolnError) > 0 Then rootStat = Common_Mod.rootEnum.RootError
                    ' solving both legs, negative flow
                ElseIf SolnZero > 0 Then
                    'positive solution, negative guess, OK if error is negative
                    If System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                ElseIf SolnZero < 0 Then
                    'negative solution, negative guess, negative Error is OK
                    If Not (System.Math.Sign(SolnError) = System.Math.Sign(NetLossFactor)) And Math.Abs(SolnError) > EPS Then rootStat = Common_Mod.rootEnum.RootError
                End If
            End If
        End If

        If rootStat < Common_Mod.rootEnum.Root Then
            Debug.Assert(False)
            TransientSolverError = SolverErrorEnum.LOCAL_LOSS_ROOT_ERROR
        Else
            ' Under DGCM the root is used only to fix PStag. Both flows are recomputed from PStag
            ' and the cavity volume, so SolnZero itself is not stored.
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                ThisPipe.PStagSecNew(nSec) = PStag
                ' The volume is RTM divided by the margin of PStag over vp(1), so PStag equal to
                ' vp(1) makes the divisor zero.
                ThisPipe.VVSecNew(nSec) = (ThisPipe.RTM(nSec) / (PStag - ThisPipe.vp(1)))
                If nSec > 0 Then
                    ThisPipe.FlowUpSecNew(nSec) = MP(PStag, Pipe, nSec, False, 0.0#)
                    ' Continuity across the cavity. Downstream flow equals upstream flow plus rho
                    ' times the change of VVSecNew over DeltaTime, plus (1 - PSI) / PSI times last
                    ' step's flow difference. With PSI = 0.5 that factor is 1, and with PSI = 1
                    ' the old difference drops out. PSI and DeltaTime must be nonzero.
                    ThisPipe.FlowDnSecNew(nSec) = ThisPipe.FlowUpSecNew(nSec) + ((ThisPipe.VVSecNew(nSec) - ThisPipe.VVSecOld(nSec, True)) * ThisPipe.rho / DeltaTime) + ((1.0F - PSI) / PSI * (ThisPipe.FlowDnSecOld(nSec) - ThisPipe.FlowUpSecOld(nSec)))
                Else
                    ThisPipe.FlowDnSecNew(nSec) = MM(PStag, Pipe, nSec, False, 0.0#)
                    ' Same balance solved for the upstream flow, so at nSec = 0 both terms are
                    ' subtracted from the downstream flow.
                    ThisPipe.FlowUpSecNew(nSec) = ThisPipe.FlowDnSecNew(nSec) - ((ThisPipe.VVSecNew(nSec) - ThisPipe.VVSecOld(nSec, True)) * ThisPipe.rho / DeltaTime) - ((1.0F - PSI) / PSI * (ThisPipe.FlowDnSecOld(nSec) - ThisPipe.FlowUpSecOld(nSec)))
                End If
            Else
                ThisPipe.FlowDnSecNew(nSec) = SolnZero
                ThisPipe.FlowUpSecNew(nSec) = SolnZero
                ThisPipe.PStagSecNew(nSec) = PStag
            End If
        End If
        ThisPipe = Nothing
    End Sub


    Private Sub MLocalLossVapor(ByRef jct As Integer, ByRef Pipe As Integer, ByRef nSec As Long, ByVal RJ As Single)
        Dim Pv_used As Double
        Dim SignedFlowSquared As Double
        Dim ThisPipe = PipeObj(Pipe)

        Pv_used = ThisPipe.vp(1)

        ' Mirror of PLocalLossVapor. Here the downstream flow comes from the characteristic at
        ' Pv_used and the upstream flow from the loss equation.
        ThisPipe.FlowDnSecNew(nSec) = MM(Pv_used, Pipe, nSec, True, 0.0#)

        If RJ <= 0 Then
            ' no local loss, use area change value
            RJ = CSng((1 / (2 * ThisPipe.rho * System.Math.Pow(ThisPipe.Area(GlobalDeclarations.diaChangeEnum.diaSolverReduced) , 2))) * 0.0002158399718807119)
        End If
        'From stead state energy equation: JctPres -Pvap = RJ * Q^2
        SignedFlowSquared = (JctObj(jct).TransientJctPressure - Pv_used) / RJ
        ThisPipe.FlowUpSecNew(nSec) = System.Math.Sign(SignedFlowSquared) * System.Math.Abs(SignedFlowSquared) ^ 0.5
        ThisPipe.PStagSecNew(nSec) = GetStagnationPressure(Pv_used, Pipe, nSec)
        ThisPipe = Nothing

        ' update vapor volumes has to be handled
        ' like an area change so check valve configurations
        ' will route flow into the appropriate pipe

        UpdateData_JctVaporVolumes(jct, 0#, 0#, Pipe)

    End Sub

    Private Sub VolumeBalanceCalc(ByRef jct As Integer)
        Dim Flow As Double
        Dim PStagNew As Double
        Dim cp1 As Double
        Dim CM2 As Double
        Dim BP1 As Double
        Dim BM2 As Double

        Dim Pipe As Integer
        Dim PipeDown As Integer
        Dim NSecD As Long
        Dim nSec As Long
        Call GetConnectingPipeSectionNums(jct, Pipe, nSec, PipeDown, NSecD)

        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0.0#)
            Flow = PipeObj(Pipe).FlowDnSecNew(nSec)


        Else
            Call GetCharacteristicConstants(Pipe, nSec, PipeDown, NSecD, cp1, CM2, BP1, BM2)
            ' adjust the density ratio to account for undissolved air in the liquid phase
            BM2 *= JctObj(jct).JVolBal.DensityRatio
            ' Zero extra loss, so the flow comes straight from the characteristic with BM2 already
            ' scaled by the density ratio.
            Flow = InteriorPipeFlow(cp1, CM2, BP1, BM2, 0.0#)

            UpdateData_KnownFlow(jct, Flow, False, Pipe, 0, False, False)

            ' update pressure
            PStagNew = PipeObj(Pipe).PStagSecNew(nSec)


            ' PStagNew is read after UpdateData_KnownFlow, so the pressure passed on to PipeDown is the
            ' value stored for the section after the flow update.
            UpdateData_KnownPressure(jct, PStagNew, False, PipeDown, False, False, False, 0.0#, 0.0#, 0.0#, 0.0#, Nothing)
            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ValveVaporCalculations(jct, -1, Pipe, PipeDown, cp1, CM2, BP1, BM2)
            End If
        End If
        ' LastFlow is stored on both paths. With an empty pipe it is the flow JctCalcEmptyPipe
        ' left in the section.
        JctObj(jct).JVolBal.LastFlow = Flow

    End Sub


    Private Sub TeeWyeCalc(ByRef jct As Integer)
        Dim SumC As Double
        Dim SumB As Double
        Dim PStagNew As Double


        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0.0#)
        Else
            Call SumJct(jct, SumB, SumC)
            If Not ModelCavitation Then
                ' Pressure is the ratio of the two sums from SumJct, e.g. 300 / 3 = 100. A zero
                ' SumB gives an infinite or NaN pressure.
                PStagNew = SumC / SumB

                UpdateData_KnownPressure(jct, PStagNew, True, 0, False, False, False, 0.0#, 0.0#, 0.0#, 0.0#, Nothing)
            Else
                ' Both cavitation models take the same call. With ModelCavitation set and any
                ' other model, no pressure is written here.
                If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then
                    BranchVaporCalculations(jct, 0.0#, 0.0#, SumC, SumB, 0.0#)
                ElseIf ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                    BranchVaporCalculations(jct, 0.0#, 0.0#, SumC, SumB, 0.0#)
                End If
            End If
        End If


    End Sub


    Private Sub AreaChangeCalc(ByRef jct As Integer)

        Dim cp1 As Double
        Dim CM2 As Double
        Dim BP1 As Double
        Dim BM2 As Double
        Dim Flow As Double
        Dim Pipe As Integer
        Dim PipeDown As Integer
        Dim NSecD As Long
        Dim nSec As Long

        Dim CvFactor As Single

        Dim k As Double

        Dim MinorLoss As Double
        Dim AreaPipeFlow As Double

        If EmptyPipeConnectedToJct(jct, False, True) Then
            JctCalcEmptyPipe(jct, False, 0.0#)

        Else
            GetConnectingPipeSectionNums(jct, Pipe, nSec, PipeDown, NSecD)

            With JctObj(jct).JAreaChange
                ' The sign of the second signed index decides which end of the area pipe is read:
                ' positive reads section 0, otherwise its last section.
                If JctObj(jct).PipeIndexSigned(2) > 0 Then
                    AreaPipeFlow = PipeObj(GetPipeIndexForArea(jct)).FlowUpSecNew(0)
                Else
                    AreaPipeFlow = PipeObj(GetPipeIndexForArea(jct)).FlowDnSecNew(PipeObj(GetPipeIndexForArea(jct)).NSections)
                End If
                k = SolveMod.FindKFactor(jct, 1, 1, AreaPipeFlow, Pipe, JctObj(jct).PipeAreaForLossSqFt, False)


            End With


            ' The loss factor is rescaled by the square of BaseAreaRatio, so k = 2 with a ratio of
            ' 0.5 gives 8.
            CvFactor = CSng(CSng(k) / (JctObj(jct).BaseAreaRatio ^ 2))

            ' convert to engineering CV used in pipe program
            CvFactor = Cv_From_K_Fathom(GetPipeIndexForArea(jct), CvFactor, GlobalDeclarations.diaChangeEnum.diaSolverReduced)
            ' Only a positive Cv is scaled, because a negative value is a marker and must keep its
            ' sign. DesignFactor = 4 halves Cv.
            If CvFactor > 0 Then
                CvFactor = CvFactor / (JctObj(jct).DesignFactor ^ 0.5)
            End If

            ' compute characteristic equation constants (cp1, CM2, BP1)
            Call GetCharacteristicConstants(Pipe, nSec, PipeDown, NSecD, cp1, CM2, BP1, BM2)

            ' Negative Cv bypasses the valve equation. With SteadyCV = -1 the flow comes from the
            ' characteristic, otherwise BranchCalc handles the junction, and Exit Sub keeps the
            ' valve path below from also running.
            If CvFactor < 0 Then
                If JctObj(jct).JAreaChange.SteadyCV = -1 Then
                    ' MinorLoss is never assigned in this method, so only the DP_JctHydro term is
                    ' passed as extra loss.
                    Flow = InteriorPipeFlow(cp1, CM2, BP1, BM2, MinorLoss + SolveMod.DP_JctHydro(jct))

                    UpdateData_KnownFlow(jct, Flow, True, 0, 0, False, True)
                    If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                        ValveVaporCalculations(jct, CvFactor, Pipe, PipeDown, cp1, CM2, BP1, BM2)
                    End If
                Else
                    BranchCalc(jct, 0)
                End If

                Exit Sub

            End If


            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDGCM Then

                ' ValveCalcDGCM handles the whole junction under DGCM. Flow goes in still zero,
                ' and nothing below runs.
                ValveCalcDGCM(jct, CvFactor, Flow, 0#, SolveMod.DP_JctHydro(jct), False)
                Exit Sub
            End If

            Flow = ValveFlowCalc(cp1, CM2, BP1, BM2, CvFactor, JctObj(jct).rho, SolveMod.DP_JctHydro(jct))
            UpdateData_KnownFlow(jct, Flow, False, 0, 0, False, False)

            If ActiveCavitationModel = cavitationModelEnum.cavitationModelDVCM Then
                ValveVaporCalculations(jct, CvFactor, Pipe, PipeDown, cp1, CM2, BP1, BM2)
            End If
        End If

    End Sub

    Private Sub VacuumValveCalcTest(ByRef jct As Integer, ByRef CurrentTime As Single)

       
    End Sub

    Friend Sub GetConnectingPipeSectionNums(ByRef jct As Integer, ByRef Up_Pipe As Integer, ByRef nSecUp As Long, Optional ByRef Down_Pipe As Integer = 0, Optional ByRef nSecDown As Long = -1)
        ' Outputs are reset first, so pipe 0 or section -1 means that end was not resolved. A
        ' single pipe with a positive index leaves the downstream outputs at 0 and -1.
        Up_Pipe = 0
        Down_Pipe = 0
        nSecUp = -1
        nSecDown = -1


        With JctObj(jct)
            If .NumberOfPipes = 1 Then
                ' A positive signed index means the pipe's last section sits at the junction. A
                ' negative one means its section 0 does, and both outputs then name that pipe and
                ' section.
                Up_Pipe = .PipeIndexSigned(1)
                If Up_Pipe > 0 Then
                    nSecUp = PipeObj(Up_Pipe).NSections
                Else
                    'pipe connected to tank
                    Down_Pipe = .PipeIndex(1)
                    nSecDown = 0
                    Up_Pipe = Down_Pipe
                    nSecUp = nSecDown
                End If

            Else
                'pipe index (1)<pipe index (2)
                Up_Pipe = .PipeIndexSigned(1)
                ' With two pipes, the one with a positive first signed index is upstream;
                ' otherwise the two are swapped. Upstream always uses its last section and
                ' downstream uses section 0.
                If Up_Pipe > 0 Then
                    Down_Pipe = .PipeIndex(2)
                Else
                    Down_Pipe = .PipeIndex(1)
                    Up_Pipe = .PipeIndex(2)
                End If
                nSecUp = PipeObj(Up_Pipe).NSections
                nSecDown = 0
            End If
        End With
    End Sub

    Private Sub DippingTubeCalc(ByRef jct As Integer, ByRef CurrentTime As Single)

        With JctObj(jct).JSurgeTank
            ' State is saved first so a step that crosses the tube bottom can be rerun from the
            ' same start with the other model.
            .InitialLiquidHeight = .LiquidHeightFt
            .InitialPressure = .PressureGas

            .InitialOutFlow = .FlowRateOut

            ' At or below the tube bottom, gas pressure is set to the surface pressure and the
            ' surge tank model runs.
            If .LiquidHeightFt <= .DippingTubeBottomFt Then
                .PressureGas = .SurfacePressureSolver
                SurgeTankCalc(jct, CurrentTime)
                ' If that step lifted the level above the bottom, the saved state is restored and
                ' the step is redone as a gas accumulator. The redo is not checked again.
                If .LiquidHeightFt > .DippingTubeBottomFt Then
                    .LiquidHeightFt = .InitialLiquidHeight
                    .PressureGas = .InitialPressure
                    .FlowRateOut = .InitialOutFlow
                    GasAccumulatorCalc(jct, CurrentTime)
                End If
            Else
                GasAccumulatorCalc(jct, CurrentTime)
                ' If the accumulator step dropped the level below the bottom, the step is redone
                ' as a surge tank, again without a second check.
                If .LiquidHeightFt < .DippingTubeBottomFt Then
                    .LiquidHeightFt = .InitialLiquidHeight
                    .PressureGas = .InitialPressure
                    .FlowRateOut = .InitialOutFlow
                    ' Surface pressure overrides the restored gas pressure, matching the first
                    ' branch before SurgeTankCalc.
                    .PressureGas = .SurfacePressureSolver
                    SurgeTankCalc(jct, CurrentTime)
                End If
            End If
        End With

    End Sub


    ''' <summary>
    ''' Converts a parameter of the given type to a Cv. Types 2, 3, 5, 8 and unlisted types return
    ''' 0, as does type 0 for a junction type outside the list.
    ''' </summary>
    Private Function CvFromParameter(ByRef ParamVal As Single, ByRef ParamType As Integer, ByRef jct As Integer) As Single
        Dim Pipe As Integer
        Select Case ParamType
            Case ValveLossTypeEnum.ValveCv
                Select Case JctObj(jct).JctType
                    Case ComponentData.JunctionTypeEnum.JctTypeValve,
                        ComponentData.JunctionTypeEnum.JctTypeControl,
                        ComponentData.JunctionTypeEnum.JctTypePressureKnown,
                        ComponentData.JunctionTypeEnum.JctTypeReliefValve
                        CvFromParameter = ParamVal
                Case Else
                        Debug.Assert(False)
                End Select

            Case ValveLossTypeEnum.ValveKv
                ' A negative value is passed through unchanged; others are converted from Kv.
                If ParamVal < 0 Then
                    CvFromParameter = ParamVal
                Else

                    CvFromParameter = Units_Mod.Kv_To_Cv(ParamVal)
                End If

            Case 1
                Pipe = GetPipeIndexForArea(jct)
                ' For type 1, negative gives 0, zero gives the marker -1, and a positive value is
                ' converted as K for the area pipe.
                If ParamVal < 0 Then
                    CvFromParameter = 0.0#
                ElseIf ParamVal = 0 Then
                    CvFromParameter = -1.0#

                Else
                    CvFromParameter = Cv_From_K_Fathom(Pipe, ParamVal, GlobalDeclarations.diaChangeEnum.diaSolverReduced)
                End If

            Case 2

            Case 3

            Case 5


            Case 8

        End Select
    End Function


End Module
