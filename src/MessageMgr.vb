''' <summary>
''' The run's messages: each one has a type, whose text takes the strings the caller gives in
''' place of {0}, {1}..., and the number of the pipe or junction it tells about (-1 for none).
''' Events (a junction's change of state at a time) are kept apart, in the order they happen.
''' </summary>
Partial Public Class MessageMgr

    ''' <summary>
    ''' Types from PFANumMaxPeakExceeded to PSAllVaporMarginsOK have no entry in Templates, so
    ''' MessageText uses the member's own name as their text and appends every argument after it.
    ''' </summary>
    Public Enum messageTypeEnum
        TransientSolverHaltedOnError
        TransientSolverTerminated
        SolverHadNoEventOrDA
        msgTypeSOfDACheckpoint
        MOCSteadyNotSettled
        ImpArtificialTransPipeUnsteadyInitialPressure
        ImpArtificialTransPipeUnsteadyInitialFlow
        ImpJctFixedStagPressureNotMaintained
        ImpVacValveRunWithShorterTimeStepAndPipeSections
        AssignedFlowConstFlowDuringTrans
        CheckValveTypeRefSizeNotMatchedNoRecommendation
        CheckValveTypeRefSizeNotMatchedWithRecommendation
        ConstFrictionFactorsUsedInTransAnalysisFrictionEstimated
        ConstFrictionFactorsUsedInTransAnalysisSteadyStFriction
        FillingDrainingInvalidDrainedJunction
        FillingDrainingTwoPhaseCondition
        JctCavitates
        JctCavitatesInfinitePipeUnsupporded
        JctCavitatesPumpAsTurbine
        JctMaxMsgs
        PipeDrained
        PumpZeroFlowSteadySt
        ReciprocatingPumpWithoutSteadying
        SurgeTankDrained
        SurgeTankOverflow
        TankDrained
        TankFlowIntoSystemTrans
        TankOverflow
        TransRestrAreaBelowVaporPressure
        VacBreakValvSteadyStPressureBelowCracking
        VBVAirVolumeExceedingPipeVolume
        VBVAirVolumeExceedingSectionVolume
        WeirOverflowTransient
        PFANumMaxPeakExceeded
        PSNumItems
        PSMostSevere
        PSItemsPSI
        PSItemsKPA
        PFAAllPeakPressOK
        PSAllOK
        PFAVaporPress
        PSBelowVaporMargins
        PSLocationsBelowVaporMargins
        PFAAllVaporPressOK
        PSAllVaporMarginsOK
    End Enum

    ''' <summary>One message of the run.</summary>
    Public Class Message
        Public MessageType As messageTypeEnum
        Public Text As String
        ''' <summary>
        ''' A copy of the caller's list made in addMessage, so later changes to that list alter
        ''' neither this nor Text.
        ''' </summary>
        Public Arguments As List(Of String)
        ''' <summary>
        ''' -1 when the caller gives no object, the addMessage default.
        ''' </summary>
        Public ObjectNumber As Integer
        ''' <summary>
        ''' Only stored here; nothing in this class reads it.
        ''' </summary>
        Public Flag As Boolean
    End Class

    ''' <summary>One event: a junction's change of state at a time.</summary>
    Public Class EventItem
        Public JctIndex As Integer
        Public Time As Single
        Public Text As String
    End Class

    ''' <summary>
    ''' Messages in the order addMessage was called; the list object is fixed, but
    ''' ClearTransientMessages empties it.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Message)
    ''' <summary>
    ''' Kept in call order: AddEvent appends without sorting by Time, so time order holds only if
    ''' callers add events in time order.
    ''' </summary>
    Public ReadOnly Events As New List(Of EventItem)

    ''' <summary>
    ''' Shared by all instances. Both CheckValveTypeRefSizeNotMatched types map to the same text, so
    ''' only MessageType tells them apart.
    ''' </summary>
    Private Shared ReadOnly Templates As New Dictionary(Of messageTypeEnum, String) From {
        {messageTypeEnum.TransientSolverHaltedOnError, "Transient solver halted on an error at {0} (step {1}): {2}"},
        {messageTypeEnum.TransientSolverTerminated, "Transient solver terminated at {0} (step {1}): {2}"},
        {messageTypeEnum.SolverHadNoEventOrDA, "The run was to end on ""{0}"", which never happened; it ran to the stop time"},
        {messageTypeEnum.msgTypeSOfDACheckpoint, "The transient continued from a checkpoint"},
        {messageTypeEnum.MOCSteadyNotSettled, "The steady state did not settle in the transient solver"},
        {messageTypeEnum.ImpArtificialTransPipeUnsteadyInitialPressure, "Artificial transient: pipe {0} station {1} pressure changed by {2} in the first step"},
        {messageTypeEnum.ImpArtificialTransPipeUnsteadyInitialFlow, "Artificial transient: pipe {0} station {1} flow changed by {2} in the first step"},
        {messageTypeEnum.ImpJctFixedStagPressureNotMaintained, "Junction {0}: the fixed stagnation pressure cannot be maintained"},
        {messageTypeEnum.ImpVacValveRunWithShorterTimeStepAndPipeSections, "Vacuum breaker valve {0}: run with a shorter time step and more pipe sections"},
        {messageTypeEnum.AssignedFlowConstFlowDuringTrans, "Assigned flow junction {0} keeps a constant flow during the transient"},
        {messageTypeEnum.CheckValveTypeRefSizeNotMatchedNoRecommendation, "Check valve {0}: the reference size of its type does not match"},
        {messageTypeEnum.CheckValveTypeRefSizeNotMatchedWithRecommendation, "Check valve {0}: the reference size of its type does not match"},
        {messageTypeEnum.ConstFrictionFactorsUsedInTransAnalysisFrictionEstimated, "Pipe {0}: constant friction factors used in the transient (friction estimated)"},
        {messageTypeEnum.ConstFrictionFactorsUsedInTransAnalysisSteadyStFriction, "Pipe {0}: constant friction factors used in the transient (steady-state friction)"},
        {messageTypeEnum.FillingDrainingInvalidDrainedJunction, "Filling/draining: invalid drained junctions"},
        {messageTypeEnum.FillingDrainingTwoPhaseCondition, "Filling/draining: two-phase condition in"},
        {messageTypeEnum.JctCavitates, "Junction {0} cavitates during the transient"},
        {messageTypeEnum.JctCavitatesInfinitePipeUnsupporded, "Junction {0}: cavitation at an infinite pipe junction is not supported"},
        {messageTypeEnum.JctCavitatesPumpAsTurbine, "Pump {0} running as a turbine cavitates"},
        {messageTypeEnum.JctMaxMsgs, "Junction {0}"},
        {messageTypeEnum.PipeDrained, "Pipe {0} drained"},
        {messageTypeEnum.PumpZeroFlowSteadySt, "Pump {0} has zero flow in the steady state"},
        {messageTypeEnum.ReciprocatingPumpWithoutSteadying, "Reciprocating pump {0} runs without steadying"},
        {messageTypeEnum.SurgeTankDrained, "Surge tank {0} drained at {1} seconds"},
        {messageTypeEnum.SurgeTankOverflow, "Surge tank {0} overflowed at {1} seconds"},
        {messageTypeEnum.TankDrained, "Tank {0} drained at {1} seconds"},
        {messageTypeEnum.TankFlowIntoSystemTrans, "Tank {0}: flow into the system at {1} through pipe {2} above the liquid level"},
        {messageTypeEnum.TankOverflow, "Tank {0} overflowed at {1} seconds"},
        {messageTypeEnum.TransRestrAreaBelowVaporPressure, "Junction {0}: pressure at the restriction below vapor pressure"},
        {messageTypeEnum.VacBreakValvSteadyStPressureBelowCracking, "Vacuum breaker valve {0}: steady-state pressure below the cracking pressure"},
        {messageTypeEnum.VBVAirVolumeExceedingPipeVolume, "Vacuum breaker valve {0}: the air volume exceeds the pipe volume"},
        {messageTypeEnum.VBVAirVolumeExceedingSectionVolume, "Vacuum breaker valve {0}: the air volume exceeds the section volume"},
        {messageTypeEnum.WeirOverflowTransient, "Weir {0} overflowed at {1} seconds"}
    }

    ''' <summary>
    ''' Adds a message of a type; Arguments fill the type's text in order ({0}, {1}...), and any
    ''' beyond the text's places follow it. ObjectNumber is the pipe or junction it tells about.
    ''' </summary>
    Public Sub addMessage(MessageType As messageTypeEnum, Optional Arguments As List(Of String) = Nothing, Optional ObjectNumber As Integer = -1, Optional Flag As Boolean = False)
        ' A missing list becomes an empty one, so MessageText can read Count and the copy below
        ' has a source.
        If Arguments Is Nothing Then Arguments = New List(Of String)
        ' Text is formatted once, here, so it does not follow later changes to Templates input or
        ' arguments.
        Messages.Add(New Message With {.MessageType = MessageType, .Text = MessageText(MessageType, Arguments),
                                       .Arguments = New List(Of String)(Arguments), .ObjectNumber = ObjectNumber, .Flag = Flag})
    End Sub

    ''' <summary>Records a junction's event at a time.</summary>
    Public Sub AddEvent(JctIndex As Integer, Time As Single, Text As String)
        ' JctIndex and Time are stored as given, with no range or duplicate check.
        Events.Add(New EventItem With {.JctIndex = JctIndex, .Time = Time, .Text = Text})
    End Sub

    ''' <summary>Clears the transient's messages and events before a new run.</summary>
    Public Sub ClearTransientMessages()
        ' Messages and events are cleared together, so a new run starts with neither list holding
        ' entries from the last run.
        Messages.Clear()
        Events.Clear()
    End Sub

    ''' <summary>The text of a message type with its arguments put in.</summary>
    Public Shared Function MessageText(MessageType As messageTypeEnum, Arguments As List(Of String)) As String
        Dim Template As String = Nothing
        ' A type with no template uses its enum name, which has no placeholders, so Used stays 0.
        If Not Templates.TryGetValue(MessageType, Template) Then Template = MessageType.ToString
        ' Counts consecutive placeholders from {0} up, stopping at the first index not found. For
        ' example, "Tank {0} drained at {1} seconds" gives Used = 2.
        Dim Used As Integer = 0
        Do While Template.Contains("{" & Used & "}")
            Used += 1
        Loop
        ' Sized to the larger of Used and the argument count, so String.Format always has a value
        ' for each counted placeholder. With no placeholders and no arguments, the upper bound is
        ' -1 and the array is empty.
        Dim Values(Math.Max(Used, Arguments.Count) - 1) As Object
        For i = 0 To Values.Length - 1
            ' A placeholder with no argument becomes empty. For example, TankDrained with only
            ' {"5"} gives "Tank 5 drained at  seconds".
            Values(i) = If(i < Arguments.Count, Arguments(i), "")
        Next
        ' The arguments go in as values, not as format text, so braces inside them are printed as
        ' written.
        Dim Text As String = String.Format(Template, Values)
        ' Arguments past the placeholders follow ": ", joined by "; ". For example, JctMaxMsgs
        ' with {"7", "a", "b"} gives "Junction 7: a; b", and PSAllOK with {"x"} gives "PSAllOK:
        ' x".
        If Arguments.Count > Used Then Text &= ": " & String.Join("; ", Arguments.Skip(Used))
        Return Text
    End Function

End Class
