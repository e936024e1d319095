Partial Public Module ComponentData

    Partial Public Structure SectioningProperties
        ''' <summary>How the time step is found: the fewest sections within the variance, a section count in the controlling pipe, or a given step.</summary>
        Public Enum SearchModes
            Automatic = 0
            FixedSectionCount = 1
            FixedTimeStep = 2
        End Enum

        Public SearchMode As SearchModes
        ''' <summary>True uses the standard 10 % variance limit, False UserVariancePercent.</summary>
        Public UseStandardVariance As Boolean
        Public UserVariancePercent As Single
        ''' <summary>The section count of the controlling pipe in FixedSectionCount mode.</summary>
        Public FixedSectionCount As Integer
        Public FixedTimeStepSeconds As Single
        ''' <summary>The index of the pipe with the shortest wave time, set by the search.</summary>
        Public ControllingPipeIndex As Integer

        Public Sub CopyMeFrom(Other As SectioningProperties)
            SearchMode = Other.SearchMode
            UseStandardVariance = Other.UseStandardVariance
            UserVariancePercent = Other.UserVariancePercent
            FixedSectionCount = Other.FixedSectionCount
            FixedTimeStepSeconds = Other.FixedTimeStepSeconds
            ControllingPipeIndex = Other.ControllingPipeIndex
            TimeStep = Other.TimeStep
        End Sub

        Public Function GetSectioningSearchModeDisplayText(Mode As SearchModes) As String
            Select Case Mode
                Case SearchModes.Automatic : Return "Automatic"
                Case SearchModes.FixedSectionCount : Return "Fixed Control Pipe Section Count"
                Case SearchModes.FixedTimeStep : Return "Fixed Time Step"
                Case Else : Return Mode.ToString
            End Select
        End Function
    End Structure

    Partial Public Structure TransientControlStyle
        ''' <summary>The number of time steps from start to stop.</summary>
        Public TotalTimeSteps As Long
        Public TimeStepSeconds As Single
        ''' <summary>The time step in TimeStepUnits.</summary>
        Public TimeStep As Single
        Public TimeStepUnits As String
    End Structure

End Module
