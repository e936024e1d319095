''' <summary>
''' A junction as the transient solver sees it: its connections, elevations, fluid, steady state
''' (OutputPressureStag), transient profiles and events, and the data of its type in the matching
''' sub-object (JValve, JTank, JPump, ...). Pressures are psia, flows lbm/sec.
''' </summary>
Partial Public Class JunctionCommon

    ''' <summary>Units conversion: lbm-ft/lbf-s2.</summary>
    Private Const Gc As Double = 32.174

    ' The data of each junction type
    Public JValve As New Valve
    Public JTank As New Tank
    Public JPump As New Pump
    Public JCheckValve As New CheckValve
    Public JReliefValve As New ReliefValve
    Public JSurgeTank As New SurgeTank
    Public JFlowKnown As New AssignedFlow
    Public JPresKnown As New AssignedPressure
    Public JControlValve As New ControlValve
    Public JAirValve As New AirValve
    Public JGasAccumulator As New GasAccumulator
    Public JTurbine As New Turbine
    Public JWeir As New Weir
    Public JSpray As New Spray
    Public JBranch As New Branch
    Public JTeeWye As New TeeWye
    Public JOrifice As New Orifice
    Public JScreen As New Screen
    Public JVenturi As New Venturi
    Public JElbow As New Elbow
    Public JVolBal As New VolumeBalance
    Public JLiquidAccumulator As New LiquidAccumulator
    Public JGenComp As New GeneralComponent
    Public JAreaChange As New AreaChange
    Public SpecificJunctionType As New SpecificJunctionData

    ' Input
    Public Elevation As Double
    ''' <summary>The outlet's elevation where it differs from the inlet's (NaN: the same).</summary>
    Public OutletElevation As Double = Double.NaN
    Public DesignFactor As Double = 1
    Public FluidIndex As Integer = 1
    Public SpecialCondition As Integer
    Public SpecialConditionSolver As Integer
    Public TransientSpecialCondition As Integer
    Public JctClosedBy As String = ""
    Public ModelStatus As Integer
    Public PipeAreaForLossSqFt As Double
    ''' <summary>The junction's loss as a K factor or as a Cv (0 when not given); FindKFactor reads them.</summary>
    Public SteadyKFactor As Double, SteadyCvFactor As Double
    ''' <summary>The base area ratio of an area-based loss.</summary>
    Public BaseAreaRatioValue As Double = 1
    Public AllZeroLossData As Boolean = True
    Public PartialConnectedPipeStatus As Integer
    Public PartialPipeIndex As Integer

    ' Steady state (solver units)
    ''' <summary>The steady stagnation pressure at the junction (psia).</summary>
    Public OutputPressureStag As Double

    ' Transient data and events
    Public TransientExists As Boolean
    ''' <summary>The transient profiles: time-based or first event (0), second event (1), overrides (2). X is time (s).</summary>
    Public TransientData0 As New RawDataSet, TransientData1 As New RawDataSet, TransientData2 As New RawDataSet
    Public JctHasEvents As Boolean
    Public EventParameter() As Integer, EventOperator() As Integer
    Public EventValueSolver() As Double
    Public EventFirstObjectIndex() As Integer, EventFirstLocation() As Integer
    Public EventSecondObjectIndex() As Integer, EventSecondLocation() As Integer

    ' Solver state
    Public rho As Single
    Public VaporPressure As Double
    Public TransEventFlag As Integer
    Public EventStartTime As Double
    Public EventStartTimeOffset As Double
    Public TimeLastEvent As Double
    Public TransientDataExtrapolated As Boolean
    Public FillingDrainingGasPressure As Double
    Public FillingDrainingIsJunctionDrained As Boolean
    Public FlowLocalPrevious As Double, PressureLocalPrevious As Double
    Public X1_Flow(1) As Double, X1_Pressure(1) As Double
    Public X2_Flow(1) As Double, X2_Pressure(1) As Double
    Public X3_Flow(1) As Double, X3_Pressure(1) As Double
    Public GasPocketExists As Boolean
    Public SavedErrorMessageExists As Boolean
    ''' <summary>The messages of the run at this junction, with their times.</summary>
    Public ReadOnly TransientMessages As New List(Of Tuple(Of String, Single))

    ' Connections, worked out from the pipes' ends
    Private ConnectedPipes As List(Of Integer)

    ''' <summary>The connected pipes, signed: +k when pipe k ends at this junction (its section NSections), -k when it starts here (section 0).</summary>
    Private Function Connections() As List(Of Integer)
        If ConnectedPipes Is Nothing Then
            ConnectedPipes = New List(Of Integer)
            Dim Me_Index = If(JctObj Is Nothing, -1, Array.IndexOf(JctObj, Me))
            For p As Integer = 1 To MaxPipeIndex
                If PipeObj(p) Is Nothing Then Continue For
                If PipeObj(p).DownstreamJctIndex = Me_Index Then ConnectedPipes.Add(p)
                If PipeObj(p).UpstreamJctIndex = Me_Index Then ConnectedPipes.Add(-p)
            Next
        End If
        Return ConnectedPipes
    End Function

    Public Function NumberOfPipes() As Integer
        Return Connections.Count
    End Function

    ''' <summary>The i-th connected pipe (1-based), signed as in Connections; 0 when there is none.</summary>
    Public Function PipeIndexSigned(i As Integer) As Integer
        Dim List = Connections()
        If i < 1 OrElse i > List.Count Then Return 0
        Return List(i - 1)
    End Function

    Public Function get_PipeIndexSigned(i As Integer) As Integer
        Return PipeIndexSigned(i)
    End Function

    ''' <summary>The i-th connected pipe's index.</summary>
    Public Function PipeIndex(i As Integer) As Integer
        Return Math.Abs(PipeIndexSigned(i))
    End Function

    Public Function get_PipeIndex(i As Integer) As Integer
        Return PipeIndex(i)
    End Function

    ''' <summary>The i-th connected pipe's number.</summary>
    Public Function PipeNumber(i As Integer) As Integer
        Dim P = PipeIndex(i)
        Return If(P > 0, PipeObj(P).Number, 0)
    End Function

    ''' <summary>The position (1-based) of a pipe among the connected ones; 0 when it is not connected.</summary>
    Public Function GetPipeConnectIndexFromPipeIndex(Pipe As Integer) As Integer
        Return Connections.FindIndex(Function(p) Math.Abs(p) = Math.Abs(Pipe)) + 1
    End Function

    ''' <summary>The pipe that leaves the junction (starts here); 0 when none.</summary>
    Public ReadOnly Property GetDownstreamPipeIndex As Integer
        Get
            Dim P = Connections.FirstOrDefault(Function(x) x < 0)
            Return Math.Abs(P)
        End Get
    End Property

    ''' <summary>The pipe that enters the junction (ends here); 0 when none.</summary>
    Public Function GetUpstreamPipeIndex(Optional Signed As Boolean = False) As Integer
        Return Connections.FirstOrDefault(Function(x) x > 0)
    End Function

    ''' <summary>The elevation of the inlet (1) or outlet (2).</summary>
    Public Function JctElevation(Port As Integer) As Double
        If Port = 2 AndAlso Not Double.IsNaN(OutletElevation) Then Return OutletElevation
        Return Elevation
    End Function

    Public Function BaseAreaRatio() As Double
        Return BaseAreaRatioValue
    End Function

    ''' <summary>Whether every loss coefficient of the junction is zero.</summary>
    Public Function AllZeroLossCoefficients(Transient As Boolean) As Boolean
        Return SteadyKFactor = 0 AndAlso SteadyCvFactor = 0 AndAlso AllZeroLossData
    End Function

    ''' <summary>The ratio of a density to the junction's own.</summary>
    Public Function RefDensityRatio(Density As Double) As Double
        If rho <= 0 Then Return 1
        Return Density / rho
    End Function

    Public Function TransientDataExists() As Boolean
        Return TransientExists AndAlso (TransientData0.NumDataPoints > 0 OrElse TransientData1.NumDataPoints > 0)
    End Function

    Public ReadOnly Property NumTransientMessages As Integer
        Get
            Return TransientMessages.Count
        End Get
    End Property

    ''' <summary>Keeps a message of the run at its time; returns the message.</summary>
    Public Function AddTransientMessage(Message As String, Time As Single) As String
        TransientMessages.Add(Tuple.Create(Message, Time))
        Return Message
    End Function

    ''' <summary>"J2 (Name)": the number and, with ShowName, the name.</summary>
    Public Function NumberAndName(Optional ShowName As Boolean = True, Optional Style As Integer = 1, Optional Brackets As Boolean = True) As String
        If Not ShowName OrElse Name = "" Then Return "J" & Number
        Return "J" & Number & If(Brackets, " (" & Name & ")", " " & Name)
    End Function

    ''' <summary>
    ''' Sets the junction up for a run: its connections again, the density and vapour pressure of
    ''' its first pipe's fluid, the steady pressure and net inflow from the pipes' steady state,
    ''' no event started, and the start state of its type.
    ''' </summary>
    Public Sub SetupTransientData(ClearMessages As Boolean)
        ConnectedPipes = Nothing
        If ClearMessages Then TransientMessages.Clear()
        Dim First = PipeIndex(1)
        If First > 0 Then
            If rho <= 0 Then rho = PipeObj(First).rho
            VaporPressure = PipeObj(First).vp(1)
        End If
        TransEventFlag = 0
        EventStartTime = 0
        EventStartTimeOffset = 0
        TransientDataExtrapolated = False
        ' An assigned flow's own flow table (the pulsation pulse) is its time-based profile.
        If JctType = ComponentData.JunctionTypeEnum.jctFlowKnown AndAlso JFlowKnown.TransientData(0).NumDataPoints > 0 Then
            TransientData0 = JFlowKnown.FlowTableInSolverUnits(rho)
            TransientExists = True
        End If
        If Not TransientExists Then TransientExists = TransientData0.NumDataPoints > 0
        Dim NetIn As Double
        For i As Integer = 1 To NumberOfPipes()
            Dim S = PipeIndexSigned(i)
            NetIn += If(S > 0, PipeObj(S).OutputFlowPipe, -PipeObj(-S).OutputFlowPipe)
        Next
        TransientJctNetFlow = NetIn
        If OutputPressureStag = 0 AndAlso First > 0 Then
            OutputPressureStag = If(PipeIndexSigned(1) > 0, PipeObj(First).OutputPressureStagOut, PipeObj(First).OutputPressureStagIn)
        End If
        TransientJctPressure = OutputPressureStag
        SpecialConditionSolver = SpecialCondition
        JValve.LastCv = JValve.SteadyCv
        JValve.LastKv = JValve.SteadyKv
        If JTank.LiquidElevationFt IsNot Nothing Then JTank.LastElevation = JTank.LiquidElevationFt(LiqLevelEnum.LiqLevelAll)
        JTank.FlowRateOut = -NetIn
        If JctType = ComponentData.JunctionTypeEnum.JctTypeCheckValve AndAlso First > 0 Then JCheckValve.SetupTransientData(PipeObj(First).OutputFlowPipe / (PipeObj(First).rho * PipeObj(First).Area(diaChangeEnum.diaSolverReduced)))
        JCheckValve.LastCv = JCheckValve.SteadyCv
        JReliefValve.LastCv = JReliefValve.SteadyCv
        JControlValve.LastCv = JControlValve.SteadyCv
        JPump.LastSpeed = JPump.SteadySpeed
        JPump.LastPumpFlow = NetIn
        ' The loss and elevation of each pipe at the junction: none where no data were given.
        Dim N = NumberOfPipes()
        If JTank.Resistance Is Nothing Then ReDim JTank.Resistance(N, 2)
        If JSurgeTank.Resistance Is Nothing Then ReDim JSurgeTank.Resistance(N, 2)
        If JSurgeTank.PipeElevDeltaFt Is Nothing Then ReDim JSurgeTank.PipeElevDeltaFt(N)
        If JPresKnown.Resistance Is Nothing Then ReDim JPresKnown.Resistance(N, 2)
        If JPresKnown.PipeElevDeltaFt Is Nothing Then ReDim JPresKnown.PipeElevDeltaFt(N)
        If JBranch.Resistance Is Nothing Then ReDim JBranch.Resistance(N, 2)
        If JBranch.PipeElevDeltaFt Is Nothing Then ReDim JBranch.PipeElevDeltaFt(N)
        If JTeeWye.Resistance Is Nothing Then ReDim JTeeWye.Resistance(N)
        If JctType = ComponentData.JunctionTypeEnum.JctTypeAir Then JAirValve.SetupTransientData(JctElevation(1))
        If JctType = ComponentData.JunctionTypeEnum.JctTypeGasAccumulator Then
            ' The gas holds its steady volume at the steady pressure less the liquid head over it.
            With JGasAccumulator
                .PressureGas = OutputPressureStag - rho * SolveMod.G * (.ElevChangeFt + If(.TankGeometry = 0, 0, .LiquidHeightFt)) / (Gc * 144)
                .PV_N = .PressureGas * .GasVolumeFt3 ^ .Polytropic
                .FlowRateOut = 0
            End With
        End If
        If JctType = ComponentData.JunctionTypeEnum.JctTypeSurgeTank Then
            ' The steady level stands over the junction at its steady pressure; no flow in or out.
            JSurgeTank.LiquidHeightFt = (OutputPressureStag - JSurgeTank.SurfacePressureSolver) / (rho * SolveMod.G / (Gc * 144))
            JSurgeTank.FlowRateOut = 0
        End If
    End Sub

    ''' <summary>The status of the partially full pipes at the junction: the highest status of its pipes (0 full).</summary>
    Public Sub UpdatePartialPipeStatus()
        Dim Status = 0
        For i As Integer = 1 To NumberOfPipes()
            Status = Math.Max(Status, PipeObj(PipeIndex(i)).PartialPipeStatus)
        Next
        PartialConnectedPipeStatus = Status
    End Sub

End Class
