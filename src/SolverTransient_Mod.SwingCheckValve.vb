Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module SolverTransient_Mod
    ''' <summary>
    ''' True only when the deceleration lies in [0, upper limit] for the data type and valve type.
    ''' Every range starts at zero, so negative decelerations always fail, and a pairing with no
    ''' limit listed leaves the result False.
    ''' </summary>
    Private Function DecelerationInValidRange(ByRef LocalPerformanceDataType As GlobalDeclarations.checkvalvePerformanceDataType, ByRef LocalValveType As GlobalDeclarations.checkvalvedynperfDataSource, ByRef LocalDeceleration As Double, Optional ByVal JctIndex As Integer = -1) As Boolean

        'UPGRADE_WARNING: Couldn't resolve default property of object LocalDeceleration. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Dim DecelerationUpperLimit As Double
        Dim result As Boolean = False

        Select Case LocalPerformanceDataType

            Case GlobalDeclarations.checkvalvePerformanceDataType.NonDimensional
                Select Case LocalValveType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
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
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                End Select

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

            Case GlobalDeclarations.checkvalvePerformanceDataType.UserDefined
                ' Without a positive JctIndex the upper limit stays 0, so only a deceleration of
                ' exactly zero passes.
                If JctIndex > 0 Then
                    With GlobalDeclarations.JctObj(JctIndex).JCheckValve.DecelUserRawData
                        ' Largest X of the user's data set, converted to ft/s^2, so
                        ' LocalDeceleration is compared in ft/s^2.
                        DecelerationUpperLimit = Convert_To_ft_p_sec2(.XUnits) * .GetMaxXValue
                    End With
                End If
                If (LocalDeceleration >= 0.0#) And (LocalDeceleration <= DecelerationUpperLimit) Then result = True
        End Select

        'UPGRADE_WARNING: Couldn't resolve default property of object DecelerationInValidRange. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Return result
    End Function

    ''' <summary>
    ''' Returns the maximum reverse closing velocity in ft/s as a negative number. Built-in types
    ''' use a quartic in Decel, in which Slope1 is the constant term and DynamicRegionVMaxConstant
    ''' the fourth-power coefficient. User data are interpolated or evaluated as a polynomial in the
    ''' data set's X units.
    ''' </summary>
    Private Function GetCheckValveMaxClosingVelocity(ByRef PerformanceDataType As GlobalDeclarations.checkvalvePerformanceDataType, ByRef DynamicPerformanceType As GlobalDeclarations.checkvalvedynperfDataSource, ByRef Deceleration As Single, Optional ByVal JctIndex As Integer = -1) As Single
        'No values for the Deceleration and NozzleThroughPipeVelocityRatio option. These parameters have a range of values

        Dim DynamicRegionVMaxConstant, DynamicRegionVMaxSlope1, DynamicRegionVMaxSlope2 As Single
        Dim DynamicRegionVMaxSlope3, DynamicRegionVMaxSlope4 As Single
        Dim FunctionReturnValue As Single
        Dim i As Integer

        Dim Decel As Single

        ' Deceleration is ByRef, so the unit conversion below works on this copy and the caller's
        ' value stays in ft/s^2.
        Decel = Deceleration
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxSlope1. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxSlope2. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxSlope3. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxSlope4. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        'UPGRADE_WARNING: Couldn't resolve default property of object DynamicRegionVMaxConstant. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
        Select Case PerformanceDataType

            Case GlobalDeclarations.checkvalvePerformanceDataType.NonDimensional

                Select Case DynamicPerformanceType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        DynamicRegionVMaxSlope1 = 0.03012773
                        DynamicRegionVMaxSlope2 = 3.452097
                        DynamicRegionVMaxSlope3 = -8.151403
                        DynamicRegionVMaxSlope4 = 8.015757
                        DynamicRegionVMaxConstant = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        DynamicRegionVMaxSlope1 = 0.0000919
                        DynamicRegionVMaxSlope2 = -0.07305223
                        DynamicRegionVMaxSlope3 = 0.9708396
                        DynamicRegionVMaxSlope4 = -0.8437369
                        DynamicRegionVMaxConstant = 0.254511
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        DynamicRegionVMaxSlope1 = 0.001284846
                        DynamicRegionVMaxSlope2 = 0.06340072
                        DynamicRegionVMaxSlope3 = -0.0270039
                        DynamicRegionVMaxSlope4 = 0.07022005
                        DynamicRegionVMaxConstant = -0.01838536
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        DynamicRegionVMaxSlope1 = 0.007343031
                        DynamicRegionVMaxSlope2 = 1.224437
                        DynamicRegionVMaxSlope3 = 0.0#
                        DynamicRegionVMaxSlope4 = 0.0#
                        DynamicRegionVMaxConstant = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        DynamicRegionVMaxSlope1 = -0.003740808
                        DynamicRegionVMaxSlope2 = 0.3269152
                        DynamicRegionVMaxSlope3 = 1.129767
                        DynamicRegionVMaxSlope4 = 0.0#
                        DynamicRegionVMaxConstant = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        DynamicRegionVMaxSlope1 = 0.01347448
                        DynamicRegionVMaxSlope2 = 11.46027
                        DynamicRegionVMaxSlope3 = -84.01416
                        DynamicRegionVMaxSlope4 = 332.2737
                        DynamicRegionVMaxConstant = -488.0413
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        DynamicRegionVMaxSlope1 = -0.0002185547
                        DynamicRegionVMaxSlope2 = 2.461117
                        DynamicRegionVMaxSlope3 = -0.03026207
                        DynamicRegionVMaxSlope4 = 685.1296
                        DynamicRegionVMaxConstant = -4518.515
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        DynamicRegionVMaxSlope1 = 0.0003761529
                        DynamicRegionVMaxSlope2 = 0.3203497
                        DynamicRegionVMaxSlope3 = 0.4004224
                        DynamicRegionVMaxSlope4 = -1.686798
                        DynamicRegionVMaxConstant = 5.250367
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        DynamicRegionVMaxSlope1 = -0.0003822661
                        DynamicRegionVMaxSlope2 = 0.2284066
                        DynamicRegionVMaxSlope3 = 0.2228525
                        DynamicRegionVMaxSlope4 = -3.887541
                        DynamicRegionVMaxConstant = 18.62772
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        DynamicRegionVMaxSlope1 = -0.0001428849
                        DynamicRegionVMaxSlope2 = 0.1227405
                        DynamicRegionVMaxSlope3 = -0.09081702
                        DynamicRegionVMaxSlope4 = 0.6443465
                        DynamicRegionVMaxConstant = -0.2304657
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        DynamicRegionVMaxSlope1 = -0.001818975
                        DynamicRegionVMaxSlope2 = 0.236971
                        DynamicRegionVMaxSlope3 = -0.4430643
                        DynamicRegionVMaxSlope4 = 1.3805
                        DynamicRegionVMaxConstant = -0.5056877
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        DynamicRegionVMaxSlope1 = -0.002963285
                        DynamicRegionVMaxSlope2 = 0.1323272
                        DynamicRegionVMaxSlope3 = -0.2900158
                        DynamicRegionVMaxSlope4 = 0.3405929
                        DynamicRegionVMaxConstant = 0.0#
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                End Select

            Case GlobalDeclarations.checkvalvePerformanceDataType.Dimensional

                Select Case DynamicPerformanceType
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TMovingBall
                        DynamicRegionVMaxSlope1 = -0.004442688
                        DynamicRegionVMaxSlope2 = 0.2455041
                        DynamicRegionVMaxSlope3 = 0.007867968
                        DynamicRegionVMaxSlope4 = -0.0007652285
                        DynamicRegionVMaxConstant = 0.00002745055
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleWeak
                        DynamicRegionVMaxSlope1 = 0.00174888
                        DynamicRegionVMaxSlope2 = 0.01252974
                        DynamicRegionVMaxSlope3 = 0.0002649742
                        DynamicRegionVMaxSlope4 = -0.00001040111
                        DynamicRegionVMaxConstant = 0.0000002898566
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TNozzleStrong
                        DynamicRegionVMaxSlope1 = 0.00004816322
                        DynamicRegionVMaxSlope2 = 0.01619192
                        DynamicRegionVMaxSlope3 = -0.0004998412
                        DynamicRegionVMaxSlope4 = 0.000008812714
                        DynamicRegionVMaxConstant = -0.00000005650467
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscWeak
                        DynamicRegionVMaxSlope1 = -0.003482976
                        DynamicRegionVMaxSlope2 = 0.09747849
                        DynamicRegionVMaxSlope3 = -0.0003013292
                        DynamicRegionVMaxSlope4 = 0.0002794013
                        DynamicRegionVMaxConstant = -0.00001440982
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSplitDiscStrong
                        DynamicRegionVMaxSlope1 = 0.004252996
                        DynamicRegionVMaxSlope2 = 0.02722037
                        DynamicRegionVMaxSlope3 = -0.0008397007
                        DynamicRegionVMaxSlope4 = 0.0000749442
                        DynamicRegionVMaxConstant = -0.000001551132
                    Case GlobalDeclarations.checkvalvedynperfDataSource.TSwing
                        DynamicRegionVMaxSlope1 = 0.1022539
                        DynamicRegionVMaxSlope2 = 0.1210793
                        DynamicRegionVMaxSlope3 = 0.02040811
                        DynamicRegionVMaxSlope4 = -0.00150118
                        DynamicRegionVMaxConstant = 0.00003571936
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSwing
                        DynamicRegionVMaxSlope1 = -0.002428171
                        DynamicRegionVMaxSlope2 = 0.1476893
                        DynamicRegionVMaxSlope3 = -0.000009858295
                        DynamicRegionVMaxSlope4 = 0.001199491
                        DynamicRegionVMaxConstant = -0.0000427291
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHinge
                        DynamicRegionVMaxSlope1 = 0.002561608
                        DynamicRegionVMaxSlope2 = 0.03136227
                        DynamicRegionVMaxSlope3 = 0.0005635582
                        DynamicRegionVMaxSlope4 = -0.00003412869
                        DynamicRegionVMaxConstant = 0.00000152715
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BResilientHingeWithSpring
                        DynamicRegionVMaxSlope1 = -0.004285228
                        DynamicRegionVMaxSlope2 = 0.01358419
                        DynamicRegionVMaxSlope3 = 0.00007031625
                        DynamicRegionVMaxSlope4 = -0.000006507833
                        DynamicRegionVMaxConstant = 0.0000001654404
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BSilent
                        DynamicRegionVMaxSlope1 = -0.001217379
                        DynamicRegionVMaxSlope2 = 0.009604586
                        DynamicRegionVMaxSlope3 = -0.00006526934
                        DynamicRegionVMaxSlope4 = 0.00000425317
                        DynamicRegionVMaxConstant = -0.00000001397174
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BDualDisc
                        DynamicRegionVMaxSlope1 = -0.01395153
                        DynamicRegionVMaxSlope2 = 0.02059824
                        DynamicRegionVMaxSlope3 = -0.0004364569
                        DynamicRegionVMaxSlope4 = 0.0000154117
                        DynamicRegionVMaxConstant = -0.00000006397882
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BTiltedDisc
                        DynamicRegionVMaxSlope1 = -0.01586284
                        DynamicRegionVMaxSlope2 = 0.02085857
                        DynamicRegionVMaxSlope3 = -0.001542889
                        DynamicRegionVMaxSlope4 = 0.00005911882
                        DynamicRegionVMaxConstant = -0.00000005936936
                    Case GlobalDeclarations.checkvalvedynperfDataSource.BBall
                        DynamicRegionVMaxSlope1 = -0.008851672
                        DynamicRegionVMaxSlope2 = 0.1784865
                        DynamicRegionVMaxSlope3 = 0.04466446
                        DynamicRegionVMaxSlope4 = -0.008092356
                        DynamicRegionVMaxConstant = 0.0005328734
                End Select

            Case GlobalDeclarations.checkvalvePerformanceDataType.UserDefined

        End Select

        ' JctObj is indexed with JctIndex directly, so user-defined data need a real junction
        ' index here.
        If PerformanceDataType = GlobalDeclarations.checkvalvePerformanceDataType.UserDefined Then
            With GlobalDeclarations.JctObj(JctIndex).JCheckValve
                'from ft/sec^2 to the units of the data set for the interpolation
                Decel = Convert_From_ft_p_sec2(.DecelUserRawData.XUnits) * Decel
                If .DecelCurveFitType = TwoDArraySolverVariables.CurveFitType.RawData Then
                    FunctionReturnValue = .DecelUserRawData.GetInterpolatedValue(Decel, 1, True, False, 0)
                Else
                    FunctionReturnValue = 0.0#
                    ' Coefficient i multiplies Decel^i; with no constants the velocity is zero.
                    For i = 0 To .DecelNumCurveFitConsts - 1
                        FunctionReturnValue = FunctionReturnValue + .DecelCurveFitConstant(i) * Decel ^ i
                    Next i
                End If
                'ft per sec
                FunctionReturnValue = -1.0# * FunctionReturnValue * Convert_to_FPS(.DecelUserRawData.YUnits(1))
            End With
        Else

            ' Example for TSplitDiscWeak, non-dimensional, Decel 0.2: 0.007343031 + 1.224437*0.2 =
            ' 0.2522 (the other terms are zero), returned as -0.2522.
            FunctionReturnValue = -1.0# * (DynamicRegionVMaxSlope1 + (DynamicRegionVMaxSlope2 * Decel) + _
                                  (DynamicRegionVMaxSlope3 * (Decel ^ 2.0#)) + _
                                  (DynamicRegionVMaxSlope4 * (Decel ^ 3.0#)) + _
                                  (DynamicRegionVMaxConstant * (Decel ^ 4.0#)))

        End If

        Return FunctionReturnValue
    End Function

    ''' <summary>
    ''' Solves one time step of a swing check valve. It runs a Newton iteration on disc angle and
    ''' valve flow, satisfying a moment balance on disc and lever and a flow balance with the
    ''' connecting pipes' characteristic constants, and falls back to bisection after 100 passes.
    ''' The resulting Cv is returned in ValveCv and the angle history is stored on the junction.
    ''' </summary>
    Private Sub CalcSwingCheckValveCv(ByRef JctIndex As Integer, ByRef ValveCv As Double)
        ' Only check-valve junctions are solved; for any other type ValveCv is left as passed in.
        If Not (JctObj(JctIndex).JctType = GlobalDeclarations.eJunctionType.ChkVlv) Then Exit Sub
        Dim pipesect1, pipesect3 As Integer
        Dim pipesect2, pipesect4 As Long
        Dim pipe1sect1, pipe1sect2, pipe2sect1, pipe2sect2 As Double
        Dim iRhoPipe, LastTheta, LastFlow As Double
        Dim fInverted, fConverged As Boolean
        Dim fi As Double
        Dim fi1 As Double
        Dim dfi As Double
        Dim dfi1 As Double
        Dim dFlowdTheta As Double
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
        Dim LastFlow2 As Double
        Dim LowBound As Double
        Dim HighBound As Double
        Dim CombinedBound As Double
        Dim IterCount As Integer
        Dim IterMaxCount As Integer
        Dim tstep As Double
        Dim ThetaPrev, ThetaOld As Double
        Dim DiskInertia, Ldisk, DiskArea, DiskWeight As Double
        Dim SpringK, ThetaSpr, ShaftCg, LeverInertia, LeverWeight, LeverAng As Double
        Dim CvThetaLineConstant, CvValveStrokeLineConstant As Double
        Dim ForceLineConstant, ForceLineSlope As Double

        Call GetConnectingPipeSectionNums(JctIndex, pipesect1, pipesect2, pipesect3, pipesect4)
        Call GetCharacteristicConstants(pipesect1, pipesect2, pipesect3, pipesect4, pipe1sect1, pipe1sect2, pipe2sect1, pipe2sect2)

        iRhoPipe = GetRhoAtJct(JctIndex, pipesect1)
        ' Angles are held in degrees; the trigonometric and inertia terms convert them with this
        ' factor.
        deg2rad = 3.1415927 / 180.0#

        With JctObj(JctIndex).JCheckValve
            ValveAngle = .ValveOrientationAngle
            ThetaMin = .ThetaMin
            ThetaMax = .ThetaMax
            ' Effective open Cv. Example: a DesignFactor of 1.21 divides SteadyCV by 1.1.
            SteadyCV = .SteadyCV / JctObj(JctIndex).DesignFactor ^ 0.5
            tstep = ComponentData.SectioningData.TimeStep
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

        ' When the disc rests on ThetaMin, making ThetaOld match zeroes the previous angular speed
        ' in cnst3. The disc then starts from rest instead of carrying motion from before it
        ' reached the stop.
        If ThetaPrev = ThetaMin Then ThetaOld = ThetaMin

        ' cnst1 is the disc weight times its arm; cnst2 scales Q|Q|/Cv^2 into the force balance.
        cnst1 = DiskWeight * Ldisk
        cnst2 = (144.0# * Ldisk * DiskArea) / ((0.0022280100000000003 ^ 2.0#) * iRhoPipe * 62.375)
        ' Inertia term from a central difference. Together with cnst3, the force balance carries
        ' -(I/g)*(theta - (2*ThetaPrev - ThetaOld))*deg2rad/tstep^2, the angular acceleration over
        ' the last two steps. 32.17404 is g in ft/s^2 and turns weight-based inertia into mass.
        ' Example: ThetaPrev 30 and ThetaOld 28 extrapolate to 32 degrees, so the term vanishes
        ' only if the disc keeps the same angular speed.
        cnst3 = ((DiskInertia + LeverInertia) * deg2rad * (ThetaPrev + (ThetaPrev - ThetaOld))) / (32.17404 * (tstep ^ 2.0#))
        cnst4 = 1.0# / ((0.0022280100000000003 ^ 2.0#) * iRhoPipe * 62.375)
        ' fi1 balances the valve's Q|Q|/Cv^2 term, scaled by cnst4, against a line in flow built
        ' from the pipes' characteristic constants. cnst5 is the slope of that line and cnst6 its
        ' constant.
        cnst5 = pipe2sect1 + pipe2sect2
        cnst6 = pipe1sect2 - pipe1sect1

        ' Newton starts from the last step's angle. Near ThetaMax it is pulled 0.1 degree inside,
        ' since ThetaMax is treated as the closed position below.
        LastTheta = JctObj(JctIndex).JCheckValve.PrevTheta

        'back off slightly when the valve is near the maximum angle
        If CommonNumbers.NearRealNumbers(LastTheta, ThetaMax, 0.99999) Then LastTheta = ThetaMax - 0.1

        'Initial guess for the flow
        If PipeObj(pipesect1).FlowDnSecOld(pipesect2) <> 0.0# Then
            ' Seeds Newton with the previous time step's flow at this section end.
            LastFlow = PipeObj(pipesect1).FlowDnSecOld(pipesect2)
        Else
            'A value of zero can disturb the algorithm, so set the initial flow
            LastFlow = 0.00001
        End If
        CombinedBound = 0.00001
        LowBound = 0.000001
        HighBound = 0.000001
        IterCount = 0
        ' Hard cap on passes. The bisection starting at pass 101 normally ends the loop well
        ' before it.
        IterMaxCount = 1000
        LastFlow2 = LastFlow

        Do
            IterCount = IterCount + 1

            'Get the Constants required for the current angle position
            JctObj(JctIndex).JCheckValve.GetCvThetaLineConstants(JctIndex, LastTheta, CvThetaLineConstant, CvValveStrokeLineConstant, ForceLineConstant, ForceLineSlope)

            'Force balance on the disc
            fi = cnst1 * Math.Cos((LastTheta - ValveAngle) * deg2rad) + LeverWeight * ShaftCg * Math.Cos((LastTheta - ValveAngle - LeverAng) * deg2rad) + (SpringK * (ThetaSpr - LastTheta)) + (ForceLineSlope * LastTheta) + ForceLineConstant - cnst2 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) - (((DiskInertia + LeverInertia) / 32.17404) * (LastTheta * deg2rad) / (tstep ^ 2.0#)) + cnst3

            'Derivative of the force balance with respect to the flow
            dfi = -1.0# * ((2.0# * cnst2 * LastFlow) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#))

            'Derivative of the force balance with respect to the angle
            dFlowdTheta = (2.0# * cnst2 * CvValveStrokeLineConstant * (LastFlow * Math.Abs(LastFlow))) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 3.0#) - (deg2rad * (DiskInertia + LeverInertia) / (32.17404 * (tstep ^ 2.0#))) - (cnst1 * deg2rad * Math.Sin(deg2rad * (LastTheta - ValveAngle))) - (LeverWeight * ShaftCg * deg2rad * Math.Sin((LastTheta - ValveAngle - LeverAng) * deg2rad)) - SpringK + ForceLineSlope

            'Flow balance through the valve and its derivatives
            fi1 = cnst4 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) + cnst5 * LastFlow + cnst6
            dfi1 = cnst5 + 2.0# * cnst4 * LastFlow / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#)
            dfi1dTheta = -1.0# * (2.0# * cnst4 * CvValveStrokeLineConstant * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 3.0#))

            If dFlowdTheta * dfi1 - dfi1dTheta * dfi <> 0.0# Then
                ' Newton step for two unknowns by Cramer's rule on the Jacobian [dfi, dFlowdTheta;
                ' dfi1, dfi1dTheta]. dFlowdTheta is the force balance's derivative with respect to
                ' angle. A singular Jacobian leaves the angle unchanged this pass.
                delTheta = (fi1 * dfi - fi * dfi1) / (dFlowdTheta * dfi1 - dfi1dTheta * dfi)
            Else
                delTheta = 0.0#
            End If
            LastTheta = LastTheta + delTheta

            ' Newton iterates stay within [ThetaMin, 0.9999*ThetaMax]. Only the bisection or the
            ' checks after the loop set the angle exactly to ThetaMax.
            If LastTheta > ThetaMax * 0.9999 Then LastTheta = ThetaMax * 0.9999
            If LastTheta < ThetaMin Then LastTheta = ThetaMin

            If dfi <> 0.0# Then
                ' Flow update from the linearised force balance, using delTheta as computed above
                ' before clamping. dfi is proportional to LastFlow, which is why a zero flow is
                ' never used as a seed.
                delFlow = (-fi / dfi) - delTheta * dFlowdTheta / dfi
            Else
                delFlow = 0.0#
            End If
            ' The flow's sign is fixed by the sign of pipe1sect1 - pipe1sect2 and does not change
            ' during the iteration. A step that would cross zero is replaced by half the magnitude
            ' of the previous iterate's flow, held at that sign.
            If (pipe1sect1 - pipe1sect2) > 0 Then
                If LastFlow + delFlow > 0.0# Then
                    'Note: Don't allow LastFlow or delFlow to go less than or equal to zero during swing check valve solution
                    LastFlow = LastFlow + delFlow
                Else
                    'UPGRADE_WARNING: Couldn't resolve default property of object LastFlow2. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    LastFlow = Math.Abs(LastFlow2) / 2.0#
                End If
            Else
                If LastFlow + delFlow < 0.0# Then
                    LastFlow = LastFlow + delFlow
                Else
                    'UPGRADE_WARNING: Couldn't resolve default property of object LastFlow2. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                    LastFlow = -Math.Abs(LastFlow2) / 2.0#
                End If
            End If
            ' Kept as the previous iterate for the zero-crossing fallback above.
            LastFlow2 = LastFlow

            fConverged = False
            fInverted = False

            ' A normal exit needs both residuals within 1e-6. The summed 1e-5 test applies only on
            ' the last allowed pass. fConverged and fInverted are always set together.
            If (Math.Abs(fi) <= LowBound And Math.Abs(fi1) <= HighBound) Then
                fConverged = True
                fInverted = True
            ElseIf IterCount >= IterMaxCount Then
                If Math.Abs(fi) + Math.Abs(fi1) <= CombinedBound Then
                    fConverged = True
                    fInverted = True
                End If
            End If
            ' After 100 Newton passes the angle is found by bisection on the force balance, with
            ' the flow from ValveFlowCalc at each trial angle. The line constants are the ones
            ' from the last Newton pass. For a 90-degree range the width test ends the search
            ' after about 53 halvings and sets both flags.
            If (IterCount > 100) Then
                'Use the bisection method on the angle to find the
                'zero crossing.  When it is found set the convergence
                'flags true to stop solving the nonlinear equations
                Dim ThetaHigh As Double
                Dim ThetaLow As Double
                Dim iflowLow As Integer
                ThetaHigh = ThetaMax
                ThetaLow = ThetaMin
                iflowLow = 0
                Do
                    ' Calculate the new theta
                    LastTheta = ThetaLow + (ThetaHigh - ThetaLow) / 2.0#

                    'Calculate the flow
                    LastFlow = ValveFlowCalc(pipe1sect1, pipe1sect2, pipe2sect1, pipe2sect2, _
                                            CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta, _
                                            iRhoPipe, 0)
                    'Calculate Force Balance
                    fi = cnst1 * Math.Cos((LastTheta - ValveAngle) * deg2rad) + LeverWeight * ShaftCg * Math.Cos((LastTheta - ValveAngle - LeverAng) * deg2rad) + (SpringK * (ThetaSpr - LastTheta)) + (ForceLineSlope * LastTheta) + ForceLineConstant - cnst2 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) - (((DiskInertia + LeverInertia) / 32.17404) * (LastTheta * deg2rad) / (tstep ^ 2.0#)) + cnst3
                    ' Barrier term used only in the bisection. Near ThetaMin it adds a large
                    ' positive amount, and the next line subtracts one near ThetaMax, so the sign
                    ' test below pushes the bracket away from both stops. At 1e-7 above ThetaMin
                    ' the term is (1e-6/1.1e-7)^10, about 3.9e9. At 1e-5 above it is about 1e-10
                    ' and has no effect.
                    fi = fi + ((10.0# ^ -6.0#) / ((10.0# ^ -8.0#) + LastTheta - ThetaMin)) ^ 10.0#
                    ' Same shape, ten times wider. At 1e-4 below ThetaMax the subtracted term is
                    ' about 0.9, and at 1e-3 below it is about 1e-10.
                    fi = fi - ((10.0# ^ -4.0#) / ((10.0# ^ -6.0#) + ThetaMax - LastTheta)) ^ 10.0#

                    'Calculate the flow balance
                    fi1 = cnst4 * (LastFlow * Math.Abs(LastFlow)) / ((CvThetaLineConstant + CvValveStrokeLineConstant * LastTheta) ^ 2.0#) + cnst5 * LastFlow + cnst6

                    ' Accepts either a small force residual or a bracket narrower than 1e-14.
                    If (Math.Abs(fi) < LowBound Or (ThetaHigh - ThetaLow) / 2.0# < 0.00000000000001) Then
                        fInverted = True
                        fConverged = True
                        ' Snaps to the stops so the Cv selection below treats the valve as fully
                        ' open or fully closed.
                        If LastTheta - ThetaMin < 0.00001 Then LastTheta = ThetaMin
                        If CommonNumbers.NearRealNumbers(LastTheta, ThetaMax, 0.99999) Then LastTheta = ThetaMax
                        Exit Do
                    Else
                        If (fi < 0.0#) Then
                            ThetaHigh = LastTheta
                        Else
                            ThetaLow = LastTheta
                        End If
                    End If

                    iflowLow = iflowLow + 1
                Loop While (iflowLow <= 1000)
            End If

        Loop While Not ((fConverged And fInverted) Or (IterCount > IterMaxCount))

        'the check valve did not converge
        With JctObj(JctIndex).JCheckValve
            ' Running out of passes with the disc near closure counts as closed; anywhere else it
            ' is an error.
            If (IterCount > IterMaxCount) Then
                If LastTheta > ThetaMax * 0.99 Then
                    LastTheta = ThetaMax
                Else
                    ' Leaves without storing LastCv, LastKv or the angle history, and ValveCv
                    ' keeps the value the caller passed.
                    TransientSolverError = SolveMod.SolverErrorEnum.CHKVLV_SWINGCHK_ITERATION_ERROR
                    Exit Sub
                End If
            End If
        End With

        ' ThetaMax is the closed end (Cv 0) and ThetaMin the fully open end (SteadyCV). Between
        ' them Cv is linear in the angle.
        If LastTheta >= ThetaMax Then
            LastTheta = ThetaMax
            ValveCv = 0.0#
        ElseIf LastTheta <= ThetaMin Then
            LastTheta = ThetaMin
            ValveCv = SteadyCV
        Else
            'Get the Constant required for the current angle position
            JctObj(JctIndex).JCheckValve.GetCvThetaLineConstants(JctIndex, LastTheta, CvThetaLineConstant, CvValveStrokeLineConstant, 0, 0)
            ' The line constants depend on the angle, so they are fetched again for the final
            ' LastTheta rather than reused from the iteration.
            ValveCv = CvValveStrokeLineConstant * LastTheta + CvThetaLineConstant
        End If

        With JctObj(JctIndex).JCheckValve
            .LastCv = ValveCv
            .LastKv = Cv_To_Kv(ValveCv)
            ' OldTheta must take ThetaPrev before PrevTheta is overwritten, because the two stored
            ' angles feed cnst3 on the next time step.
            .OldTheta = ThetaPrev
            .PrevTheta = LastTheta
        End With
    End Sub
End Module
