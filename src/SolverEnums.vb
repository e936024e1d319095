' The enum families the transient solver compares junction types, states, models and codes with.
' Families that name the same thing carry the same numbers: a junction's JctType is one code
' (1 branch, 2 reservoir, 3 assigned flow, 4 air valve, 5 area change, 6 assigned pressure, 7 tee/wye,
' 8 check valve, 9 control valve, 10 dead end, 11 elbow, 12 general component, 13 liquid accumulator,
' 14 orifice, 15 relief valve, 16 screen, 17 pump, 18 spray, 19 volume balance, 20 valve, 21 venturi,
' 22 gas accumulator, 23 connector, 24 surge tank, 28 weir, 29 turbine), which NumberOfComponentTypes is also indexed by.

Partial Public Module GlobalDeclarations

    Public Enum pumpSpecialConditions
        pumpNoSpecialCondition = 0
    End Enum

    ''' <summary>
    ''' Simple is 0, so a field of this type that was never set reads as Simple.
    ''' </summary>
    Public Enum SimpleOrExtended
        Simple = 0
        Extended = 1
    End Enum

    Public Enum AlternativeOptionEnum
        UseAlternativeOption = 1
    End Enum

    Public Enum AnimationModeEnum
        AnimationContinuous = 0
        AnimationModePlay = 1
        AnimationOnPushButton = 2
    End Enum

    Public Enum BPType
        BPType_Variable = 1
    End Enum

    Public Enum ComponentListEnum
        clsAirValve = 5
    End Enum

    Public Enum ControlIfExceededOptions
        ImaginaryRoots = 1
    End Enum

    ''' <summary>
    ''' Two pairs of names share numbers here (Polynomial with OLDcurveFitType at 1, XYPairs with
    ''' newCurveFitType at 2), so a Select Case that lists both names of a pair only ever enters the
    ''' first of those branches, and ToString may give back either name.
    ''' </summary>
    Public Enum CurveFitTypeEnum
        CurveFitTypePolynomial = 1
        CurveFitTypeXYPairs = 2
        newCurveFitType = 2
        OLDcurveFitType = 1
    End Enum

    ''' <summary>
    ''' The thirteen sources run 0 to 12 in the same order as checkvalvedynperfDataSource (Ball with
    ''' BBall through Swing_DN100_T with TSwing), so a value of one turns into the other by an
    ''' integer cast.
    ''' </summary>
    Public Enum DP_PerformanceDataSrc
        Ball_DN200_B = 0
        Dual_Disc_DN200_B = 1
        Resilient_Hinge_DN200_B = 2
        Resilient_Hinge_With_Spring_DN200_B = 3
        Silent_DN200_B = 4
        Swing_DN200_B = 5
        Tilted_Disc_DN200_B = 6
        Knife_Gate_Moving_Ball_DN100_T = 7
        Nozzle_Strong_DN300_T = 8
        Nozzle_Weak_DN300_T = 9
        Split_Disc_Strong_DN200_T = 10
        Split_Disc_Weak_DN200_T = 11
        Swing_DN100_T = 12
    End Enum

    Public Enum DataTypeEnum
        TypicallyConstant = 0
    End Enum

    ''' <summary>
    ''' Head here and SubmergedPumpSurfaceTypeEnum.Head are both 0 but belong to different enums, so
    ''' the name must be qualified wherever both are in scope.
    ''' </summary>
    Public Enum DependentDataTypeEnum
        Head = 0
        PumpTorque = 1
    End Enum

    Public Enum ExitPressureTypeEnum
        PressureExit = 0
    End Enum

    Public Enum ExitTypeEnum
        SpecifyExitTypeNormal = 0
    End Enum

    Public Enum FieldDataEnum
        AccelerationData = 0
        LengthperTimeData = 1
    End Enum

    Public Enum FilePathType
        HydraulicsPath = 0
    End Enum

    Public Enum FilePathTypeEnum
        FileTypeInputDB = 0
    End Enum

    Public Enum FlowUnitEnum
        unitsFlowGPM = 0
    End Enum

    ''' <summary>
    ''' Both angle choices are plain indexes 0 and 1; an unset field reads as JCT_THETA.
    ''' </summary>
    Public Enum FourQuadAngleType
        JCT_THETA = 0
        PUMP_THETA = 1
    End Enum

    Public Enum JctEnum
        CHECK_VALVE = 8
        Pump = 17
    End Enum

    ''' <summary>
    ''' Three names stand for the valve code 20 and jtBCPUMP for the pump code 17, the same numbers
    ''' the junction type codes use, so any of them compares directly with a junction's JctType.
    ''' </summary>
    Public Enum JctTypeEnum
        BranchJct = 1
        TeeJct = 7
        CheckValveJct = 8
        JctTypeValve2 = 20
        FAVAD_HW_VALVE_FORCE_BALANCE_JCT_TYPE = 20
        jtBCPUMP = 17
        jtBCVALVE = 20
    End Enum

    ''' <summary>
    ''' Pump is 17 here as in JctEnum, junctionEnum and JunctionType, but StartupSpeedTypeEnum.Pump
    ''' is 0, so an unqualified Pump can name either number.
    ''' </summary>
    Public Enum JctType_Enum
        AirValve = 4
        AsgnFlow = 3
        CheckValve = 8
        Pump = 17
    End Enum

    Public Enum JunctionSpecialCondition
        ShuttleValvePressureSource = 1
    End Enum

    Public Enum JunctionTypes
        BranchType = 1
        ReservoirType = 2
        specHeadJctType = 6
        wyeTeeType = 7
        controlValveType = 9
        pumpJctType = 17
    End Enum

    Public Enum LangGroupEnum
        langgroupEVENT_MESSAGES = 0
        langgroupGENERAL = 1
        langgroupJCT_STATUS = 2
        langgroupSOLUTION_INFO = 3
        langgroupSPECIAL_VALVE_INFO = 4
        langgroupSYSTEM_CHECKS = 5
    End Enum

    Public Enum LiqLevelEnum
        LiqLevelAll = 0
        LiqLevelHydro = 1
    End Enum

    ''' <summary>
    ''' LossType_KV is 1 here while SolveMod's ValveLossTypeEnum gives its Kv 7, so values of the
    ''' two enums cannot be cast into each other.
    ''' </summary>
    Public Enum LossTypeEnum
        LossType_CV = 0
        LossType_KV = 1
    End Enum

    Public Enum ModelRunStatus
        GasVolumeBelowMinimumError = 0
        InvalidlyDecoupled = 1
    End Enum

    Public Enum OpenClosedStateEnum
        OpenEnum = 0
    End Enum

    Public Enum PercentRatedEnum
        Percent = 0
    End Enum

    ''' <summary>
    ''' Four end positions take 0 to 3; a field of this type left unset reads as DownstreamPipeEnd.
    ''' </summary>
    Public Enum PipeEndEnum
        DownstreamPipeEnd = 0
        PipeAtDownstreamEnd = 1
        PipeAtUpstreamEnd = 2
        UpstreamPipeEnd = 3
    End Enum

    Public Enum PressTypeEnum
        unitHead = 0
    End Enum

    Public Enum PressureAmbientLocationEnum
        UseElevation = 0
    End Enum

    Public Enum PressureUnitEnum
        unitsPressurePSI = 0
    End Enum

    ''' <summary>
    ''' Neither member is 0, so a field of this type that was never assigned holds a value that
    ''' names no member.
    ''' </summary>
    Public Enum PropCurveEndPostionEnum
        NOPartialSectionInPlay = 2
        PartialSectionInPlayNotBC = 3
    End Enum

    Public Enum PumpControlEnum
        FLOW_CONTROL_LOOP = 0
        PRESSURE_CONTROL_LOOP = 1
        SPECIFIED_N = 2
    End Enum

    ''' <summary>
    ''' These numbers match CurveFitTypeEnum (1 for the polynomial fit, 2 for the points), whereas
    ''' curveFitTypes uses 0 for data points and 1 for the polynomial, so casting between
    ''' curveFitTypes and either of the others changes the meaning.
    ''' </summary>
    Public Enum PumpCurveFitTypes
        LinearInterpolation = 2
        Quadratic = 1
    End Enum

    Public Enum PumpFlowTypeEnum
        flowActual = 0
        flowStandard = 1
    End Enum

    ''' <summary>
    ''' Normal operation is 0, so a pump whose operation was never set counts as normal.
    ''' </summary>
    Public Enum PumpOperationEnum
        PumpOperationNormal = 0
        PumpOperationTripped = 1
        PumpOperationStartup = 2
    End Enum

    Public Enum PumpTransientModelEnum
        PumpTransAbsoluteFlow = 0
        PumpTransientFixedSpeed = 1
        PumpTransientHyrodToolsCharPump = 2
        PumpTransPATCharacteristics = 3
        PumpTransPercentSpeed = 4
    End Enum

    Public Enum PumpTransientModelType
        AngularMomentum = 0
        DimensionlessSynchronous = 1
        FourQuadrant = 2
        SingleCurve = 3
    End Enum

    ''' <summary>
    ''' pumpcentrifugal shares 0 with PumpTypeCentrifugal and reciprocatingPiston shares 3 with
    ''' PumpTypeReciprocating; comparing against either name of a pair gives the same result.
    ''' </summary>
    Public Enum PumpTypeEnum
        PumpTypeCentrifugal = 0
        pumpcentrifugal = 0
        PumpTypePositiveDisplacement = 1
        PumpTypeRotaryDisplacement = 2
        PumpTypeReciprocating = 3
        reciprocatingPiston = 3
        ptSuddenStart = 4
    End Enum

    Public Enum RVDataProcessEnum
        RVDataProcessNone = 0
    End Enum

    Public Enum ReferencePressureTypeEnum
        pumpGage = 0
        pumpStagnation = 1
    End Enum

    ''' <summary>
    ''' Cv at 0 and Kv at 1 follow the same order as LossTypeEnum.
    ''' </summary>
    Public Enum ReliefValveLossTypeEnum
        CvVolCap = 0
        KvVolCap = 1
    End Enum

    Public Enum ReliefValveTypeEnum
        iBuckling = 0
        SafetyRelief = 1
    End Enum

    Public Enum SectionGridEnum
        GridTypeSingle = 0
        GridTypeVariable = 1
    End Enum

    Public Enum SpecialCond
        NoBC = 0
        FlowZero = 1
        FlowBC = 2
    End Enum

    Public Enum SpecialCondition
        BeginningOfInfinitePipe = 1
    End Enum

    Public Enum SpecialConditionEnum
        [None] = 0
    End Enum

    Public Enum StagStaticTypeEnum
        StagnationType = 0
        StaticType = 1
    End Enum

    Public Enum StartupSpeedTypeEnum
        Pump = 0
        Run = 1
        Synchronous = 2
    End Enum

    Public Enum SubmergedPumpEnum
        No = 0
    End Enum

    Public Enum SubmergedPumpSurfaceTypeEnum
        Head = 0
    End Enum

    Public Enum TankOption
        Infinite = 0
    End Enum

    Public Enum TankTypeEnum
        TankGeneral = 1
    End Enum

    Public Enum TransientSpecialConditionEnum
        TransientPump_SimpleDemandPattern = 2
    End Enum

    Public Enum VolumeVsElevOpts
        Constant = 0
    End Enum

    Public Enum WeirEquationEnum
        Francis = 0
        KindsvaterCarter = 1
    End Enum

    Public Enum WeirTypeEnum
        Cipolletti = 0
        RectangularSharp = 1
        VNotchSharp = 2
    End Enum

    Public Enum checkvalvePerformanceDataType
        Dimensional = 0
        NonDimensional = 1
        UserDefined = 2
    End Enum

    ''' <summary>
    ''' Kept in step with DP_PerformanceDataSrc: the B and T prefixes take the places of that enum's
    ''' _B and _T suffixes, value for value.
    ''' </summary>
    Public Enum checkvalvedynperfDataSource
        BBall = 0
        BDualDisc = 1
        BResilientHinge = 2
        BResilientHingeWithSpring = 3
        BSilent = 4
        BSwing = 5
        BTiltedDisc = 6
        TMovingBall = 7
        TNozzleStrong = 8
        TNozzleWeak = 9
        TSplitDiscStrong = 10
        TSplitDiscWeak = 11
        TSwing = 12
    End Enum

    Public Enum curveFitTypes
        curveDataPoints = 0
        curvePolynomial = 1
    End Enum

    Public Enum cvModelEnum
        cvModelCV = 0
        cvModelDP = 1
        cvModelKv = 2
    End Enum

    ''' <summary>
    ''' cvStateControlling is 0, so an unset state reads as controlling; the override state 9 and
    ''' the controlling state 0 carry the same numbers as solvecontrolcvstatusEnum's
    ''' CV_OVERRIDE_ACTIVE and ControlValveThrottling.
    ''' </summary>
    Public Enum cvStateEnum
        cvStateControlling = 0
        cvStateFailedOpen = 1
        cvStateFailedOpenPermanent = 2
        cvStateFailedClosed = 3
        cvStateClosingTowardsFailure = 4
        cvStateOpeningTowardsFailure = 5
        cvStateOpeningTowardsControl = 6
        cvStateClosingTowardsControl = 7
        cvStateFailedClosedPermanent = 8
        cvStateOverrideControl = 9
        cvStateCvTrasnsientAfterControl = 10
    End Enum

    Public Enum cvValveTypeEnum
        cvValveFCV = 0
        cvValvePRV = 1
        cvValvePSV = 2
    End Enum

    Public Enum cvoverrideFunctionEnum
        cvoverrideFunctionNone = 0
        cvoverrideFunctionHighFlow = 1
        cvoverrideFunctionHighOutletPressure = 2
        cvoverrideFunctionHighPressure = 3
        cvoverrideFunctionLowInletPressure = 4
        cvoverrideFunctionLowPressure = 5
    End Enum

    Public Enum cvoverrideStateEnum
        cvoverrideStateNormal = 0
        cvoverrideStateOverrideActive = 1
    End Enum

    Public Enum diaChangeEnum
        diaInput = 0
        diaSolverReduced = 1
    End Enum

    Public Enum eJunctionType
        ChkVlv = 8
    End Enum

    Public Enum eventEnum
        eventEXPR = 100
    End Enum

    ''' <summary>
    ''' Members and values are the same as in transientFrictionModelEnum, so TV_Simple and
    ''' TV_Brunone must be qualified when both enums are in scope.
    ''' </summary>
    Public Enum frictionChoiceEnum
        TV_Simple = 1
        TV_Brunone = 2
    End Enum

    ''' <summary>
    ''' Inlet 1 and outlet 2 match jctPortEnum and the indexes DP_JctHydro reads from JctElevation:
    ''' 1 for the inlet and 2 for the outlet.
    ''' </summary>
    Public Enum jctInletEnum
        JunctionInlet_US = 1
        JunctionInlet_DS = 2
    End Enum

    Public Enum jctPortEnum
        JunctionInlet = 1
        JunctionOutlet = 2
    End Enum

    Public Enum jctTransientConditionTypeEnum
        jctTransientConditionType_FlowClosed = 0
        jctTransientConditionType_FlowConstant = 1
    End Enum

    ''' <summary>
    ''' jctstatusOpen is 0, so a junction whose status was never set reads as open.
    ''' </summary>
    Public Enum jctstatusEnum
        jctstatusOpen = 0
        jctstatusClosed = 1
        jctstatusOpening = 2
        jctstatusClosing = 3
        jctstatusInadequate = 4
    End Enum

    ''' <summary>
    ''' Tank takes the reservoir code 2, and the others take the junction type codes of the same
    ''' names.
    ''' </summary>
    Public Enum junctionEnum
        Tank = 2
        AirValve = 4
        AssignedFlow = 3
        AssignedPressure = 6
        Pump = 17
        SprayDischarge = 18
        Valve = 20
    End Enum

    Public Enum legTypeEnum
        closedTank = 0
    End Enum

    Public Enum paramValEnum
        paramValAnimateSolver = 0
    End Enum

    Public Enum pipefillingPhaseEnum
        pipefillingPhaseLiquid = 0
        pipefillingPhaseGas = 1
        pipefillingPhaseInterfaceLiquidGas = 2
        pipefillingPhaseInterfaceGasLiquid = 3
    End Enum

    Public Enum pressureTypeEnum
        pressureDifferential = 0
        PressureGaugeOrSolverUnits = 1
        pressureHead = 2
    End Enum

    Public Enum pumpControlConditionEnum
        dpGage = 0
    End Enum

    Public Enum pumpControlTypeEnum
        deltaPressureGageControl = 0
        deltaPressureStgntnControl = 1
        suctionGageControl = 2
        suctionStgntnControl = 3
    End Enum

    Public Enum pumpTransModelEnum
        BasicMomentumEnergyModel = 0
        LumpedInertiaModel = 1
        VarSpeedPumpModel = 2
        WebInertiaModel = 3
    End Enum

    Public Enum pumpTransientEnum
        specifiedSpeed = 0
    End Enum

    Public Enum secondaryFailureActionEnum
        valveSecFailActionClose = 0
        valveSecFailActionReverse = 1
    End Enum

    ''' <summary>
    ''' simEndOnEvent and EventEncountered are both 1. SolverErrorEnum gives ending on an event 10
    ''' and on a design alert 11, so these values cannot stand in for those error codes.
    ''' </summary>
    Public Enum simEndTypeEnum
        simEndOnEvent = 1
        EventEncountered = 1
        DesignAlertReached = 2
    End Enum

    ''' <summary>
    ''' These two names line up with cvStateEnum's cvStateControlling (0) and cvStateOverrideControl
    ''' (9), so a status held in one enum compares equal to the other as integers.
    ''' </summary>
    Public Enum solvecontrolcvstatusEnum
        ControlValveThrottling = 0
        CV_OVERRIDE_ACTIVE = 9
    End Enum

    Public Enum sortEnum
        sortDescending = 0
    End Enum

    Public Enum specialJuncConditionEnum
        specialNoConditions = 0
        specialClosedEnd = 1
        specialFreeEnd = 2
    End Enum

    Public Enum tankBaseTypeEnum
        InfiniteTank = 0
        StandpipeTank = 1
    End Enum

    Public Enum tankSpecialConditionEnum
        TankBoosterPump = 1
    End Enum

    Public Enum transientFrictionModelEnum
        TV_Simple = 1
        TV_Brunone = 2
    End Enum

    Public Enum transientSpecConEnums
        transientSpecConInfinitePipe = 1
    End Enum

    Public Enum transientStateEnum
        stateUserSet = 0
    End Enum

    Public Enum unitsTimeEnum
        unitsTime = 0
    End Enum

    Public Enum valveControlTypeEnum
        valveControlPressure = 0
    End Enum

    Public Enum valveLocationTypeEnum
        valveLocationDnstream = 0
        valveLocationFlow = 1
        valveLocationUpstream = 2
    End Enum

End Module

Partial Public Module ComponentData

    Public Enum objtypesEnum
        objtypeJct = 0
        objtypePipe = 1
    End Enum


    Public Enum ComponentTypeEnum
        comp_JctTeeWye = 7
    End Enum

    ''' <summary>
    ''' Aliases with an i prefix repeat the codes of named members (iAirValve with AirValve at 4,
    ''' iPresKnown with AssignedPressure at 6, iSpray with Spray at 18), and PRV and iBV_FCV both
    ''' take the control valve code 9. ToString on a shared value may return either name.
    ''' </summary>
    Public Enum JunctionType
        Branch = 1
        Reservoir = 2
        AirValve = 4
        AssignedFlow = 3
        AssignedPressure = 6
        CheckValve = 8
        PRV = 9
        LiquidAccumulator = 13
        Pump = 17
        Spray = 18
        VolumeBalance = 19
        GasAccumulator = 22
        SurgeTank = 24
        Weir = 28
        Turbine = 29
        Pipeline = 0
        iAirValve = 4
        iPresKnown = 6
        iBV_FCV = 9
        iReliefValve = 15
        iSpray = 18
        iValve = 20
    End Enum


End Module

Partial Public Module Common_Mod

    ''' <summary>
    ''' Root, ROOT_FIND_CONVERGED and RootUnique are all 0, the only value for a single converged
    ''' root. RootMultiple is the one positive value, and each negative value names a way the search
    ''' ended without a single real root.
    ''' </summary>
    Public Enum rootEnum
        Root = 0
        ROOT_FIND_CONVERGED = 0
        RootUnique = 0
        RootMultiple = 1
        FunctionIncreasing = -1
        No_solution = -2
        RootImaginary = -3
        RootError = -4
    End Enum

End Module
