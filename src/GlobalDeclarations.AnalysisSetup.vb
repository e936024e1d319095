Partial Public Module GlobalDeclarations

    ''' <summary>The transient run's cavitation model; DVCM and DGCM are 1 and 2.</summary>
    Public Enum cavitationModelEnum
        cavitationModelNone = 0
        cavitationModelDVCM = 1
        cavitationModelDGCM = 2
        cavitationModelFillingDraining = 3
    End Enum

End Module
