''' <summary>
''' The model's data that the pulsation frequency analysis (PFA) reads and sets: its parameters, the
''' transient run's time step, the junction types and transient-table settings it uses, and the
''' active scenario.
''' </summary>
Partial Public Module ComponentData

    ''' <summary>The pulsation frequency analysis settings.</summary>
    Partial Public Structure PFAParamsStruct

        ''' <summary>How the pulse's peak flow is found.</summary>
        Public Enum PulseMagnitudeType
            AutomaticallyCalculated = 0
            UserSpecified = 1
        End Enum

        ''' <summary>
        ''' How the average-pressure tolerances of pulsation steadying combine. The values match
        ''' AllowedMismatch_ToleranceTypeEnum, which the panel's list uses for the same field.
        ''' </summary>
        Public Enum ToleranceType
            BothAbsoluteAndRelative = 0
            EitherAbsoluteOrRelative = 1
            AbsoluteOnly = 2
            RelativeOnly = 3
        End Enum

        Public PulsationFrequencyAnalysisMode As pulsationFreqAnalysisModeEnum

        ' The pulse (natural frequency evaluation)
        ''' <summary>The Number of the junction the pulse is applied at; 0 for none.</summary>
        Public PFAPulseLocationTag As Integer
        Public PFAPulseMagnitudeType As PulseMagnitudeType
        ''' <summary>The pulse's peak flow, in PFAPulseMagnitudeUnits; -1 when not known.</summary>
        Public PFAPulseMagnitudeValue As Single
        ''' <summary>The user's increment over the steady flow; -1 when not given.</summary>
        Public PFAUserPulseMagnitudeValue As Single
        Public PFAPulseMagnitudeUnits As String
        Public PFAPulseStartTime As Single
        Public PFAPulseStartTimeUnits As String
        Public PFAPulseSource As PFAPulseSourceEnum

        ' The cutoff frequency
        Public PFACutoffFequencyType As pfacutofftypeEnum
        ''' <summary>The highest frequency of interest, in Hz; -1 when not set.</summary>
        Public PFACutoffFrequency As Single
        Public PFANumHeads_CutoffFreq As Integer
        Public PFAPumpSpeed_CutoffFreq As Single
        ''' <summary>The buffer on the pump speed, in percent.</summary>
        Public PFAPumpSpeedBuffer As Single
        Public MinNumFequencySamples As Integer

        ' The positive-displacement pump
        Public PFAPumpNumHeads As Integer
        Public PFAPumpSpeed As Single
        Public PFAScenarioRPM As Single
        Public PFAPumpMinRPM As Single, PFAPumpMinRPMUnits As String
        Public PFAPumpBore As Single, PFAPumpBoreUnits As String
        Public PFAPumpStroke As Single, PFAPumpStrokeUnits As String
        Public PFAPumpRodLength As Single, PFAPumpRodLengthUnits As String
        Public PFAPumpClearance As Single, PFAPumpClearanceUnits As String
        Public PFAPumpSuctionPress As Single, PFAPumpSuctionPressUnits As String
        Public PFAPumpDischargePress As Single, PFAPumpDischargePressUnits As String

        ' Steady-state pulsation
        ''' <summary>The Number of the reciprocating pump chosen; 0 for a user-defined one.</summary>
        Public ReciprocatingCompressorTag As Integer
        Public EvaluatingAPI618 As Boolean
        Public UsePulsationSteadying As Boolean
        Public MaximumSettlingBlocks As Integer
        Public SuccessiveSettlingBlocksRequired As Integer
        Public RevolutionsOrStepsPerSettlingBlock As Integer

        ''' <summary>The frequency resolution last shown on the results' graph, as text.</summary>
        Public PFAGraphFrequencyResolution As String

        ' The average-pressure tolerances start at their defaults (either tolerance, 0.1 psia,
        ' 0.1 %) until they are set.
        Private mToleranceType As ToleranceType?
        Private mAbsolute As Single?
        Private mAbsoluteUnits As String
        Private mRelative As Single?

        Public Property AllowedMismatchAvgPressure_ToleranceType As ToleranceType
            Get
                Return If(mToleranceType, ToleranceType.EitherAbsoluteOrRelative)
            End Get
            Set(value As ToleranceType)
                mToleranceType = value
            End Set
        End Property

        Public Property AllowedMismatchAvgPressure_Absolute As Single
            Get
                Return If(mAbsolute, 0.1F)
            End Get
            Set(value As Single)
                mAbsolute = value
            End Set
        End Property

        Public Property AllowedMismatchAvgPressure_Absolute_Units As String
            Get
                Return If(mAbsoluteUnits, "psia")
            End Get
            Set(value As String)
                mAbsoluteUnits = value
            End Set
        End Property

        ''' <summary>The relative tolerance, in percent.</summary>
        Public Property AllowedMismatchAvgPressure_Relative As Single
            Get
                Return If(mRelative, 0.1F)
            End Get
            Set(value As Single)
                mRelative = value
            End Set
        End Property

        ''' <summary>Makes this a copy of Source.</summary>
        Public Sub CopyMeFrom(Source As PFAParamsStruct)
            PulsationFrequencyAnalysisMode = Source.PulsationFrequencyAnalysisMode
            PFAPulseLocationJctIndex = Source.PFAPulseLocationJctIndex
            PFAPulseSource = Source.PFAPulseSource
            PFACutoffFequencyType = Source.PFACutoffFequencyType
            PFAPulseLocationTag = Source.PFAPulseLocationTag
            PFAPulseMagnitudeType = Source.PFAPulseMagnitudeType
            PFAPulseMagnitudeValue = Source.PFAPulseMagnitudeValue
            PFAUserPulseMagnitudeValue = Source.PFAUserPulseMagnitudeValue
            PFAPulseMagnitudeUnits = Source.PFAPulseMagnitudeUnits
            PFAPulseStartTime = Source.PFAPulseStartTime
            PFAPulseStartTimeUnits = Source.PFAPulseStartTimeUnits
            PFACutoffFrequency = Source.PFACutoffFrequency
            PFANumHeads_CutoffFreq = Source.PFANumHeads_CutoffFreq
            PFAPumpSpeed_CutoffFreq = Source.PFAPumpSpeed_CutoffFreq
            PFAPumpSpeedBuffer = Source.PFAPumpSpeedBuffer
            MinNumFequencySamples = Source.MinNumFequencySamples
            PFAPumpNumHeads = Source.PFAPumpNumHeads
            PFAPumpSpeed = Source.PFAPumpSpeed
            PFAScenarioRPM = Source.PFAScenarioRPM
            PFAPumpMinRPM = Source.PFAPumpMinRPM
            PFAPumpMinRPMUnits = Source.PFAPumpMinRPMUnits
            PFAPumpBore = Source.PFAPumpBore
            PFAPumpBoreUnits = Source.PFAPumpBoreUnits
            PFAPumpStroke = Source.PFAPumpStroke
            PFAPumpStrokeUnits = Source.PFAPumpStrokeUnits
            PFAPumpRodLength = Source.PFAPumpRodLength
            PFAPumpRodLengthUnits = Source.PFAPumpRodLengthUnits
            PFAPumpClearance = Source.PFAPumpClearance
            PFAPumpClearanceUnits = Source.PFAPumpClearanceUnits
            PFAPumpSuctionPress = Source.PFAPumpSuctionPress
            PFAPumpSuctionPressUnits = Source.PFAPumpSuctionPressUnits
            PFAPumpDischargePress = Source.PFAPumpDischargePress
            PFAPumpDischargePressUnits = Source.PFAPumpDischargePressUnits
            ReciprocatingCompressorTag = Source.ReciprocatingCompressorTag
            EvaluatingAPI618 = Source.EvaluatingAPI618
            UsePulsationSteadying = Source.UsePulsationSteadying
            MaximumSettlingBlocks = Source.MaximumSettlingBlocks
            SuccessiveSettlingBlocksRequired = Source.SuccessiveSettlingBlocksRequired
            RevolutionsOrStepsPerSettlingBlock = Source.RevolutionsOrStepsPerSettlingBlock
            PFAGraphFrequencyResolution = Source.PFAGraphFrequencyResolution
            mToleranceType = Source.mToleranceType
            mAbsolute = Source.mAbsolute
            mAbsoluteUnits = Source.mAbsoluteUnits
            mRelative = Source.mRelative
        End Sub

    End Structure

    Public Enum pfacutofftypeEnum
        pfacutofftypeUser = 0
        pfacutofftypePDPump = 1
    End Enum

    Public Enum PFAPulseSourceEnum
        PFAPulseSourcePDPump = 0
        PFAPulseSourceOther = 1
    End Enum

    ''' <summary>
    ''' The junction types, as JunctionCommon.JctType holds them (the solver's names and the PFA's
    ''' jctFlowKnown and jctPump; the pulse's junctions are types 3 and 17). The K... names are the
    ''' boundary kinds of the solver's infinite-pipe and known-flow calculations, by junction type.
    ''' </summary>
    Public Enum JunctionTypeEnum
        JctTypeBranch = 1
        JctTypeReservoir = 2
        JctTypeFlowKnown = 3
        JctTypeAir = 4
        JctTypeAreaChange = 5
        JctTypePressureKnown = 6
        JctTypeTeeWye = 7
        JctTypeCheckValve = 8
        JctTypeControl = 9
        JctTypeConsumer = 10
        JctTypeElbow = 11
        JctTypeGeneralComponent = 12
        JctTypeLiquidAccumulator = 13
        JctTypeOrifice = 14
        JctTypeReliefValve = 15
        JctTypeScreen = 16
        JctTypePump = 17
        JctTypeSprayDevice = 18
        JctTypeVolumeBalance = 19
        JctTypeValve = 20
        JctTypeVenturi = 21
        JctTypeGasAccumulator = 22
        JctTypeConnector = 23
        JctTypeSurgeTank = 24
        JctTypeWeir = 28
        JctTypeTurbine = 29
        jctFlowKnown = 3
        jctPump = 17
        KP_Branch = 1
        KP_Tank = 2
        KQ_DadtConstant = 3
        KP_DadtConstant = 6
        KPI_TeeWye = 7
        ModifiedPumpNode = 17
        KP_SurgeTank = 24
    End Enum

    ''' <summary>What an assigned-flow junction's Flow gives.</summary>
    Public Enum AssignedFlowTypeEnum
        FlowVolumeRate = 0
        FlowMassRate = 1
    End Enum

    ''' <summary>The kinds of pump that set their flow; 0 is none of them.</summary>
    Public Enum FixedFlowPumpTypeEnum
        LPMassFlowPump = 1
        HPMassFlowPump = 2
        ReciprocatingCmp = 3
    End Enum

    Public Enum PumpCategoryEnum
        flowBasedFourQuadrant = 0
        pcGenerator = 1
        PumpCategoryTurbine = 2
        PumpCategoryPD = 3
    End Enum

    ''' <summary>How a positive-displacement pump's flow is given.</summary>
    Public Enum PDCompressorFlowrateType
        PDCompressorSpecMMSDF_SolveHPPLV = 1
        PDCompressorSpecMSSDFLPPLV = 2
    End Enum

    ''' <summary>A special condition an assigned flow's transient follows instead of its table.</summary>
    Public Enum JctFlowKnownTransientSpecialEnum
        None = 0
    End Enum

    ''' <summary>Whether a transient table holds given values or percentages of the steady ones.</summary>
    Public Enum SpecifyDepValPctEnum
        GivenValues = 0
    End Enum

    ''' <summary>Where a transient table's times count from.</summary>
    Public Enum AssumeTimeEnum
        FromTransientStart = 0
    End Enum

    ''' <summary>How a pump behaves in the transient.</summary>
    Public Enum JctPumpModelEnum
        TimeDependent = 1
    End Enum

    Public Enum JctPeriodicFlagEnum
        NotPeriodic = 0
    End Enum

    Public Enum JctChoppedSineEnum
        NotChoppedSine = 0
    End Enum

    ''' <summary>One scenario of the model.</summary>
    Public Class ScenarioType
        ''' <summary>0 for an ordinary scenario; otherwise a scenario the program built for an analysis.</summary>
        Public ScenarioTypeFlag As Integer
        ''' <summary>SolverScenarioNameManager.ReadOnlyFlagEnum.ReadOnly (1) when it may not be edited.</summary>
        Public ReadOnlyScenarioFlag As Integer
    End Class

    ''' <summary>The model's scenarios.</summary>
    Public Class ScenarioManagerType
        Public ActiveScenario As New ScenarioType
    End Class

    Public Class SolverScenarioNameManager
        Public Enum ReadOnlyFlagEnum
            [ReadOnly] = 1
        End Enum
    End Class

    Public ScenarioMgr As New ScenarioManagerType

End Module
