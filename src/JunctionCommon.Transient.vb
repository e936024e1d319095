''' <summary>
''' The junction data that a pulse is applied to: the assigned-flow and pump data with their
''' transient tables.
''' </summary>
Partial Public Class JunctionCommon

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

    ''' <summary>Shows the junction's changed data in the workspace, when it is open and Refresh is set.</summary>
    Public Sub UpdateJctLabel(Refresh As Boolean)
        If Refresh AndAlso FORMWorkspace IsNot Nothing AndAlso Not FORMWorkspace.IsDisposed Then FORMWorkspace.RefreshModel()
    End Sub

End Class

''' <summary>The data of an assigned-flow junction.</summary>
Partial Public Class AssignedFlow
    ''' <summary>The steady flow, in FlowUnits.</summary>
    Public Flow As Single
    Public FlowUnits As String = ""
    ''' <summary>The transient tables; the flow's is TransientData(0).</summary>
    Public TransientData() As RawDataSet = {New RawDataSet}
    Public RepeatTransient() As Boolean = {False}
    Public PctDependentValues As ComponentData.SpecifyDepValPctEnum
    Public AbsoluteTime As ComponentData.AssumeTimeEnum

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
Partial Public Class Pump
    ''' <summary>The design flow of a fixed-flow pump, in DesignFlowHeadUnits.</summary>
    Public DesignFlowHead As Single
    ''' <summary>The transient tables; the flow's is TransientData(0).</summary>
    Public TransientData() As RawDataSet = {New RawDataSet}
    Public RepeatTransient() As Boolean = {False}
    Public AbsoluteTime As ComponentData.AssumeTimeEnum
    Public Periodic As ComponentData.JctPeriodicFlagEnum
    Public ChoppedSine As ComponentData.JctChoppedSineEnum

    ''' <summary>Empties transient table Index; with ClearRepeat its repeat flag is turned off too.</summary>
    Public Sub ClearAllTransientData(Index As Integer, ClearRepeat As Boolean)
        TransientData(Index) = New RawDataSet
        If ClearRepeat Then RepeatTransient(Index) = False
    End Sub
End Class

Partial Public Class AssignedFlow

    ''' <summary>
    ''' The flow table TransientData(0) as the solver reads a profile: X in seconds (from the
    ''' table's XUnits) and the flow in lbm/sec (from its YUnits, a volume flow through Density in
    ''' lbm/ft3).
    ''' </summary>
    Public Function FlowTableInSolverUnits(Density As Double) As RawDataSet
        Dim Table = TransientData(0)
        Dim XFactor = Units_Mod.Convert_To_seconds(Table.XUnits)
        Dim YFactor As Double
        If FlowType = ComponentData.AssignedFlowTypeEnum.FlowMassRate Then
            YFactor = Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.MassRateClass, Table.YUnits(1), "lbm/sec")
        Else
            YFactor = Units_Mod.GetConversionFactor(Units_Mod.UnitClassEnum.VolumeRateClass, Table.YUnits(1), "ft3/sec") * Density
        End If
        Dim Result As New RawDataSet
        Result.CopyMeFrom(Table)
        Result.Rows = Table.Rows.Select(Function(Row) New Double() {Row(0) * XFactor, Row(1) * YFactor}).ToList
        Return Result
    End Function

End Class

Partial Public Class RawDataSet

    ''' <summary>
    ''' The table in the solver's units for the run: the junction's set-up converts an assigned
    ''' flow's table at every run (AssignedFlow.FlowTableInSolverUnits), so no copy is kept here.
    ''' </summary>
    Public Sub SetupArraysInSolverUnits(Arg1 As Integer, Arg2 As Integer, Arg3 As Integer, Flag As Boolean, Arg4 As Integer)
    End Sub

End Class
