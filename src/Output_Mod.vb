''' <summary>Texts the program's output shows for the model's settings.</summary>
Partial Public Module Output_Mod

    ''' <summary>The name of a cavitation model (a cavitationModelEnum value).</summary>
    Public Function GetCavitationModelText(CavitationModel As Integer) As String
        Select Case CavitationModel
            Case cavitationModelEnum.cavitationModelNone : Return "No Cavitation"
            Case cavitationModelEnum.cavitationModelDVCM : Return "Discrete Vapor Cavitation Model (DVCM)"
            Case cavitationModelEnum.cavitationModelDGCM : Return "Discrete Gas Cavitation Model (DGCM)"
            Case cavitationModelEnum.cavitationModelFillingDraining : Return "Filling/Draining"
            Case Else : Return ""
        End Select
    End Function

End Module
