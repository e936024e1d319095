''' <summary>The project data the transient solver reads.</summary>
Partial Public Module ComponentData

    Partial Public Structure TransientControlStyle
        Public AirValveMaxIter As Integer
        Public AirValveRelax As Double
        Public AirValveTol As Double
        Public AllowNegativeDP As Boolean
        ''' <summary>Whether cavitation tests stagnation or static pressure against the vapour pressure (StagStaticTypeEnum).</summary>
        Public CavitationPressureType As Integer
        Public CheckpointCreateAtPeriodicStepOpt As CheckpointDiagFreq
        Public CheckpointCreateAtStepOpt As CheckpointDiagFreq
        Public CheckpointCreateAtTimeOpt As CheckpointDiagFreq
        Public CheckpointCreateForFinalStepsOpt As CheckpointDiagFreq
        Public CheckpointSpecifiedStep As Long
        Public CheckpointSpecifiedStepInterval As Long
        Public CheckpointSpecifiedTime As Double
        Public CheckpointSpecifiedTimeUnits As String
        Public CheckpointWriteAtEndOfRun As Boolean
        Public EventOrDesignAlertID As Integer
        Public EventOrDesignAlertName As String
        Public NumPipeCalcThreads As Integer
        Public NumPipeTransientThreads As Integer
        Public PumpStartRelax As Double
        Public PumpTripRelax As Double
        Public ReliefValveRelax As Double
        Public SimulationEndType As Integer
        Public TransientFrictionModel As Integer
        Public UseThreads As Boolean
        ''' <summary>Output is written every Frequency time steps.</summary>
        Public Frequency As Integer

        ''' <summary>Whether a cavitation model is chosen.</summary>
        Public ReadOnly Property IsCavitationModeled As Boolean
            Get
                Return CavitationModel <> cavitationModelEnum.cavitationModelNone
            End Get
        End Property

    End Structure

    Partial Public Structure SectioningProperties
        ''' <summary>Single grid (0, every section every step) or variable grid (1, alternate sections).</summary>
        Public SolutionGridType As Integer
    End Structure

    Partial Public Class GeneralPrefType
        Public AutoSave As Integer
        Public ExtrapolateData As Integer
    End Class

    Partial Public Class SystemDataType
        Public VariableGExists As Boolean
        ''' <summary>Gravity (ft/s²) against time (s) when it varies.</summary>
        Public VariableGTable As New RawDataSet
        Public AmbientPressure As Double = 14.696, AmbientPressureUnits As String = "psia"
        Public StartIndex As Integer
    End Class

    ''' <summary>How output is shown.</summary>
    Public Class OutputDataType
        ''' <summary>1 when there are results to show (the run's output file holds steps), else 0.</summary>
        Public IsThereOutput As Integer
        Public Digits As Integer = 5
        ''' <summary>-1: no limit on the messages kept per junction.</summary>
        Public MaxMesagesPerJct As Integer = -1
    End Class

    ''' <summary>The design alerts: none are set in a project here, so none is hit.</summary>
    Public Class DesignAlertManagerType
        Public Sub CheckDAHitStatus(CurrentStep As Long)
        End Sub
    End Class

    Public OutputData As New OutputDataType
    Public DesignAlertMgr As New DesignAlertManagerType
    ''' <summary>The project's data tables (pump curves, ...), 1-based.</summary>
    Public RawDataManager As New List(Of RawDataSet) From {New RawDataSet}

    ''' <summary>The name of a junction type.</summary>
    Public Function JunctionTypeText(JctType As Integer) As String
        Return [Enum].GetNames(GetType(JunctionTypeEnum)).FirstOrDefault(Function(Name) Name.StartsWith("JctType") AndAlso CInt([Enum].Parse(GetType(JunctionTypeEnum), Name)) = JctType)?.Replace("JctType", "")
    End Function

End Module
