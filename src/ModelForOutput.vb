''' <summary>
''' The pipe values the transient output file and the checkpoint read: the stagnation pressure and
''' the flows at each station (0..NSections) at the new time level, and the factor that turns a
''' stagnation pressure into a static one. The solver calls the station values as indexed
''' properties (also in their get_X forms); the arrays behind them are sized when the pipe's
''' transient data is set up.
''' </summary>
Partial Public Class Pipe_Cls
    Public NSections As Integer
    ''' <summary>Static pressure = stagnation pressure − AP·Q² (solver units).</summary>
    Public AP As Double
    Public mvarPStagSecNew() As Double
    Public mvarFlowUpSecNew() As Double
    Public mvarFlowDnSecNew() As Double

    ''' <summary>Stagnation pressure at a station, new time level (psia).</summary>
    Public Property PStagSecNew(Index As Integer) As Double
        Get
            Return mvarPStagSecNew(Index)
        End Get
        Set(value As Double)
            mvarPStagSecNew(Index) = value
        End Set
    End Property

    ''' <summary>Mass flow at the upstream face of a station, new time level (lbm/s).</summary>
    Public Property FlowUpSecNew(Index As Integer) As Double
        Get
            Return mvarFlowUpSecNew(Index)
        End Get
        Set(value As Double)
            mvarFlowUpSecNew(Index) = value
        End Set
    End Property

    ''' <summary>Mass flow at the downstream face of a station, new time level (lbm/s).</summary>
    Public Property FlowDnSecNew(Index As Integer) As Double
        Get
            Return mvarFlowDnSecNew(Index)
        End Get
        Set(value As Double)
            mvarFlowDnSecNew(Index) = value
        End Set
    End Property

End Class

''' <summary>The junction values the transient output file writes each output step.</summary>
Partial Public Class JunctionCommon
    ''' <summary>Junction pressure at the last solved step (psia).</summary>
    Public TransientJctPressure As Double
    ''' <summary>Net mass flow into the junction at the last solved step (lbm/s).</summary>
    Public TransientJctNetFlow As Double
End Class
