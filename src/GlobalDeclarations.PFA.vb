''' <summary>Program-wide enums of the pulsation frequency analysis.</summary>
Partial Public Module GlobalDeclarations

    Public Enum pulsationFreqAnalysisModeEnum
        None = 0
        NaturalFrequencyEvaluation = 1
        SteadyStatePulsation = 2
    End Enum

    ''' <summary>The entries of the tolerance-type list; the values are those of PFAParamsStruct.ToleranceType.</summary>
    Public Enum AllowedMismatch_ToleranceTypeEnum
        BothTolerances = 0
        EitherTolerance = 1
        AbsoluteTolerance = 2
        RelativeTolerance = 3
    End Enum

End Module

''' <summary>Resource definitions: the junction type numbers as JunctionCommon.JctType holds them.</summary>
Public NotInheritable Class ResDefs
    Public Enum JctType
        FlowKnown_JUNCTION = ComponentData.JunctionTypeEnum.jctFlowKnown
        Pump_JUNCTION = ComponentData.JunctionTypeEnum.jctPump
    End Enum
End Class
