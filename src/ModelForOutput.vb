''' <summary>
''' The pipe values the transient output file and the checkpoint read: the stagnation pressure and
''' the flows at each station (0..NSections) at the new time level, and the factor that turns a
''' stagnation pressure into a static one. The station values are arrays, sized when the pipe's
''' transient data is set up; the solver also reads them through get_X functions (a VB property
''' would not take those calls: its own accessor already bears the name).
''' </summary>
Partial Public Class Pipe_Cls
    ''' <summary>Static pressure = stagnation pressure − AP·Q² (solver units).</summary>
    Public AP As Double
    ''' <summary>Stagnation pressure at a station, new time level (psia).</summary>
    Public PStagSecNew() As Double
    ''' <summary>Mass flow at the upstream face of a station, new time level (lbm/s).</summary>
    Public FlowUpSecNew() As Double
    ''' <summary>Mass flow at the downstream face of a station, new time level (lbm/s).</summary>
    Public FlowDnSecNew() As Double

    Public Function get_PStagSecNew(Index As Integer) As Double
        Return PStagSecNew(Index)
    End Function

    Public Function get_FlowUpSecNew(Index As Integer) As Double
        Return FlowUpSecNew(Index)
    End Function

    Public Function get_FlowDnSecNew(Index As Integer) As Double
        Return FlowDnSecNew(Index)
    End Function
End Class

''' <summary>The junction values the transient output file writes each output step.</summary>
Partial Public Class JunctionCommon
    ''' <summary>Junction pressure at the last solved step (psia).</summary>
    Public TransientJctPressure As Double
    ''' <summary>Net mass flow into the junction at the last solved step (lbm/s).</summary>
    Public TransientJctNetFlow As Double
End Class
