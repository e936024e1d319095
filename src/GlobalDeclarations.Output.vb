''' <summary>
''' What the transient run shares with its output file, messages, progress window and checkpoints.
''' </summary>
Partial Public Module GlobalDeclarations

    ''' <summary>The per-station pipe values the transient output file holds.</summary>
    Public Enum transFilePipeEnum
        transFilePipePressureStag = 0
        transFilePipePressureStatic = 1
        transFilePipeMassFlow = 2
        transFilePipeMassFlowUp = 3
        transFilePipeMassFlowDown = 4
    End Enum

    ''' <summary>
    ''' The junction values the transient output file holds. The level (eTransSurgeTankLevel) is a
    ''' surge tank's or a tank's. The weir's upstream liquid height is asked for by its number (36).
    ''' </summary>
    Public Enum transJctOutEnum
        transJctPressure = 0
        transJctMassIn = 1
        eTransSurgeTankLevel = 2
        transJctOutAirValveGasVolumeTotal = 3
        transJctWeirUpHeight = 36
    End Enum

    ''' <summary>Which extreme to look for.</summary>
    Public Enum MaxMinEnum
        MinFlag = 0
        MaxFlag = 1
    End Enum

    ''' <summary>When a checkpoint kept in a cache is written to its file.</summary>
    Public Enum CheckpointDiagFreq
        Never = 0
        Always = 1
        OnError = 2
    End Enum

    ''' <summary>One warning kept for the end of the run.</summary>
    Public Structure StoredWarningType
        Public WarningLevel As warninglevelEnum
        Public LangGroup As Integer
        Public MsgString As String
        Public ObjType As Integer
        Public ObjIndex As Integer
    End Structure

    Public Enum warninglevelEnum
        warninglevelNone = 0
        warninglevelCaution = 1
        warninglevelWarning = 2
    End Enum

    Public MessageManager As New MessageMgr
    Public FORMSolutionProgress As SolutionProgress_Form
    Public SolverTimeElapsed As New Stopwatch
    Public StoredWarnings() As StoredWarningType
    Public NumStoredWarnings As Integer
    ''' <summary>The output file is kept open between reads (the checks then leave it open).</summary>
    Public UseOutputFileOnly As Boolean
    ''' <summary>The time and step of the last output record the solver wrote.</summary>
    Public LastTimeWritten As Single, LastStepWritten As Long

    ' Checkpoints
    ''' <summary>The checkpoint the run continues from (loaded by Checkpoint.ReadCheckpointFile).</summary>
    Public Checkpoint As Global.CodeBase.Checkpoint
    Public CheckpointIsActive As Boolean
    Public CheckpointAppendMode As Boolean
    Public CheckpointStopTimeSeconds As Single
    Public CheckpointDisable As Boolean
    Public BatchFlagDebugCreateCheckpointFiles As Boolean
    Public CheckpointCache As New List(Of Global.CodeBase.Checkpoint)
    Public CheckpointFinalStepsCache As New Queue(Of Global.CodeBase.Checkpoint)
    Public CheckpointStepsCached As New HashSet(Of Integer)
    ''' <summary>How many of the last steps the final-steps cache keeps.</summary>
    Public CheckpointFinalStepsCount As Integer = 5

    ''' <summary>Seconds a stopwatch has run.</summary>
    Public Function GetElapsedRunTimeSeconds(Watch As Stopwatch) As Single
        Return CSng(Watch.ElapsedMilliseconds / 1000.0)
    End Function

    ''' <summary>A run time in seconds as h:mm:ss.</summary>
    Public Function TimeElapsedDisplay(Seconds As Double) As String
        Return TimeSpan.FromSeconds(Math.Round(Seconds)).ToString("h\:mm\:ss")
    End Function

End Module
