''' <summary>
''' The junction data that a pulse is applied to: the assigned-flow and pump data with their
''' transient tables, and the junction's label.
''' </summary>
Partial Public Class JunctionCommon

    ''' <summary>The data of an assigned-flow junction.</summary>
    Public JFlowKnown As New FlowKnownData
    ''' <summary>The data of a pump junction.</summary>
    Public JPump As New PumpData
    ''' <summary>True once the junction has a transient table to follow.</summary>
    Public TransientExists As Boolean

    ''' <summary>
    ''' True when the junction's data is complete: an assigned flow or a pump needs the units of
    ''' its flow; the other junction types carry nothing more here.
    ''' </summary>
    Public ReadOnly Property Defined As Boolean
        Get
            Select Case JctType
                Case ComponentData.JunctionTypeEnum.jctFlowKnown : Return CommonStrings.UnitsExist(JFlowKnown.FlowUnits)
                Case ComponentData.JunctionTypeEnum.jctPump : Return CommonStrings.UnitsExist(JPump.DesignFlowHeadUnits)
                Case Else : Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The junction's label, "J" and its number, then its name in brackets when it has one and
    ''' WithName is set. The other arguments are not used.
    ''' </summary>
    Public Function NumberAndName(Optional WithName As Boolean = True, Optional Unused1 As Integer = 1, Optional Unused2 As Boolean = False) As String
        If WithName AndAlso Name <> "" Then Return $"J{Number} ({Name})"
        Return $"J{Number}"
    End Function

    ''' <summary>
    ''' Makes the junction follow its transient table: it has one when the table of the junction's
    ''' type holds rows. UpdateLabel also refreshes the workspace.
    ''' </summary>
    Public Sub SetupTransientData(UpdateLabel As Boolean)
        Select Case JctType
            Case ComponentData.JunctionTypeEnum.jctFlowKnown : TransientExists = JFlowKnown.TransientData(0).NumDataPoints > 0
            Case ComponentData.JunctionTypeEnum.jctPump : TransientExists = JPump.TransientData(0).NumDataPoints > 0
        End Select
        If UpdateLabel Then UpdateJctLabel(True)
    End Sub

    ''' <summary>Shows the junction's changed data in the workspace, when it is open and Refresh is set.</summary>
    Public Sub UpdateJctLabel(Refresh As Boolean)
        If Refresh AndAlso FORMWorkspace IsNot Nothing AndAlso Not FORMWorkspace.IsDisposed Then FORMWorkspace.RefreshModel()
    End Sub

    ''' <summary>The data of an assigned-flow junction.</summary>
    Public Class FlowKnownData
        Public FlowType As ComponentData.AssignedFlowTypeEnum
        ''' <summary>The steady flow, in FlowUnits.</summary>
        Public Flow As Single
        Public FlowUnits As String = ""
        ''' <summary>The transient tables; the flow's is TransientData(0).</summary>
        Public TransientData() As RawDataSet = {New RawDataSet}
        Public RepeatTransient() As Boolean = {False}
        Public TransientSpecialCondition As ComponentData.JctFlowKnownTransientSpecialEnum
        Public PctDependentValues As ComponentData.SpecifyDepValPctEnum
        Public AbsoluteTime As ComponentData.AssumeTimeEnum
        Public Periodic As ComponentData.JctPeriodicFlagEnum
        Public ChoppedSine As ComponentData.JctChoppedSineEnum

        ''' <summary>
        ''' Empties transient table Index, leaving NumYGroups groups; with ClearRepeat its repeat
        ''' flag is turned off too.
        ''' </summary>
        Public Sub ClearAllTransientData(Index As Integer, ClearRepeat As Boolean, NumYGroups As Integer)
            TransientData(Index) = New RawDataSet
            TransientData(Index).ResetNumYGroups(NumYGroups)
            If ClearRepeat Then RepeatTransient(Index) = False
        End Sub
    End Class

    ''' <summary>The data of a pump junction.</summary>
    Public Class PumpData
        ''' <summary>True for a pump that sets its flow rather than following a curve.</summary>
        Public IsFixedFlowPump As Boolean
        Public PumpType As ComponentData.FixedFlowPumpTypeEnum
        Public PumpCategory As ComponentData.PumpCategoryEnum
        Public PD_FlowrateType As ComponentData.PDCompressorFlowrateType
        ''' <summary>The design flow of a fixed-flow pump, in DesignFlowHeadUnits.</summary>
        Public DesignFlowHead As Single
        Public DesignFlowHeadUnits As String = ""
        Public TransientModel As ComponentData.JctPumpModelEnum
        ''' <summary>The transient tables; the flow's is TransientData(0).</summary>
        Public TransientData() As RawDataSet = {New RawDataSet}
        Public RepeatTransient() As Boolean = {False}
        Public TransientSpecialCondition As ComponentData.JctFlowKnownTransientSpecialEnum
        Public PctDependentValues As ComponentData.SpecifyDepValPctEnum
        Public AbsoluteTime As ComponentData.AssumeTimeEnum
        Public Periodic As ComponentData.JctPeriodicFlagEnum
        Public ChoppedSine As ComponentData.JctChoppedSineEnum

        ''' <summary>Empties transient table Index; with ClearRepeat its repeat flag is turned off too.</summary>
        Public Sub ClearAllTransientData(Index As Integer, ClearRepeat As Boolean)
            TransientData(Index) = New RawDataSet
            If ClearRepeat Then RepeatTransient(Index) = False
        End Sub
    End Class

End Class
