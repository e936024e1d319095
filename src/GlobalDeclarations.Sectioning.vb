Partial Public Module GlobalDeclarations

    ''' <summary>Which stations of a pipe the transient output keeps.</summary>
    Public Enum TransStations
        AllStations = 0
        USDS = 1
        USDSMid = 2
        USMidDS = 3
        UDSelection = 4
        USSaveOnly = 5
    End Enum

    ''' <summary>The kinds of quantity GetConversionFactor converts.</summary>
    Public Enum YUnitTypeEnum
        yLength
        yWavespeed
    End Enum

End Module
