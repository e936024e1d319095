' Checks a check valve's deceleration against a valid range and turns a deceleration into a
' maximum reverse closing velocity. It also solves a swing check valve's disc angle and flow for
' one transient time step to give the valve Cv. The two deceleration functions share one pattern:
' the data type (non-dimensional, dimensional or user-defined) picks the table, and the valve type
' picks the row. User-defined data come from JctObj(JctIndex).JCheckValve. CalcSwingCheckValveCv
' reads the junction's PrevTheta and OldTheta and writes them back shifted by one step, with
' LastCv and LastKv, so each call moves the stored angle history forward once. The only exception
' is the iteration-failure exit, which writes nothing.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module SolverTransient_Mod
    ''' <summary>
    ''' Returns True only when LocalDeceleration lies in the closed interval from zero to an upper
    ''' limit. That limit depends on the performance data type and the valve type, so a negative
    ''' deceleration is always rejected. JctIndex is read only for user-defined data. Despite ByRef,
    ''' no argument is modified.
    ''' </summary>
    Private Function DecelerationInValidRange(ByRef LocalPerformanceDataType As GlobalDeclarations.checkvalvePerformanceDataType, ByRef LocalValveType As GlobalDeclarations.checkvalvedynperfDataSource, ByRef LocalDeceleration As Double, Optional ByVal JctIndex As Integer = -1) As Boolean

        'UPGRADE_WARNING: Couldn't resolve default property of object LocalDeceleration. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Dim DecelerationUpperLimit As Double
        ' Starting at False means any data type or valve type not matched below, and any value out
        ' of range, gives False.
        Dim result As Boolean = False

        ' The two fixed tables use different limits for the same valve type. A value must be
        ' checked against the table that matches how it was produced: non-dimensional or
        ' dimensional.
        Select Case LocalPerformanceDataType

            ' Non-dimensional limits are all between 0.05 and 1.8.
            Case GlobalDeclarations.checkvalvePerformanceDataType.NonDimensional
                Select Case LocalValveType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        ' Example: TMovingBall with 0.3 gives True, and 0.6 gives False because it
                        ' is above 0.5.
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.5) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 1.2) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 1.8) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.2) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.3) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.3) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        ' BSwing has the tightest non-dimensional band. A value of 0.06 already
                        ' fails.
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.05) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.42) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.32) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.55) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 0.65) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= 1.32) Then result = True
                    ' This case has no statement, so a BBall valve with non-dimensional data
                    ' always gives False.
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                End Select

            ' Dimensional limits are much larger, from 6.74 for BBall to 60.07 for BSilent. Unlike
            ' the non-dimensional table, every valve type here has a range.
            Case GlobalDeclarations.checkvalvePerformanceDataType.Dimensional
                Select Case LocalValveType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 19.05) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 42.57) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 52.11) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 10.02) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 21.21) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 24.85) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 9.2) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 28.81) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 59.89) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 60.07) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 57.24) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 40.21) Then result = True
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                        If LocalDeceleration >= 0.0# And (LocalDeceleration <= 6.74) Then result = True
                End Select

            ' For user data the limit is the largest X value in the junction's deceleration data
            ' set, converted into ft/s².
            Case GlobalDeclarations.checkvalvePerformanceDataType.UserDefined
                ' The limit is read only for a positive JctIndex. Otherwise DecelerationUpperLimit
                ' keeps its default of zero, so only a deceleration of exactly zero passes.
                If JctIndex > 0 Then
                    With GlobalDeclarations.JctObj(JctIndex).JCheckValve.DecelUserRawData
                        ' Example: if the unit factor were 1 and the data set's largest X were 30,
                        ' any deceleration from 0 to 30 would be accepted.
                        DecelerationUpperLimit = Convert_To_ft_p_sec2(.XUnits) * .GetMaxXValue
                    End With
                End If
                ' The user-defined check uses the same closed interval as the fixed tables. A
                ' value equal to the largest X passes.
                If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= DecelerationUpperLimit) Then result = True
        End Select

        'UPGRADE_WARNING: Couldn't resolve default property of object DecelerationInValidRange. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Return result
    End Function

    ''' <summary>
    ''' Returns the maximum reverse closing velocity in ft/s as a negative number. Built-in types
    ''' use a quartic in Decel, in which DynamicRegionVMaxCoef0 is the constant term and DynamicRegionVMaxCoef4
    ''' the fourth-power coefficient. User data are interpolated or evaluated as a polynomial in the
    ''' data set's X units.
    ''' </summary>
    Private Function GetCheckValveMaxClosingVelocity(ByRef PerformanceDataType As GlobalDeclarations.checkvalvePerformanceDataType, ByRef DynamicPerformanceType As GlobalDeclarations.checkvalvedynperfDataSource, ByRef Deceleration As Single, Optional ByVal JctIndex As Integer = -1) As Single
        'No values for the Deceleration and NozzleThroughPipeVelocityRatio option. These parameters have a range of values

        Dim DynamicRegionVMaxCoef4, DynamicRegionVMaxCoef0, DynamicRegionVMaxCoef1 As Single
        ' All five coefficients start at zero. A case that assigns nothing, or the user-defined
        ' case, leaves the polynomial at zero.
        Dim DynamicRegionVMaxCoef2, DynamicRegionVMaxCoef3 As Single
        Dim FunctionReturnValue As Single
        Dim i As Integer

        Dim Decel As Single

        ' Deceleration is passed ByRef. Working on the local copy Decel keeps the unit conversion
        ' in the user-defined branch from changing the caller's variable.
        Decel = Deceleration
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxCoef0. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxCoef1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxCoef2. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxCoef3. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxCoef4. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Select Case PerformanceDataType

            ' Non-dimensional coefficients expect a non-dimensional deceleration, and dimensional
            ' ones expect a dimensional value. Mixing them gives a meaningless velocity.
            Case GlobalDeclarations.checkvalvePerformanceDataType.NonDimensional

                Select Case DynamicPerformanceType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        DynamicRegionVMaxCoef0 = 0.03012773
                        DynamicRegionVMaxCoef1 = 3.452097
                        DynamicRegionVMaxCoef2 = -8.151403
                        DynamicRegionVMaxCoef3 = 8.015757
                        ' With the fourth coefficient zero, the TMovingBall curve is a cubic.
                        DynamicRegionVMaxCoef4 = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        DynamicRegionVMaxCoef0 = 0.0000919
                        DynamicRegionVMaxCoef1 = -0.07305223
                        DynamicRegionVMaxCoef2 = 0.9708396
                        DynamicRegionVMaxCoef3 = -0.8437369
                        DynamicRegionVMaxCoef4 = 0.254511
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        DynamicRegionVMaxCoef0 = 0.001284846
                        DynamicRegionVMaxCoef1 = 0.06340072
                        DynamicRegionVMaxCoef2 = -0.0270039
                        DynamicRegionVMaxCoef3 = 0.07022005
                        DynamicRegionVMaxCoef4 = -0.01838536
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        DynamicRegionVMaxCoef0 = 0.007343031
                        DynamicRegionVMaxCoef1 = 1.224437
                        ' Only the constant and linear terms are set, so TSplitDiscWeak is a
                        ' straight line in Decel.
                        DynamicRegionVMaxCoef2 = 0.0#
                        DynamicRegionVMaxCoef3 = 0.0#
                        DynamicRegionVMaxCoef4 = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        DynamicRegionVMaxCoef0 = -0.003740808
                        DynamicRegionVMaxCoef1 = 0.3269152
                        DynamicRegionVMaxCoef2 = 1.129767
                        DynamicRegionVMaxCoef3 = 0.0#
                        DynamicRegionVMaxCoef4 = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        DynamicRegionVMaxCoef0 = 0.01347448
                        DynamicRegionVMaxCoef1 = 11.46027
                        DynamicRegionVMaxCoef2 = -84.01416
                        DynamicRegionVMaxCoef3 = 332.2737
                        ' TSwing's large alternating coefficients make the curve very sensitive to
                        ' Decel. Inputs should stay within the range accepted by
                        ' DecelerationInValidRange.
                        DynamicRegionVMaxCoef4 = -488.0413
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        DynamicRegionVMaxCoef0 = -0.0002185547
                        DynamicRegionVMaxCoef1 = 2.461117
                        DynamicRegionVMaxCoef2 = -0.03026207
                        DynamicRegionVMaxCoef3 = 685.1296
                        DynamicRegionVMaxCoef4 = -4518.515
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        DynamicRegionVMaxCoef0 = 0.0003761529
                        DynamicRegionVMaxCoef1 = 0.3203497
                        DynamicRegionVMaxCoef2 = 0.4004224
                        DynamicRegionVMaxCoef3 = -1.686798
                        DynamicRegionVMaxCoef4 = 5.250367
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        DynamicRegionVMaxCoef0 = -0.0003822661
                        DynamicRegionVMaxCoef1 = 0.2284066
                        DynamicRegionVMaxCoef2 = 0.2228525
                        DynamicRegionVMaxCoef3 = -3.887541
                        DynamicRegionVMaxCoef4 = 18.62772
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        DynamicRegionVMaxCoef0 = -0.0001428849
                        DynamicRegionVMaxCoef1 = 0.1227405
                        DynamicRegionVMaxCoef2 = -0.09081702
                        DynamicRegionVMaxCoef3 = 0.6443465
                        DynamicRegionVMaxCoef4 = -0.2304657
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        DynamicRegionVMaxCoef0 = -0.001818975
                        DynamicRegionVMaxCoef1 = 0.236971
                        DynamicRegionVMaxCoef2 = -0.4430643
                        DynamicRegionVMaxCoef3 = 1.3805
                        DynamicRegionVMaxCoef4 = -0.5056877
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        DynamicRegionVMaxCoef0 = -0.002963285
                        DynamicRegionVMaxCoef1 = 0.1323272
                        DynamicRegionVMaxCoef2 = -0.2900158
                        DynamicRegionVMaxCoef3 = 0.3405929
                        DynamicRegionVMaxCoef4 = 0.0#
                    ' No coefficients are assigned for BBall here, so non-dimensional BBall
                    ' returns zero.
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                End Select

            Case GlobalDeclarations.checkvalvePerformanceDataType.Dimensional

                Select Case DynamicPerformanceType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        DynamicRegionVMaxCoef0 = -0.004442688
                        DynamicRegionVMaxCoef1 = 0.2455041
                        DynamicRegionVMaxCoef2 = 0.007867968
                        DynamicRegionVMaxCoef3 = -0.0007652285
                        DynamicRegionVMaxCoef4 = 0.00002745055
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        DynamicRegionVMaxCoef0 = 0.00174888
                        DynamicRegionVMaxCoef1 = 0.01252974
                        DynamicRegionVMaxCoef2 = 0.0002649742
                        DynamicRegionVMaxCoef3 = -0.00001040111
                        DynamicRegionVMaxCoef4 = 0.0000002898566
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        DynamicRegionVMaxCoef0 = 0.00004816322
                        DynamicRegionVMaxCoef1 = 0.01619192
                        DynamicRegionVMaxCoef2 = -0.0004998412
                        DynamicRegionVMaxCoef3 = 0.000008812714
                        DynamicRegionVMaxCoef4 = -0.00000005650467
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        DynamicRegionVMaxCoef0 = -0.003482976
                        DynamicRegionVMaxCoef1 = 0.09747849
                        DynamicRegionVMaxCoef2 = -0.0003013292
                        DynamicRegionVMaxCoef3 = 0.0002794013
                        DynamicRegionVMaxCoef4 = -0.00001440982
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        DynamicRegionVMaxCoef0 = 0.004252996
                        DynamicRegionVMaxCoef1 = 0.02722037
                        DynamicRegionVMaxCoef2 = -0.0008397007
                        DynamicRegionVMaxCoef3 = 0.0000749442
                        DynamicRegionVMaxCoef4 = -0.000001551132
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        DynamicRegionVMaxCoef0 = 0.1022539
                        DynamicRegionVMaxCoef1 = 0.1210793
                        DynamicRegionVMaxCoef2 = 0.02040811
                        DynamicRegionVMaxCoef3 = -0.00150118
                        DynamicRegionVMaxCoef4 = 0.00003571936
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        DynamicRegionVMaxCoef0 = -0.002428171
                        DynamicRegionVMaxCoef1 = 0.1476893
                        DynamicRegionVMaxCoef2 = -0.000009858295
                        DynamicRegionVMaxCoef3 = 0.001199491
                        DynamicRegionVMaxCoef4 = -0.0000427291
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        DynamicRegionVMaxCoef0 = 0.002561608
                        DynamicRegionVMaxCoef1 = 0.03136227
                        DynamicRegionVMaxCoef2 = 0.0005635582
                        DynamicRegionVMaxCoef3 = -0.00003412869
                        DynamicRegionVMaxCoef4 = 0.00000152715
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        DynamicRegionVMaxCoef0 = -0.004285228
                        DynamicRegionVMaxCoef1 = 0.01358419
                        DynamicRegionVMaxCoef2 = 0.00007031625
                        DynamicRegionVMaxCoef3 = -0.000006507833
                        DynamicRegionVMaxCoef4 = 0.0000001654404
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        DynamicRegionVMaxCoef0 = -0.001217379
                        DynamicRegionVMaxCoef1 = 0.009604586
                        DynamicRegionVMaxCoef2 = -0.00006526934
                        DynamicRegionVMaxCoef3 = 0.00000425317
                        DynamicRegionVMaxCoef4 = -0.00000001397174
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        DynamicRegionVMaxCoef0 = -0.01395153
                        DynamicRegionVMaxCoef1 = 0.02059824
                        DynamicRegionVMaxCoef2 = -0.0004364569
                        DynamicRegionVMaxCoef3 = 0.0000154117
                        DynamicRegionVMaxCoef4 = -0.00000006397882
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        DynamicRegionVMaxCoef0 = -0.01586284
                        DynamicRegionVMaxCoef1 = 0.02085857
                        DynamicRegionVMaxCoef2 = -0.001542889
                        DynamicRegionVMaxCoef3 = 0.00005911882
                        DynamicRegionVMaxCoef4 = -0.00000005936936
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                        DynamicRegionVMaxCoef0 = -0.008851672
                        DynamicRegionVMaxCoef1 = 0.1784865
                        DynamicRegionVMaxCoef2 = 0.04466446
                        DynamicRegionVMaxCoef3 = -0.008092356
                        DynamicRegionVMaxCoef4 = 0.0005328734
                End Select

            ' Nothing is set for user data; the branch after this Select handles it. Select Case
            ' needs this arm so the fixed tables stay untouched for user data.
            Case GlobalDeclarations.checkvalvePerformanceDataType.UserDefined

        End Select

        ' For user data the fixed coefficients are ignored. JctIndex must point at the check-valve
        ' junction whose deceleration data set is used.
        If PerformanceDataType = GlobalDeclarations.checkvalvePerformanceDataType.UserDefined Then
            With GlobalDeclarations.JctObj(JctIndex).JCheckValve
                'from ft/sec^2 to the units of the data set for the interpolation
                Decel = Convert_From_ft_p_sec2(.DecelUserRawData.XUnits) * Decel
                ' Raw data are interpolated at Decel. Any other fit type is evaluated as a
                ' polynomial built from the stored curve-fit constants.
                If .DecelCurveFitType = TwoDArraySolverVariables.CurveFitType.RawData Then
                    FunctionReturnValue = .DecelUserRawData.GetInterpolatedValue(Decel, 1, True, False, 0)
                Else
                    FunctionReturnValue = 0.0#
                    ' Term i uses DecelCurveFitConstant(i) times Decel to the power i, so constant
                    ' 0 is the intercept. Example: constants 0.1 and 0.2 with Decel 2 give 0.1 +
                    ' 0.4 = 0.5.
                    For i = 0 To .DecelNumCurveFitConsts - 1
                        ' In Visual Basic, 0 ^ 0 is 1, so the intercept term survives even when
                        ' Decel is zero.
                        FunctionReturnValue = FunctionReturnValue + .DecelCurveFitConstant(i) * Decel ^ i
                    Next i
                End If
                'ft per sec
                FunctionReturnValue = -1.0# * FunctionReturnValue * Convert_to_FPS(.DecelUserRawData.YUnits(1))
            End With
        Else

            ' Example: TSplitDiscWeak non-dimensional with Decel 0.1 gives 0.007343031 + 1.224437
            ' × 0.1 = 0.1297867, which is returned as about -0.1298.
            FunctionReturnValue = -1.0# * (DynamicRegionVMaxCoef0 + (DynamicRegionVMaxCoef1 * Decel) + _
                                  (DynamicRegionVMaxCoef2 * (Decel ^ 2.0#)) + _
                                  (DynamicRegionVMaxCoef3 * (Decel ^ 3.0#)) + _
                                  (DynamicRegionVMaxCoef4 * (Decel ^ 4.0#)))

        End If

        ' The result is Single, so the Double arithmetic above is rounded on return.
        Return FunctionReturnValue
    End Function

    ''' <summary>
    ''' Solves two unknowns together by Newton iteration on two residuals. The unknowns are the disc
    ''' angle and the flow through the valve. The residuals are a moment balance on the disc and
    ''' lever, and a flow balance built from the method-of-characteristics constants of the pipes on
    ''' each side. If Newton has not converged after 100 passes, bisection on the angle takes over.
    ''' The converged angle is mapped to a Cv and returned through ValveCv.
    ''' </summary>
    Private Sub CalcSwingCheckValveCv(ByRef JctIndex As Integer, ByRef ValveCv As Double)
        ' For any other junction type, ValveCv and the stored valve state are left untouched.
        If Not (JctObj(JctIndex).JctType = GlobalDeclarations.eJunctionType.ChkVlv) Then Exit Sub
        Dim pipeSF, pipeEF As Integer
        Dim secNumSF, secNumEF As Long
        Dim cp1, CM2, BP1, BM2 As Double
        Dim RhoPipe, LastTheta, LastFlow As Double
        Dim fInverted, fConverged As Boolean
        Dim fi As Double
        Dim fi1 As Double
        Dim dfi As Double
        Dim dfi1 As Double
        Dim dfidTheta As Double
        Dim dfi1dTheta As Double
        Dim delTheta As Double
        Dim delFlow As Double
        Dim cnst1 As Double
        Dim cnst2 As Double
        Dim cnst3 As Double
        Dim cnst4 As Double
        Dim cnst5 As Double
        Dim cnst6 As Double
        Dim deg2rad As Double
        Dim ThetaMin, ThetaMax As Double
        Dim ValveAngle As Double
        Dim SteadyCV As Double
        Dim PrevIterFlow As Double
        Dim ForceTol As Double
        Dim FlowTol As Double
        Dim CombinedTol As Double
        Dim IterCount As Integer
        Dim IterMaxCount As Integer
        Dim tstep As Double
        Dim ThetaPrev, ThetaOld As Double
        Dim DiskInertia, Ldisk, DiskArea, DiskWeight As Double
        Dim SpringK, ThetaSpr, ShaftCg, LeverInertia, LeverWeight, LeverAng As Double
        Dim CvThetaLineConstant, CvValveStrokeLineConstant As Double
        Dim ForceLineConstant, ForceLineSlope As Double

        ' Finds the pipe and section on each side of the junction. The next call turns them into
        ' the characteristic constants cp1, CM2, BP1 and BM2 that the flow balance uses.
        Call GetConnectingPipeSectionNums(JctIndex, pipeSF, secNumSF, pipeEF, secNumEF)
        Call GetCharacteristicConstants(pipeSF, secNumSF, pipeEF, secNumEF, cp1, CM2, BP1, BM2)

        RhoPipe = GetRhoAtJct(JctIndex, pipeSF)
        ' Angles are kept in degrees and converted only inside the trigonometric and inertia
        ' terms.
        deg2rad = 3.1415927 / 180.0#

        With JctObj(JctIndex).JCheckValve
            ValveAngle = .ValveOrientationAngle
            ThetaMin = .ThetaMin
            ThetaMax = .ThetaMax
            ' The steady Cv is divided by the square root of the design factor. Example: a design
            ' factor of 4 halves it.
            SteadyCV = .SteadyCV / JctObj(JctIndex).DesignFactor ^ 0.5
            tstep = ComponentData.SectioningData.TimeStep
            ' ThetaPrev is the angle from the last time step and ThetaOld the one before. Together
            ' they give a finite-difference angular acceleration for the inertia term.
            ThetaPrev = .PrevTheta
            ThetaOld = .OldTheta
            DiskInertia = .DiskInertia
            DiskWeight = .DiskWeightLbf
            DiskArea = .DiskAreaFt2
            Ldisk = .LengthToCGFt
            SpringK = .SpringConstant
            ThetaSpr = .ThetaS
            ShaftCg = .LeverCGLocationFt
            LeverInertia = .LeverTotalInertia
            LeverWeight = .LeverTotalWeightlbf
            LeverAng = .LeverAngle
        End With

        ' A disc that sat at ThetaMin last step is treated as having been at rest there. The
        ' extrapolated angle in cnst3 is then ThetaMin, not an overshoot below it.
        If ThetaPrev = ThetaMin Then ThetaOld = ThetaMin

        ' Moment of the disc weight about the hinge. It is multiplied by the cosine of the angle
        ' relative to ValveAngle in the balance.
        cnst1 = DiskWeight * Ldisk
        ' Coefficient of the flow-induced moment. It multiplies flow × |flow| / Cv² in fi, and
        ' shares the fluid factor of cnst4 scaled by 144 × Ldisk × DiskArea.
        cnst2 = (144.0# * Ldisk * DiskArea) / ((0.0022280100000000003 ^ 2.0#) * RhoPipe * 62.375)
        ' Inertia term from the extrapolated angle 2·ThetaPrev − ThetaOld, divided by 32.17404 and
        ' tstep². Together with the −I·θ/(32.17404·tstep²) term in fi it forms I·(θ − 2θprev +
        ' θold)/(32.17404·dt²). Example: ThetaPrev 10 and ThetaOld 8 extrapolate to 12.
        cnst3 = ((DiskInertia + LeverInertia) * deg2rad * (ThetaPrev + (ThetaPrev - ThetaOld))) / (32.17404 * (tstep ^ 2.0#))
        ' Pressure-drop coefficient of the valve in the flow balance. It multiplies flow × |flow|
        ' / Cv².
        cnst4 = 1.0# / ((0.0022280100000000003 ^ 2.0#) * RhoPipe * 62.375)
        ' cnst5 and cnst6 carry the characteristic lines into the flow balance: fi1 =
        ' cnst4·q|q|/Cv² + (BP1+BM2)·q + (CM2−cp1).
        cnst5 = BP1 + BM2
        cnst6 = CM2 - cp1

        ' Newton starts from the stored angle, not from ThetaPrev, so that the back-off below can
        ' adjust it.
        LastTheta = JctObj(JctIndex).JCheckValve.PrevTheta

        'back off slightly when the valve is near the maximum angle
        If CommonNumbers.NearRealNumbers(LastTheta, ThetaMax, 0.99999) Then LastTheta = ThetaMax - 0.1

        'Initial guess for the flow
        If PipeObj(pipeSF).FlowDnSecOld(secNumSF) <> 0.0# Then
            ' The initial flow guess is last step's flow at the downstream end of the pipe section
            ' on the upstream side.
            LastFlow = PipeObj(pipeSF).FlowDnSecOld(secNumSF)
        Else
            'A value of zero can disturb the algorithm, so set the initial flow
            LastFlow = 0.00001
        End If
        ' ForceTol and FlowTol must both hold for normal convergence. CombinedTol is a looser
        ' combined test used only once the pass limit is reached.
        CombinedTol = 0.00001
        ForceTol = 0.000001
        FlowTol = 0.000001
        IterCount = 0
        IterMaxCount = 1000
        PrevIterFlow = LastFlow

        ' Each pass refreshes the Cv-line and force-line constants for the current angle. Cv is
        ' linear in angle only locally, so these must be fetched again whenever the angle moves.
        Do
            IterCount = IterCount + 1

            'Get the Constants required for the current angle position
            JctObj(JctIndex).JCheckValve.GetCvThetaLineConstants(JctIndex, LastTheta, CvThetaLineConstant, CvValveStrokeLineConstant, ForceLineConstant, ForceLineSlope)

            'Force balance on the disc
            fi = cnst1 * Math.Cos((LastTheta - ValveAngle) * deg2rad) + LeverWeight * ShaftCg * Math.Cos((LastTheta - ValveAngle - LeverAng) * deg2rad) + (SpringK * (ThetaSpr - LastTheta)) + (ForceLineSlope * LastTheta) + ForceLineConstant - cnst2 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) - (((DiskInertia + LeverInertia) / 32.17404) * (LastTheta * deg2rad) / (tstep ^ 2.0#)) + cnst3

            'Derivative of the force balance with respect to the flow
            dfi = -1.0# * ((2.0# * cnst2 * LastFlow) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#))

            'Derivative of the force balance with respect to the angle
            dfidTheta = (2.0# * cnst2 * CvValveStrokeLineConstant * (LastFlow * Math.Abs(LastFlow))) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 3.0#) - (deg2rad * (DiskInertia + LeverInertia) / (32.17404 * (tstep ^ 2.0#))) - (cnst1 * deg2rad * Math.Sin(deg2rad * (LastTheta - ValveAngle))) - (LeverWeight * ShaftCg * deg2rad * Math.Sin((LastTheta - ValveAngle - LeverAng) * deg2rad)) - SpringK + ForceLineSlope

            'Flow balance through the valve and its derivatives
            fi1 = cnst4 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) + cnst5 * LastFlow + cnst6
            ' Derivative of the flow balance with respect to flow. It uses q, not |q|, because
            ' d(q|q|)/dq = 2|q|; this matches only while the flow keeps the sign fixed below.
            dfi1 = cnst5 + 2.0# * cnst4 * LastFlow / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#)
            ' Derivative of the flow balance with respect to angle, through Cv =
            ' CvThetaLineConstant + CvValveStrokeLineConstant·θ in the denominator.
            dfi1dTheta = -1.0# * (2.0# * cnst4 * CvValveStrokeLineConstant * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 3.0#))

            If dfidTheta * dfi1 - dfi1dTheta * dfi <> 0.0# Then
                ' Newton step for two unknowns by Cramer's rule on the Jacobian [dfi, dfidTheta;
                ' dfi1, dfi1dTheta]. dfidTheta is the force balance's derivative with respect to
                ' angle. A singular Jacobian leaves the angle unchanged this pass.
                delTheta = (fi1 * dfi - fi * dfi1) / (dfidTheta * dfi1 - dfi1dTheta * dfi)
            Else
                ' When the Jacobian determinant is zero, the angle is kept for this pass and only
                ' the flow is updated.
                delTheta = 0.0#
            End If
            LastTheta = LastTheta + delTheta

            ' Keeps the angle just under ThetaMax during Newton. Example: ThetaMax 60 caps it at
            ' 59.994.
            If LastTheta > ThetaMax * 0.9999 Then LastTheta = ThetaMax * 0.9999
            ' Angles below ThetaMin are clamped, so a step past the stop cannot drive the disc out
            ' of its travel.
            If LastTheta < ThetaMin Then LastTheta = ThetaMin

            If dfi <> 0.0# Then
                ' This comes from linearising the force balance: fi + dfi·dq + dfidTheta·dθ = 0,
                ' solved for dq with the dθ already found. So the flow step uses the new angle
                ' step.
                delFlow = (-fi / dfi) - delTheta * dfidTheta / dfi
            Else
                delFlow = 0.0#
            End If
            ' The flow's sign is fixed by the sign of cp1 - CM2 and does not change
            ' during the iteration. A step that would cross zero is replaced by half the magnitude
            ' of the previous iterate's flow, held at that sign.
            If (cp1 - CM2) > 0 Then
                ' Accepts the step only if it keeps the flow strictly positive. Otherwise it falls
                ' back to half the previous iterate.
                If LastFlow + delFlow > 0.0# Then
                    'Note: Don't allow LastFlow or delFlow to go less than or equal to zero during swing check valve solution
                    LastFlow = LastFlow + delFlow
                Else
                    'UPGRADE_WARNING: Couldn't resolve default property of object PrevIterFlow. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    LastFlow = Math.Abs(PrevIterFlow) / 2.0#
                End If
            Else
                If LastFlow + delFlow < 0.0# Then
                    LastFlow = LastFlow + delFlow
                Else
                    'UPGRADE_WARNING: Couldn't resolve default property of object PrevIterFlow. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    LastFlow = -Math.Abs(PrevIterFlow) / 2.0#
                End If
            End If
            ' Stores the accepted flow so a later rejected step can halve from it.
            PrevIterFlow = LastFlow

            ' The flags are cleared each pass, so convergence must hold on the current pass, not
            ' an earlier one.
            fConverged = False
            fInverted = False

            ' Both residuals are tested with values computed before this pass's updates.
            ' Convergence means the previous iterate already satisfied both balances.
            If (Math.Abs(fi) <= ForceTol And Math.Abs(fi1) <= FlowTol) Then
                fConverged = True
                fInverted = True
            ElseIf IterCount >= IterMaxCount Then
                ' At the pass limit a slightly looser combined test, |fi| + |fi1| ≤ 1e-5, can
                ' still accept the result.
                If Math.Abs(fi) + Math.Abs(fi1) <= CombinedTol Then
                    fConverged = True
                    fInverted = True
                End If
            End If
            ' From pass 101 on, every pass runs a full bisection of the angle over ThetaMin to
            ' ThetaMax. It ends when |fi| < ForceTol or the half-bracket drops below 1e-14. For a
            ' 60-degree travel that takes about 52 halvings, well inside the 1001-pass limit.
            If (IterCount > 100) Then
                'Use the bisection method on the angle to find the
                'zero crossing.  When it is found set the convergence
                'flags true to stop solving the nonlinear equations
                Dim ThetaHigh As Double
                Dim ThetaLow As Double
                Dim BisectionCount As Integer
                ThetaHigh = ThetaMax
                ThetaLow = ThetaMin
                BisectionCount = 0
                Do
                    ' Calculate the new theta
                    LastTheta = ThetaLow + (ThetaHigh - ThetaLow) / 2.0#

                    'Calculate the flow
                    LastFlow = ValveFlowCalc(cp1, CM2, BP1, BM2, _
                                            CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta, _
                                            RhoPipe, 0)
                    'Calculate Force Balance
                    fi = cnst1 * Math.Cos((LastTheta - ValveAngle) * deg2rad) + LeverWeight * ShaftCg * Math.Cos((LastTheta - ValveAngle - LeverAng) * deg2rad) + (SpringK * (ThetaSpr - LastTheta)) + (ForceLineSlope * LastTheta) + ForceLineConstant - cnst2 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) - (((DiskInertia + LeverInertia) / 32.17404) * (LastTheta * deg2rad) / (tstep ^ 2.0#)) + cnst3
                    ' Barrier term near ThetaMin. At 1e-6 degrees above the stop it adds about
                    ' (1e-6/1.01e-6)^10 ≈ 0.905, but at 1e-5 above it adds only about 1e-10. So it
                    ' acts only right at the stop, where it pushes the root off it.
                    fi = fi + ((10.0# ^ -6.0#) / ((10.0# ^ -8.0#) + LastTheta - ThetaMin)) ^ 10.0#
                    ' Matching barrier near ThetaMax, but subtracted and with a scale 100 times
                    ' wider. At 1e-4 below ThetaMax it removes about 0.905.
                    fi = fi - ((10.0# ^ -4.0#) / ((10.0# ^ -6.0#) + ThetaMax - LastTheta)) ^ 10.0#

                    'Calculate the flow balance
                    fi1 = cnst4 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) + cnst5 * LastFlow + cnst6

                    ' Accepting a vanishing bracket as well as a small residual means bisection
                    ' also settles when the root is pinned against a stop.
                    If (Math.Abs(fi) < ForceTol Or (ThetaHigh - ThetaLow) / 2.0# < 0.00000000000001) Then
                        fInverted = True
                        fConverged = True
                        ' Angles within 1e-5 of ThetaMin, or nearly equal to ThetaMax, snap
                        ' exactly onto the stop. This lets the checks at the end pick the fully
                        ' open or zero Cv branch.
                        If LastTheta - ThetaMin < 0.00001 Then LastTheta = ThetaMin
                        If CommonNumbers.NearRealNumbers(LastTheta, ThetaMax, 0.99999) Then LastTheta = ThetaMax
                        Exit Do
                    Else
                        ' Bisection takes fi as falling with angle. A negative moment residual
                        ' moves the upper bound down, and a positive one moves the lower bound up.
                        If (fi < 0.0#) Then
                            ThetaHigh = LastTheta
                        Else
                            ThetaLow = LastTheta
                        End If
                    End If

                    ' Caps bisection at 1001 passes. If it ends without setting the flags, the
                    ' outer loop runs another pass and bisects again.
                    BisectionCount = BisectionCount + 1
                Loop While (BisectionCount <= 1000)
            End If

        Loop While Not ((fConverged And fInverted) Or (IterCount > IterMaxCount))

        'the check valve did not converge
        With JctObj(JctIndex).JCheckValve
            ' After running out of passes, a disc above 99% of ThetaMax is accepted as fully at
            ' ThetaMax, which gives zero Cv below. Any other angle is an error.
            If (IterCount > IterMaxCount) Then
                If LastTheta > ThetaMax * 0.99 Then
                    LastTheta = ThetaMax
                Else
                    ' Returns early without setting ValveCv or updating LastCv, LastKv or the
                    ' angle history.
                    TransientSolverError = SolveMod.SolverErrorEnum.CHKVLV_SWINGCHK_ITERATION_ERROR
                    Exit Sub
                End If
            End If
        End With

        ' ThetaMax gives zero Cv and ThetaMin gives the scaled steady Cv. Only angles strictly
        ' between them use the Cv line.
        If LastTheta >= ThetaMax Then
            LastTheta = ThetaMax
            ValveCv = 0.0#
        ElseIf LastTheta <= ThetaMin Then
            LastTheta = ThetaMin
            ValveCv = SteadyCV
        Else
            'Get the Constant required for the current angle position
            JctObj(JctIndex).JCheckValve.GetCvThetaLineConstants(JctIndex, LastTheta, CvThetaLineConstant, CvValveStrokeLineConstant, 0, 0)
            ' Cv is linear in angle for the current segment. Example: a constant of 100 and a
            ' slope of -1.5 at 20 degrees give Cv 70.
            ValveCv = CvValveStrokeLineConstant * LastTheta + CvThetaLineConstant
        End If

        ' Saves the Cv and Kv used for this step and shifts the angle history: the angle read at
        ' entry becomes OldTheta, and the solved angle becomes PrevTheta for the next call's
        ' inertia term.
        With JctObj(JctIndex).JCheckValve
            .LastCv = ValveCv
            .LastKv = Cv_To_Kv(ValveCv)
            .OldTheta = ThetaPrev
            .PrevTheta = LastTheta
        End With
    End Sub
End Module
